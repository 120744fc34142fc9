Imports System.Runtime.InteropServices

''' <summary>
''' IRTProgress is used to signal the completion of a background process
''' and the current progress status. The interface may be used by the FDT frame
''' application to check the progress of a function call (e.g. ReadMode, WriteMode,
''' Upload, Download).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTProgress

  ''' <summary>
  ''' Used to indicate the successful completion of a FDT framework process.
  ''' </summary>
  ''' <param name="aInvokeId">Identifier of the appropriate process</param>
  ''' <param name="aExtraData">Additional data depending on the finished process.
  ''' By convention either runtime errors or output parameter values
  ''' are passed with this argument. Please note extra data is added by
  ''' certain process calls only.</param>
  Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object)

  ''' <summary>
  ''' Used to indicate the current progress status (percentage) of the FDT framework
  ''' process.
  ''' </summary>
  ''' <param name="aInvokeId">specifies the Identifier of the appropriate process</param>
  ''' <param name="aExtraData">additional data depending on the process</param>
  Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Int16, ByVal aExtraData As Object)

End Interface
