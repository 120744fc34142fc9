' Adapts a process parameter from the CParameter base to the DTM runtime and GUI interfaces so
' that it can be mirrored on a DTM server. The XML methods turn the value, ranges, enumerator
' entries, unit and semantic information into FDT elements, and read them back, through the server
' context's XML helpers. The property-bag methods persist the value under a "block.name" key. Most
' GUI members delegate to the base class. The display style comes from the "Class" property, and
' that style also decides how enumerator and bitflag values may be written. Every XML, audit and
' runtime-message path dereferences m_DtmServerContext, which only the named and clone
' constructors assign.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.GUI
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting


''' <summary>
''' Implementierung eines CParameters für einen speziellen Aufgabenbereich,
''' hier für den Mirrow auf einem DTM-Server.
''' </summary>
''' <remarks></remarks>
<ComVisible(False)> _
Public Class CDtmParameter : Inherits CParameter
  Implements IRTParameter2, IGUIParameter

  ''' <summary>
  ''' Only the named constructor sets the context. A parameter built from a transaction id alone
  ''' has no context, yet the XML and audit paths use it.
  ''' </summary>
  Private m_DtmServerContext As CDtmServerContext = Nothing
  'Die Spezialisierung bietet Zugriff auf den Server-Context

  Private Shared ReadOnly m_UpperCase As CProcessRange = CProcessRange.Parse("A..Z", TypeCode.String)

  ''' <summary>
  ''' CDtmParameter.
  ''' Neuen leeren Parameter vom angebenen Typ erzeugen.
  ''' </summary>
  ''' <param name="aTransId"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal aTransId As IProcessTransId)
    MyBase.New(aTransId)
  End Sub

  ''' <summary>
  ''' CDtmParameter.
  ''' Generischen, typed Parameter erzeugen.
  ''' </summary>
  ''' <param name="astrName"></param>
  ''' <param name="aDataType"></param>
  ''' <param name="aDtmServerContext"></param>
  ''' <param name="aGlobalData"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal astrName As String, ByVal aDataType As TypeCode, _
                 ByVal aDtmServerContext As CDtmServerContext, ByVal aGlobalData As MIDETRA.DTM.Model.DataModel.IMirrorGlobalData)
    ' The global data goes to the base. The context is kept here because the XML helpers, runtime
    ' dictionary messages, client key and FDT version checks used below are all reached through
    ' it.
    MyBase.New(astrName, aDataType, aGlobalData)
    m_DtmServerContext = aDtmServerContext
  End Sub

  ''' <summary>
  ''' New Clone
  ''' </summary>
  ''' <param name="aParam">Klon-Kandidat</param>
  ''' <param name="aProvider">Klon-Providerservices</param>
  ''' <remarks></remarks>
  Protected Sub New(ByVal aParam As CDtmParameter, ByVal aProvider As ICloneProvider)
    MyBase.New(aParam, aProvider)
    ' The context is obtained through the provider's SelfCloneOf rather than assigned directly, so
    ' the clone gets whatever object the provider maps the original's context to.
    m_DtmServerContext = CType(aProvider.SelfCloneOf(aParam.m_DtmServerContext), CDtmServerContext)
  End Sub

  ''' <summary>
  ''' Maps the upper-case "Class" keyword to a GUI style. VALUE, STRING and ACTION give Edit,
  ''' COMBOBOX and TOGGLE give ComboBox, and BITLIST gives Bitflags. Any other keyword, including an
  ''' empty one, leaves NotSet, which WriteRanges and WriteEnumeratorEntries then treat as a
  ''' non-list style.
  ''' </summary>
  Private Shared Function GetParameterStyle(ByVal aParameterClass As String) As ParameterStyle
    Dim Result As ParameterStyle = ParameterStyle.NotSet
    Select Case aParameterClass
      Case "VALUE"
        Result = ParameterStyle.Edit
      Case "STRING", "ACTION"
        Result = ParameterStyle.Edit
      Case "COMBOBOX", "TOGGLE"
        Result = ParameterStyle.ComboBox
      Case "BITLIST"
        Result = ParameterStyle.Bitflags
    End Select
    Return Result
  End Function

  ''' <summary>
  ''' Translates the data-model source into the GUI enum of the same name for the three listed
  ''' members. Source reads the result for display.
  ''' </summary>
  Private Shared Function IParamSourceToGUIParamSource(ByVal aDMParamSource As MIDETRA.DTM.Model.DataModel.ParameterSource) As GUI.Interface.ParameterSource
    Select Case aDMParamSource
      Case Model.DataModel.ParameterSource.Undefined : Return GUI.Interface.ParameterSource.Undefined
      Case Model.DataModel.ParameterSource.File : Return GUI.Interface.ParameterSource.File
      Case Model.DataModel.ParameterSource.Device : Return GUI.Interface.ParameterSource.Device
    End Select
  End Function

  ''' <summary>
  ''' Wert formatieren (möglich Klassenabhängigkeit).
  ''' Der Wert ist Variant oder Device-Wert.
  ''' In der GUI soll aber die gesamt Klasse berücksichtigt werden.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function DocValue() As String
    ' For bitflag parameters the document shows every named flag with a check mark, not just the
    ' raw number. All other styles use the class-formatted GUIValue.
    If Style = GUI.Interface.ParameterStyle.Bitflags Then
      Dim sLValue As Long
      Dim sLMaske As Long
      Dim lNr As Integer
      ' The position of a name in the "|"-separated ValueList is its bit number: the first name is
      ' bit 0, the second is bit 1, and so on.
      Dim Flags() As String = ValueList.Split(New Char() {"|"c})

      sLValue = CLng(0)
      ' Only an Int64 value is examined. Any other runtime type leaves sLValue at 0, so every flag
      ' is written as unchecked.
      If Convert.GetTypeCode(Value) = TypeCode.Int64 Then
        sLValue = CType(Value, Int64)
      End If

      Dim txtFlags As String = String.Empty
      For lNr = LBound(Flags) To UBound(Flags)
        sLMaske = 0
        ' Bits 0 to 62 get the mask 2^n. Bit 63 is the sign bit, which needs Int64.MinValue
        ' because 2^63 does not fit in a Long. Positions beyond 63 keep mask 0 and are skipped.
        If lNr >= CInt(0) And lNr < CInt(63) Then
          sLMaske = CLng(2 ^ (lNr))
        ElseIf lNr = CInt(63) Then
          sLMaske = Int64.MinValue
        End If
        ' Empty names between separators are skipped, but they still occupy a bit position, so
        ' "A||C" maps C to bit 2.
        If sLMaske <> 0 And Flags(lNr) <> String.Empty Then
          If Len(txtFlags) > 0 Then
            txtFlags = CStr(txtFlags + ", ")
          End If
          ' Example: ValueList "Low|High|Alarm" with Value 5 (binary 101) yields "[x] Low, [ ]
          ' High, [x] Alarm".
          If (sLValue And sLMaske) <> 0 Then
            txtFlags = CStr(txtFlags & "[x] " + Flags(lNr))
          Else
            txtFlags = CStr(txtFlags & "[ ] " + Flags(lNr))
          End If
        End If
      Next
      Return txtFlags

    Else
      Return GUIValue
    End If
  End Function

  ''' <summary>
  ''' Fills an fdt:Variant element from the current value according to Semantic.Type. It returns
  ''' False when the type is neither a simple type nor an enumerator, or when the enumerator kind
  ''' does not match the display style. WriteToDtmVariable and WriteToDtmItem both depend on this
  ''' result.
  ''' </summary>
  Private Function WriteToVariantNode(ByVal aDOMNode As System.Xml.XmlElement) As Boolean
    Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
    ' The fdt prefix is resolved at the document root, so child elements get the fdt namespace
    ' even when aDOMNode itself is in another namespace.
    Dim lnsp As String = aDOMNode.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")
    lDOMHelper.AddAttribute("dataType", Me.Semantic.Type, aDOMNode)

    Dim vRawValue As Object = Nothing
    Me.GetValue(vRawValue)
    Dim lNodeName As String = String.Empty
    Dim lAttrName As String = String.Empty
    ' Simple types become a single data element with one attribute, as chosen by
    ' GetSimpleDatatypeXMLElements, for example "int" becomes fdt:NumberData number="...".
    If Me.GetSimpleDatatypeXMLElements(Me.Semantic.Type, lNodeName, lAttrName) Then
      Dim lNode As System.Xml.XmlElement = lDOMHelper.AddElement(lNodeName, aDOMNode, lnsp)
      ' Time values held as strings are parsed with the invariant culture and converted to UTC
      ' before formatting. Values that are already non-strings are written unchanged.
      If lNodeName = "fdt:TimeData" AndAlso TypeOf vRawValue Is String Then
        Dim dtmValue As Date = Convert.ToDateTime(vRawValue.ToString, System.Globalization.CultureInfo.InvariantCulture)
        vRawValue = dtmValue.ToUniversalTime
      End If
      lDOMHelper.AddAttribute(lAttrName, lDOMHelper.ValueToString(vRawValue), lNode)
    ElseIf Me.Semantic.Type = "bitEnumerator" Or Me.Semantic.Type = "enumerator" Then
      Dim lBitEnum As Boolean = (Me.Semantic.Type = "bitEnumerator")
      ' This passes only for matching pairs: bitEnumerator needs Bitflags style, and enumerator
      ' needs ComboBox style. Example: bitEnumerator with ComboBox gives True Xor False = True and
      ' fails. Enumerator with ComboBox gives False Xor False and (Not False) Xor True, both
      ' False, and passes.
      If ((lBitEnum Xor (Me.Style = ParameterStyle.Bitflags)) Or (Not lBitEnum Xor (Me.Style = ParameterStyle.ComboBox))) Then
        Me.m_DtmServerContext.LogErrorMessage(System.String.Format(Me.m_DtmServerContext.GetRuntimeDictionaryMessage("semantic_datatype_not_match"), Me.FullName))
        Return False
      End If
      ' The prefix "Bit" selects fdt:BitEnumeratorVariable/fdt:BitVariable. An empty prefix
      ' selects fdt:EnumeratorVariable/fdt:Variable.
      Dim strEnumName As String = CType(IIf(lBitEnum, "Bit", ""), String)
      Dim bitEnumerator As System.Xml.XmlElement = lDOMHelper.AddElement(System.String.Format("fdt:{0}EnumeratorVariable", strEnumName), aDOMNode, lnsp)
      Dim emumVariable As System.Xml.XmlElement = lDOMHelper.AddElement(System.String.Format("fdt:{0}Variable", strEnumName), bitEnumerator, lnsp)
      Dim enumEntry As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:EnumeratorEntry", emumVariable, lnsp)
      ' The raw value is the entry index, and the class-formatted display text is its name.
      lDOMHelper.AddAttribute("index", lDOMHelper.ValueToString(vRawValue), enumEntry)
      lDOMHelper.AddAttribute("name", Me.GUIValue, enumEntry)
      ' The full entry list is appended as a sibling of the variable inside the outer enumerator
      ' element, after the selected entry.
      WriteEnumeratorEntries(bitEnumerator)
    Else
      ' The dataType attribute has already been added to aDOMNode at this point, even though False
      ' is returned.
      Return False
    End If
    lDOMHelper = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Reads the variant as a string and then converts it through ValueFromString, so class display
  ''' texts and raw strings are both accepted.
  ''' </summary>
  Private Function ReadFromVariantNode(ByVal aDOMNode As System.Xml.XmlElement) As Boolean
    Dim strValue As String = String.Empty
    If GetValueFromVariantNode(aDOMNode, strValue) Then
      Me.ValueFromString(strValue)
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Extracts the variant's value as a string without changing the parameter. It is shared by
  ''' ReadFromVariantNode, which applies the string, and CompareDtmVariable, which only compares it.
  ''' </summary>
  Private Function GetValueFromVariantNode(ByVal aDOMNode As System.Xml.XmlElement, ByRef aValue As String) As Boolean
    aValue = String.Empty
    Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
    Dim lnsp As String = aDOMNode.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")
    Dim vardt As String = lDOMHelper.ReadAttribute("dataType", aDOMNode, lnsp, False)
    ' The node must declare exactly this parameter's semantic type. Otherwise nothing is read and
    ' the caller gets False.
    If vardt <> Me.Semantic.Type Then
      Return False
    End If
    Dim lNodeName As String = String.Empty
    Dim lAttrName As String = String.Empty
    If Me.GetSimpleDatatypeXMLElements(Me.Semantic.Type, lNodeName, lAttrName) Then
      Dim lNode As System.Xml.XmlNode = lDOMHelper.SelectSingleNode(aDOMNode, lNodeName, True)
      aValue = lDOMHelper.ReadAttribute(lAttrName, lNode)
      ' Time attributes are parsed with the current culture and reformatted as an RFC1123 string
      ' with the invariant culture before they are handed back.
      If lNodeName = "fdt:TimeData" Then
        Dim dtmValue As Date = Date.Parse(aValue)
        aValue = dtmValue.ToString(System.Globalization.DateTimeFormatInfo.CurrentInfo.RFC1123Pattern, System.Globalization.CultureInfo.InvariantCulture)
      End If
    ElseIf Me.Semantic.Type = "bitEnumerator" Or Me.Semantic.Type = "enumerator" Then
      Dim lBitEnum As Boolean = (Me.Semantic.Type = "bitEnumerator")
      ' Same style check as in WriteToVariantNode: bitEnumerator needs Bitflags and enumerator
      ' needs ComboBox.
      If ((lBitEnum Xor (Me.Style = ParameterStyle.Bitflags)) Or (Not lBitEnum Xor (Me.Style = ParameterStyle.ComboBox))) Then
        Me.m_DtmServerContext.LogErrorMessage(System.String.Format(Me.m_DtmServerContext.GetRuntimeDictionaryMessage("semantic_datatype_not_match"), Me.FullName))
        Return False
      End If
      Dim strEnumName As String = CType(IIf(lBitEnum, "Bit", ""), String)
      ' The path mirrors the elements WriteToVariantNode builds, for example
      ' fdt:BitEnumeratorVariable/fdt:BitVariable/fdt:EnumeratorEntry. Only its index attribute is
      ' used as the value.
      Dim enumEntry As System.Xml.XmlNode = lDOMHelper.SelectSingleNode(aDOMNode, _
       "fdt:" + strEnumName + "EnumeratorVariable" + "/" + "fdt:" + strEnumName + "Variable" + "/" + "fdt:EnumeratorEntry", True)
      aValue = lDOMHelper.ReadAttribute("index", enumEntry)
    Else
      Return False
    End If
    lDOMHelper = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Writes the parameter's range intervals as lower/upper pairs and returns True only when
  ''' something was written. bItemListRanges selects RangeDescriptions elements in aDOMNode's own
  ''' namespace for item info, instead of fdt:Ranges.
  ''' </summary>
  Private Function WriteRanges(ByVal aDOMNode As System.Xml.XmlElement, ByVal bItemListRanges As Boolean) As Boolean
    Dim Count As Integer = Me.RangeCount
    ' No output for unrestricted ranges (RangeCount 0), for list styles whose choices are written
    ' as enumerator entries, or for Edit-style non-numeric parameters.
    If Count <= 0 Then Return False
    Dim lStyle As ParameterStyle = Me.Style
    If lStyle = ParameterStyle.ComboBox OrElse lStyle = ParameterStyle.Bitflags Then
      Return False
    End If
    Dim bIsNumeric As Boolean = Me.IsNumeric()
    If lStyle = ParameterStyle.Edit AndAlso (Not bIsNumeric) Then
      Return False
    End If

    Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
    ' StringData fallbacks are only allowed when the DTM's FDT version includes 1.2.1.
    Dim bStrings As Boolean = (Me.m_DtmServerContext.RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121))
    Dim fdtNsp As String = aDOMNode.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")
    Dim astrMin() As String = Me.RangeMinValues
    Dim astrMax() As String = Me.RangeMaxValues

    Dim lDOMRanges As System.Xml.XmlElement
    If bItemListRanges Then
      lDOMRanges = lDOMHelper.AddElement("RangeDescriptions", aDOMNode, aDOMNode.NamespaceURI)
    Else
      lDOMRanges = lDOMHelper.AddElement("fdt:Ranges", aDOMNode, fdtNsp)
    End If

    Dim i As Integer
    For i = 0 To Count - 1
      Dim lDOMRange As System.Xml.XmlElement
      If bItemListRanges Then
        lDOMRange = lDOMHelper.AddElement("RangeDescription", lDOMRanges, aDOMNode.NamespaceURI)
      Else
        lDOMRange = lDOMHelper.AddElement("fdt:Range", lDOMRanges, fdtNsp)
      End If
      Dim lDOMMin As System.Xml.XmlElement
      If bItemListRanges Then
        lDOMMin = lDOMHelper.AddElement("LowerRangeDescription", lDOMRange, aDOMNode.NamespaceURI)
      Else
        lDOMMin = lDOMHelper.AddElement("fdt:LowerRange", lDOMRange, fdtNsp)
      End If
      ' A Nothing entry means an open lower bound, because RangeMinValues maps the type minimum to
      ' Nothing. The LowerRange element is then left empty.
      Dim strMin As String = astrMin(i)
      If strMin IsNot Nothing Then
        ' Display values use the current culture's decimal separator. Under a culture with a
        ' comma, "3,5" becomes "3.5" so that XML numeric checks accept it.
        If bIsNumeric Then
          strMin = strMin.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator)
        Else
          ' Non-numeric bounds are written as the character code of their first character: "A"
          ' becomes "65".
          Dim lValue As Int32 = Asc(strMin)
          strMin = lValue.ToString
        End If
        ' A numeric bound becomes NumberData. A non-numeric one becomes StringData only when
        ' strings are allowed; otherwise the bound element stays empty.
        If CParameter.IsXmlNumeric(strMin) Then
          Dim lDOMMinData As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:NumberData", lDOMMin, fdtNsp)
          lDOMHelper.AddAttribute("number", strMin, lDOMMinData, fdtNsp)
        ElseIf bStrings Then
          'Als String
          Dim lDOMMinData As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:StringData", lDOMMin, fdtNsp)
          lDOMHelper.AddAttribute("string", strMin, lDOMMinData, fdtNsp)
        End If
      End If

      Dim lDOMMax As System.Xml.XmlElement
      If bItemListRanges Then
        lDOMMax = lDOMHelper.AddElement("UpperRangeDescription", lDOMRange, aDOMNode.NamespaceURI)
      Else
        lDOMMax = lDOMHelper.AddElement("fdt:UpperRange", lDOMRange, fdtNsp)
      End If
      Dim strMax As String = astrMax(i)
      If strMax IsNot Nothing Then
        If bIsNumeric Then
          strMax = strMax.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator)
        Else
          Dim lValue As Int32 = Asc(strMax)
          strMax = lValue.ToString
        End If
        If CParameter.IsXmlNumeric(strMax) Then
          Dim lDOMMaxData As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:NumberData", lDOMMax, fdtNsp)
          lDOMHelper.AddAttribute("number", strMax, lDOMMaxData, fdtNsp)
        ElseIf bStrings Then
          'Als String
          Dim lDOMMaxData As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:StringData", lDOMMax, fdtNsp)
          lDOMHelper.AddAttribute("string", strMax, lDOMMaxData, fdtNsp)
        End If
      End If
    Next

    lDOMHelper = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Writes one fdt:EnumeratorEntry per possible value under a BitEnumeratorEntries or
  ''' EnumeratorEntries element, chosen by whether the style is Bitflags.
  ''' </summary>
  Private Function WriteEnumeratorEntries(ByVal aDOMNode As System.Xml.XmlElement) As Boolean
    Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
    Dim lnsp As String = aDOMNode.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")
    Dim lDOMEnums As System.Xml.XmlElement
    If Style = ParameterStyle.Bitflags Then
      lDOMEnums = lDOMHelper.AddElement("fdt:BitEnumeratorEntries", aDOMNode, lnsp)
    Else
      lDOMEnums = lDOMHelper.AddElement("fdt:EnumeratorEntries", aDOMNode, lnsp)
    End If

    Dim vIndices() As CProcessValue = Nothing
    ' The display names and vIndices are parallel arrays: entry i pairs vIndices(i) as the index
    ' with astrDispValues(i) as the name. When there are no display values, the container element
    ' is left empty.
    Dim astrDispValues() As String = Me.GetRawDispValues(vIndices)
    If astrDispValues IsNot Nothing Then
      Dim i As Integer
      For i = 0 To astrDispValues.Length - 1 Step 1
        Dim lDOMEnum As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:EnumeratorEntry", lDOMEnums, lnsp)
        Dim vIndex As Object = Nothing
        ' Each index is expected to be a CVariantValue so that its raw object can be formatted by
        ' ValueToString.
        CType(vIndices(i), CVariantValue).GetValue(vIndex)
        lDOMHelper.AddAttribute("index", lDOMHelper.ValueToString(vIndex), lDOMEnum)
        lDOMHelper.AddAttribute("name", astrDispValues(i), lDOMEnum)
      Next
    End If
    lDOMHelper = Nothing
  End Function

  ''' <summary>
  ''' Maps a semantic data type to the data element and attribute that hold its value: strings to
  ''' fdt:StringData/string, numbers to fdt:NumberData/number, time types to fdt:TimeData/time, and
  ''' binary types to fdt:BinaryVariable/binData.
  ''' </summary>
  Private Function GetSimpleDatatypeXMLElements(ByVal aDatatype As String, ByRef aNodeName As String, ByRef aAttrName As String) As Boolean
    Select Case aDatatype
      Case "ascii" : aNodeName = "fdt:StringData" : aAttrName = "string" : Return True
      Case "packedAscii" : aNodeName = "fdt:StringData" : aAttrName = "string" : Return True
      Case "password" : aNodeName = "fdt:StringData" : aAttrName = "string" : Return True
      Case "bitString" : aNodeName = "fdt:StringData" : aAttrName = "string" : Return True
      Case "hexString" : aNodeName = "fdt:StringData" : aAttrName = "string" : Return True
      Case "byte" : aNodeName = "fdt:NumberData" : aAttrName = "number" : Return True
      Case "float" : aNodeName = "fdt:NumberData" : aAttrName = "number" : Return True
      Case "double" : aNodeName = "fdt:NumberData" : aAttrName = "number" : Return True
      Case "int" : aNodeName = "fdt:NumberData" : aAttrName = "number" : Return True
      Case "unsigned" : aNodeName = "fdt:NumberData" : aAttrName = "number" : Return True
      Case "index" : aNodeName = "fdt:NumberData" : aAttrName = "number" : Return True
      Case "date" : aNodeName = "fdt:TimeData" : aAttrName = "time" : Return True
      Case "time" : aNodeName = "fdt:TimeData" : aAttrName = "time" : Return True
      Case "dateAndTime" : aNodeName = "fdt:TimeData" : aAttrName = "time" : Return True
      Case "duration" : aNodeName = "fdt:TimeData" : aAttrName = "time" : Return True
      Case "" : aNodeName = "fdt:TimeData" : aAttrName = "time" : Return True
      Case "" : aNodeName = "fdt:TimeData" : aAttrName = "time" : Return True
      Case "" : aNodeName = "fdt:TimeData" : aAttrName = "time" : Return True
      Case "" : aNodeName = "fdt:TimeData" : aAttrName = "time" : Return True
      Case "binary" : aNodeName = "fdt:BinaryVariable" : aAttrName = "binData" : Return True
      Case "dtmSpecific" : aNodeName = "fdt:BinaryVariable" : aAttrName = "binData" : Return True
    End Select
    ' Unlisted types, including both enumerator kinds, return False so that the callers can try
    ' their enumerator branch.
    Return False
  End Function

