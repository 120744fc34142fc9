Option Strict On

''' <summary>
''' Event data of a communication timeout (eEventId.GPICommTimeout).
''' </summary>
Public Class CGPIEventData
    Inherits CCommonGUIEventData

    Public Sub New(ByVal aEventId As Integer)
        MyBase.New(aEventId)
    End Sub

End Class
