Imports System.Xml
Imports System.Runtime.InteropServices

Namespace Comm
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Base class for all communication packets used by DTMs commnication protocols (FdtCommPacket
    ''' esp.).
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------
<ComVisible(False)> _
    Public MustInherit Class CRTCommPacket
        <ComVisible(False)> _
        Public Enum RTCommErrorCode
            ''' <summary>
            ''' Values count up from 0 (cecNone) to 11 (cecSequenceTimeExpired). cecInternal is 15
            ''' and has no text form in the communication schema.
            ''' </summary>
            cecNone
            cecAbort
            cecBusy
            cecInvalidCommunicationReference
            cecNoConnection
            cecNoParallelServices
            cecNoPendingRequest
            cecUnknownError
            cecTimeout
            cecDtmSpecific
            cecNotSupportedFeature
            cecSequenceTimeExpired
            cecInternal = 15
        End Enum
        <ComVisible(False)> _
        Public Enum RTCommSchemaType
            cstNone
            cstConnectRequest
            cstConnectResponse
            cstDisconnectRequest
            cstDisconnectResponse
            cstCommInitRequest
            cstCommInitResponse
            cstReadRequest
            cstReadResponse
            cstWriteRequest
            cstWriteResponse
            cstDataExchangeRequest
            cstDataExchangeResponse
            cstSequenceBegin
            cstSequenceEnd
            cstSequenceStart
            cstCommunicationError
            cstAbort
            cstServiceError
            ' Other spellings of the same schema types.
            ConnectRequest = cstConnectRequest
            ConnectResponse = cstConnectResponse
            DisconnectRequest = cstDisconnectRequest
            DisconnectResponse = cstDisconnectResponse
            DataExchangeRequest = cstDataExchangeRequest
            DataExchangeResponse = cstDataExchangeResponse
            CommErr = cstCommunicationError
            Abort = cstAbort
        End Enum
        <ComVisible(False)> _
        Public Enum RTTriState
            StateFalse
            StateTrue
            ''' <summary>
            ''' StateFalse is 0 and StateTrue is 1, so -1 marks "not set".
            ''' </summary>
            StateUndefined = -1
            ' Other spellings of the same states.
            B_false = StateFalse
            B_true = StateTrue
            Undefined = StateUndefined
        End Enum
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        '''     FdtCommunicationError is sent from a Communication Server to an FdtDtmService or from an FdtDtmService to
        '''     an FdtCommunicationChannel. The FdtCommunicationError is used to inform the caller in case of a communication
        '''     problem, typically a time-out. In addition, if an attempt is made to retrieve an answer for a previous request
        '''     when there is no outstanding request or it has already been retrieved, the time-out mechanism in the FdtDtmService
        '''     will not be activated, hence the FdtDtmService waits forever if no FdtCommunicationError is produced. If an FdtDtmService
        '''     does not receive a previously sent request, it produces an FdtCommunicationError on the FdtCommunicationChannel
        '''     with the error code “noPendingRequest”.
        '''     Currently, only certain errors are defined in the context of the communication (communicationError) schema and
        '''     certain others in the context of the FDT software (compare with the desciptor attribute in FDT installation
        '''     files). Both lists may be extended in future releases, and the code must handle error codes which have been
        '''     added in a newer DTM or FDT version. DTMs should avoid defining their own error codes in the communication
        '''     error context. See CommErrorCode list for a summary of communicationError names (or IDs) that are defined in
        '''     the communication schema.
        ''' </summary>
        ''' ------------------------------------------------------------------------------------------------
        Public SystemTag As String
        Public CommunicationReference As String
        Public SchemaCommType As RTCommSchemaType
        Public CommData As CRTByteStream
        ''' <summary>
        ''' This is a structure held in a field, so Clear and the assignments below change this
        ''' packet's own copy. Reading it through a property elsewhere gives a copy.
        ''' </summary>
        Public CommErrorInfo As RTFdtCommErrorInfo
        ''' <summary>
        ''' Never returns cecNone or cecInternal. Nothing, empty text and names this code does not
        ''' know, including codes added in newer versions, all map to cecUnknownError.
        ''' </summary>
        Public Shared Function DecodeCommunicationError(ByVal aCommError As String) As RTCommErrorCode
            If aCommError IsNot Nothing Then
                Select Case aCommError
                    Case "abort"
                        Return RTCommErrorCode.cecAbort
                    Case "busy"
                        Return RTCommErrorCode.cecBusy
                    Case "invalidCommunicationReference"
                        Return RTCommErrorCode.cecInvalidCommunicationReference
                    Case "noConnection"
                        Return RTCommErrorCode.cecNoConnection
                    Case "noParallelServices"
                        Return RTCommErrorCode.cecNoParallelServices
                    Case "noPendingRequest"
                        Return RTCommErrorCode.cecNoPendingRequest
                    Case "unknownError"
                        Return RTCommErrorCode.cecUnknownError
                    Case "timeout"
                        Return RTCommErrorCode.cecTimeout
                    Case "dtmSpecific"
                        Return RTCommErrorCode.cecDtmSpecific
                    Case "notSupportedFeature"
                        Return RTCommErrorCode.cecNotSupportedFeature
                    Case "sequenceTimeExpired"
                        Return RTCommErrorCode.cecSequenceTimeExpired
                    Case Else ' Ignore 
                        Return RTCommErrorCode.cecUnknownError
                End Select
            Else
                Return RTCommErrorCode.cecUnknownError
            End If
        End Function
        ''' <summary>
        ''' cecNone gives empty text. cecUnknownError, cecInternal and any undefined value give
        ''' "unknownError", so cecInternal does not survive encoding and decoding.
        ''' </summary>
        Public Shared Function EncodeCommunicationError(ByVal aCommError As RTCommErrorCode) As String
            Select Case aCommError
                Case RTCommErrorCode.cecAbort
                    Return "abort"
                Case RTCommErrorCode.cecBusy
                    Return "busy"
                Case RTCommErrorCode.cecInvalidCommunicationReference
                    Return "invalidCommunicationReference"
                Case RTCommErrorCode.cecNoConnection
                    Return "noConnection"
                Case RTCommErrorCode.cecNoParallelServices
                    Return "noParallelServices"
                Case RTCommErrorCode.cecNoPendingRequest
                    Return "noPendingRequest"
                Case RTCommErrorCode.cecTimeout
                    Return "timeout"
                Case RTCommErrorCode.cecDtmSpecific
                    Return "dtmSpecific"
                Case RTCommErrorCode.cecNotSupportedFeature
                    Return "notSupportedFeature"
                Case RTCommErrorCode.cecNone
                    Return ""
                Case RTCommErrorCode.cecSequenceTimeExpired
                    Return "sequenceTimeExpired"
                Case Else ' Ignore 
                    Return "unknownError"
            End Select
        End Function
        Protected Sub New()
            ' Calls the private method and not the overridable Clear, so overrides in derived
            ' classes do not run before their own fields are set up.
            ClearMyClassFields()
        End Sub
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Clears the packet information.
        ''' </summary>
        ''' ------------------------------------------------------------------------------------------------
        Public Overridable Sub Clear()
            ClearMyClassFields()
        End Sub
        Private Sub ClearMyClassFields()
            ' SystemTag becomes Nothing, but CommunicationReference becomes empty text. Callers
            ' testing one must not assume the same for the other.
            SystemTag = Nothing
            CommunicationReference = String.Empty
            SchemaCommType = RTCommSchemaType.cstNone
            CommData = Nothing
            CommErrorInfo.Clear()
        End Sub
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Creates an xml packet from the information read.
        ''' </summary>
        ''' <param name="aRTContext">The object that holds the xml handlers and the log file helpers.</param>
        ''' <param name="aSchemaType">The type of substitute schema to be used to write the data.</param>
        ''' <returns>The script that corresponds to the packet.</returns>
        ''' ------------------------------------------------------------------------------------------------
        Public MustOverride Function CreateXML(ByVal aRTContext As CRTContext, ByVal aSchemaType As CRTCommPacket.RTCommSchemaType) As String
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Validates a xml communication packet, filters subset of packets depending on type.
        ''' </summary>
        ''' <param name="aXmlString">The script to analyzed and validated.</param>
        ''' <param name="aRTContext">The object that holds the xml handlers and the log file helpers.</param>
        ''' <returns>True if the validation succeeds.</returns>
        ''' ------------------------------------------------------------------------------------------------
        Public MustOverride Function ReadXML(ByVal aXmlString As String, ByVal aRTContext As CRTContext) As Boolean
        ''' <summary>
        ''' Returns False and leaves CommErrorInfo unchanged when there is no error element.
        ''' aRTContext must not be Nothing.
        ''' </summary>
        Protected Overridable Function ReadFdtCommunicationErrorElement(ByVal aRTContext As CRTContext, ByVal aCommErrorElement As XmlNode) As Boolean
            If aCommErrorElement IsNot Nothing Then
                With aRTContext.XmlHelpers
                    Dim strError As String
                    strError = .ReadAttribute("communicationError", aCommErrorElement, Nothing, False)
                    ' The raw text is kept in strError, so the log shows the name actually
                    ' received even when it is mapped to cecUnknownError.
                    CommErrorInfo.CommunicationError = DecodeCommunicationError(strError)
                    CommErrorInfo.Tag = .ReadAttribute("tag", aCommErrorElement, Nothing, False)
                    CommErrorInfo.ErrorCode = New CRTByteStream()
                    ' The errorCode attribute is read as hex text and stored as bytes.
                    ' LogErrorMessage turns it back into hex.
                    CommErrorInfo.ErrorCode.Bytes = CRTConvStr.HexStrToByteArray(.ReadAttribute("errorCode", aCommErrorElement, Nothing, False), False)
                    CommErrorInfo.Descriptor = .ReadAttribute("descriptor", aCommErrorElement, Nothing, False)
                    CommErrorInfo.LogErrorMessage(aRTContext, strError)
                End With
                Return True
            Else
                Return False
            End If
        End Function
        <ComVisible(False)> _
        Public Structure RTFdtCommErrorInfo
            Public CommunicationError As RTCommErrorCode
            Public Tag As String
            Public ErrorCode As CRTByteStream
            Public Descriptor As String

            ''' ------------------------------------------------------------------------------------------------
            ''' <summary>
            ''' Clear the members ok the structure.
            ''' </summary>
            ''' ------------------------------------------------------------------------------------------------
            Public Sub Clear()
                CommunicationError = RTCommErrorCode.cecNone
                Tag = String.Empty
                ErrorCode = Nothing
                Descriptor = String.Empty
            End Sub
            Public Sub LogErrorMessage(ByVal aRTContext As CRTContext, Optional ByVal aErrorName As String = Nothing)
                Dim strHexErrorCode As String = ""
                If ErrorCode IsNot Nothing Then
                    strHexErrorCode = CRTConvStr.ByteArrayToHexStr(ErrorCode.Bytes)
                End If
                ' In Visual Basic, Nothing equals "", so both fall back to the enum name, e.g.
                ' "cecTimeout".
                If aErrorName = "" Then
                    aErrorName = [Enum].GetName(GetType(CRTCommPacket.RTCommErrorCode), CommunicationError)
                End If
                ' The "comm_err_at_response" text must accept four arguments: name, tag,
                ' descriptor and hex error code. The hex error code is empty when there are no
                ' error bytes.
                aRTContext.LogErrorMessage(String.Format(aRTContext.GetRuntimeDictionaryMessage("comm_err_at_response"), aErrorName, Tag, Descriptor, strHexErrorCode))
            End Sub
        End Structure

    End Class
End Namespace
