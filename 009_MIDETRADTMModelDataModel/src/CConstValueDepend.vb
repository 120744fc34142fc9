Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' A constant of the device database as written in a cell (a number, a text, a range "0..100").
''' </summary>
Public Class CConstValueDepend
    Inherits CConstDepend

    Public Sub New(ByVal astrValue As String)
        MyBase.New(astrValue)
    End Sub
End Class
