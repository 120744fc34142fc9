Imports Jigfdt.Fdt100

''' <summary>
''' The DTM's side of the frame's communication channel: every request to the channel goes
''' through here, traced. Without a channel (no IDtm.SetCommunication) requests answer False.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTFdtCommunicationInterface
    Inherits CRTInterfaceWrapper

    ''' <summary>
    ''' Set through FdtCommunication; while it is Nothing the three requests return False and
    ''' AbortRequest does nothing.
    ''' </summary>
    Private m_FdtCommunication As IFdtCommunication

    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext)
    End Sub

    Public Property FdtCommunication() As IFdtCommunication
        Get
            Return m_FdtCommunication
        End Get
        Set(ByVal value As IFdtCommunication)
            m_FdtCommunication = value
        End Set
    End Property

    ''' <summary>
    ''' The trace records the invoke id, protocol and request on entry and, in Finally, the result.
    ''' A channel that throws is therefore traced leaving with False, and the exception still
    ''' reaches the caller.
    ''' </summary>
    Public Function ConnectRequest(ByVal aCallBack As IFdtCommunicationEvents, ByVal aInvokeId As String, ByVal aProtocolId As String, ByVal aRequest As String) As Boolean
        Tracer.EnterMethod(System.Reflection.MethodBase.GetCurrentMethod(), aInvokeId, aProtocolId, aRequest)
        Dim bRet As Boolean = False
        Try
            If m_FdtCommunication IsNot Nothing Then bRet = m_FdtCommunication.ConnectRequest(aCallBack, aInvokeId, aProtocolId, aRequest)
        Finally
            Tracer.LeaveMethod(bRet)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Same pattern as ConnectRequest, without a callback or protocol id.
    ''' </summary>
    Public Function DisconnectRequest(ByVal aInvokeId As String, ByVal aRequest As String) As Boolean
        Tracer.EnterMethod(System.Reflection.MethodBase.GetCurrentMethod(), aInvokeId, aRequest)
        Dim bRet As Boolean = False
        Try
            If m_FdtCommunication IsNot Nothing Then bRet = m_FdtCommunication.DisconnectRequest(aInvokeId, aRequest)
        Finally
            Tracer.LeaveMethod(bRet)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Same pattern as DisconnectRequest; the channel's Boolean is returned unchanged.
    ''' </summary>
    Public Function TransactionRequest(ByVal aInvokeId As String, ByVal aRequest As String) As Boolean
        Tracer.EnterMethod(System.Reflection.MethodBase.GetCurrentMethod(), aInvokeId, aRequest)
        Dim bRet As Boolean = False
        Try
            If m_FdtCommunication IsNot Nothing Then bRet = m_FdtCommunication.TransactionRequest(aInvokeId, aRequest)
        Finally
            Tracer.LeaveMethod(bRet)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' There is no result, so LeaveMethod is called without a value, and a missing channel makes
    ''' the abort a silent no-op.
    ''' </summary>
    Public Sub AbortRequest(ByVal aCommunicationReference As String)
        Tracer.EnterMethod(System.Reflection.MethodBase.GetCurrentMethod(), aCommunicationReference)
        Try
            If m_FdtCommunication IsNot Nothing Then m_FdtCommunication.AbortRequest(aCommunicationReference)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

End Class
