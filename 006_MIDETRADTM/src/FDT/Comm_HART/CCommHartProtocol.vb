Option Explicit On

Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.DeviceDTM.Business


Namespace FDT.Comm_HART

''' <summary>
''' The HART communication protocol: writes the FDT HART connect, data exchange, disconnect and
''' abort requests (CCommHartPacket) and reads the channel's answers. A data exchange carries one
''' HART command (CHartDtmCommand), which fills the request and evaluates the response.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CCommHartProtocol
    Inherits CRTCommProtocol

    ''' <summary>The FDT protocol id of HART.</summary>
    Public Const HartProtocolId As String = "036D1498-387B-11D4-86E1-00E0987270B9"

    Private ReadOnly m_RequestPacket As New CCommHartPacket()
    Private ReadOnly m_ResponsePacket As New CCommHartPacket()
    Private m_CommError As CRTCommPacket.RTCommErrorCode = CRTCommPacket.RTCommErrorCode.cecNone
    Private m_CommErrorInfo As CRTCommPacket.RTFdtCommErrorInfo
    Private m_nBusyRetryCount As Integer = 0
    Private m_bConnectionValidated As Boolean = False
    Private m_DeviceTag As String = String.Empty
    Private m_LongAddress As CCommHartPacket.CommHARTLongAddress
    Private m_ShortAddress As Byte = 0

    Public Sub New()
        MyBase.New()
        m_CommErrorInfo.Clear()
        m_LongAddress.Clear()
    End Sub

#Region "Properties"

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
            Return HartProtocolId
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

    ''' <summary>The tag the connected device reported.</summary>
    Public ReadOnly Property DeviceTag() As String
        Get
            Return m_DeviceTag
        End Get
    End Property

    ''' <summary>The long address the connected device reported.</summary>
    Public ReadOnly Property LongAddress() As CCommHartPacket.CommHARTLongAddress
        Get
            Return m_LongAddress
        End Get
    End Property

    ''' <summary>The short (polling) address of the connected device.</summary>
    Public ReadOnly Property ShortAddress() As Byte
        Get
            Return m_ShortAddress
        End Get
    End Property

#End Region

    Public Overrides Sub ClearComm()
        MyBase.ClearComm()
        m_bConnectionValidated = False
    End Sub

    Private Shared Function DownloadOf(ByVal aCommand As IRTCommand) As Boolean
        Dim DtmCommand As CDtmCommand = TryCast(aCommand, CDtmCommand)
        Return DtmCommand IsNot Nothing AndAlso DtmCommand.DownloadMode
    End Function

    ''' <summary>
    ''' The request document, or an empty string when it cannot be built (CommError tells why).
    ''' A connect request addresses the device by the DTM's device address (short address) and
    ''' tag.
    ''' </summary>
    Public Overrides Function CreateRequestXML(ByVal aRTContext As CRTContext, ByVal aCst As CRTCommPacket.RTCommSchemaType, ByVal aCommand As IRTCommand) As String
        m_CommError = CRTCommPacket.RTCommErrorCode.cecNone
        m_RequestPacket.Clear()
        m_RequestPacket.SystemTag = If(m_SystemTag, aRTContext.SystemTag)
        Select Case aCst
            Case CRTCommPacket.RTCommSchemaType.cstConnectRequest
                m_RequestPacket.PrimaryMaster = CRTCommPacket.RTTriState.B_true
                If aRTContext.DataModel IsNot Nothing Then
                    Dim nAddress As Byte
                    If Byte.TryParse(Convert.ToString(aRTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceAddress), Globalization.CultureInfo.InvariantCulture), nAddress) Then m_RequestPacket.ShortAddress = nAddress
                    m_RequestPacket.Tag = Convert.ToString(aRTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceTag), Globalization.CultureInfo.InvariantCulture)
                End If
            Case CRTCommPacket.RTCommSchemaType.cstDataExchangeRequest
                m_RequestPacket.CommunicationReference = m_CommunicationReference
                If aCommand Is Nothing Then
                    m_CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                    Return String.Empty
                End If
                If Not aCommand.BuildTransactionRequest(aRTContext, m_RequestPacket, DownloadOf(aCommand)) Then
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
        Return m_RequestPacket.CreateXML(aRTContext, aCst)
    End Function

    ''' <summary>
    ''' Reads the channel's answer. False for a communication error, an answer of another kind than
    ''' expected, a data exchange on another connection, or a command that could not evaluate its
    ''' response; CommError then tells why.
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
        If m_ResponsePacket.SchemaCommType <> aCstExpected Then
            m_CommError = CRTCommPacket.RTCommErrorCode.cecUnknownError
            Return False
        End If
        Select Case aCstExpected
            Case CRTCommPacket.RTCommSchemaType.cstConnectResponse
                m_CommunicationReference = m_ResponsePacket.CommunicationReference
                m_DeviceTag = m_ResponsePacket.Tag
                m_LongAddress = m_ResponsePacket.LongAddress
                m_ShortAddress = m_ResponsePacket.ShortAddress
                Dim bValid As Boolean = True
                If m_ConnectionIsValidatedDelegate IsNot Nothing Then m_ConnectionIsValidatedDelegate(Me, bValid)
                m_bConnectionValidated = bValid
                Return True
            Case CRTCommPacket.RTCommSchemaType.cstDataExchangeResponse
                If Not String.Equals(m_ResponsePacket.CommunicationReference, m_CommunicationReference, StringComparison.OrdinalIgnoreCase) Then
                    m_CommError = CRTCommPacket.RTCommErrorCode.cecInvalidCommunicationReference
                    Return False
                End If
                If aCommand Is Nothing Then
                    m_CommError = CRTCommPacket.RTCommErrorCode.cecNoPendingRequest
                    Return False
                End If
                If Not aCommand.EvaluateTransactionResponse(aRTContext, m_ResponsePacket, DownloadOf(aCommand)) Then
                    m_CommError = aCommand.CommError
                    If m_CommError = CRTCommPacket.RTCommErrorCode.cecNone Then m_CommError = CRTCommPacket.RTCommErrorCode.cecUnknownError
                    Return False
                End If
                ' A custom validation command answered moves the validation on.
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
