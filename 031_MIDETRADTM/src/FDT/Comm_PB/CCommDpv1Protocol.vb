Option Explicit On

Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.DeviceDTM.Business


Namespace FDT.Comm_PB

''' <summary>
''' The Profibus DPV1 communication protocol: writes the FDT DPV1 connect, read, write,
''' disconnect and abort requests (CCommDpv1Packet) and reads the channel's answers. A data
''' exchange of the runtime is a DPV1 read, or a write when its command downloads
''' (CProfibusDtmCommand).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CCommDpv1Protocol
    Inherits CRTCommProtocol

    ''' <summary>The FDT protocol id of Profibus DP (DPV1).</summary>
    Public Const ProfibusDPV1ProtocolId As String = "036D1499-387B-11D4-86E1-00E0987270B9"

    Private ReadOnly m_RequestPacket As New CCommDpv1Packet()
    Private ReadOnly m_ResponsePacket As New CCommDpv1Packet()
    Private m_CommError As CRTCommPacket.RTCommErrorCode = CRTCommPacket.RTCommErrorCode.cecNone
    Private m_CommErrorInfo As CRTCommPacket.RTFdtCommErrorInfo
    Private m_nBusyRetryCount As Integer = 0
    Private m_bConnectionValidated As Boolean = False

    Public Sub New()
        MyBase.New()
        m_CommErrorInfo.Clear()
    End Sub

    ''' <summary>How often the protocol itself repeats a request the channel answers busy.</summary>
    Public Property BusyRetryCount() As Integer
        Get
            Return m_nBusyRetryCount
        End Get
        Set(ByVal value As Integer)
            m_nBusyRetryCount = value
        End Set
    End Property

    Public Overrides ReadOnly Property ProtocolGUID() As String
        Get
            Return ProfibusDPV1ProtocolId
        End Get
    End Property

    Public Overrides ReadOnly Property CommError() As CRTCommPacket.RTCommErrorCode
        Get
            Return m_CommError
        End Get
    End Property

    Public Overrides ReadOnly Property CommErrorInfo() As CRTCommPacket.RTFdtCommErrorInfo
        Get
            Return m_CommErrorInfo
        End Get
    End Property

    ''' <summary>
    ''' True until the connection is confirmed (by ConnectionIsValidatedDelegate when one is set)
    ''' and every custom validation command has been answered.
    ''' </summary>
    Public Overrides ReadOnly Property ValidationNotFinished() As Boolean
        Get
            Return Not m_bConnectionValidated OrElse m_nCurrentCustomCommand < m_CustomValidationCommands.Count
        End Get
    End Property

    Public Overrides Sub ClearComm()
        MyBase.ClearComm()
        m_bConnectionValidated = False
    End Sub

    Private Shared Function IsWriteExchange(ByVal aCommand As IRTCommand) As Boolean
        Dim PbCommand As CProfibusDtmCommand = TryCast(aCommand, CProfibusDtmCommand)
        Return PbCommand IsNot Nothing AndAlso PbCommand.IsWrite(PbCommand.DownloadMode)
    End Function

    ''' <summary>
    ''' The request document, or an empty string when it cannot be built (CommError tells why).
    ''' A connect request addresses the slave by the DTM's device address (bus address).
    ''' </summary>
    Public Overrides Function CreateRequestXML(ByVal aRTContext As CRTContext, ByVal aCst As CRTCommPacket.RTCommSchemaType, ByVal aCommand As IRTCommand) As String
        m_CommError = CRTCommPacket.RTCommErrorCode.cecNone
        m_RequestPacket.Clear()
        m_RequestPacket.SystemTag = If(m_SystemTag, aRTContext.SystemTag)
        Dim Cst As CRTCommPacket.RTCommSchemaType = aCst
        Select Case aCst
            Case CRTCommPacket.RTCommSchemaType.cstConnectRequest
                If aRTContext.DataModel IsNot Nothing Then
                    Dim nAddress As Byte
                    If Byte.TryParse(Convert.ToString(aRTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceAddress), Globalization.CultureInfo.InvariantCulture), nAddress) Then m_RequestPacket.BusAddress = nAddress
                End If
            Case CRTCommPacket.RTCommSchemaType.cstDataExchangeRequest, CRTCommPacket.RTCommSchemaType.cstReadRequest, CRTCommPacket.RTCommSchemaType.cstWriteRequest
                m_RequestPacket.CommunicationReference = m_CommunicationReference
                If aCommand Is Nothing Then
                    m_CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                    Return String.Empty
                End If
                Dim bWrite As Boolean = IsWriteExchange(aCommand)
                Cst = If(bWrite, CRTCommPacket.RTCommSchemaType.cstWriteRequest, CRTCommPacket.RTCommSchemaType.cstReadRequest)
                If Not aCommand.BuildTransactionRequest(aRTContext, m_RequestPacket, bWrite) Then
                    m_CommError = aCommand.CommError
                    If m_CommError = CRTCommPacket.RTCommErrorCode.cecNone Then m_CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                    Return String.Empty
                End If
            Case CRTCommPacket.RTCommSchemaType.cstDisconnectRequest, CRTCommPacket.RTCommSchemaType.cstAbort
                m_RequestPacket.CommunicationReference = m_CommunicationReference
            Case Else
                m_CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                Return String.Empty
        End Select
        Return m_RequestPacket.CreateXML(aRTContext, Cst)
    End Function

    ''' <summary>
    ''' Reads the channel's answer. A data exchange answer is the read or write response of the
    ''' command's direction. False for a communication error, an answer of another kind, an
    ''' answer on another connection, or a command that could not evaluate it.
    ''' </summary>
    Public Overrides Function ReadResponseXML(ByVal aRTContext As CRTContext, ByVal aCstExpected As CRTCommPacket.RTCommSchemaType, ByVal aXml As String, ByVal aCommand As IRTCommand) As Boolean
        m_CommError = CRTCommPacket.RTCommErrorCode.cecNone
        m_CommErrorInfo.Clear()
        m_ResponsePacket.Clear()
        If Not m_ResponsePacket.ReadXML(aXml, aRTContext) Then
            m_CommError = CRTCommPacket.RTCommErrorCode.cecUnknownError
            Return False
        End If
        If m_ResponsePacket.SchemaCommType = CRTCommPacket.RTCommSchemaType.cstCommunicationError Then
            m_CommErrorInfo = m_ResponsePacket.CommErrorInfo
            m_CommError = m_CommErrorInfo.CommunicationError
            If aCommand IsNot Nothing Then aCommand.CommError = m_CommError
            Return False
        End If
        Dim Expected As CRTCommPacket.RTCommSchemaType = aCstExpected
        If aCstExpected = CRTCommPacket.RTCommSchemaType.cstDataExchangeResponse Then
            Expected = If(IsWriteExchange(aCommand), CRTCommPacket.RTCommSchemaType.cstWriteResponse, CRTCommPacket.RTCommSchemaType.cstReadResponse)
        End If
        If m_ResponsePacket.SchemaCommType <> Expected Then
            m_CommError = CRTCommPacket.RTCommErrorCode.cecUnknownError
            Return False
        End If
        Select Case Expected
            Case CRTCommPacket.RTCommSchemaType.cstConnectResponse
                m_CommunicationReference = m_ResponsePacket.CommunicationReference
                Dim bValid As Boolean = True
                If m_ConnectionIsValidatedDelegate IsNot Nothing Then m_ConnectionIsValidatedDelegate(Me, bValid)
                m_bConnectionValidated = bValid
                Return True
            Case CRTCommPacket.RTCommSchemaType.cstReadResponse, CRTCommPacket.RTCommSchemaType.cstWriteResponse
                If Not String.Equals(m_ResponsePacket.CommunicationReference, m_CommunicationReference, StringComparison.OrdinalIgnoreCase) Then
                    m_CommError = CRTCommPacket.RTCommErrorCode.cecInvalidCommunicationReference
                    Return False
                End If
                If aCommand Is Nothing Then
                    m_CommError = CRTCommPacket.RTCommErrorCode.cecNoPendingRequest
                    Return False
                End If
                If Not aCommand.EvaluateTransactionResponse(aRTContext, m_ResponsePacket, Expected = CRTCommPacket.RTCommSchemaType.cstWriteResponse) Then
                    m_CommError = aCommand.CommError
                    If m_CommError = CRTCommPacket.RTCommErrorCode.cecNone Then m_CommError = CRTCommPacket.RTCommErrorCode.cecUnknownError
                    Return False
                End If
                If m_nCurrentCustomCommand < m_CustomValidationCommands.Count AndAlso m_CustomValidationCommands(m_nCurrentCustomCommand) Is aCommand Then
                    m_nCurrentCustomCommand += 1
                End If
                Return True
            Case Else
                Return True
        End Select
    End Function

End Class

End Namespace
