' Converts PROFIBUS DPV1 communication packets to and from FDT XML. CreateXML fills a named XML
' form for an outgoing request from the public Api, BusAddress, Slot and Index fields and the
' inherited reference, system tag and data. ReadXML finds which packet element the incoming XML
' contains, sets SchemaCommType and copies its attributes back into those same fields. Error codes
' in both paths pass through ConvertProfibusErrorCode, which returns Nothing or exactly three
' bytes. Both public methods catch their own exceptions and log them through the runtime context,
' so callers see only an empty string or False.
Option Strict On
Option Explicit On 
Imports System
Imports System.Xml

Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm

Namespace FDT.Comm_PB
<Global.System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CCommDpv1Packet
    Inherits MIDETRA.DTM.FDT.Runtime.Comm.CRTCommPacket

#Region "Class fields"
    ''' <summary>
    ''' Api and BusAddress are filled by connect and disconnect packets, while Slot and Index are
    ''' filled by read and write packets; CreateXML writes all four into every form.
    ''' </summary>
    Public Api As Byte
    Public BusAddress As Byte
    Public Slot As Byte
    Public Index As Byte
    ''' <summary>
    ''' Holds Nothing or exactly three bytes, as produced by ConvertProfibusErrorCode.
    ''' </summary>
    Public ErrorCodes() As Byte

    ''' <summary>
    ''' Caches the byte stream so repeated ReadXML calls reuse one CRTByteStream for the inherited
    ''' CommData.
    ''' </summary>
    Private m_CommData As CRTByteStream
#End Region

#Region "Constructors"
    Public Sub New()
        ClearMyClassFields()
    End Sub
#End Region

#Region "Class methodes"
    ''' <summary>
    ''' Resets only the four address bytes; ErrorCodes and m_CommData keep their values across
    ''' Clear.
    ''' </summary>
    Private Sub ClearMyClassFields()
        Api = 0
        BusAddress = 0
        Slot = 0
        Index = 0
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null or empty string, otherwise the decoded bytes, which must number
    ''' exactly three. Anything else raises ApplicationException, which the ReadXML catch logs
    ''' before returning False.
    ''' </summary>
    Private Function ConvertProfibusErrorCode(ByVal aStrHexCoded As String) As Byte()
        If ((aStrHexCoded Is Nothing) OrElse (aStrHexCoded.Length = 0)) Then
            Return Nothing
        End If

        Dim ByteArr() As Byte = CRTConvStr.HexStrToByteArray(aStrHexCoded, False)
        ' Uses a non-short-circuit And. Example: decoded {0,0} has two zeros out of two bytes, so
        ' it is widened to {0,0,0} and accepted. Decoded {0,1} has only one zero, keeps length 2
        ' and throws below.
        If (ByteArr.Length > 0) And (ByteArr.Length <> 3) Then
            'Exemption for byte array containing only 0 this is an MDH bug
            Dim lNuls As Integer = 0
            For i As Integer = 0 To ByteArr.Length - 1 Step 1
                If (ByteArr(i) = 0) Then
                    lNuls = lNuls + 1
                End If
            Next i
            If (lNuls = ByteArr.Length) Then
                ' ReDim without Preserve creates three zero bytes, which matches the all-zero
                ' input it replaces.
                ReDim ByteArr(2)
            End If
        End If
        ' Also rejects an empty decoded array, because the zero-count exemption above only runs
        ' when the length is greater than zero.
        If (ByteArr.Length <> 3) Then
            Throw New System.ApplicationException(String.Format("Invalid PROFIBUS error code '{0}' received from communication DTM.", aStrHexCoded))
        End If

        Return ByteArr
    End Function
#End Region

