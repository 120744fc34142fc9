Imports System.Runtime.InteropServices.Marshal
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.FDT.Comm_PB
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.CommunicationModel.Profibus
Imports MIDETRA.DTM.Model.ChannelModel.Profibus


Namespace DeviceDTM.Business
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CProfibusProtocolFactory
    Inherits CDtmProtocolFactory

    ' Profibus DP protocol category
    'Profibus communication device category
    'Profibus DP Master
    '{036D1499-387B-11D4-86E1-00E0987270B9}

    'used to set the Id cell of the protocol tables in Module_Y.mdb for Profibus
    'Profibus DPV0 General protocol category (device category)
    'Profibus DPV0 General
    '{BF50D761-E0DD-11D4-BAA2-00E0987270B9}

    'used to set the Id cell of the protocol tables in Module_X.mdb for Profibus
    'Profibus DPV0 Slave protocol category (device category)
    'Profibus DPV0 Slave
    '{632CA741-39BF-11D4-BA35-00E0987270B9}


    Public Sub New()
        ' Starts on the Profibus DP Master category, which is the only value the setter accepts.
        m_ActiveBusCategory = "036D1499-387B-11D4-86E1-00E0987270B9"
    End Sub

    ''' <summary>
    ''' Defines the active bus category.
    ''' </summary>
    ''' <value>The new active bus category property setting.</value>
    ''' <remarks>Throws an InvalidOperationException for unhandled bus categories.</remarks>
    Public Overrides Property ActiveBusCategory() As String
        Get
            Return m_ActiveBusCategory
        End Get
        Set(ByVal Value As String)
            ' Compared with GuidStringsMatch rather than plain string equality. Any other category
            ' throws, and the current value is left unchanged.
            If CRTContext.GuidStringsMatch(Value, "036D1499-387B-11D4-86E1-00E0987270B9") Then
                m_ActiveBusCategory = Value
            Else
                Throw New InvalidOperationException(String.Format("Unsupported bus category '{0}' rejected.", Value))
            End If
        End Set
    End Property

    Public Overrides Function GetDatabaseCreators() As CZenvitecModelBase.TCreators
        ' Bundles the active category with the Profibus creators for the communication base, the
        ' channel base and the channel module.
        GetDatabaseCreators = New CZenvitecModelBase.TCreators(m_ActiveBusCategory, _
                            AddressOf CProfibusCommunicationBase.Create, _
                            AddressOf CZenvitecCommunicationModule.Create, _
                            AddressOf CProfibusChannelBase.Create, _
                            AddressOf CProfibusChannelModule.Create)
    End Function

    Public Overrides Function CreateDataModelObject(ByVal aRTContext As CRTContext) As CDtmDataModel
        CreateDataModelObject = Nothing
        ' Without an existing model, a new one is built from the context. Otherwise the existing
        ' model is wrapped and its ProtocolFactory is pointed at this factory.
        If aRTContext.DataModel Is Nothing Then
            CreateDataModelObject = New CProfibusDtmDataModel(aRTContext, Me)
        Else
            CreateDataModelObject = New CProfibusDtmDataModel(CType(aRTContext.DataModel, CDtmDataModel))
            CreateDataModelObject.ProtocolFactory = Me
        End If
    End Function

    Public Overrides Function CreateCommProtocolObject() As CRTCommProtocol
        Dim commDpv1Protocol As CCommDpv1Protocol = New CCommDpv1Protocol()
        ' Every protocol object made here starts with BusyRetryCount 0.
        commDpv1Protocol.BusyRetryCount = 0
        Return commDpv1Protocol
    End Function

    Public Overrides Function CreateCommandObject(ByVal aCommand As CCommand, _
                                                  ByVal bDownload As Boolean, _
                                                  ByVal aRTContext As CRTContext, _
                                                  ByVal aSuspendedCommandList As CCommandList _
                                                  ) As CDtmCommand
        ' A new command object is created for each call.
        Return New CProfibusDtmCommand(aCommand, bDownload, aRTContext, aSuspendedCommandList)
    End Function


End Class
End Namespace
