' Describes a HART channel for the FDT runtime. CHartChannelParameter builds a channel type
' element and a new CHartChannelElement, fills the element's common FDT fields and HART data, and
' sets its FDT 1.2 mode from the DTM's FDT version. CHartChannelElement reads these data from an
' XML node and writes them into a string template after its base class, in a fixed order: byte
' length, enumerated values, unit, read command, write command, range. Nested CCommand, CUnit,
' CEnumeratedEntry and CRange each read their own node and fill their own fragment. In writing,
' most sections are cut out of the template with their offset, filled, and put back only when
' there is data for them.
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime

Namespace FDT.Comm_HART
  <ComVisible(False)>
  Public Class CHartChannelParameter
    Inherits CRTChannelParameter

    ''' <summary>
    ''' Keeps the channel type name apart from tag and id, while the other constructor uses the id
    ''' for all three. Both constructors need aRTDataModel to be a CDtmDataModel, since DirectCast
    ''' throws InvalidCastException for any other model.
    ''' </summary>
    Public Sub New(aRTDataModel As IRTDataModel, aChnTypeVersInfoChannelName As String, aChnTag As String, aChnId As String, aChnProtectedByChannelAssignment As Boolean,
                   aChnPDDataType As CRTChannelElement.eDataType, aChnSignalType As CRTChannelElement.eSignalType, aChnBitLength As Integer,
                   aPossibleValues As CHartChannelElement.CEnumeratedEntry(),
                   aUnit As CHartChannelElement.CUnit,
                   aReadCommand As CHartChannelElement.CCommand,
                   aWriteCommand As CHartChannelElement.CCommand,
                   aRange As CHartChannelElement.CRange)
      ' Both constructors pass the same fixed GUID string with the type name to the channel type
      ' element and start from a fresh CHartChannelElement, whose fields are then set through the
      ' shadowed typed property.
      MyBase.New(New CRTChannelTypeElement(aRTDataModel, aChnTypeVersInfoChannelName, "036D1498-387B-11D4-86E1-00E0987270B9"), New CHartChannelElement)
      With FDTChannelElement
        ' Fdt12Mode is True only when the DTM's FDT version does not include FDT 1.2.1; in that
        ' mode command items holding byte data are written as empty fragments (see
        ' Items_WriteToXML).
        .Fdt12Mode = Not DirectCast(aRTDataModel, CDtmDataModel).RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121)
        ' Bits become bytes by integer division, which truncates: 16 bits give 2 bytes, 12 bits
        ' give 1, and 7 bits give 0.
        .SetFDTChannel(aChnTag, aChnId, aChnProtectedByChannelAssignment, aChnBitLength \ 8, aChnPDDataType, aChnSignalType)
        .PossibleValues = aPossibleValues
        .Unit = aUnit
        .ReadCommand = aReadCommand
        .WriteCommand = aWriteCommand
        .Range = aRange
      End With
    End Sub

    ''' <summary>
    ''' Short form, in which aChnId serves as channel type name, tag and id.
    ''' </summary>
    Public Sub New(aRTDataModel As IRTDataModel, aChnId As String, aChnProtectedByChannelAssignment As Boolean,
                   aChnPDDataType As CRTChannelElement.eDataType, aChnSignalType As CRTChannelElement.eSignalType,
                   aChnBitLength As Integer,
                   aPossibleValues As CHartChannelElement.CEnumeratedEntry(),
                   aUnit As CHartChannelElement.CUnit,
                   aReadCommand As CHartChannelElement.CCommand,
                   aWriteCommand As CHartChannelElement.CCommand,
                   aRange As CHartChannelElement.CRange)
      MyBase.New(New CRTChannelTypeElement(aRTDataModel, aChnId, "036D1498-387B-11D4-86E1-00E0987270B9"), New CHartChannelElement)
      With FDTChannelElement
        .Fdt12Mode = Not DirectCast(aRTDataModel, CDtmDataModel).RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121)
        .SetFDTChannel(aChnId, aChnId, aChnProtectedByChannelAssignment, aChnBitLength \ 8, aChnPDDataType, aChnSignalType)
        .PossibleValues = aPossibleValues
        .Unit = aUnit
        .ReadCommand = aReadCommand
        .WriteCommand = aWriteCommand
        .Range = aRange
      End With
    End Sub

    Protected Overrides ReadOnly Property XmlFormName() As String
      Get
        Return "HartChannelParameter"
      End Get
    End Property

    Public Shadows ReadOnly Property FDTChannelTypeElement() As CRTChannelTypeElement
      Get
        Return MyBase.FDTChannelTypeElement
      End Get
    End Property

    ''' <summary>
    ''' Shadows the base property so callers get the element typed as CHartChannelElement; the cast
    ''' holds because both constructors hand a new CHartChannelElement to the base.
    ''' </summary>
    Public Shadows ReadOnly Property FDTChannelElement() As CHartChannelElement
      Get
        Return DirectCast(MyBase.FDTChannelElement, CHartChannelElement)
      End Get
    End Property
  End Class

  <ComVisible(False)>
  Public Class CHartChannelElement
    Inherits CRTChannelElement

    ''' <summary>
    ''' Holds one HART command with its request and reply items; IsWriteCommand picks the 'wc' or
    ''' 'rc' prefix of the template tags, so read and write commands fill separate parts of one
    ''' template.
    ''' </summary>
    <ComVisible(False)>
    Public Class CCommand
      Public IsWriteCommand As Boolean
      Public CommandNumber As Byte
      ''' <summary>
      ''' Each item is a Byte() of fixed data, an Integer byte length, or a String channel id, as
      ''' produced by Items_ReadFromXML and consumed by Items_WriteToXML; Nothing means the Request
      ''' or Reply node was missing.
      ''' </summary>
      Public RequestItems As Object()
      Public ReplyItems As Object()

      Public Sub New(aIsWriteCommand As Boolean)
        IsWriteCommand = aIsWriteCommand
        CommandNumber = 0
        RequestItems = Nothing
        ReplyItems = Nothing
      End Sub

      ''' <summary>
      ''' Turns the children of a Request or Reply node into items in document order, skipping other
      ''' child names. A CommandParameters with fdt:binData yields a Byte(), one without it yields
      ''' its byteLength as Integer, and a ChannelReference yields its idref String. For example
      ''' CommandParameters(binData), ChannelReference(idref "T"), CommandParameters(byteLength "4")
      ''' give {Byte(), "T", 4}. A node with no such children gives an empty array, not Nothing.
      ''' </summary>
      Private Shared Function Items_ReadFromXML(aXMLHelpers As CRTXmlHelpers, aNode As Xml.XmlNode) As Object()
        Dim ReadItems As Object() = New Object(-1) {}

        Dim i As Integer = 0
        For Each ItemNode As Xml.XmlNode In aNode.ChildNodes
          If ItemNode.LocalName = "CommandParameters" Then
            ' The array grows by one slot per matching child and keeps the items already read.
            ReDim Preserve ReadItems(i)
            Dim strBinData As String = aXMLHelpers.ReadAttribute("fdt:binData", ItemNode, Nothing, False)
            If strBinData IsNot Nothing Then
              ReadItems(i) = CRTConvStr.HexStrToByteArray(strBinData, False)
            Else
              ReadItems(i) = CInt(aXMLHelpers.ReadAttribute("byteLength", ItemNode, Nothing, True))
            End If
            i += 1
          ElseIf ItemNode.LocalName = "ChannelReference" Then
            ReDim Preserve ReadItems(i)
            ReadItems(i) = aXMLHelpers.ReadAttribute("idref", ItemNode, Nothing, True)
            i += 1
          End If
        Next
        Return ReadItems
      End Function

      ''' <summary>
      ''' Works as the inverse of Items_ReadFromXML: it takes the byteLength pattern and the idref
      ''' pattern out of the fragment, then inserts one filled copy per item, in item order, at the
      ''' earlier of the two pattern offsets.
      ''' </summary>
      Private Shared Sub Items_WriteToXML(aItems As Object(), aXMLHelpers As CRTXmlHelpers, ByRef aXmlString As String, bFdt12Mode As Boolean)
        Dim iBytePos As Integer = 0
        Dim strPattern As String = aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "byteLength", iBytePos)
        Dim iIdRefPos As Integer = 0
        Dim strIdRef As String = aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "idref", iIdRefPos)
        Dim iInsertPos As Integer = iBytePos
        ' The insert point is the smaller offset, so if either pattern is reported at a negative
        ' offset nothing is inserted.
        If iIdRefPos < iInsertPos Then iInsertPos = iIdRefPos
        If aItems IsNot Nothing AndAlso iInsertPos >= 0 Then
          ' In FDT 1.2 mode the byte pattern is blanked, so Byte() and Integer items add nothing
          ' and only channel references are written.
          If bFdt12Mode Then strPattern = ""
          For Each Item As Object In aItems
            Dim ItemXMLFrag As String = ""
            Dim iValuePos As Integer = 0
            If TypeOf Item Is Byte() Then
              ItemXMLFrag = strPattern
              aXMLHelpers.ReplaceXMLFormTag(ItemXMLFrag, "byteLength", CType(Item, Byte()).Length, True)
              aXMLHelpers.ReplaceXMLFormTag(ItemXMLFrag, "binData", Item, True)
            ElseIf TypeOf Item Is String Then
              ItemXMLFrag = strIdRef
              aXMLHelpers.ReplaceXMLFormTag(ItemXMLFrag, "idref", Item, True)
            ElseIf TypeOf Item Is Integer Then
              ItemXMLFrag = strPattern
              aXMLHelpers.ReplaceXMLFormTag(ItemXMLFrag, "byteLength", Item, True)
              ' An Integer item stands for a data length only, so the binData attribute is taken
              ' out of its copy of the pattern.
              aXMLHelpers.ExtractXMLFormTaggedAttribute(ItemXMLFrag, "binData", iValuePos)
            End If
            ' An item of none of the three types inserts an empty fragment.
            aXmlString = aXmlString.Insert(iInsertPos, ItemXMLFrag)
            ' Advancing past each inserted fragment keeps the items in their original order.
            iInsertPos += ItemXMLFrag.Length
          Next
        End If
      End Sub

      ''' <summary>
      ''' Reads the command number, converted to Byte, and the items of the optional Request and
      ''' Reply children; a missing child leaves that list Nothing.
      ''' </summary>
      Public Sub ReadFromXML(aXMLHelpers As CRTXmlHelpers, aNode As Xml.XmlNode)
        Dim strCmdType As String
        If IsWriteCommand Then
          strCmdType = "wc"
        Else
          strCmdType = "rc"
        End If
        CommandNumber = CByte(aXMLHelpers.ReadAttribute("commandNumber", aNode, Nothing, True))
        Dim nodeCmdReq As Xml.XmlNode = aXMLHelpers.SelectSingleNode(aNode, "Request", False, Nothing)
        If nodeCmdReq IsNot Nothing Then
          RequestItems = Items_ReadFromXML(aXMLHelpers, nodeCmdReq)
        Else
          RequestItems = Nothing
        End If
        nodeCmdReq = aXMLHelpers.SelectSingleNode(aNode, "Reply", False, Nothing)
        If nodeCmdReq IsNot Nothing Then
          ReplyItems = Items_ReadFromXML(aXMLHelpers, nodeCmdReq)
        Else
          ReplyItems = Nothing
        End If
      End Sub

      ''' <summary>
      ''' Fills the prefixed command number, then for Request and Reply cuts the prefixed container
      ''' out of the template, fills it with the items and inserts it back at its offset. With no
      ''' items, or no container found, the container stays out.
      ''' </summary>
      Public Sub WriteToXML(aXMLHelpers As CRTXmlHelpers, ByRef aXmlString As String, bFdt12Mode As Boolean)
        Dim strCmdType As String
        If IsWriteCommand Then
          strCmdType = "wc"
        Else
          strCmdType = "rc"
        End If
        aXMLHelpers.ReplaceXMLFormTag(aXmlString, strCmdType & "CommandNumber", CommandNumber, True)
        Dim strContainer As String = strCmdType & "Request"
        Dim iContainerOffset As Integer = 0
        Dim strContainerFrag As String = aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, strContainer, iContainerOffset)
        Dim iAttrOffset As Integer
        If RequestItems IsNot Nothing AndAlso iContainerOffset >= 0 Then
          aXMLHelpers.ExtractXMLFormTaggedAttribute(strContainerFrag, strContainer, iAttrOffset)
          Items_WriteToXML(RequestItems, aXMLHelpers, strContainerFrag, bFdt12Mode)
          aXmlString = aXmlString.Insert(iContainerOffset, strContainerFrag)
        End If
        strContainer = strCmdType & "Reply"
        ' The reply container is looked up only after the request container has been put back, so
        ' its offset refers to the current string.
        strContainerFrag = aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, strContainer, iContainerOffset)
        If ReplyItems IsNot Nothing AndAlso iContainerOffset >= 0 Then
          aXMLHelpers.ExtractXMLFormTaggedAttribute(strContainerFrag, strContainer, iAttrOffset)
          Items_WriteToXML(ReplyItems, aXMLHelpers, strContainerFrag, bFdt12Mode)
          aXmlString = aXmlString.Insert(iContainerOffset, strContainerFrag)
        End If
      End Sub
    End Class

    ''' <summary>
    ''' Holds either a unit enumerator entry or the id of a channel giving the unit in one field, so
    ''' setting one property clears the other: after ChannelId = "U1", UnitVariable returns Nothing.
    ''' </summary>
    <ComVisible(False)>
    Public Class CUnit
      Private m_Value As Object         ' CEnumeratedEntry or String

      Public Sub New()
        m_Value = Nothing
      End Sub

      Public Sub New(aUnitVariableOrUnitChannelId As Object)
        m_Value = aUnitVariableOrUnitChannelId
      End Sub

      ''' <summary>
      ''' Fills the enumerator variable part from UnitVariable and the idref from ChannelId;
      ''' whichever part has no value is cut out of the fragment.
      ''' </summary>
      Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, aXMLHelpers As CRTXmlHelpers)
        Dim iOffset As Integer
        If UnitVariable IsNot Nothing Then
          aXMLHelpers.ExtractXMLFormTaggedAttribute(aXmlFrag, "fdt:EnumeratorVariable", iOffset)
          UnitVariable.FillIntoXMLFrag(aXmlFrag, aXMLHelpers)
        Else
          aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "fdt:EnumeratorVariable", iOffset)
        End If
        If ChannelId IsNot Nothing Then
          aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "idref", ChannelId, True)
        Else
          aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "idref", iOffset)
        End If
      End Sub

      ''' <summary>
      ''' A channel reference takes precedence over an enumerator entry; if neither is found, the
      ''' stored value is left as it was.
      ''' </summary>
      Public Sub ReadFromNode(aNode As Xml.XmlNode, aXMLHelpers As CRTXmlHelpers)
        Dim ChannelRefNode As Xml.XmlNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:ChannelReference", False, Nothing)
        If ChannelRefNode IsNot Nothing Then
          ChannelId = aXMLHelpers.ReadAttribute("idref", ChannelRefNode, Nothing, True)
        Else
          ChannelRefNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:EnumeratorVariable/fdt:Variable/fdt:EnumeratorEntry", False, Nothing)
          If ChannelRefNode IsNot Nothing Then
            Dim EnumeratedEntryNode As New CHartChannelElement.CEnumeratedEntry
            EnumeratedEntryNode.ReadFromNode(ChannelRefNode, aXMLHelpers)
            UnitVariable = EnumeratedEntryNode
          End If
        End If
      End Sub

      Public Property ChannelId() As String
        Get
          If TypeOf m_Value Is String Then
            Return CStr(m_Value)
          Else
            Return Nothing
          End If
        End Get
        Set(Value As String)
          m_Value = Value
        End Set
      End Property

      Public Property UnitVariable() As CEnumeratedEntry
        Get
          If TypeOf m_Value Is CEnumeratedEntry Then
            Return CType(m_Value, CEnumeratedEntry)
          Else
            Return Nothing
          End If
        End Get
        Set(Value As CEnumeratedEntry)
          m_Value = Value
        End Set
      End Property
    End Class

    ''' <summary>
    ''' One enumerator entry, written as index and name attributes and read back from the same
    ''' attributes; CInt fails on a non-numeric index.
    ''' </summary>
    <ComVisible(False)>
    Public Class CEnumeratedEntry
      Implements CRTXmlHelpers.IRTXmlNodeReader
      Public Index As Integer
      Public Name As String

      Public Sub New()
        Index = 0
        Name = String.Empty
      End Sub

      Public Sub New(aIndex As Integer, aName As String)
        Index = aIndex
        Name = aName
      End Sub

      Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.FillIntoXMLFrag
        aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "index", Index, True)
        aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "name", Name, True)
      End Sub

      Public Sub ReadFromNode(aNode As Xml.XmlNode, aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.ReadFromNode
        Index = CInt(aXMLHelpers.ReadAttribute("index", aNode, Nothing, True))
        Name = aXMLHelpers.ReadAttribute("name", aNode, Nothing, True)
      End Sub
    End Class

    ''' <summary>
    ''' Each limit is either a Double number or a String channel id, and Nothing leaves the limit
    ''' with neither form.
    ''' </summary>
    <ComVisible(False)>
    Public Class CRange
      Implements CRTXmlHelpers.IRTXmlNodeReader

      ' either a double (=number) or a string (=ChannelId)
      Public LowerRangeNumberOrChannelId As Object
      Public UpperRangeNumberOrChannelId As Object
      ' either a CEnumeratedEntry or a string (ChannelId)
      Public RangeUnitVariableOrRangeUnitChannelId As CUnit

      Public Sub New()
        LowerRangeNumberOrChannelId = Nothing
        UpperRangeNumberOrChannelId = Nothing
        RangeUnitVariableOrRangeUnitChannelId = Nothing
      End Sub

      Public Sub New(aLowerRange As Double, aUpperRange As Double, aUnit As CUnit)
        LowerRangeNumberOrChannelId = aLowerRange
        UpperRangeNumberOrChannelId = aUpperRange
        RangeUnitVariableOrRangeUnitChannelId = aUnit
      End Sub

      Public Sub New(aLowerRangeRef As String, aUpperRangeRef As String, aUnit As CUnit)
        LowerRangeNumberOrChannelId = aLowerRangeRef
        UpperRangeNumberOrChannelId = aUpperRangeRef
        RangeUnitVariableOrRangeUnitChannelId = aUnit
      End Sub

      ''' <summary>
      ''' For each limit the Idref pattern is filled when the value is a String and the Number
      ''' pattern when it is a Double or Single; the other pattern is cut out, and a Nothing limit
      ''' loses both. The RangeUnit section is put back only when a unit is set.
      ''' </summary>
      Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.FillIntoXMLFrag
        Dim iOffset As Integer
        Dim aLimits As String() = {"LowerRange", "UpperRange"}
        Dim aRangeVals As Object() = {LowerRangeNumberOrChannelId, UpperRangeNumberOrChannelId}
        For i As Integer = 0 To aLimits.Length - 1
          Dim strRefPattern As String = aLimits(i) & "Idref"
          If TypeOf aRangeVals(i) Is String Then
            aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, strRefPattern, aRangeVals(i), True)
          Else
            aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, strRefPattern, iOffset)
          End If
          strRefPattern = aLimits(i) & "Number"
          If TypeOf aRangeVals(i) Is Double OrElse TypeOf aRangeVals(i) Is Single Then
            aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, strRefPattern, aRangeVals(i), True)
          Else
            aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, strRefPattern, iOffset)
          End If
        Next
        Dim iUnitOffset As Integer = 0
        Dim strUnitFrag As String = aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "RangeUnit", iUnitOffset)
        If RangeUnitVariableOrRangeUnitChannelId IsNot Nothing Then
          aXMLHelpers.ExtractXMLFormTaggedAttribute(strUnitFrag, "RangeUnit", iOffset)
          RangeUnitVariableOrRangeUnitChannelId.FillIntoXMLFrag(strUnitFrag, aXMLHelpers)
          aXmlFrag = aXmlFrag.Insert(iUnitOffset, strUnitFrag)
        End If
      End Sub

      ''' <summary>
      ''' Both limits are reset first; where a limit has both NumberData and ChannelReference, the
      ''' channel reference wins because it is read second. Numbers are parsed with the invariant
      ''' culture, so "1.5" reads as 1.5 under any locale.
      ''' </summary>
      Public Sub ReadFromNode(aNode As Xml.XmlNode, aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.ReadFromNode
        LowerRangeNumberOrChannelId = Nothing
        Dim FDTNode As Xml.XmlNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:LowerRange/fdt:NumberData", False, Nothing)
        If FDTNode IsNot Nothing Then
          LowerRangeNumberOrChannelId = Double.Parse(aXMLHelpers.ReadAttribute("number", FDTNode, Nothing, True), Globalization.NumberFormatInfo.InvariantInfo)
        End If
        FDTNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:LowerRange/fdt:ChannelReference", False, Nothing)
        If FDTNode IsNot Nothing Then
          LowerRangeNumberOrChannelId = aXMLHelpers.ReadAttribute("idref", FDTNode, Nothing, True)
        End If
        UpperRangeNumberOrChannelId = Nothing
        FDTNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:UpperRange/fdt:NumberData", False, Nothing)
        If FDTNode IsNot Nothing Then
          UpperRangeNumberOrChannelId = Double.Parse(aXMLHelpers.ReadAttribute("number", FDTNode, Nothing, True), Globalization.NumberFormatInfo.InvariantInfo)
        End If
        FDTNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:UpperRange/fdt:ChannelReference", False, Nothing)
        If FDTNode IsNot Nothing Then
          UpperRangeNumberOrChannelId = aXMLHelpers.ReadAttribute("idref", FDTNode, Nothing, True)
        End If
        FDTNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:Unit", False, Nothing)
        RangeUnitVariableOrRangeUnitChannelId = Nothing
        If FDTNode IsNot Nothing Then
          RangeUnitVariableOrRangeUnitChannelId = New CUnit
          RangeUnitVariableOrRangeUnitChannelId.ReadFromNode(FDTNode, aXMLHelpers)
        End If
      End Sub
    End Class

    ''' <summary>
    ''' Channel size in bytes, written as ChnByteLength and read from the byteLength attribute.
    ''' </summary>
    Private m_ByteLength As Integer
    Private m_PossibleValues As CEnumeratedEntry()
    Private m_Unit As CUnit
    Private m_ReadCommand As CCommand
    Private m_WriteCommand As CCommand
    Private m_Range As CRange
    ''' <summary>
    ''' Defaults to True; the CHartChannelParameter constructors set it from the DTM's FDT version.
    ''' </summary>
    Private m_Fdt12Mode As Boolean

    Public Sub New()
      m_ByteLength = 0
      m_PossibleValues = Nothing
      m_Unit = Nothing
      m_ReadCommand = Nothing
      m_WriteCommand = Nothing
      m_Range = Nothing
      m_Fdt12Mode = True
    End Sub

    ''' <summary>
    ''' Runs the base writer first, then fills the HART sections in order; iRangesSectionStartPos is
    ''' reused as the offset of every section, each looked up again after the previous insert.
    ''' </summary>
    Public Overrides Sub WriteToXML(aXMLHelpers As CRTXmlHelpers, ByRef aXmlString As String, aChannelTypeElement As CRTChannelTypeElement)
      MyBase.WriteToXML(aXMLHelpers, aXmlString, aChannelTypeElement)
      aXMLHelpers.ReplaceXMLFormTag(aXmlString, "ChnByteLength", m_ByteLength, True)
      Dim iCurrentPos, iRangesSectionStartPos As Integer
      Dim strPossibleValuesPattern As String = aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "EnumeratedValues", iRangesSectionStartPos)
      ' Enumerated values go in only when there is at least one entry and the section was found;
      ' an empty array is treated like Nothing.
      If m_PossibleValues IsNot Nothing AndAlso m_PossibleValues.Length > 0 AndAlso iRangesSectionStartPos >= 0 Then
        aXMLHelpers.ExtractXMLFormTaggedAttribute(strPossibleValuesPattern, "EnumeratedValues", iCurrentPos)
        aXMLHelpers.ProcessXMLFormTagElementArray(strPossibleValuesPattern, "index", m_PossibleValues)
        aXmlString = aXmlString.Insert(iRangesSectionStartPos, strPossibleValuesPattern)
      End If
      strPossibleValuesPattern = aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "Unit", iRangesSectionStartPos)
      If m_Unit IsNot Nothing Then
        aXMLHelpers.ExtractXMLFormTaggedAttribute(strPossibleValuesPattern, "Unit", iCurrentPos)
        m_Unit.FillIntoXMLFrag(strPossibleValuesPattern, aXMLHelpers)
        aXmlString = aXmlString.Insert(iRangesSectionStartPos, strPossibleValuesPattern)
      End If
      ' A missing command has its prefixed command number element cut out of the template.
      If ReadCommand IsNot Nothing Then
        ReadCommand.WriteToXML(aXMLHelpers, aXmlString, Fdt12Mode)
      Else
        aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "rcCommandNumber", iRangesSectionStartPos)
      End If
      If WriteCommand IsNot Nothing Then
        WriteCommand.WriteToXML(aXMLHelpers, aXmlString, Fdt12Mode)
      Else
        aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "wcCommandNumber", iRangesSectionStartPos)
      End If
      strPossibleValuesPattern = aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "Ranges", iRangesSectionStartPos)
      If Range IsNot Nothing Then
        aXMLHelpers.ExtractXMLFormTaggedAttribute(strPossibleValuesPattern, "Ranges", iCurrentPos)
        Range.FillIntoXMLFrag(strPossibleValuesPattern, aXMLHelpers)
        aXmlString = aXmlString.Insert(iRangesSectionStartPos, strPossibleValuesPattern)
      End If
    End Sub


    ''' <summary>
    ''' Runs the base reader, then replaces every HART field from the node, setting each to Nothing
    ''' when its node is missing, so nothing from an earlier read survives. ReadCommand and
    ''' WriteCommand are looked up without the fdt: prefix, unlike the other children, and only the
    ''' first fdt:Range under fdt:Ranges is read.
    ''' </summary>
    Public Overrides Sub ReadFromXML(aXMLHelpers As CRTXmlHelpers, aNode As Xml.XmlNode)
      MyBase.ReadFromXML(aXMLHelpers, aNode)
      m_ByteLength = CInt(aXMLHelpers.ReadAttribute("byteLength", aNode, Nothing, True))
      Dim FieldbusSpecificNode As Xml.XmlNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:EnumeratorEntries", False, Nothing)
      If FieldbusSpecificNode IsNot Nothing Then
        m_PossibleValues = CType(aXMLHelpers.ReadElementArray(GetType(CEnumeratedEntry), aXMLHelpers.SelectNodes(FieldbusSpecificNode, "fdt:EnumeratorEntry", False, Nothing)), CEnumeratedEntry())
      Else
        m_PossibleValues = Nothing
      End If
      FieldbusSpecificNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:Unit", False, Nothing)
      If FieldbusSpecificNode IsNot Nothing Then
        m_Unit = New CUnit
        m_Unit.ReadFromNode(FieldbusSpecificNode, aXMLHelpers)
      Else
        m_Unit = Nothing
      End If
      FieldbusSpecificNode = aXMLHelpers.SelectSingleNode(aNode, "ReadCommand", False, Nothing)
      If FieldbusSpecificNode IsNot Nothing Then
        ReadCommand = New CCommand(False)
        ReadCommand.ReadFromXML(aXMLHelpers, FieldbusSpecificNode)
      Else
        ReadCommand = Nothing
      End If
      FieldbusSpecificNode = aXMLHelpers.SelectSingleNode(aNode, "WriteCommand", False, Nothing)
      If FieldbusSpecificNode IsNot Nothing Then
        WriteCommand = New CCommand(True)
        WriteCommand.ReadFromXML(aXMLHelpers, FieldbusSpecificNode)
      Else
        WriteCommand = Nothing
      End If
      FieldbusSpecificNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:Ranges/fdt:Range", False, Nothing)
      If FieldbusSpecificNode IsNot Nothing Then
        Range = New CRange
        Range.ReadFromNode(FieldbusSpecificNode, aXMLHelpers)
      Else
        Range = Nothing
      End If
    End Sub

    ''' <summary>
    ''' The property bag gets only what the base class stores; the HART fields are not added to it.
    ''' </summary>
    Public Overrides Sub WriteToPropBag(aPropBag As CRTPropertyBag, aChannelAttrPrefix As String)
      MyBase.WriteToPropBag(aPropBag, aChannelAttrPrefix)
    End Sub

    Public Overrides Sub ReadFromPropBag(aPropBag As CRTPropertyBag, aChannelAttrPrefix As String)
      MyBase.ReadFromPropBag(aPropBag, aChannelAttrPrefix)
    End Sub

    ''' <summary>
    ''' Sets tag, id, protection flag, data type and signal type through the base properties, and
    ''' the byte length here; the parameter constructors call it with the bit length already divided
    ''' by 8.
    ''' </summary>
    Public Sub SetFDTChannel(aTag As String, aId As String, aProtectedByChannelAssignment As Boolean, aByteLength As Integer, aDataType As CRTChannelElement.eDataType, aSignalType As CRTChannelElement.eSignalType)
      Tag = aTag
      Id = aId
      ProtectedByChannelAssignment = aProtectedByChannelAssignment
      ByteLength = aByteLength
      DataType = aDataType
      SignalType = aSignalType
    End Sub

    Public Property ByteLength() As Integer
      Get
        Return m_ByteLength
      End Get
      Set(Value As Integer)
        m_ByteLength = Value
      End Set
    End Property

    Public Property ReadCommand() As CCommand
      Get
        Return m_ReadCommand
      End Get
      Set(Value As CCommand)
        m_ReadCommand = Value
      End Set
    End Property

    Public Property WriteCommand() As CCommand
      Get
        Return m_WriteCommand
      End Get
      Set(Value As CCommand)
        m_WriteCommand = Value
      End Set
    End Property

    Public Property PossibleValues() As CEnumeratedEntry()
      Get
        Return m_PossibleValues
      End Get
      Set(Value As CEnumeratedEntry())
        m_PossibleValues = Value
      End Set
    End Property

    Public Property Unit() As CUnit
      Get
        Return m_Unit
      End Get
      Set(Value As CUnit)
        m_Unit = Value
      End Set
    End Property

    Public Property Range() As CRange
      Get
        Return m_Range
      End Get
      Set(Value As CRange)
        m_Range = Value
      End Set
    End Property

    Public Property Fdt12Mode() As Boolean
      Get
        Return m_Fdt12Mode
      End Get
      Set(Value As Boolean)
        m_Fdt12Mode = Value
      End Set
    End Property
  End Class

End Namespace