#Region "CRTCommPacket Interface implementation"
    ''' <summary>
    ''' The base class is cleared first, then the DPV1 address fields.
    ''' </summary>
    Public Overrides Sub Clear()
        MyBase.Clear()
        ClearMyClassFields()
    End Sub

    ''' <summary>
    ''' Only connect, disconnect, read, write and abort forms can be built. Response and error types
    ''' throw InvalidOperationException, which is caught, logged, and turned into an empty return
    ''' string. SchemaCommType has already been set by then, even when the build fails.
    ''' </summary>
    Public Overrides Function CreateXML(ByVal aRTContext As CRTContext, ByVal aSchemaType As RTCommSchemaType) As String
        Dim lString As String = String.Empty
        Dim lTmp As Integer
        Try
            Dim lXmlHelpers As CRTXmlHelpers = aRTContext.XmlHelpers

            ' set packet type
            SchemaCommType = aSchemaType

            ' create instance xml string
            Dim lXmlString As String
            Select Case aSchemaType
                Case RTCommSchemaType.cstConnectRequest
                    lXmlString = lXmlHelpers.GetInstanceXMLForm("DPV1ConnectRequest", True, Nothing)
                Case RTCommSchemaType.cstDisconnectRequest
                    lXmlString = lXmlHelpers.GetInstanceXMLForm("DPV1DisconnectRequest", True, Nothing)
                Case RTCommSchemaType.cstReadRequest
                    lXmlString = lXmlHelpers.GetInstanceXMLForm("DPV1ReadRequest", True, Nothing)
                Case RTCommSchemaType.cstWriteRequest
                    lXmlString = lXmlHelpers.GetInstanceXMLForm("DPV1WriteRequest", True, Nothing)
                Case RTCommSchemaType.cstAbort
                    lXmlString = lXmlHelpers.GetInstanceXMLForm("DPV1Abort", True, Nothing)
                Case Else
                    ' RTCommSchemaType.cstNone
                    ' RTCommSchemaType.cstCommunicationError
                    ' RTCommSchemaType.cstConnectResponse
                    ' RTCommSchemaType.cstDisconnectResponse
                    ' RTCommSchemaType.cstReadResponse
                    ' RTCommSchemaType.cstWriteResponse
                    Throw New InvalidOperationException("Invalid create request " & System.Enum.GetName(aSchemaType.GetType(), aSchemaType) & ".")
            End Select

            ' replace the appropriate values
            lXmlHelpers.ReplaceXMLFormTag(lXmlString, "communicationReference", CommunicationReference, True)
            ' The system tag goes into an attribute of the form rather than into an element tag.
            lXmlHelpers.ProcessXMLFormTagAttribute(lXmlString, "fdt:systemTag", SystemTag)

            ' set members
            lXmlHelpers.ReplaceXMLFormTag(lXmlString, "api", Api, True)
            lXmlHelpers.ReplaceXMLFormTag(lXmlString, "busAddress", BusAddress, True)
            lXmlHelpers.ReplaceXMLFormTag(lXmlString, "slot", Slot, True)
            lXmlHelpers.ReplaceXMLFormTag(lXmlString, "index", Index, True)
            ' When no data stream is attached, ExtractXMLFormTaggedElement handles the byteArray
            ' element instead of filling it; lTmp only receives its output.
            If CommData Is Nothing Then
                lXmlHelpers.ExtractXMLFormTaggedElement(lXmlString, "byteArray", lTmp)
            Else
                lXmlHelpers.ReplaceXMLFormTag(lXmlString, "byteArray", CommData.Bytes, True)
            End If

            lXmlHelpers = Nothing

            ' finally leave string to caller
            lString = lXmlString
        Catch x As Exception
            ' Any failure yields an empty string rather than a half-filled form.
            lString = String.Empty
            aRTContext.LogErrorMessage(Me.GetType().FullName & ": " & aRTContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & x.Message)
        End Try

        Return lString
    End Function

    ''' <summary>
    ''' Checks element types in a fixed order: communication error, read, write, connect,
    ''' disconnect, abort. The first match sets SchemaCommType and returns True. If nothing matches,
    ''' SchemaCommType stays cstNone and the method returns False.
    ''' </summary>
    Public Overrides Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean
        Dim lBln As Boolean = False

        Try
            Dim m_DomXmlDoc As XmlDocument
            Dim lXmlHelpers As CRTXmlHelpers = RTContext.XmlHelpers

            ' create document
            m_DomXmlDoc = lXmlHelpers.CreateDocFromXML(xmlString, False)

            ' default to NO packet 
            SchemaCommType = RTCommSchemaType.cstNone

            ' ************************************************************
            ' try to decode FDT CommunicationError with access information
            ' ************************************************************
            ' check for CommunicationError
            Dim lXmlNode As XmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "fdt:CommunicationError", False, Nothing)
            ' An FDT CommunicationError takes priority, so a document carrying both an error and a
            ' read element is reported as an error.
            If ReadFdtCommunicationErrorElement(RTContext, lXmlNode) Then
                SchemaCommType = RTCommSchemaType.cstCommunicationError
                Return True
            End If

            ' ************************************************************
            ' try to decode DPV1 READ
            ' ************************************************************
            ' check for Response type
            lXmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "ReadResponse", False, Nothing)
            ' Within each pair the response element is tried before the request, so the response
            ' wins if both are present.
            If lXmlNode IsNot Nothing Then
                SchemaCommType = RTCommSchemaType.cstReadResponse
            Else
                ' check for Request type
                lXmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "ReadRequest", False, Nothing)
                If lXmlNode IsNot Nothing Then
                    SchemaCommType = RTCommSchemaType.cstReadRequest
                End If
            End If

            ' decode packet
            If lXmlNode IsNot Nothing Then
                ' in-parameters for both packet types
                Slot = CByte(lXmlHelpers.ReadAttribute("slot", lXmlNode, Nothing, True))
                ' CByte throws OverflowException for values outside 0..255, for example index
                ' "300". The catch logs it and returns False, but Slot has already been
                ' overwritten at that point.
                Index = CByte(lXmlHelpers.ReadAttribute("index", lXmlNode, Nothing, True))
                CommunicationReference = lXmlHelpers.ReadAttribute("communicationReference", lXmlNode, Nothing, True)
                Dim lStrErrorCode As String = lXmlHelpers.ReadAttribute("errorCode", lXmlNode, Nothing, False)
                ' With no errorCode text, ErrorCodes becomes Nothing; a malformed one aborts the
                ' whole read through the catch.
                ErrorCodes = ConvertProfibusErrorCode(lStrErrorCode)

                ' the comm data is optional
                Dim lDataNode As XmlNode = lXmlHelpers.SelectSingleNode(lXmlNode, "fdt:CommunicationData", False, Nothing)
                If lDataNode IsNot Nothing Then
                    ' Reuses the cached stream, creating one only on first use. Without a
                    ' CommunicationData node, CommData keeps whatever it held before.
                    CommData = m_CommData
                    If CommData Is Nothing Then
                        CommData = New CRTByteStream
                        m_CommData = CommData
                    End If
                    ' The byteArray attribute is hex text that is decoded into the stream's bytes.
                    CommData.Bytes = CRTConvStr.HexStrToByteArray(lXmlHelpers.ReadAttribute("byteArray", lDataNode, Nothing, True), False)
                End If

                Return True
            End If

            ' ************************************************************
            ' try to decode DPV1 WRITE
            ' ************************************************************
            ' check for response type
            lXmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "WriteResponse", False, Nothing)
            ' The write branch decodes exactly the same attributes as the read branch.
            If lXmlNode IsNot Nothing Then
                SchemaCommType = RTCommSchemaType.cstWriteResponse
            Else
                ' check for request type
                lXmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "WriteRequest", False, Nothing)
                If lXmlNode IsNot Nothing Then
                    SchemaCommType = RTCommSchemaType.cstWriteRequest
                End If
            End If

            ' decode packet
            If lXmlNode IsNot Nothing Then
                ' in-parameters an out-parameters for both packet types
                Slot = CByte(lXmlHelpers.ReadAttribute("slot", lXmlNode, Nothing, True))
                Index = CByte(lXmlHelpers.ReadAttribute("index", lXmlNode, Nothing, True))
                CommunicationReference = lXmlHelpers.ReadAttribute("communicationReference", lXmlNode, Nothing, True)
                Dim lStrErrorCode As String = lXmlHelpers.ReadAttribute("errorCode", lXmlNode, Nothing, False)
                ErrorCodes = ConvertProfibusErrorCode(lStrErrorCode)

                ' the comm data is optional
                Dim lDataNode As XmlNode = lXmlHelpers.SelectSingleNode(lXmlNode, "fdt:CommunicationData", False, Nothing)
                If lDataNode IsNot Nothing Then
                    CommData = m_CommData
                    If CommData Is Nothing Then
                        CommData = New CRTByteStream
                        m_CommData = CommData
                    End If
                    CommData.Bytes = CRTConvStr.HexStrToByteArray(lXmlHelpers.ReadAttribute("byteArray", lDataNode, Nothing, True), False)
                End If

                Return True
            End If

            ' ************************************************************
            ' try to decode DPV1 CONNECT
            ' ************************************************************
            ' check for connect response
            lXmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "ConnectResponse", False, Nothing)
            ' Connect and disconnect packets carry Api and BusAddress instead of Slot and Index.
            If lXmlNode IsNot Nothing Then
                SchemaCommType = RTCommSchemaType.cstConnectResponse
            Else
                ' check for connect request
                lXmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "ConnectRequest", False, Nothing)
                If lXmlNode IsNot Nothing Then
                    SchemaCommType = RTCommSchemaType.cstConnectRequest
                End If
            End If

            ' decode packet
            If lXmlNode IsNot Nothing Then
                ' in-parameters for both packet types
                Api = CByte(lXmlHelpers.ReadAttribute("api", lXmlNode, Nothing, True))
                BusAddress = CByte(lXmlHelpers.ReadAttribute("busAddress", lXmlNode, Nothing, True))
                ' Only connect packets read the system tag back. Here communicationReference uses
                ' False as its last argument, unlike read and write, which pass True.
                SystemTag = lXmlHelpers.ReadAttribute("fdt:systemTag", lXmlNode, Nothing, False)
                CommunicationReference = lXmlHelpers.ReadAttribute("communicationReference", lXmlNode, Nothing, False)
                Dim lStrErrorCode As String = lXmlHelpers.ReadAttribute("errorCode", lXmlNode, Nothing, False)
                ErrorCodes = ConvertProfibusErrorCode(lStrErrorCode)
                Return True
            End If

            ' ************************************************************
            ' try to decode DPV1 DISCONNECT
            ' ************************************************************
            ' check for disconnect response
            lXmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "DisconnectResponse", False, Nothing)
            If lXmlNode IsNot Nothing Then
                SchemaCommType = RTCommSchemaType.cstDisconnectResponse
            Else
                ' check for disconnect request
                lXmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "DisconnectRequest", False, Nothing)
                If lXmlNode IsNot Nothing Then
                    SchemaCommType = RTCommSchemaType.cstDisconnectRequest
                End If
            End If

            ' decode packet
            If lXmlNode IsNot Nothing Then
                ' in-parameters for both packet types
                Api = CByte(lXmlHelpers.ReadAttribute("api", lXmlNode, Nothing, True))
                BusAddress = CByte(lXmlHelpers.ReadAttribute("busAddress", lXmlNode, Nothing, True))
                CommunicationReference = lXmlHelpers.ReadAttribute("communicationReference", lXmlNode, Nothing, False)
                Dim lStrErrorCode As String = lXmlHelpers.ReadAttribute("errorCode", lXmlNode, Nothing, False)
                ErrorCodes = ConvertProfibusErrorCode(lStrErrorCode)
                Return True
            End If

            ' ************************************************************
            ' try to decode DPV1 ABORT
            ' ************************************************************
            lXmlNode = lXmlHelpers.SelectSingleNode(m_DomXmlDoc.DocumentElement, "Abort", False, Nothing)
            ' An abort packet is only classified; none of its attributes are read.
            If lXmlNode IsNot Nothing Then
                SchemaCommType = RTCommSchemaType.cstAbort
                Return True
            End If

            ' Reached only when no known element matched, so the method returns False with
            ' SchemaCommType at cstNone.
            lXmlHelpers = Nothing
        Catch x As Exception
            ' Fields assigned before the exception stay changed; nothing is rolled back.
            lBln = False
            RTContext.LogErrorMessage(Me.GetType().FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & System.Environment.NewLine & System.Environment.NewLine & x.Message)
        End Try

        Return lBln
    End Function
#End Region

End Class
End Namespace
