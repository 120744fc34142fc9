' Holds one channel's tag, id, data type, signal type, protection flag and frame application tag,
' and moves them between three forms. WriteToXML fills named placeholders in an XML form string
' passed by reference. ReadFromXML reads the same values back from the attributes of a node. On
' both paths, the private Shared functions translate the two enums to and from their XML
' spellings. The property bag path carries only the protection flag and the frame application tag,
' under keys built from a prefix the caller supplies.
Imports MIDETRA.DTM.UtilXml
Imports MIDETRA.DTM.Conversion

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTChannelElement
  <System.Runtime.InteropServices.ComVisible(False)> _
  Public Enum eSignalType
    fcstInput
    fcstOutput
    ' Other spellings of the same signal types.
    Input = fcstInput
    Output = fcstOutput
  End Enum

  <System.Runtime.InteropServices.ComVisible(False)> _
Public Enum eDataType
    fcdtByte
    fcdtFloat
    fcdtDouble
    fcdtInt
    fcdtUnsigned
    fcdtEnumerator
    fcdtBitEnumerator
    fcdtIndex
    fcdtAscii
    fcdtPackedAscii
    fcdtPassword
    fcdtBitString
    fcdtHexString
    fcdtDate
    fcdtTime
    fcdtDateAndTime
    fcdtDuration
    fcdtBinary
    fcdtStructured
    fcdtDtmSpecific
    ''' <summary>No known data type.</summary>
    Unknown = -1
    ' Device data types as the FDT channel types carry them (the bit length is kept apart).
    [Boolean] = fcdtEnumerator
    ''' <summary>
    ''' Int16 and Int32 both equal fcdtInt, and UInt16 and UInt32 both equal fcdtUnsigned, so a
    ''' stored value cannot tell the bit widths apart. For example, XMLEntryFromDataType writes
    ''' Int32 as "int".
    ''' </summary>
    Int16 = fcdtInt
    Int32 = fcdtInt
    UInt16 = fcdtUnsigned
    UInt32 = fcdtUnsigned
    Float = fcdtFloat
    TextCP437 = fcdtAscii
    UnicodeLE = fcdtDtmSpecific
    ByteString = fcdtBitString
  End Enum

  Private m_Tag As String
  Private m_Id As String
  Private m_ProtectedByChannelAssignment As Boolean
  Private m_DataType As eDataType
  Private m_SignalType As eSignalType
  ''' <summary>
  ''' Starts as Nothing. ReadFromXML assigns this field directly, while the property and
  ''' ReadFromPropBag pass values through the CRTConvStr conversions first.
  ''' </summary>
  Private m_FrameApplicationTag As String = Nothing

  ''' <summary>
  ''' Maps each fcdt value to its XML spelling, and an alias maps through its shared value, so
  ''' TextCP437 gives "ascii". Any value outside 0 to 19, such as Unknown (-1), falls to Case Else
  ''' and gives an empty string.
  ''' </summary>
  Private Shared Function XMLEntryFromDataType(ByVal aDataType As eDataType) As String
    Dim result As String = String.Empty

    Select Case aDataType
      Case eDataType.fcdtByte
        result = "byte"
      Case eDataType.fcdtFloat
        result = "float"
      Case eDataType.fcdtDouble
        result = "double"
      Case eDataType.fcdtInt
        result = "int"
      Case eDataType.fcdtUnsigned
        result = "unsigned"
      Case eDataType.fcdtEnumerator
        result = "enumerator"
      Case eDataType.fcdtBitEnumerator
        result = "bitEnumerator"
      Case eDataType.fcdtIndex
        result = "index"
      Case eDataType.fcdtAscii
        result = "ascii"
      Case eDataType.fcdtPackedAscii
        result = "packedAscii"
      Case eDataType.fcdtPassword
        result = "password"
      Case eDataType.fcdtBitString
        result = "bitString"
      Case eDataType.fcdtHexString
        result = "hexString"
      Case eDataType.fcdtDate
        result = "date"
      Case eDataType.fcdtTime
        result = "time"
      Case eDataType.fcdtDateAndTime
        result = "dateAndTime"
      Case eDataType.fcdtDuration
        result = "duration"
      Case eDataType.fcdtBinary
        result = "binary"
      Case eDataType.fcdtStructured
        result = "structured"
      Case eDataType.fcdtDtmSpecific
        result = "dtmSpecific"
      Case Else
        result = String.Empty
    End Select

    Return result
  End Function

  ''' <summary>
  ''' Maps the two signal values to "input" and "output". Any other numeric value gives an empty
  ''' string.
  ''' </summary>
  Private Shared Function XMLEntryFromSignalType(ByVal aSignalType As eSignalType) As String
    Dim result As String = String.Empty

    Select Case aSignalType
      Case eSignalType.fcstInput
        result = "input"
      Case eSignalType.fcstOutput
        result = "output"
      Case Else
        result = String.Empty
    End Select

    Return result
  End Function

  ''' <summary>
  ''' Matches the XML text case-sensitively. Text that matches no case leaves result at its default
  ''' of 0, which is fcdtByte and not Unknown; for example, "Int" or "" both give fcdtByte.
  ''' </summary>
  Private Shared Function DataTypeFromXMLEntry(ByVal aXMLDataTypeEntry As String) As eDataType
    Dim result As New eDataType

    Select Case aXMLDataTypeEntry
      Case "byte"
        result = eDataType.fcdtByte
      Case "float"
        result = eDataType.fcdtFloat
      Case "double"
        result = eDataType.fcdtDouble
      Case "int"
        result = eDataType.fcdtInt
      Case "unsigned"
        result = eDataType.fcdtUnsigned
      Case "enumerator"
        result = eDataType.fcdtEnumerator
      Case "bitEnumerator"
        result = eDataType.fcdtBitEnumerator
      Case "index"
        result = eDataType.fcdtIndex
      Case "ascii"
        result = eDataType.fcdtAscii
      Case "packedAscii"
        result = eDataType.fcdtPackedAscii
      Case "password"
        result = eDataType.fcdtPassword
      Case "bitString"
        result = eDataType.fcdtBitString
      Case "hexString"
        result = eDataType.fcdtHexString
      Case "date"
        result = eDataType.fcdtDate
      Case "time"
        result = eDataType.fcdtTime
      Case "dateAndTime"
        result = eDataType.fcdtDateAndTime
      Case "duration"
        result = eDataType.fcdtDuration
      Case "binary"
        result = eDataType.fcdtBinary
      Case "structured"
        result = eDataType.fcdtStructured
      Case "dtmSpecific"
        result = eDataType.fcdtDtmSpecific
    End Select

    Return result
  End Function

  ''' <summary>
  ''' Text that is neither "input" nor "output" leaves the default 0, so it reads as fcstInput.
  ''' </summary>
  Private Shared Function SignalTypeFromXMLEntry(ByVal aXMLSignalTypeEntry As String) As eSignalType
    Dim result As New eSignalType

    Select Case aXMLSignalTypeEntry
      Case "input"
        result = eSignalType.fcstInput
      Case "output"
        result = eSignalType.fcstOutput
    End Select

    Return result
  End Function

  ''' <summary>
  ''' Each value replaces its named placeholder in aXmlString, which is passed ByRef so the caller
  ''' gets the filled form back. The two enums are written in their XML spelling, so a DataType of
  ''' Unknown is written as an empty string.
  ''' </summary>
  Public Overridable Sub WriteToXML(ByVal aXMLHelpers As CRTXmlHelpers, ByRef aXmlString As String, ByVal aChannelType As CRTChannelTypeElement)
    aXMLHelpers.ReplaceXMLFormTag(aXmlString, "tag", m_Tag, True)
    aXMLHelpers.ReplaceXMLFormTag(aXmlString, "id", m_Id, True)
    aXMLHelpers.ReplaceXMLFormTag(aXmlString, "protectedByChannelAssignment", m_ProtectedByChannelAssignment, True)
    aXMLHelpers.ReplaceXMLFormTag(aXmlString, "dataType", XMLEntryFromDataType(m_DataType), True)
    aXMLHelpers.ReplaceXMLFormTag(aXmlString, "signalType", XMLEntryFromSignalType(m_SignalType), True)

    ' frameApplicationTag is handled as an attribute by a different helper call, and it receives
    ' the raw field, which may be Nothing.
    aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "frameApplicationTag", m_FrameApplicationTag)
  End Sub

  ''' <summary>
  ''' Reads tag, id, dataType and signalType with the fdt: prefix, but reads
  ''' protectedByChannelAssignment and frameApplicationTag without it. An unrecognised type string
  ''' becomes fcdtByte or fcstInput through the mapping functions.
  ''' </summary>
  Public Overridable Sub ReadFromXML(ByVal aXMLHelpers As CRTXmlHelpers, ByVal aNode As System.Xml.XmlNode)
    m_Tag = aXMLHelpers.ReadAttribute("fdt:tag", aNode, Nothing, True)
    m_Id = aXMLHelpers.ReadAttribute("fdt:id", aNode, Nothing, True)
    ' The attribute text goes through VB's string-to-Boolean conversion, so "true" and "True" both
    ' give True.
    m_ProtectedByChannelAssignment = CType(aXMLHelpers.ReadAttribute("protectedByChannelAssignment", aNode, Nothing, True), Boolean)
    m_DataType = DataTypeFromXMLEntry(aXMLHelpers.ReadAttribute("fdt:dataType", aNode, Nothing, True))
    m_SignalType = SignalTypeFromXMLEntry(aXMLHelpers.ReadAttribute("fdt:signalType", aNode, Nothing, True))

    m_FrameApplicationTag = aXMLHelpers.ReadAttribute("frameApplicationTag", aNode, Nothing, False)
  End Sub

  ''' <summary>
  ''' Only two values go into the bag, under keys formed as prefix plus a suffix. For example, the
  ''' prefix "Ch1" gives "Ch1.ProtectedByChannelAssignment". Tag, Id and the two types are not
  ''' stored here.
  ''' </summary>
  Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)
    aPropBag.WriteProperty(aChannelAttrPrefix & ".ProtectedByChannelAssignment", m_ProtectedByChannelAssignment, Nothing)
    ' Writes through the property getter rather than the field, and ReadFromPropBag reads back
    ' through the setter, so both ends pass the same CRTConvStr conversions. "" is used as the
    ' default argument on both sides.
    aPropBag.WriteProperty(aChannelAttrPrefix & ".FrameApplicationTag", FrameApplicationTag, "")
  End Sub

  Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)
    m_ProtectedByChannelAssignment = CType(aPropBag.ReadProperty(aChannelAttrPrefix & ".ProtectedByChannelAssignment", False), Boolean)
    FrameApplicationTag = CType(aPropBag.ReadProperty(aChannelAttrPrefix & ".FrameApplicationTag", ""), String)
  End Sub

  Public Property Tag() As String
    Get
      Return m_Tag
    End Get
    Set(ByVal Value As String)
      m_Tag = Value
    End Set
  End Property

  Public Property Id() As String
    Get
      Return m_Id
    End Get
    Set(ByVal Value As String)
      m_Id = Value
    End Set
  End Property

  Public Property ProtectedByChannelAssignment() As Boolean
    Get
      Return m_ProtectedByChannelAssignment
    End Get
    Set(ByVal Value As Boolean)
      m_ProtectedByChannelAssignment = Value
    End Set
  End Property

  Public Property DataType() As eDataType
    Get
      Return m_DataType
    End Get
    Set(ByVal Value As eDataType)
      m_DataType = Value
    End Set
  End Property

  Public Property SignalType() As eSignalType
    Get
      Return m_SignalType
    End Get
    Set(ByVal Value As eSignalType)
      m_SignalType = Value
    End Set
  End Property

  ''' <summary>
  ''' The getter returns the field through NothingToEmptyString and the setter stores through
  ''' EmptyStringToNothing. Code that needs the raw stored value reads m_FrameApplicationTag
  ''' directly, as WriteToXML does.
  ''' </summary>
  Public Property FrameApplicationTag() As String
    Get
      Return CRTConvStr.NothingToEmptyString(m_FrameApplicationTag)
    End Get
    Set(ByVal Value As String)
      m_FrameApplicationTag = CRTConvStr.EmptyStringToNothing(Value)
    End Set
  End Property

End Class
