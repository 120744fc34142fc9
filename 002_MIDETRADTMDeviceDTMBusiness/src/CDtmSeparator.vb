''' <summary>
''' Separator element of the data model, exposed through the GUI separator interface. Label and Name
''' are forwarded to the base separator through private explicit implementations, while Help and
''' ToolTipText always return an empty string. Clone goes through the protected copy constructor
''' with the given clone provider, so a cloned separator stays a CDtmSeparator rather than becoming
''' a plain base separator.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmSeparator
    Inherits Model.DataModel.CSeparator
    Implements GUI.Interface.Remoting.IGUISeparator


#Region "Constructor"
    Public Sub New(ByVal astrName As String)
        MyBase.New(astrName)
    End Sub
    Protected Sub New(ByVal aSeparator As CDtmSeparator, ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider)
        MyBase.New(aSeparator, aProvider)
    End Sub
    Public Overrides Function Clone(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As Model.DataModel.CSeparator
        Return New CDtmSeparator(Me, aProvider)
    End Function
#End Region

#Region "Properties"
    Public ReadOnly Property Help() As String Implements GUI.Interface.Remoting.IGUISeparator.Help
        Get
            ' no help possible for a separator
            Return String.Empty

        End Get
    End Property

    Private ReadOnly Property IGUISeparator_Label() As String Implements GUI.Interface.Remoting.IGUISeparator.Label
        Get
            Return MyBase.Label
        End Get
    End Property
    Private ReadOnly Property IGUISeparator_Name() As String Implements GUI.Interface.Remoting.IGUISeparator.Name
        Get
            Return MyBase.Name
        End Get
    End Property

    Public ReadOnly Property ToolTipText() As String Implements GUI.Interface.Remoting.IGUISeparator.ToolTipText
        Get
            Return String.Empty
        End Get
    End Property

#End Region

End Class
