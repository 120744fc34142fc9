Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.FDT.Comm_HART
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.CommunicationModel.Hart
Imports MIDETRA.DTM.Model.ChannelModel.Hart


Namespace DeviceDTM.Business
''' <summary>
''' The HART plug-in's factory, which 002's CDtmDefaultProtocolFactory creates for the HART bus
''' category: the data model, the HART communication protocol and the HART command objects.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CHartProtocolFactory
    Inherits CDtmProtocolFactory

    ' HART protocol category
    '{036D1498-387B-11D4-86E1-00E0987270B9}
    Public Const HartBusCategory As String = "036D1498-387B-11D4-86E1-00E0987270B9"

    Public Sub New()
        m_ActiveBusCategory = HartBusCategory
    End Sub

    ''' <summary>
    ''' Defines the active bus category.
    ''' </summary>
    ''' <remarks>Throws an InvalidOperationException for any category but HART.</remarks>
    Public Overrides Property ActiveBusCategory() As String
        Get
            Return m_ActiveBusCategory
        End Get
        Set(ByVal Value As String)
            If CRTContext.GuidStringsMatch(Value, HartBusCategory) Then
                m_ActiveBusCategory = Value
            Else
                Throw New InvalidOperationException(String.Format("Unsupported bus category '{0}' rejected.", Value))
            End If
        End Set
    End Property

    Public Overrides Function GetDatabaseCreators() As CZenvitecModelBase.TCreators
        GetDatabaseCreators = New CZenvitecModelBase.TCreators(m_ActiveBusCategory, _
                            AddressOf CHartCommunicationBase.Create, _
                            AddressOf CHartCommunicationModule.Create, _
                            AddressOf CHartChannelBase.Create, _
                            AddressOf CHartChannelModule.Create)
    End Function

    Public Overrides Function CreateDataModelObject(ByVal aRTContext As CRTContext) As CDtmDataModel
        ' Without an existing model, a new one is built from the context. Otherwise the existing
        ' model is taken over and its ProtocolFactory is pointed at this factory.
        If aRTContext.DataModel Is Nothing Then
            CreateDataModelObject = New CDtmDataModel(aRTContext, Me)
        Else
            CreateDataModelObject = New CDtmDataModel(CType(aRTContext.DataModel, CDtmDataModel))
            CreateDataModelObject.ProtocolFactory = Me
        End If
    End Function

    Public Overrides Function CreateCommProtocolObject() As CRTCommProtocol
        Dim commHartProtocol As CCommHartProtocol = New CCommHartProtocol()
        ' Busy answers are repeated by the command objects (the _SDC_ table's retries).
        commHartProtocol.BusyRetryCount = 0
        Return commHartProtocol
    End Function

    Public Overrides Function CreateCommandObject(ByVal aCommand As CCommand, _
                                                  ByVal bDownload As Boolean, _
                                                  ByVal aRTContext As CRTContext, _
                                                  ByVal aSuspendedCommandList As CCommandList _
                                                  ) As CDtmCommand
        Return New CHartDtmCommand(aCommand, bDownload, aRTContext, aSuspendedCommandList)
    End Function

End Class
End Namespace