#Region "IRTParameter2"

  ''' <summary>
  ''' Wert aus PropBag in Parameter schreiben.
  ''' </summary>
  ''' <param name="astrBlockName"></param>
  ''' <param name="aPropBag"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ReadFromPropBag(ByVal astrBlockName As String, ByVal aPropBag As CRTPropertyBag) As Boolean
    ' Non-persistent parameters never take a value from the bag, and the caller gets False.
    If Me.IsNonPersistent() Then
      Return False
    End If
    Try
      ' The key is the block name plus "." plus the parameter name, the same key WriteToPropBag
      ' uses. Example: block "Setup" and name "Gain" give "Setup.Gain".
      Dim strPropName As String = astrBlockName.ToString + "." + Me.Name
      Dim vValue As Object = aPropBag.ReadProperty(strPropName)
      If vValue Is Nothing Then
        'Fehler
        CTraceLog.TraceErrorCC(EventLog, "Error reading parameter: Parameter {0} not found", strPropName)
      Else
        ' A found value is applied and the error is cleared before the source is marked as File,
        ' so the GUI then shows the parameter as loaded from file.
        Me.SetValue(vValue, True)
        Me.ClearError()
        Me.ParameterSource = ParameterSource.File
        Return True
      End If
    Catch Exc As Exception
      ' Failures are only logged; the caller sees False.
      CTraceLog.TraceErrorExceptionCC(EventLog, Exc)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Inhalt des Parameterwerts in PropertyBag ablegen.
  ''' </summary>
  ''' <param name="astrBlockName"></param>
  ''' <param name="aHistory"></param>
  ''' <param name="aPropBag"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function WriteToPropBag(ByVal astrBlockName As String, ByVal aHistory As IProcessHistory, ByVal aPropBag As CRTPropertyBag) As Boolean
    ' Writes the value seen by the history under "block.name". Non-persistent parameters are
    ' skipped and return False.
    If Me.IsNonPersistent() Then
      Return False
    End If
    Try
      ' The history view for any client is stored, not necessarily the live base value.
      Dim avalue As CProcessValue = Me.GetValue(CProcessHistoryClient.AnyClient, aHistory)
      Dim strPropName As String = CStr(astrBlockName + "." + Me.Name)

      ' An empty value is only traced as a warning and nothing is written.
      If avalue.IsEmpty Then
        'Fehler
        CTraceLog.TraceWarningCC(EventLog, "Error writing parameter {0}: type is empty", strPropName)
      Else
        Dim Val As Object = Nothing
        If avalue.GetValue(Val) Then
          aPropBag.WriteProperty(strPropName, Val)
          ' A successful write also marks the source as File.
          Me.ParameterSource = ParameterSource.File
          Return True
        End If

      End If
    Catch Exc As Exception
      CTraceLog.TraceErrorExceptionCC(EventLog, Exc)
    End Try

    Return False
  End Function

  ''' <summary>
  ''' Adds one audit event for a changed parameter and returns True only then. The old value comes
  ''' from the history view and the new value from the current base value.
  ''' </summary>
  Public Function Audit( _
                        ByVal aOriginator As IHistoryLinkOriginator, _
                        ByVal aHistory As IProcessHistory, _
                        ByVal aAudit As ArrayList) As Boolean
    Try
      Dim IHVal As CProcessValue = GetValue(aOriginator, aHistory)
      Dim CHVal As CProcessValue = MyBase.Value
      If IHVal.IsEmpty Then
        'Fehler
        CTraceLog.TraceWarningCC(EventLog, "Error parameter {0}: type is empty", Name)
      Else
        ' Unchanged parameters add nothing and return False, even though their value was read.
        If MyBase.State.IsChanged Then
          Dim trail As New CRTAuditTrail.CRTAuditTrailVariableEvent(FullName, CRTAuditTrail.RTAuditTrailEventTarget.attgDevice)

          Dim vOrgValue As Object = Nothing
          'workaround! (CRTAudittrail muss auf Variant gehen können)
          Dim lHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
          ' The same object variable receives first the old value and then the new one. Each is
          ' turned into a string right after it is read, so the reuse is harmless.
          IHVal.GetValue(vOrgValue)
          trail.OldValue = lHelper.ValueToString(vOrgValue)
          CHVal.GetValue(vOrgValue)
          trail.NewValue = lHelper.ValueToString(vOrgValue)
          lHelper = Nothing

          aAudit.Add(trail)
          Return True
        End If
      End If
    Catch Exc As Exception
      CTraceLog.TraceErrorExceptionCC(EventLog, Exc)
    End Try

    Return False
  End Function
#End Region

  ''' <summary>
  ''' Locking is stored as the base's "LOCKED" enable flag.
  ''' </summary>
  Public Sub SetLocked(ByVal aLocked As Boolean)
    MyBase.SetEnabled("LOCKED", aLocked)
  End Sub

  ''' <summary>
  ''' Returns the plain base Name, so the GUI and runtime interfaces see the same identifier that
  ''' the property-bag keys use.
  ''' </summary>
  Public Shadows ReadOnly Property FullName() As String Implements IGUIParameter.FullName, IRTParameter2.FullName
    Get
      Return CStr(MyBase.Name)
    End Get
  End Property

  Public Overrides ReadOnly Property Label() As String Implements IGUIParameter.Label, IRTParameter2.Label
    Get
      Return MyBase.Label
    End Get
  End Property
  'VALUE

  Public Shadows Property Value() As Object Implements IRTParameter2.Value
    Get
      ' The getter returns the raw object from GetValue, not a display string.
      Dim lValue As Object = Nothing
      Me.GetValue(lValue)
      Return lValue
    End Get
    Set(ByVal vValue As Object)
      Dim value1 As CProcessValue
      ' A CProcessValue is used as it is. Any other object is wrapped with this parameter's
      ' DataType before storing.
      If TypeOf vValue Is CProcessValue Then
        value1 = CType(vValue, CProcessValue)
      Else
        value1 = New CProcessValue(vValue, Me.DataType)
      End If

      Dim strClientKey As String = String.Empty
      ' With a client key from the server context, the change is recorded as a modification by
      ' that client. Without a context or key, the value is set directly.
      If m_DtmServerContext IsNot Nothing Then strClientKey = m_DtmServerContext.ClientKey
      If strClientKey = String.Empty Then
        Me.SetValue(value1, True)
      Else
        SetValueModified(strClientKey, value1, True)
      End If
      ' Any previous error is cleared after every assignment through this property.
      Me.ClearError()
    End Set
  End Property

  Public Shadows ReadOnly Property IsDirectory() As Boolean Implements IRTParameter2.IsDirectory
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Converts text into the parameter's type and stores it through Value. When the text converts
  ''' and the class also maps it to a raw value, such as a combo display text, that raw value is
  ''' stored instead.
  ''' </summary>
  Public Sub ValueFromString(ByVal aValue As String)
    Dim value2 As New CProcessValue(Me.DataType)
    Dim errCode As CVariantValue.eConvertValue = value2.SetConvertValue(aValue)
    If errCode = CVariantValue.eConvertValue.Error_Ok Then
      Dim value3 As CProcessValue = GetClassRawValue(aValue)
      If value3 IsNot CProcessValue.Empty Then
        value2 = value3
        errCode = CVariantValue.eConvertValue.Error_PotRaw
      End If
    End If
    Value = value2
  End Sub

  ''' <summary>
  ''' Loads the value from a DTM variable node. It prefers the typed fdt:Variant and otherwise falls
  ''' back to the display string. Conversion errors are rethrown as CRTXmlException with the
  ''' parameter name, while a type or style mismatch returns False.
  ''' </summary>
  Public Function ReadFromDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter2.ReadFromDtmVariable
    Dim lExceptionFound As Exception = Nothing
    Try
      Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
      ' The first lookup only tests whether the variant exists. The second one, with True, fetches
      ' it for reading.
      If lDOMHelper.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Variant") IsNot Nothing Then
        Dim lVariantNode As System.Xml.XmlElement = lDOMHelper.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Variant", True)
        If ReadFromVariantNode(lVariantNode) = False Then
          Return False
        End If
      Else
        'Nur DisplayValue laden
        Dim lDOMDisplay As System.Xml.XmlNode = lDOMHelper.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Display", True)
        ' The display text goes through ValueFromString, so class-formatted texts are mapped back
        ' to raw values.
        Me.ValueFromString(lDOMHelper.ReadAttribute("string", lDOMDisplay))
      End If
      lDOMHelper = Nothing
      ' A successful load marks the server's data as loaded but dirty. This is skipped when the
      ' variant read returned False.
      Me.m_DtmServerContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.DoneOKDirty
    Catch lExcInvalid As InvalidCastException
      lExceptionFound = lExcInvalid
    Catch lExcArith As ArithmeticException
      lExceptionFound = lExcArith
    End Try

    If lExceptionFound IsNot Nothing Then
      Throw New CRTXmlHelpers.CRTXmlException("Cannot convert value for parameter '" + Me.FullName + "' from DTM node.", lExceptionFound)
    End If
    Return True
  End Function

  ''' <summary>
  ''' Fills a documentation variable with label, formatted display value, help text and status,
  ''' followed by an optional unit and the ranges. The result is always True because the WriteRanges
  ''' result is not used.
  ''' </summary>
  Public Function WriteToDocVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter2.WriteToDocVariable
    Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
    Dim fdtNsp As String = aDOMNode.GetNamespaceOfPrefix("fdt")
    Dim lDOMAttrName As System.Xml.XmlAttribute = lDOMHelper.AddAttribute("fdt:name", Me.Label, aDOMNode, fdtNsp)
    Dim sValue As String = String.Empty
    ' DocValue is used here so that bitflag parameters are documented with all their flags checked
    ' or unchecked.
    sValue = Me.DocValue
    lDOMHelper.AddAttribute("fdt:display", sValue, aDOMNode, fdtNsp)
    lDOMHelper.AddAttribute("fdt:descriptor", Me.Help, aDOMNode, fdtNsp)
    Dim sInvalid As String = "ok"
    ' "invalid" is written only for an invalid modification. Otherwise the status is "ok".
    If Me.IsInvalidModified Then
      sInvalid = "invalid"
    End If
    lDOMHelper.AddAttribute("fdt:statusFlag", sInvalid, aDOMNode, fdtNsp)
    ' Unit
    If CStr(Me.Unit) IsNot Nothing AndAlso Not Me.Unit.Equals(String.Empty) Then
      ' The unit is written as an enumerator with one fixed entry of index 1, with the unit text
      ' as its name and a single space as its descriptor.
      Dim unitDesc As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:Unit", aDOMNode, fdtNsp)
      Dim bitEnumerator As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:EnumeratorVariable", unitDesc, fdtNsp)
      Dim emumVariable As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:Variable", bitEnumerator, fdtNsp)
      Dim enumEntry As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:EnumeratorEntry", emumVariable, fdtNsp)
      lDOMHelper.AddAttribute("index", 1, enumEntry, fdtNsp)
      lDOMHelper.AddAttribute("name", Me.Unit, enumEntry, fdtNsp)
      lDOMHelper.AddAttribute("descriptor", " ", enumEntry, fdtNsp)
    End If
    ' Documentation uses the fdt:Ranges form (False), unlike WriteToDtmItemInfo, which uses the
    ' item-list form.
    WriteRanges(aDOMNode, False)
    lDOMHelper = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Writes a DTM variable: semantic information first, then fdt:Value holding either a typed
  ''' fdt:Variant or only a display string.
  ''' </summary>
  Public Function WriteToDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter2.WriteToDtmVariable
    Dim bWriteSimpleType As Boolean = False
    Dim bStrings As Boolean = (Me.m_DtmServerContext.RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121))
    Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
    ' Semantic entries and typed variants require FDT 1.2.1 support and a semantic. Older versions
    ' only ever get the display form.
    If bStrings And Me.Semantic IsNot Nothing Then
      For Each strKey As String In Me.Semantic.Domains
        If Me.Semantic.DomainValue(strKey) <> String.Empty Then
          'Siehe 4.8.2 SemanticInformation im Device Description (fdt)XML Schema
          Dim kindInfo As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:SemanticInformation", aDOMNode, aDOMNode.NamespaceURI)
          lDOMHelper.AddAttribute("applicationDomain", strKey, kindInfo)
          lDOMHelper.AddAttribute("semanticId", Me.Semantic.DomainValue(strKey), kindInfo)
        End If
      Next
      ' A typed variant is only possible when the semantic names a data type.
      bWriteSimpleType = (Me.Semantic.Type <> String.Empty)
    End If
    Dim lDOMValue As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:Value", aDOMNode, aDOMNode.NamespaceURI)
    ' Read-only parameters are stored as display strings even when typed output is available.
    If bWriteSimpleType AndAlso Me.IsWriteable Then
      Dim lDOMVariantNode As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:Variant", lDOMValue, aDOMNode.NamespaceURI)

      If WriteToVariantNode(lDOMVariantNode) = False Then
        Return False
      End If
    Else
      'Nur DisplayValue speichern
      Dim lDOMDisplay As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:Display", lDOMValue, aDOMNode.NamespaceURI)
      Dim vValue As Object = Nothing
      Me.GetValue(vValue)
      ' The display form holds the raw value formatted by ValueToString, not the class-formatted
      ' GUIValue.
      lDOMHelper.AddAttribute("string", lDOMHelper.ValueToString(vValue), lDOMDisplay)
    End If
    lDOMHelper = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Returns True when the node's value, read the same way ReadFromDtmVariable reads it, equals
  ''' this parameter's current value. Both are compared as strings, and the parameter is never
  ''' changed.
  ''' </summary>
  Public Function CompareDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter2.CompareDtmVariable
    Dim strValue As String = String.Empty
    Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
    If lDOMHelper.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Variant") IsNot Nothing Then
      Dim lVariantNode As System.Xml.XmlElement = lDOMHelper.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Variant", True)
      ' A variant with another data type or a mismatched enumerator style counts as unequal.
      If GetValueFromVariantNode(lVariantNode, strValue) = False Then
        Return False
      End If
    Else
      'Nur DisplayValue laden
      Dim lDOMDisplay As System.Xml.XmlNode = lDOMHelper.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Display", True)
      strValue = lDOMHelper.ReadAttribute("string", lDOMDisplay)
    End If
    Dim vValue As Object = Nothing
    Me.GetValue(vValue)
    Dim cvalue As String = lDOMHelper.ValueToString(vValue)
    ' This is an exact, case-sensitive string comparison of the two formatted values.
    Dim lbEquals As Boolean = (strValue = cvalue)
    lDOMHelper = Nothing
    Return lbEquals
  End Function

  ''' <summary>
  ''' Reads an item value from its fdt:Variant child. Unlike ReadFromDtmVariable, a conversion
  ''' failure returns False instead of throwing, and there is no display fallback.
  ''' </summary>
  Public Function ReadFromDtmItem(ByVal aDOMNode As System.Xml.XmlElement, ByVal bDeviceAccess As Boolean) As Boolean Implements IRTParameter2.ReadFromDtmItem
    Dim lExceptionFound As Exception = Nothing
    Try
      Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
      Dim fdtNsp As String = aDOMNode.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")
      ' Items can only be decoded through the semantic type, so a parameter without a semantic is
      ' rejected.
      If (Nothing Is Me.Semantic) Then
        Return False
      End If
      Dim lDOMVariantNode As System.Xml.XmlElement = lDOMHelper.SelectSingleNode(aDOMNode, "fdt:Variant", True)
      If ReadFromVariantNode(lDOMVariantNode) = False Then
        Return False
      End If
      lDOMHelper = Nothing
      Me.m_DtmServerContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.DoneOKDirty
    Catch lExcInvalid As InvalidCastException
      '*** Exception handling
      Return False
    Catch lExcArith As ArithmeticException
      ' Arithmetic errors such as overflow during conversion also return False, and the data state
      ' is left unchanged.
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Wert in DTM writen
  ''' Fehler: Fehlerwerte aus dem Device stehen schon im DTM-Parameter.
  '''         Sie dürfen nicht überschrieben werden?
  ''' </summary>
  ''' <remarks></remarks>
  Public Function WriteToDtmItem(ByVal aDOMNode As System.Xml.XmlElement, ByVal bDeviceAccess As Boolean) As Boolean Implements IRTParameter2.WriteToDtmItem
    ' Writes an item for the runtime. When the device was accessed and the parameter carries a
    ' communication, command or device error, an error element is written instead of the value.
    Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
    Dim fdtNsp As String = aDOMNode.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")
    If (Nothing Is Me.Semantic) Then
      Return False
    End If
    'Hier Kommunikationsfehler und Hardwarefehler eintragen wenn Device access
    If bDeviceAccess AndAlso Me.ErrorCode IsNot Nothing AndAlso Not Me.ErrorCode.IsSucceeded Then
      ' An unsuccessful error code of any other kind does not block output, and the value is still
      ' written below.
      If Me.IsCommunicationError OrElse Me.IsCommandError OrElse Me.IsDeviceError Then
        Dim lDOMItemError As System.Xml.XmlElement = lDOMHelper.AddElement("ItemError", aDOMNode)
        Dim lDOMCommError As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:CommunicationError", lDOMItemError, fdtNsp)
        lDOMHelper.AddAttribute("communicationError", _
                               CRTCommPacket.EncodeCommunicationError(CRTCommPacket.RTCommErrorCode.cecUnknownError), lDOMCommError)
        ' Every such error is reported as an unknown communication error tagged with the device
        ' tag, and the method returns True without a variant.
        lDOMHelper.AddAttribute("tag", m_DtmServerContext.RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Tag), lDOMCommError)
        GoTo ExitPoint
      End If
    End If
    ' The normal path adds fdt:Variant and returns False if WriteToVariantNode rejects the type or
    ' style.
    Dim lDOMVariantNode As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:Variant", aDOMNode, fdtNsp)
    '--- check differnet cases

    If WriteToVariantNode(lDOMVariantNode) = False Then
      Return False
    End If
