' Contract for a communication command. BuildTransactionRequest fills a request CRTCommPacket and
' EvaluateTransactionResponse reads the response, each given the context and the download
' direction.
Namespace Comm
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTCommand

  ReadOnly Property FullName() As String

  Property CommError() As CRTCommPacket.RTCommErrorCode

  Function BuildTransactionRequest(ByVal aRTContext As CRTContext, ByVal aRequestObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean

  Function EvaluateTransactionResponse(ByVal aRTContext As CRTContext, ByVal aResponseObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean

End Interface
End Namespace
