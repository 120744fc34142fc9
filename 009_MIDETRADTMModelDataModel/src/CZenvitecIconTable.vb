Imports LANTAVIA.Libraries.VirtDatabase


''' <summary>
''' Adds nothing to CZenvitecTable and exists as a distinct type.
''' </summary>
Public Class CZenvitecIconTable
    Inherits CZenvitecTable

#Region "construction"
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

End Class
