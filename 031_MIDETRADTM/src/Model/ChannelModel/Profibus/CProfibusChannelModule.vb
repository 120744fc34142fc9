' Profibus variant of the channel module. It overrides three entry factories so that the inherited
' module logic builds CProfibusModuleCode, CProfibusModuleDefault and CProfibusBMCPDefault
' entries. CProfibusProtocolFactory hands Create to TCreators.
Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.EventLog
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataModel

Namespace Model.ChannelModel.Profibus

''' <summary>
''' <para>Implementation for the Profibus protocol variant.</para>
''' </summary>
Public Class CProfibusChannelModule
    Inherits CZenvitecChannelModule

    Protected Sub New(ByVal aEventLog As IEventLog)
        MyBase.New(aEventLog)
    End Sub

    Protected Overrides Function CreateModuleCode(ByVal aID As String) As CModuleEntry
        Return New CProfibusModuleCode(aID)
    End Function

    Protected Overrides Function CreateModuleDefault(ByVal aID As String) As CModuleEntry
        Return New CProfibusModuleDefault(aID)
    End Function

    ''' <summary>
    ''' Each hook receives a row ID and returns an entry with nothing set yet. Its Init fills in the
    ''' values.
    ''' </summary>
    Protected Overrides Function CreateBMCPDefault(ByVal aID As String) As CModuleEntry
        Return New CProfibusBMCPDefault(aID)
    End Function

    ''' <summary>Static creator function.</summary>
    Public Shared Function Create(ByVal aEventLog As IEventLog) As CZenvitecChannelModule
        Return New CProfibusChannelModule(aEventLog)
    End Function
End Class
End Namespace
