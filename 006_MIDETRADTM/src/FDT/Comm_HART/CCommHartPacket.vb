' A HART communication packet that converts between its public fields and FDT-style XML messages
' in both directions. CreateXML takes an XML form template chosen by schema type and fills its
' tags and attributes from the fields. It removes the long-address and byte-array elements when
' they hold no data. ReadXML parses a document and looks for root elements in a fixed order:
' communication error, data exchange, connect, disconnect, then abort. It records the kind it
' found in SchemaCommType and sets only the fields that element carries, so every other field
' keeps its previous value. Clear and the constructor share one reset routine, which sets the
' "unset" markers that CreateXML tests.
Option Explicit On

Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm


Namespace FDT.Comm_HART

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CCommHartPacket
    Inherits CRTCommPacket

#Region "CommHARTLongAddress"
    ''' <summary>
    ''' Five-byte long address. When all five bytes are zero, the address counts as not set, and
    ''' CreateXML omits it.
    ''' </summary>
    Public Structure CommHARTLongAddress
        Public manufacturerId As Byte
        Public deviceTypeId As Byte
        Public address1 As Byte
        Public address2 As Byte
        Public address3 As Byte


        Public Sub Clear()
            manufacturerId = 0
            deviceTypeId = 0
            address1 = 0
            address2 = 0
            address3 = 0
        End Sub

        ''' <summary>
        ''' Non-short-circuit Or compares all five bytes and returns True when any of them is
        ''' nonzero. For example, a struct whose bytes are all zero except address3 = 1 is valid.
        ''' </summary>
        Public Function IsValid() As Boolean
            Return (Not manufacturerId = 0) Or _
                (Not deviceTypeId = 0) Or _
                (Not address1 = 0) Or _
                (Not address2 = 0) Or _
                (Not address3 = 0)
        End Function
    End Structure
#End Region

#Region "HARTCommCommError"
    ''' <summary>
    ''' Each value is a distinct power of two, so a status byte can combine several flags. For
    ''' example, 24 = 8 + 16 means longitudinal parity plus framing.
    ''' </summary>
    Public Enum HARTCommCommError
        hcceUndefined = 1
        hcceBufferOverflow = 2
        hcceReserved = 4
        hcceLongitudinalParity = 8
        hcceFraming = 16
        hcceOverrun = 32
        hcceVerticalParity = 64
    End Enum
#End Region

#Region "HARTCommDeviceStatus"
    ''' <summary>
    ''' These are bit flags like the ones above. ReadXML stores the raw attribute value, so
    ''' DeviceStatus can hold a sum such as 129 (1 + 128) rather than a single named member.
    ''' </summary>
    Public Enum HARTCommDeviceStatus
        hcdsPVOutOfRange = 1            'Primary variable analog output out of limits
        hcdsNPVOutOfRange = 2           '(Secondary/others variables analog outputs out of limits. What others?)
        hcdsOutputSaturated = 4
        hcdsOutputFixed = 8
        hcdsMoreStatus = 16             '(Field devices may implement this status bit by configuration)
        hcdsColdStart = 32
        hcdsConfigChanged = 64          '(Field devices may implement this status bit by configuration)
        hcdsDeviceMalfunction = 128
    End Enum
#End Region

    ''' <summary>
    ''' Zero means "not configured". CreateXML passes Nothing for this attribute unless the value is
    ''' greater than zero.
    ''' </summary>
    Public PreambleCount As Byte
    ''' <summary>
    ''' RTTriState.Undefined is the "not configured" marker. CreateXML passes Nothing instead of the
    ''' value in that case, and ReadXML maps an empty or missing attribute back to it.
    ''' </summary>
    Public PrimaryMaster As RTTriState
    Public LongFrameRequired As RTTriState
    Public Tag As String
    Public LongAddress As CommHARTLongAddress
    Public ShortAddress As Byte
    Public CommandNumber As Byte
    Public DeviceStatus As HARTCommDeviceStatus
    Public CommunicationStatus As Byte
    Public CommandResponse As Byte


