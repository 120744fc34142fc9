Imports Jigfdt.Fdt100

''' <summary>The frame's container, as the tests hand it to the DTM: it keeps what the DTM reports.</summary>
Friend Class CTestContainer
    Implements IFdtContainer
    ''' <summary>
    ''' Maps system tags to DTM objects. GetDtmForSystemTag reads it, so a test adds an entry before
    ''' the DTM looks up another DTM by its tag.
    ''' </summary>
    Public ReadOnly Dtms As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Keeps every text passed to OnErrorMessage, in the order of arrival, so a test can assert
    ''' that the DTM reported nothing or a given message.
    ''' </summary>
    Public Errors As New List(Of String)
    ''' <summary>
    ''' Keeps one entry per finished upload, as the invoke id, "=" and the success flag, for example
    ''' "up1=True" or "up1=False".
    ''' </summary>
    Public Uploads As New List(Of String)
    ''' <summary>
    ''' Every request, lock, close and transaction call here returns True, so the DTM's request is
    ''' always granted without a frame deciding.
    ''' </summary>
    Public Function SaveRequest(systemTag As String) As Boolean Implements IFdtContainer.SaveRequest
        Return True
    End Function
    Public Function LockDataSet(systemTag As String) As Boolean Implements IFdtContainer.LockDataSet
        Return True
    End Function
    Public Function UnlockDataSet(systemTag As String) As Boolean Implements IFdtContainer.UnlockDataSet
        Return True
    End Function
    ''' <summary>
    ''' Notifications that the tests do not check are accepted and dropped.
    ''' </summary>
    Public Sub OnFunctionChanged(systemTag As String) Implements IFdtContainer.OnFunctionChanged
    End Sub
    Public Function CloseActiveXControlRequest(invokeId As String) As Boolean Implements IFdtContainer.CloseActiveXControlRequest
        Return True
    End Function
    Public Sub OnApplicationClosed(invokeId As String) Implements IFdtContainer.OnApplicationClosed
    End Sub
    Public Sub OnInvokedFunctionFinished(invokeId As String, success As Boolean) Implements IFdtContainer.OnInvokedFunctionFinished
    End Sub
    Public Sub OnUploadFinished(invokeId As String, success As Boolean) Implements IFdtContainer.OnUploadFinished
        ' Boolean.ToString gives "True" or "False" with a capital letter, and assertions on
        ' Uploads must match that spelling.
        Uploads.Add(invokeId & "=" & success.ToString())
    End Sub
    Public Sub OnDownloadFinished(invokeId As String, success As Boolean) Implements IFdtContainer.OnDownloadFinished
    End Sub
    Public Sub OnProgress(systemTag As String, title As String, percent As Short, show As Boolean) Implements IFdtContainer.OnProgress
    End Sub
    Public Sub OnErrorMessage(systemTag As String, errorMessage As String) Implements IFdtContainer.OnErrorMessage
        ' Only the message text is kept; the system tag of the reporting DTM is dropped.
        Errors.Add(errorMessage)
    End Sub
    Public Function GetDtmForSystemTag(systemTag As String) As Object Implements IFdtContainer.GetDtmForSystemTag
        ' Checks the key first because the dictionary indexer throws for a missing key; an unknown
        ' tag gives Nothing instead.
        Return If(Dtms.ContainsKey(systemTag), Dtms(systemTag), Nothing)
    End Function
    Public Function ReleaseDtmForSystemTag(systemTag As String) As Boolean Implements IFdtContainer.ReleaseDtmForSystemTag
        Return True
    End Function
    Public Sub OnAuditTrailEvent(systemTag As String, auditTrailEvent As String) Implements IFdtContainer.OnAuditTrailEvent
    End Sub
    Public Function OnStartTransaction(systemTag As String) As Boolean Implements IFdtContainer.OnStartTransaction
        Return True
    End Function
    Public Function OnEndTransaction(systemTag As String) As Boolean Implements IFdtContainer.OnEndTransaction
        Return True
    End Function
    Public Sub OnItemListResponse(invokeId As String, response As String) Implements IFdtContainer.OnItemListResponse
    End Sub
    Public Sub OnReadResponse(invokeId As String, response As String) Implements IFdtContainer.OnReadResponse
    End Sub
    Public Sub OnWriteResponse(invokeId As String, response As String) Implements IFdtContainer.OnWriteResponse
    End Sub
    Public Sub OnDeviceItemListChanged(systemTag As String) Implements IFdtContainer.OnDeviceItemListChanged
    End Sub
    Public Sub OnInstanceItemListChanged(systemTag As String) Implements IFdtContainer.OnInstanceItemListChanged
    End Sub
End Class
