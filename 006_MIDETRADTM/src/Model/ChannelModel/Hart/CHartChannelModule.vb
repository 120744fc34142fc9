' Provides a HART channel module that does no work: Create(aChannelBase) succeeds at once, and the
' module code, module default and BMCP default factories all return Nothing. Because the
' constructor is protected, outside code builds one through the shared Create overload that takes
' an event log.
Namespace Model.ChannelModel.Hart
  Public Class CHartChannelModule
    Inherits CZenvitecChannelModule

    Protected Sub New(aEventLog As LANTAVIA.Libraries.EventLog.IEventLog)
      MyBase.New(aEventLog)
    End Sub

    Public Overrides Function Create(aChannelBase As CChannelBase) As Boolean
      Return True
    End Function

    Protected Overrides Function CreateModuleCode(aID As String) As CModuleEntry
      Return Nothing
    End Function

    Protected Overrides Function CreateModuleDefault(aID As String) As CModuleEntry
      Return Nothing
    End Function

    Protected Overrides Function CreateBMCPDefault(aID As String) As CModuleEntry
      Return Nothing
    End Function

    Public Overloads Shared Function Create(aEventLog As LANTAVIA.Libraries.EventLog.IEventLog) As CZenvitecChannelModule
      Return New CHartChannelModule(aEventLog)
    End Function

  End Class
End Namespace