#Region "Constructor and destructor"

    ''' <summary>
    ''' Base state is initialised first, then this class's fields are set to their unset markers.
    ''' </summary>
    Sub New()
        MyBase.new()
        ClearMyClassFields()
    End Sub

    ''' <summary>
    ''' Shared by the constructor and Clear, so both leave the packet with identical defaults: zero,
    ''' Undefined, an empty tag and an all-zero long address.
    ''' </summary>
    Private Sub ClearMyClassFields()
        PreambleCount = 0
        PrimaryMaster = RTTriState.Undefined
        LongFrameRequired = RTTriState.Undefined
        Tag = String.Empty
        LongAddress.Clear()
        ShortAddress = 0
        CommandNumber = 0
        DeviceStatus = 0
        CommunicationStatus = 0
        CommandResponse = 0
    End Sub

#End Region

#Region "Overrides functions"

    ''' <summary>
    ''' Clear this CCommHartPacket
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Clear()
        ' The base reset runs before the HART-specific fields are cleared, which matches the order
        ' used in the constructor.
        MyBase.Clear()
        ClearMyClassFields()
    End Sub

    ''' <summary>
    ''' Create XML string from this CCommHartPacket
    ''' </summary>
    ''' <param name="aRTContext"></param>
    ''' <param name="aSchemaType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CreateXML(ByVal aRTContext As MIDETRA.DTM.FDT.Runtime.CRTContext, ByVal aSchemaType As RTCommSchemaType) As String
        ' Stays empty on any failure, so callers detect errors by checking for an empty string.
        Dim bRet As String = String.Empty
        Dim i As Integer
        Try
            With aRTContext.XmlHelpers
                Dim sXML As String
                ' This is assigned before the Select validates the type, so SchemaCommType keeps
                ' aSchemaType even when an unsupported type throws.
                SchemaCommType = aSchemaType
                ' Only the four request kinds have forms. Response and error types throw here, and
                ' the Catch below turns that into an empty result plus a log entry.
                Select Case aSchemaType
                    Case RTCommSchemaType.ConnectRequest
                        sXML = .GetInstanceXMLForm("HARTConnectRequest", True, Nothing)
                    Case RTCommSchemaType.DisconnectRequest
                        sXML = .GetInstanceXMLForm("HARTDisconnectRequest", True, Nothing)
                    Case RTCommSchemaType.DataExchangeRequest
                        sXML = .GetInstanceXMLForm("HARTDataExchangeRequest", True, Nothing)
                    Case RTCommSchemaType.Abort
                        sXML = .GetInstanceXMLForm("HARTAbort", True, Nothing)
                    Case Else
                        Throw New InvalidOperationException("Invalid create request " & [Enum].GetName(aSchemaType.GetType(), aSchemaType) & ".")
                End Select

                .ReplaceXMLFormTag(sXML, "communicationReference", CommunicationReference, True)
                .ProcessXMLFormTagAttribute(sXML, "fdt:systemTag", SystemTag)
                .ReplaceXMLFormTag(sXML, "fdt:tag", Tag, True)
                ' IIf evaluates both branches and returns Object. The helper receives Nothing
                ' whenever the field is unset, so it gets either a real value or Nothing.
                .ProcessXMLFormTagAttribute(sXML, "preambleCount", IIf(PreambleCount > 0, PreambleCount, Nothing))
                .ProcessXMLFormTagAttribute(sXML, "primaryMaster", IIf(Not PrimaryMaster = RTTriState.Undefined, PrimaryMaster, Nothing))
                .ProcessXMLFormTagAttribute(sXML, "longFrameRequired", IIf(Not LongFrameRequired = RTTriState.Undefined, LongFrameRequired, Nothing))
                ' When the long address is all zeros, the tagged element that contains address1 is
                ' extracted from the form instead of being filled. Otherwise all five address
                ' placeholders are replaced.
                If Not LongAddress.IsValid() Then
                    .ExtractXMLFormTaggedElement(sXML, "address1", i)
                Else
                    .ReplaceXMLFormTag(sXML, "manufacturerId", LongAddress.manufacturerId, True)
                    .ReplaceXMLFormTag(sXML, "deviceTypeId", LongAddress.deviceTypeId, True)
                    .ReplaceXMLFormTag(sXML, "address1", LongAddress.address1, True)
                    .ReplaceXMLFormTag(sXML, "address2", LongAddress.address2, True)
                    .ReplaceXMLFormTag(sXML, "address3", LongAddress.address3, True)
                End If
                .ReplaceXMLFormTag(sXML, "shortAddress", ShortAddress, True)
                .ReplaceXMLFormTag(sXML, "commandNumber", CommandNumber, True)
                ' When no communication data is attached, the byteArray element is removed from
                ' the form. Otherwise it receives the raw bytes.
                If Me.CommData Is Nothing Then
                    .ExtractXMLFormTaggedElement(sXML, "byteArray", i)
                Else
                    .ReplaceXMLFormTag(sXML, "byteArray", Me.CommData.Bytes, True)
                End If

                ' Status values are written into every form type. Whether the chosen template
                ' contains these tags depends on the form, not on this code.
                .ReplaceXMLFormTag(sXML, "deviceStatus", DeviceStatus, True)
                .ReplaceXMLFormTag(sXML, "communicationStatus", CommunicationStatus, True)
                .ReplaceXMLFormTag(sXML, "commandResponse", CommandResponse, True)
                bRet = sXML
            End With
        Catch ex As Exception
            bRet = String.Empty
            ' The log entry combines the concrete type name, a dictionary message and the
            ' exception text, separated by a blank line.
            aRTContext.LogErrorMessage(Me.GetType.FullName & ": " & aRTContext.GetRuntimeDictionaryMessage("xml_create_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try
        Return bRet
    End Function


    ''' <summary>
    ''' Read XML string from this CCommHartPacket
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function ReadXML(ByVal xmlString As String, ByVal RTContext As MIDETRA.DTM.FDT.Runtime.CRTContext) As Boolean
        Dim bRet As Boolean = False
        ' A Static local in an instance method keeps one value per packet object. The same
        ' CRTByteStream is therefore reused across ReadXML calls, and its Bytes are overwritten on
        ' each data exchange read.
        Static CommDataBuffer As CRTByteStream
        Try
            Dim nodeRoot As System.Xml.XmlNode
            Dim docXML As System.Xml.XmlDocument
            Dim nodeTmp As System.Xml.XmlNode
            Dim nodeTmp2 As System.Xml.XmlNode
            With RTContext.XmlHelpers
                docXML = .CreateDocFromXML(xmlString, False)
                ' This resets the type, so if no known root element matches, the method falls
                ' through to return False with no schema type recorded.
                SchemaCommType = Nothing
                '----------------------------------------
                nodeRoot = .SelectSingleNode(docXML.DocumentElement, "fdt:CommunicationError", False, Nothing)
                ' A communication error takes precedence over every other element. When one is
                ' found, nothing else in the document is read.
                If ReadFdtCommunicationErrorElement(RTContext, nodeRoot) Then
                    SchemaCommType = RTCommSchemaType.CommErr
                    bRet = True
                    Return bRet
                End If
                '----------------------------------------
                nodeRoot = .SelectSingleNode(docXML.DocumentElement, "DataExchangeResponse", False, Nothing)
                ' A response root is preferred over a request root. SchemaCommType tells the
                ' caller which of the two was parsed.
                If Not nodeRoot Is Nothing Then
                    SchemaCommType = RTCommSchemaType.DataExchangeResponse
                Else
                    nodeRoot = .SelectSingleNode(docXML.DocumentElement, "DataExchangeRequest", False, Nothing)
                    If Not nodeRoot Is Nothing Then
                        SchemaCommType = RTCommSchemaType.DataExchangeRequest
                    End If
                End If
                If Not nodeRoot Is Nothing Then
                    Me.CommunicationReference = .ReadAttribute("communicationReference", nodeRoot, Nothing, True)
                    ' The attribute is converted implicitly to Byte. A non-numeric value, or one
                    ' outside 0 to 255, raises an exception, which the Catch turns into a False
                    ' result.
                    CommandNumber = .ReadAttribute("commandNumber", nodeRoot, Nothing, True)
                    nodeTmp = .SelectSingleNode(nodeRoot, "fdt:CommunicationData", False, Nothing)
                    If Not nodeTmp Is Nothing Then
                        ' CommData is pointed at the per-instance buffer first and is only
                        ' allocated on the first read. Later reads replace just the byte contents.
                        Me.CommData = CommDataBuffer
                        If Me.CommData Is Nothing Then
                            Me.CommData = New CRTByteStream()
                            CommDataBuffer = Me.CommData
                        End If
                        ' The hex text in the byteArray attribute becomes the packet's byte
                        ' payload.
                        Me.CommData.Bytes = CRTConvStr.HexStrToByteArray(.ReadAttribute("byteArray", nodeTmp, Nothing, True), False)
                    End If
                    nodeTmp = .SelectSingleNode(nodeRoot, "Status", False, Nothing)
                    If Not nodeTmp Is Nothing Then
                        ' DeviceStatus, CommunicationStatus and CommandResponse change only when
                        ' their elements are present. Absent elements leave the earlier values in
                        ' place.
                        DeviceStatus = .ReadAttribute("deviceStatus", nodeTmp, Nothing, False)
                        nodeTmp2 = .SelectSingleNode(nodeTmp, "CommunicationStatus", False, Nothing)
                        If Not nodeTmp2 Is Nothing Then
                            CommunicationStatus = .ReadAttribute("value", nodeTmp2, Nothing, False)
                        End If

                        nodeTmp2 = .SelectSingleNode(nodeTmp, "CommandResponse", False, Nothing)
                        If Not nodeTmp2 Is Nothing Then
                            CommandResponse = .ReadAttribute("value", nodeTmp2, Nothing, False)
                        End If
                    End If
                    ' Success does not depend on the optional CommunicationData or Status children
                    ' being present.
                    bRet = True
                    Return bRet
                End If

                '----------------------------------------
                nodeRoot = .SelectSingleNode(docXML.DocumentElement, "ConnectResponse", False, Nothing)
                If Not nodeRoot Is Nothing Then
                    SchemaCommType = RTCommSchemaType.ConnectResponse
                Else
                    nodeRoot = .SelectSingleNode(docXML.DocumentElement, "ConnectRequest", False, Nothing)
                    If Not nodeRoot Is Nothing Then
                        SchemaCommType = RTCommSchemaType.ConnectRequest
                    End If
                End If
                If Not nodeRoot Is Nothing Then
                    Tag = .ReadAttribute("fdt:tag", nodeRoot, Nothing, True)
                    SystemTag = .ReadAttribute("fdt:systemTag", nodeRoot, Nothing, False)
                    PreambleCount = .ReadAttribute("preambleCount", nodeRoot, Nothing, False)
                    Dim sTmp As String
                    ' An empty attribute is treated as missing and maps to Undefined. Otherwise
                    ' CBool parses the text, so "true" or "1" gives B_true and "false" or "0"
                    ' gives B_false. Unparsable text throws and makes the method return False.
                    sTmp = CRTConvStr.EmptyStringToNothing(.ReadAttribute("primaryMaster", nodeRoot, Nothing, False))
                    If sTmp Is Nothing Then
                        PrimaryMaster = RTTriState.Undefined
                    Else
                        If CBool(sTmp) Then
                            PrimaryMaster = RTTriState.B_true
                        Else
                            PrimaryMaster = RTTriState.B_false
                        End If
                    End If
                    ' The final argument is True only when a ConnectResponse was matched. For a
                    ' ConnectRequest the reference is read with False.
                    Me.CommunicationReference = .ReadAttribute("communicationReference", nodeRoot, Nothing, SchemaCommType = RTCommSchemaType.ConnectResponse)
                    nodeTmp = .SelectSingleNode(nodeRoot, "LongAddress", False, Nothing)
                    ' LongAddress is overwritten only when a LongAddress child exists. Without
                    ' one, the previously held bytes remain.
                    If Not nodeTmp Is Nothing Then
                        LongAddress.manufacturerId = .ReadAttribute("manufacturerId", nodeTmp, Nothing, True)
                        LongAddress.deviceTypeId = .ReadAttribute("deviceTypeId", nodeTmp, Nothing, True)
                        LongAddress.address1 = .ReadAttribute("address1", nodeTmp, Nothing, True)
                        LongAddress.address2 = .ReadAttribute("address2", nodeTmp, Nothing, True)
                        LongAddress.address3 = .ReadAttribute("address3", nodeTmp, Nothing, True)
                    End If
                    ' Unlike the other lookups, this one passes True to SelectSingleNode. The
                    ' short address is then read from that child's attribute.
                    nodeTmp = .SelectSingleNode(nodeRoot, "ShortAddress", True, Nothing)
                    ShortAddress = .ReadAttribute("shortAddress", nodeTmp, Nothing, True)

                    bRet = True
                    Return bRet
                End If
                '----------------------------------------
                nodeRoot = .SelectSingleNode(docXML.DocumentElement, "DisconnectResponse", False, Nothing)
                If Not nodeRoot Is Nothing Then
                    SchemaCommType = RTCommSchemaType.DisconnectResponse
                Else
                    nodeRoot = .SelectSingleNode(docXML.DocumentElement, "DisconnectRequest", False, Nothing)
                    If Not nodeRoot Is Nothing Then
                        SchemaCommType = RTCommSchemaType.DisconnectRequest
                    End If
                End If
                ' Disconnect messages carry only the communication reference, so every other field
                ' is left untouched.
                If Not nodeRoot Is Nothing Then
                    Me.CommunicationReference = .ReadAttribute("communicationReference", nodeRoot, Nothing, True)
                    bRet = True
                    Return bRet
                End If
                '----------------------------------------
                nodeRoot = .SelectSingleNode(docXML.DocumentElement, "Abort", False, Nothing)
                ' An Abort element carries no data. Matching it only sets the schema type.
                If Not nodeRoot Is Nothing Then
                    SchemaCommType = RTCommSchemaType.Abort
                    bRet = True
                    Return bRet
                End If
                '----------------------------------------
            End With
        Catch ex As Exception
            ' Any exception during parsing or conversion yields False and an error log entry with
            ' the same layout that CreateXML uses.
            bRet = False
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try
        ' Reaching this line without an early return means no recognised root element was found,
        ' so the result is False.
        Return bRet
    End Function

#End Region

End Class

End Namespace
