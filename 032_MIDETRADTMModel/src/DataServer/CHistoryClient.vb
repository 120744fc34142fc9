' History client that passes only the part of the client name before the first dot to its base.
' Clone copies through the protected constructor.
#If Not IKSVERSION Then
Imports LANTAVIA.Libraries.ProcessModel
#Else
Imports LANTAVIALibrariesProcessModel.LANTAVIA.Libraries.ProcessModel
#End If
Namespace DataServer
    Public Class CHistoryClient
        Inherits CProcessHistoryClient

        Protected Sub New(ByVal aClient As CHistoryClient)
            MyBase.New(aClient)
        End Sub

        Public Sub New(ByVal astrClient As String)
            ' "Client.Sub" becomes "Client", and a name without a dot is passed whole.
            MyBase.New(astrClient.Split("."c)(0))
        End Sub

        Public Overrides Function Clone() As Object
            Return New CHistoryClient(Me)
        End Function
    End Class
End Namespace
