' Profibus channel base. It creates the Profibus table wrappers, each bound to this base through
' its constructor. The constructor is protected, so instances come from the shared Create method,
' which CProfibusProtocolFactory passes into TCreators.
Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.EventLog
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataModel
''' <summary>
''' Defines the interface to the Profibus channel model.
''' </summary>

Namespace Model.ChannelModel.Profibus

Public Class CProfibusChannelBase
    Inherits CZenvitecChannelBase

    Public Const PROTOCOLKEY As String = "PROFIBUS"

    Protected Sub New(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String)
        MyBase.New(aDatabase, astrFileName, astrProtocol)
    End Sub

    ''' <summary>Static creator function.</summary>
    Public Shared Function Create(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String) As CZenvitecChannelBase
        Return New CProfibusChannelBase(aDatabase, astrFileName, astrProtocol)
    End Function

    ''' <summary>
    ''' The table name is chosen per call. CProfibusModuleDefault.Init calls this with the
    ''' AssociatedChannels column value to open that row's channel table.
    ''' </summary>
    Public Overrides Function CreateChannelTable(ByVal aTableName As String) As CModuleTable
        Return New CProfibusChannelTable(Me, aTableName)
    End Function
    Public Overrides Function CreateBMCPDefaultTable() As CModuleTable
        Return New CProfibusBMCPDefaultTable(Me)
    End Function
    Public Overrides Function CreateModuleCodeTable() As CModuleTable
        Return New CProfibusModuleCodesTable(Me)
    End Function
    Public Overrides Function CreateModuleDefaultsTable() As CModuleTable
        Return New CProfibusModuleDefaultsTable(Me)
    End Function
End Class
End Namespace
