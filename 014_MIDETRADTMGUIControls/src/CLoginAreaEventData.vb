Option Strict On

''' <summary>
''' Event data of a login or logout (eEventId.LoginPass, eEventId.Logout).
''' </summary>
Public Class CLoginAreaEventData
    Inherits CCommonGUIEventData

    Public Sub New(ByVal aEventId As Integer)
        MyBase.New(aEventId)
    End Sub

End Class