ExitPoint:
    lDOMHelper = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Describes an item for I/O data: type, kind, label, access rights, semantic information, unit,
  ''' and either its enumerations or its ranges. It requires a semantic.
  ''' </summary>
  Public Function WriteToDtmItemInfo(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter2.WriteToDtmItemInfo
    Dim lDOMHelper As CRTXmlHelpers = Me.m_DtmServerContext.XmlHelpers
    Dim fdtNsp As String = aDOMNode.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")

    'Prüfung ob paramter akzeptiert wird.
    If (Nothing Is Me.Semantic) Then
      Return False
    End If

    'legt eine ItemInfo für IOData an
    ' Kind, Label etc schreiben
    Dim strKind As String = String.Empty
    ' itemType becomes "standard" as soon as any non-empty domain is an FDT application domain. It
    ' becomes "specific" when only other domains have values, and stays empty when no domain has a
    ' value. Example: a non-FDT domain followed by an FDT domain gives "standard".
    If (Not (Semantic Is Nothing)) Then
      For Each strKey As String In Me.Semantic.Domains
        If (Me.Semantic.DomainValue(strKey) <> String.Empty) Then
          If MIDETRA.DTM.FDT.Runtime.CRTDtmParameters.IsFDTApplicationDomain(strKey) Then
            strKind = "standard"
            Exit For
          Else
            strKind = "specific"
          End If
        End If
      Next
    End If

    ' The readAccess and writeAccess flags are written from the boolean properties.
    lDOMHelper.AddAttribute("dataType", Me.Semantic.Type, aDOMNode, fdtNsp)
    lDOMHelper.AddAttribute("itemType", strKind, aDOMNode)
    lDOMHelper.AddAttribute("label", Me.Label, aDOMNode)
    lDOMHelper.AddAttribute("fdt:readAccess", Me.IsReadable, aDOMNode, fdtNsp)
    lDOMHelper.AddAttribute("fdt:writeAccess", Me.IsWriteable, aDOMNode, fdtNsp)


    ' Semantic information is added for every domain with a non-empty id, in the fdt namespace
    ' here, unlike WriteToDtmVariable, which uses the node's namespace.
    For Each strKey As String In Me.Semantic.Domains
      If Me.Semantic.DomainValue(strKey) <> String.Empty Then
        'Siehe 4.8.2 SemanticInformation im Device Description (fdt)XML Schema
        Dim semInfo As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:SemanticInformation", aDOMNode, fdtNsp)
        lDOMHelper.AddAttribute("applicationDomain", strKey, semInfo)
        lDOMHelper.AddAttribute("semanticId", Me.Semantic.DomainValue(strKey), semInfo)
      End If
    Next

    Dim lDOMKind As System.Xml.XmlElement = lDOMHelper.AddElement("ItemKind", aDOMNode, aDOMNode.NamespaceURI)
    lDOMHelper.AddAttribute("itemKind", Me.Semantic.Kind, lDOMKind)

    ' Unit
    If CStr(Me.Unit) IsNot Nothing AndAlso Not Me.Unit.Equals(String.Empty) Then
      Dim unitDesc As System.Xml.XmlElement = lDOMHelper.AddElement("UnitDescription", aDOMNode, aDOMNode.NamespaceURI)
      Dim enumEntry As System.Xml.XmlElement = lDOMHelper.AddElement("fdt:EnumeratorEntry", unitDesc, fdtNsp)
      lDOMHelper.AddAttribute("index", 1, enumEntry)
      lDOMHelper.AddAttribute("name", Me.Unit, enumEntry)
      lDOMHelper.AddAttribute("descriptor", " ", enumEntry)
    End If

    ' List styles describe their choices as possible enumerations. Other styles describe their
    ' limits in RangeDescriptions form, which WriteRanges skips for Edit parameters that are not
    ' numeric.
    If Me.Style = ParameterStyle.ComboBox Or Me.Style = ParameterStyle.Bitflags Then
      Dim lDOMValue As System.Xml.XmlElement = lDOMHelper.AddElement("ValueDescription", aDOMNode, aDOMNode.NamespaceURI)
      Dim lDOMEnumerations As System.Xml.XmlElement = lDOMHelper.AddElement("PossibleEnumerations", lDOMValue, aDOMNode.NamespaceURI)
      WriteEnumeratorEntries(lDOMEnumerations)
    Else
      WriteRanges(aDOMNode, True)
    End If
    lDOMHelper = Nothing
    Return True
  End Function

  ''' <summary>
  ''' DTM-Unterstützung:
  ''' Default Name im Format "Region.ParameterName"
  ''' </summary>
  Public Overrides ReadOnly Property ShortName() As String Implements IGUIParameter.ShortName
    Get
      Return MyBase.ShortName
    End Get
  End Property

#Region "Implements IGUIParameter"
  ReadOnly Property IsReadable() As Boolean Implements IGUIParameter.IsReadable
    Get
      Return MyBase.IsReadable()
    End Get
  End Property

  ReadOnly Property IsWriteable() As Boolean Implements IGUIParameter.IsWriteable
    Get
      Return MyBase.IsWriteable()
    End Get
  End Property

  ReadOnly Property IsAction() As Boolean Implements IGUIParameter.IsAction
    Get
      Return MyBase.IsAction()
    End Get
  End Property

  ReadOnly Property IsExecutable() As Boolean Implements IGUIParameter.IsExecutable
    Get
      Return MyBase.IsExecutable()
    End Get
  End Property

  ReadOnly Property Name() As String Implements IGUIParameter.Name
    Get
      Return MyBase.Name()
    End Get
  End Property

  ''' <summary>
  ''' Style muss aus Klasse abgeleitet werden
  ''' </summary>
  ReadOnly Property Style() As GUI.Interface.ParameterStyle Implements IGUIParameter.Style
    Get
      ' Without a valid parameter class the style is NotSet. Control parameters are Control
      ' whatever their class is.
      Dim lDepend As CProcessDepend = Me.ParameterClass
      If lDepend Is Nothing OrElse lDepend Is CInvalidDepend.Exemplar Then
        Return GUI.Interface.ParameterStyle.NotSet
      Else
        If Me.IsControl Then
          Return GUI.Interface.ParameterStyle.Control
        End If
        ' Class values beginning with STRING, for example "STRING20", are reduced to "STRING", so
        ' they map to Edit.
        Dim strClass As String = Me.GetPropertyString("Class")
        If strClass.StartsWith("STRING") Then
          strClass = "STRING"
        End If
        Return GetParameterStyle(strClass)
      End If
    End Get
  End Property

  ReadOnly Property Unit() As String Implements IGUIParameter.Unit
    Get
      Return MyBase.Unit
    End Get
  End Property


  ''' <summary>
  ''' Formatierten Wert aufgrund der Klassendefinition aufbauen.
  ''' </summary>
  ReadOnly Property GUIValue() As String Implements IGUIParameter.Value
    Get
      Return Me.GetClassDisplayValue()
    End Get
  End Property

  ''' <summary>
  ''' The persistent value is read from the navigation node by this parameter's name, not from the
  ''' parameter itself.
  ''' </summary>
  Default ReadOnly Property NodeValue(ByVal aNode As GUI.Interface.Remoting.IGUINavigationNode) As String Implements IGUIParameter.PersistentValue
    Get
      Return aNode.GetParameterPersistentValue(Me.Name)
    End Get
  End Property

  ReadOnly Property IsNumeric() As Boolean Implements IGUIParameter.IsNumeric
    Get
      Return MyBase.IsNumeric()
    End Get
  End Property

  ReadOnly Property DefaultValue() As String Implements IGUIParameter.DefaultValue
    Get
      Return MyBase.DefaultValue()
    End Get
  End Property

  ''' <summary>
  ''' Three-Wire API, Range maxValueAbsolute, SafeVariant
  ''' </summary>
  ReadOnly Property RangeMaxValueAbsolute() As String Implements IGUIParameter.RangeMaxValueAbsolute
    Get
      ' An unrestricted range has no absolute maximum, so Nothing is returned. Otherwise the bound
      ' is formatted by the class.
      If Me.Range.IsTotal Then
        Return Nothing
      End If
      Dim vAbs As CProcessValue = Me.Range.AbsoluteMax
      Return Me.GetClassDisplayValue(vAbs)
    End Get
  End Property

  ''' <summary>
  ''' Three-Wire API, Range minValueAbsolute, SafeVariant
  ''' </summary>
  Public ReadOnly Property RangeMinValueAbsolute() As String Implements IGUIParameter.RangeMinValueAbsolute
    Get
      If Me.Range.IsTotal Then
        Return Nothing
      End If
      Dim vAbs As CProcessValue = Me.Range.AbsoluteMin
      Return Me.GetClassDisplayValue(vAbs)
    End Get
  End Property


  ''' <summary>
  ''' An unrestricted range reports 0 intervals, which WriteRanges treats as "nothing to write".
  ''' </summary>
  ReadOnly Property RangeCount() As Integer Implements IGUIParameter.RangeCount
    Get
      If Me.Range.IsTotal Then
        Return 0
      End If
      Return Me.Range.Count
    End Get
  End Property

  ''' <summary>
  ''' Returns one display string per interval, with Nothing for an open bound. A minimum equal to
  ''' its type's minimum, for example Int32.MinValue, also counts as open.
  ''' </summary>
  ReadOnly Property RangeMinValues() As String() Implements IGUIParameter.RangeMinValues
    Get
      If Me.Range.IsTotal Then
        Return Nothing
      End If
      Dim values((Me.Range.Count) - 1) As String
      Dim i As Integer
      For i = 0 To Me.Range.Count - 1
        Dim value1 As CProcessValue = Me.Range.GetMin(i)
        If value1 Is Nothing OrElse value1.Equals(CProcessValue.MinValue(value1.DataType)) Then
          values(i) = Nothing
        Else
          values(i) = Me.GetClassDisplayValue(value1)
        End If
      Next
      Return values
    End Get
  End Property


  ReadOnly Property RangeMaxValues() As String() Implements IGUIParameter.RangeMaxValues
    Get
      If Me.Range.IsTotal Then
        Return Nothing
      End If
      Dim c As Integer = Me.Range.Count
      Dim values((c) - 1) As String
      Dim i As Integer
      For i = 0 To Me.Range.Count - 1
        Dim lValue As CProcessValue = Me.Range.GetMax(i)
        ' Same rule for upper bounds: a maximum equal to the type's maximum becomes Nothing.
        If lValue Is Nothing OrElse lValue.Equals(CProcessValue.MaxValue(lValue.DataType)) Then
          values(i) = Nothing
        Else
          values(i) = Me.GetClassDisplayValue(lValue)
        End If
      Next
      Return values
    End Get
  End Property


  ''' <summary>
  ''' The text is first mapped to a raw value through the class, so display texts of list entries
  ''' are range-checked as their raw values.
  ''' </summary>
  Function IsOutOfRange(ByVal aValue As String) As Boolean Implements IGUIParameter.IsOutOfRange
    Dim lnewValue As CProcessValue
    lnewValue = (Me.GetClassRawValue(aValue))
    Return Not Me.CheckRange(lnewValue)
  End Function


  ''' <summary>
  ''' This overload reports the state the base recorded for the current value and does not check any
  ''' text.
  ''' </summary>
  Function IsOutOfRange() As Boolean Implements IGUIParameter.IsOutOfRange
    Return MyBase.State.IsOutOfRange
  End Function


  ''' <summary>
  ''' Nur gültig bei Klasse String
  ''' </summary>
  ReadOnly Property TextLength() As Integer Implements IGUIParameter.TextLength
    Get
      ' The length is parsed from the "Class" property text.
      Dim t As String = Me.GetPropertyString("Class")
      Return CZenvitecParameterTable.ParseStringPrecision(t)
    End Get
  End Property


  ReadOnly Property ValueList() As String Implements IGUIParameter.ValueList
    Get
      Return MyBase.ValueList
    End Get
  End Property

  ReadOnly Property IsCommunicationError() As Boolean Implements IGUIParameter.IsCommunicationError
    Get
      If (Me.ErrorCode Is Nothing) Then
        Return False
      End If
      Return Me.ErrorCode.IsCommunicationError
    End Get
  End Property


  ReadOnly Property IsDeviceError() As Boolean Implements IGUIParameter.IsDeviceError
    Get
      If Me.ErrorCode Is Nothing Then
        Return False
      End If
      Return Me.ErrorCode.IsDeviceError
    End Get
  End Property


  ''' <summary>
  ''' Option, Default =false;
  ''' True, wenn der Wert vom DTM falsch ist
  ''' </summary>
  ''' <value>Return a boolean value. If true the parameter has a wrong value.</value>
  ReadOnly Property IsCommandError() As Boolean Implements IGUIParameter.IsCommandError
    Get
      If Me.ErrorCode Is Nothing Then
        Return False
      End If
      Return Me.ErrorCode.IsCommandError
    End Get
  End Property


  ReadOnly Property State() As ParameterState Implements IGUIParameter.State
    Get
      ' The checks run in priority order: command error, communication error, device error,
      ' invalid value, modified, unchanged. A command error and an invalid value both show as
      ' VariantError.
      If (Me.IsCommandError) Then
        Return ParameterState.VariantError
      End If

      If (Me.IsCommunicationError) Then
        Return ParameterState.CommunicationError
      End If

      If (Me.IsDeviceError) Then
        Return ParameterState.DeviceError
      End If

      If (MyBase.IsInvalid()) Then
        Return ParameterState.VariantError
      End If

      If (MyBase.IsModified()) Then
        Return ParameterState.Modified
      End If

      Return ParameterState.Unchanged
    End Get
  End Property


  ReadOnly Property StateErrorText() As String Implements IGUIParameter.StateErrorText
    Get
      Return MyBase.ErrorText()
    End Get
  End Property


  ReadOnly Property Source() As GUI.Interface.ParameterSource Implements IGUIParameter.Source
    Get
      ' Exposes the base's recorded source in GUI terms; ReadFromPropBag and WriteToPropBag set it
      ' to File.
      Return IParamSourceToGUIParamSource(MyBase.ParameterSource)
    End Get
  End Property


  ReadOnly Property Help() As String Implements IGUIParameter.Help
    Get
      ' The help text is the "Comment" property, which WriteToDocVariable also writes as the
      ' descriptor.
      Return Me.GetPropertyString("Comment")
    End Get
  End Property
  ''' <summary>
  ''' Three-Wire API
  ''' </summary>
  ReadOnly Property ToolTipText(ByVal aNode As GUI.Interface.Remoting.IGUINavigationNode) As String Implements IGUIParameter.ToolTipText
    Get
      Return aNode.ToolTipText(Me.Name)
    End Get
  End Property


  Function DoPreEdit(ByVal astrClient As String) As Boolean Implements IGUIParameter.DoPreEdit
    Return MyBase.DoPreEdit(astrClient)
  End Function
  Function DoPostEdit(ByVal astrClient As String) As Boolean Implements IGUIParameter.DoPostEdit
    Return MyBase.DoPostEdit(astrClient)
  End Function

  ''' <summary>
  ''' Externe Control Interface holen:
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetExternalControl() As GUI.Interface.Remoting.IGUIExternalControl Implements IGUIParameter.GetExternalControl
    ' Each call creates a new wrapper around the external control dependency.
    Return New CDtmExternalControl(Me.GetExternalControlDepend)
  End Function

  ReadOnly Property ValueIconIndex() As Integer Implements IGUIParameter.ValueIconIndex
    Get
      Return Me.IconIndex
    End Get
  End Property


  ''' <summary>
  ''' Implements GUI.Interface.Remoting.IGUIParameter.ParameterIconIndex
  ''' </summary>
  ReadOnly Property ParameterIconIndex() As Integer Implements IGUIParameter.ParameterIconIndex
    Get
      ' Returns -1 when "PARAMETER_ICON" cannot be read as an Int32.
      Dim index As Integer
      If Me.GetPropertyValue("PARAMETER_ICON", TypeCode.Int32).GetValue(index) Then
        Return index
      End If
      Return (-1)
    End Get
  End Property


  ReadOnly Property IsInvalidModified() As Boolean Implements IGUIParameter.IsInvalidModified
    Get
      Return MyBase.IsInvalidModified()
    End Get
  End Property


  ReadOnly Property IsUpperCase() As Boolean Implements IGUIParameter.IsUpperCase
    Get
      ' Reports True only if the range has intervals and every bound is a string lying within the
      ' shared "A..Z" range. Example: "A..F" gives True, while "0..9" or an empty range gives
      ' False.
      Dim lRange As CProcessRange = Me.Range
      If lRange.Count = 0 Then
        Return False
      End If

      Dim i As Integer
      For i = 0 To Me.Range.Count - 1 Step 1
        Dim min As CProcessValue = lRange.GetMin(i)
        Dim max As CProcessValue = lRange.GetMax(i)
        ' Any interval with a non-string bound ends the check with False.
        If (Not min.DataType = TypeCode.String Or Not max.DataType = TypeCode.String) Then
          Return False
        End If
        ' Both ends must lie inside A..Z, so a range like "A..z" fails on its upper bound.
        If ((Not m_UpperCase.IsBetween(min)) Or (Not m_UpperCase.IsBetween(max))) Then
          Return False
        End If
      Next
      Return True
    End Get
  End Property

#Region "Three-Wire API Parameter"
  ReadOnly Property ProtectedByEdit() As Boolean Implements IGUIParameter.ProtectedByEdit
    Get
      Return MyBase.ProtectedByEdit()
    End Get
  End Property

  Sub SetProtectedByEdit(ByVal abValue As Boolean) Implements IGUIParameter.SetProtectedByEdit
    ' Sets the base flag that the ProtectedByEdit property returns.
    MyBase.ProtectedByEdit = abValue
  End Sub
#End Region

#End Region
  ''' <summary>
  ''' Retrieve a "self clone"
  ''' </summary>
  ''' <param name="aProvider">Clone provider services</param>
  ''' <returns>A self clone of this object ( <see cref="aProvider"/>)</returns>
  Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
    ' Cloning goes through the protected constructor so that the server context is carried over
    ' via the provider.
    Return New CDtmParameter(Me, aProvider)
  End Function
End Class
