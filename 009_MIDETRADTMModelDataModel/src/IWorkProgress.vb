''' <summary>
''' Progress of a running order as a percentage (0..100, -1 when idle) and a phase.
''' </summary>
Public Interface IWorkProgress
    Sub SetMessage(ByVal anProgress As Integer, ByVal astrErrorMsg As String)
    Property Progress() As Integer
    Property Phase() As Integer
    ReadOnly Property Key() As String
    Sub Finished(ByVal abSucceded As Boolean)
End Interface
