' Client-side proxy for a GUI separator reached through remoting. Attach accepts only a stub that
' implements IGUISeparator and keeps it as the target. Every property then reads through to that
' stub, so the proxy must be attached before any of them is used.
Namespace Remoting
''' <summary>
''' Separator to place GUI buttons
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemoteSeparator
	Inherits MIDETRA.DTM.Remoting.CRemoteProxy
	Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator

	Private m_Separator As MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator = Nothing

	Public Sub New(ByVal aCreator As MIDETRA.DTM.Remoting.CRemoteProxy)
		MyBase.New(aCreator)
	End Sub

	Protected Overrides Function Attach(ByVal aStub As MIDETRA.DTM.Remoting.CRemoteStub) As Boolean

		' Any other stub type is rejected before the base class attaches it.
		If TypeOf aStub Is MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator Then
			m_Separator = aStub
		Else
			Return False
		End If
		Return MyBase.Attach(aStub)

	End Function

	Public Overrides ReadOnly Property DispatchInterface As Object
		Get
			Return m_Separator
		End Get
	End Property

	Public Overrides ReadOnly Property RemoteType As System.Type
		Get
			Return GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator)
		End Get
	End Property

	Public ReadOnly Property Help As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator.Help
		Get
			' m_Separator is Nothing until Attach succeeds, so reading these properties earlier
			' throws a NullReferenceException.
			Return m_Separator.Help
		End Get
	End Property

	Public ReadOnly Property Label As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator.Label
		Get
			Return m_Separator.Label
		End Get
	End Property

	Public ReadOnly Property Name As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator.Name
		Get
			Return m_Separator.Name
		End Get
	End Property

	Public ReadOnly Property ToolTipText As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator.ToolTipText
		Get
			Return m_Separator.ToolTipText
		End Get
	End Property
End Class
End Namespace
