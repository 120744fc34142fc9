Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Globalization
Imports System.Linq

''' <summary>
''' XML services of the runtime: the form templates of the XMLData folders and the DOM helpers
''' the FDT documents are built and read with.
''' </summary>
''' <remarks>
''' A form is an XML file named &lt;form&gt;.xml in XMLFormPath (the DTM's own forms) or in
''' SharedXMLFormPath (the runtime's shared forms). A form variable is written $(name). A
''' variable inside an attribute value marks that attribute; any other variable marks the
''' innermost element around it. ReplaceXMLFormTag fills a variable, the Extract functions cut out
''' the marked attribute or element, and the Process functions fill, drop or repeat them.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTXmlHelpers

#Region "Sub types"

    ''' <summary>
    ''' An object that is read from an XML node and written into a form fragment.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IRTXmlNodeReader
        Sub ReadFromNode(ByVal aNode As XmlNode, ByVal aXMLHelpers As CRTXmlHelpers)
        Sub FillIntoXMLFrag(ByRef aXmlFrag As String, ByVal aXMLHelpers As CRTXmlHelpers)
    End Interface

    ''' <summary>
    ''' Raised for missing forms, nodes and attributes and for XML that cannot be parsed. It is an
    ''' ApplicationException, which the XML producers catch and log.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRTXmlException
        Inherits ApplicationException

        Public Sub New(ByVal aMessage As String)
            MyBase.New(aMessage)
        End Sub

        Public Sub New(ByVal aMessage As String, ByVal aInnerException As Exception)
            MyBase.New(aMessage, aInnerException)
        End Sub
    End Class

#End Region

    Private Const FORM_VARIABLE_START As String = "$("
    Private Const FORM_VARIABLE_END As String = ")"
    Private Const FORM_FILE_EXTENSION As String = ".xml"

    Private m_AppPath As String = String.Empty
    Private m_XMLFormPath As String = String.Empty
    Private m_SharedXMLFormPath As String = String.Empty
    Private m_AppDataPath As String = String.Empty

    Public Sub New()
    End Sub

#Region "Paths"

    ''' <summary>
    ''' Folders are kept with a trailing separator, so both Path.Combine and plain concatenation
    ''' of a file name give the file's path.
    ''' </summary>
    Private Shared Function SupplyTrailingSeparator(ByVal aPath As String) As String
        If String.IsNullOrEmpty(aPath) Then Return String.Empty
        If aPath.EndsWith(Path.DirectorySeparatorChar) OrElse aPath.EndsWith(Path.AltDirectorySeparatorChar) OrElse aPath.EndsWith("\") Then
            Return aPath
        End If
        Return aPath & Path.DirectorySeparatorChar
    End Function

    Public Property AppPath() As String
        Get
            Return m_AppPath
        End Get
        Set(ByVal value As String)
            m_AppPath = SupplyTrailingSeparator(value)
        End Set
    End Property

    Public Property XMLFormPath() As String
        Get
            Return m_XMLFormPath
        End Get
        Set(ByVal value As String)
            m_XMLFormPath = SupplyTrailingSeparator(value)
        End Set
    End Property

    Public Property SharedXMLFormPath() As String
        Get
            Return m_SharedXMLFormPath
        End Get
        Set(ByVal value As String)
            m_SharedXMLFormPath = SupplyTrailingSeparator(value)
        End Set
    End Property

    Public Property AppDataPath() As String
        Get
            Return m_AppDataPath
        End Get
        Set(ByVal value As String)
            m_AppDataPath = SupplyTrailingSeparator(value)
        End Set
    End Property

#End Region

#Region "Forms"

    ''' <summary>
    ''' Returns the text of the form aFormName (a name, or a file name with extension, relative or
    ''' full), looked up first in XMLFormPath, then in
    ''' SharedXMLFormPath. A missing mandatory form raises CRTXmlException; a missing optional one
    ''' gives Nothing. Without an encoding the file's own byte order mark decides (UTF-8 default).
    ''' </summary>
    Public Function GetInstanceXMLForm(ByVal aFormName As String, Optional ByVal aMandatory As Boolean = True, Optional ByVal aEncoding As Encoding = Nothing) As String
        Dim FileName As String = aFormName
        If Not Path.HasExtension(FileName) Then FileName &= FORM_FILE_EXTENSION
        If Path.IsPathRooted(FileName) AndAlso File.Exists(FileName) Then
            Return If(aEncoding Is Nothing, File.ReadAllText(FileName), File.ReadAllText(FileName, aEncoding))
        End If
        For Each Folder As String In New String() {m_XMLFormPath, m_SharedXMLFormPath}
            If Folder.Length > 0 Then
                Dim FormFile As String = Path.Combine(Folder, FileName)
                If File.Exists(FormFile) Then
                    If aEncoding Is Nothing Then
                        Return File.ReadAllText(FormFile)
                    Else
                        Return File.ReadAllText(FormFile, aEncoding)
                    End If
                End If
            End If
        Next
        If aMandatory Then
            Throw New CRTXmlException(String.Format("XML form '{0}' not found in '{1}' or '{2}'.", aFormName, m_XMLFormPath, m_SharedXMLFormPath))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the next form variable $(name) at or after aStart. aStartIdx receives the index of
    ''' the "$", aEndIdx the index just after the closing bracket.
    ''' </summary>
    Public Shared Function GetNextFormVariable(ByVal aXmlFrag As String, ByVal aStart As Integer, ByRef aName As String, ByRef aStartIdx As Integer, ByRef aEndIdx As Integer) As Boolean
        If aXmlFrag Is Nothing OrElse aStart < 0 OrElse aStart >= aXmlFrag.Length Then Return False
        Dim StartIdx As Integer = aXmlFrag.IndexOf(FORM_VARIABLE_START, aStart, StringComparison.Ordinal)
        If StartIdx < 0 Then Return False
        Dim EndIdx As Integer = aXmlFrag.IndexOf(FORM_VARIABLE_END, StartIdx + FORM_VARIABLE_START.Length, StringComparison.Ordinal)
        If EndIdx < 0 Then Return False
        aName = aXmlFrag.Substring(StartIdx + FORM_VARIABLE_START.Length, EndIdx - StartIdx - FORM_VARIABLE_START.Length)
        aStartIdx = StartIdx
        aEndIdx = EndIdx + FORM_VARIABLE_END.Length
        Return True
    End Function

    Private Shared Function FormVariable(ByVal aTag As String) As String
        Return FORM_VARIABLE_START & aTag & FORM_VARIABLE_END
    End Function

    ''' <summary>
    ''' Text form of a value in FDT XML: booleans "1"/"0", bytes as hex text, dates without time
    ''' as yyyy-MM-dd, times in RFC1123 form, numbers invariant. Nothing gives "".
    ''' </summary>
    Public Function ValueToString(ByVal aValue As Object) As String
        If aValue Is Nothing OrElse TypeOf aValue Is DBNull Then Return String.Empty
        If TypeOf aValue Is String Then Return CStr(aValue)
        If TypeOf aValue Is Boolean Then Return If(CBool(aValue), "1", "0")
        If TypeOf aValue Is Byte() Then Return CRTConvStr.ByteArrayToHexStr(CType(aValue, Byte()))
        If TypeOf aValue Is Date Then
            Dim DateValue As Date = CDate(aValue)
            If DateValue.TimeOfDay = TimeSpan.Zero Then
                Return DateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
            Return DateValue.ToString("R", CultureInfo.InvariantCulture)
        End If
        If TypeOf aValue Is [Enum] Then Return Convert.ToInt64(aValue, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        If TypeOf aValue Is IFormattable Then Return CType(aValue, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Return aValue.ToString()
    End Function

    Private Shared Function EncodeXmlText(ByVal aText As String) As String
        Return aText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
    End Function

    ''' <summary>
    ''' Replaces every $(aTag) by the value's text. With aEncode the text is escaped for XML;
    ''' without, the value is inserted as an XML fragment.
    ''' </summary>
    Public Sub ReplaceXMLFormTag(ByRef aXmlFrag As String, ByVal aTag As String, ByVal aValue As Object, Optional ByVal aEncode As Boolean = True)
        If aXmlFrag Is Nothing Then Return
        Dim Text As String = ValueToString(aValue)
        If aEncode Then Text = EncodeXmlText(Text)
        aXmlFrag = aXmlFrag.Replace(FormVariable(aTag), Text)
    End Sub

    ''' <summary>
    ''' Fills the attribute marked by aTag, or cuts it out when aValue is Nothing.
    ''' </summary>
    Public Sub ProcessXMLFormTagAttribute(ByRef aXmlFrag As String, ByVal aTag As String, ByVal aValue As Object)
        If aValue Is Nothing Then
            Dim Position As Integer
            Do
                ExtractXMLFormTaggedAttribute(aXmlFrag, aTag, Position)
            Loop While Position >= 0
        Else
            ReplaceXMLFormTag(aXmlFrag, aTag, aValue, True)
        End If
    End Sub

    ''' <summary>
    ''' Cuts the attribute whose value holds $(aTag) out of the fragment and returns it.
    ''' aPosition receives where it stood, or -1 when there is none.
    ''' </summary>
    Public Function ExtractXMLFormTaggedAttribute(ByRef aXmlFrag As String, ByVal aTag As String, ByRef aPosition As Integer) As String
        aPosition = -1
        If aXmlFrag Is Nothing Then Return String.Empty
        Dim Search As Integer = 0
        Do
            Dim VarIdx As Integer = aXmlFrag.IndexOf(FormVariable(aTag), Search, StringComparison.Ordinal)
            If VarIdx < 0 Then Return String.Empty
            Dim AttrStart As Integer, AttrEnd As Integer
            If FindEnclosingAttribute(aXmlFrag, VarIdx, AttrStart, AttrEnd) Then
                Dim Attribute As String = aXmlFrag.Substring(AttrStart, AttrEnd - AttrStart)
                aXmlFrag = aXmlFrag.Remove(AttrStart, AttrEnd - AttrStart)
                aPosition = AttrStart
                Return Attribute.Trim()
            End If
            Search = VarIdx + 1
        Loop
    End Function

    ''' <summary>
    ''' Cuts the element marked by $(aTag) out of the fragment and returns it. aPosition receives
    ''' where it stood, or -1 when there is none.
    ''' </summary>
    Public Function ExtractXMLFormTaggedElement(ByRef aXmlFrag As String, ByVal aTag As String, ByRef aPosition As Integer) As String
        aPosition = -1
        If aXmlFrag Is Nothing Then Return String.Empty
        Dim VarIdx As Integer = aXmlFrag.IndexOf(FormVariable(aTag), StringComparison.Ordinal)
        If VarIdx < 0 Then Return String.Empty
        Dim ElemStart As Integer, ElemEnd As Integer
        If Not FindEnclosingElement(aXmlFrag, VarIdx, ElemStart, ElemEnd) Then Return String.Empty
        Dim Element As String = aXmlFrag.Substring(ElemStart, ElemEnd - ElemStart)
        aXmlFrag = aXmlFrag.Remove(ElemStart, ElemEnd - ElemStart)
        aPosition = ElemStart
        Return Element
    End Function

    ''' <summary>
    ''' Repeats the element marked by aTag once per entry. An IRTXmlNodeReader entry fills its copy
    ''' itself, any other entry replaces the variable. No entries remove the element.
    ''' </summary>
    Public Sub ProcessXMLFormTagElementArray(ByRef aXmlFrag As String, ByVal aTag As String, ByVal aArray As IEnumerable)
        Dim Position As Integer
        Dim Pattern As String = ExtractXMLFormTaggedElement(aXmlFrag, aTag, Position)
        If Position < 0 Then Return
        Dim Result As New StringBuilder
        If aArray IsNot Nothing Then
            For Each Item As Object In aArray
                Dim Copy As String = Pattern
                If TypeOf Item Is IRTXmlNodeReader Then
                    CType(Item, IRTXmlNodeReader).FillIntoXMLFrag(Copy, Me)
                Else
                    ReplaceXMLFormTag(Copy, aTag, Item, True)
                End If
                Result.Append(Copy)
            Next
        End If
        aXmlFrag = aXmlFrag.Insert(Position, Result.ToString())
    End Sub

    Public Sub ProcessXMLFormTagElementArray(Of T)(ByRef aXmlFrag As String, ByVal aTag As String, ByVal aArray As T())
        ProcessXMLFormTagElementArray(aXmlFrag, aTag, CType(aArray, IEnumerable))
    End Sub

    ''' <summary>
    ''' Repeats the element marked by aTag once per value of a list, or once for a single value.
    ''' Nothing removes the element.
    ''' </summary>
    Public Sub ProcessXMLFormTagElementList(ByRef aXmlFrag As String, ByVal aTag As String, ByVal aValues As Object)
        Dim Values As IEnumerable
        If aValues Is Nothing Then
            Values = New Object() {}
        ElseIf TypeOf aValues Is IEnumerable AndAlso Not TypeOf aValues Is String AndAlso Not TypeOf aValues Is Byte() Then
            Values = CType(aValues, IEnumerable)
        Else
            Values = New Object() {aValues}
        End If
        Dim Position As Integer
        Dim Pattern As String = ExtractXMLFormTaggedElement(aXmlFrag, aTag, Position)
        If Position < 0 Then Return
        Dim Result As New StringBuilder
        For Each Item As Object In Values
            Dim Copy As String = Pattern
            ReplaceXMLFormTag(Copy, aTag, Item, True)
            Result.Append(Copy)
        Next
        aXmlFrag = aXmlFrag.Insert(Position, Result.ToString())
    End Sub

    ''' <summary>
    ''' Finds the attribute (with its leading white space) whose quoted value contains aPos.
    ''' </summary>
    Private Shared Function FindEnclosingAttribute(ByVal aXml As String, ByVal aPos As Integer, ByRef aStart As Integer, ByRef aEnd As Integer) As Boolean
        Dim TagOpen As Integer = aXml.LastIndexOf("<"c, aPos)
        If TagOpen < 0 Then Return False
        Dim TagClose As Integer = aXml.LastIndexOf(">"c, aPos)
        If TagClose > TagOpen Then Return False
        ' Walk the start tag's attributes up to aPos.
        Dim i As Integer = TagOpen + 1
        While i < aXml.Length AndAlso Not Char.IsWhiteSpace(aXml(i)) AndAlso aXml(i) <> ">"c AndAlso aXml(i) <> "/"c
            i += 1
        End While
        While i < aXml.Length
            Dim AttrStart As Integer = i
            While i < aXml.Length AndAlso Char.IsWhiteSpace(aXml(i))
                i += 1
            End While
            If i >= aXml.Length OrElse aXml(i) = ">"c OrElse aXml(i) = "/"c Then Return False
            Dim EqIdx As Integer = aXml.IndexOf("="c, i)
            If EqIdx < 0 Then Return False
            Dim QuoteIdx As Integer = EqIdx + 1
            While QuoteIdx < aXml.Length AndAlso Char.IsWhiteSpace(aXml(QuoteIdx))
                QuoteIdx += 1
            End While
            If QuoteIdx >= aXml.Length Then Return False
            Dim Quote As Char = aXml(QuoteIdx)
            Dim QuoteEnd As Integer = aXml.IndexOf(Quote, QuoteIdx + 1)
            If QuoteEnd < 0 Then Return False
            If aPos > QuoteIdx AndAlso aPos < QuoteEnd Then
                aStart = AttrStart
                aEnd = QuoteEnd + 1
                Return True
            End If
            i = QuoteEnd + 1
            If i > aPos Then Return False
        End While
        Return False
    End Function

    ''' <summary>
    ''' Finds the innermost element around aPos: the element whose start tag holds aPos, or else
    ''' the element whose content holds it. aEnd is the index just after the element.
    ''' </summary>
    Private Shared Function FindEnclosingElement(ByVal aXml As String, ByVal aPos As Integer, ByRef aStart As Integer, ByRef aEnd As Integer) As Boolean
        Dim OpenElements As New Stack(Of Integer)
        Dim Found As Integer = -1
        Dim i As Integer = 0
        While i < aXml.Length
            Dim Lt As Integer = aXml.IndexOf("<"c, i)
            If Lt < 0 Then Exit While
            If Found < 0 AndAlso Lt > aPos Then
                ' aPos lies in content: the innermost open element holds it.
                If OpenElements.Count = 0 Then Return False
                Found = OpenElements.Peek()
                Exit While
            End If
            Dim TagEnd As Integer = SkipMarkup(aXml, Lt)
            If TagEnd < 0 Then Return False
            If aXml.Substring(Lt).StartsWith("</") Then
                If OpenElements.Count > 0 Then OpenElements.Pop()
            ElseIf IsElementStart(aXml, Lt) Then
                Dim SelfClosing As Boolean = aXml(TagEnd - 2) = "/"c
                If aPos > Lt AndAlso aPos < TagEnd Then
                    Found = Lt
                    If SelfClosing Then
                        aStart = Lt
                        aEnd = TagEnd
                        Return True
                    End If
                    Exit While
                End If
                If Not SelfClosing Then OpenElements.Push(Lt)
            End If
            i = TagEnd
        End While
        If Found < 0 Then
            If OpenElements.Count = 0 Then Return False
            Found = OpenElements.Peek()
        End If
        ' Find the end of the element starting at Found.
        Dim Depth As Integer = 0
        i = Found
        While i < aXml.Length
            Dim Lt As Integer = aXml.IndexOf("<"c, i)
            If Lt < 0 Then Return False
            Dim TagEnd As Integer = SkipMarkup(aXml, Lt)
            If TagEnd < 0 Then Return False
            If aXml.Substring(Lt).StartsWith("</") Then
                Depth -= 1
                If Depth = 0 Then
                    aStart = Found
                    aEnd = TagEnd
                    Return True
                End If
            ElseIf IsElementStart(aXml, Lt) Then
                If aXml(TagEnd - 2) = "/"c Then
                    If Depth = 0 Then
                        aStart = Found
                        aEnd = TagEnd
                        Return True
                    End If
                Else
                    Depth += 1
                End If
            End If
            i = TagEnd
        End While
        Return False
    End Function

    Private Shared Function IsElementStart(ByVal aXml As String, ByVal aLt As Integer) As Boolean
        Return aLt + 1 < aXml.Length AndAlso aXml(aLt + 1) <> "!"c AndAlso aXml(aLt + 1) <> "?"c AndAlso aXml(aLt + 1) <> "/"c
    End Function

    ''' <summary>
    ''' Returns the index just after the markup starting at aLt (tag, comment, CDATA or processing
    ''' instruction); quoted attribute values may hold "&gt;".
    ''' </summary>
    Private Shared Function SkipMarkup(ByVal aXml As String, ByVal aLt As Integer) As Integer
        Dim Rest As String = aXml.Substring(aLt)
        Dim Close As Integer
        If Rest.StartsWith("<!--") Then
            Close = aXml.IndexOf("-->", aLt + 4, StringComparison.Ordinal)
            Return If(Close < 0, -1, Close + 3)
        ElseIf Rest.StartsWith("<![CDATA[") Then
            Close = aXml.IndexOf("]]>", aLt + 9, StringComparison.Ordinal)
            Return If(Close < 0, -1, Close + 3)
        ElseIf Rest.StartsWith("<?") Then
            Close = aXml.IndexOf("?>", aLt + 2, StringComparison.Ordinal)
            Return If(Close < 0, -1, Close + 2)
        End If
        Dim Quote As Char = Nothing
        For i As Integer = aLt + 1 To aXml.Length - 1
            Dim c As Char = aXml(i)
            If Quote <> Nothing Then
                If c = Quote Then Quote = Nothing
            ElseIf c = """"c OrElse c = "'"c Then
                Quote = c
            ElseIf c = ">"c Then
                Return i + 1
            End If
        Next
        Return -1
    End Function

#End Region

#Region "DOM"

    ''' <summary>
    ''' Parses aXml. Unparsable text raises CRTXmlException.
    ''' </summary>
    Public Function CreateDocFromXML(ByVal aXml As String, Optional ByVal aPreserveWhitespace As Boolean = False) As XmlDocument
        Dim Doc As New XmlDocument
        Doc.PreserveWhitespace = aPreserveWhitespace
        Try
            Doc.LoadXml(aXml)
        Catch ex As XmlException
            Throw New CRTXmlException(ex.Message, ex)
        Catch ex As ArgumentNullException
            Throw New CRTXmlException("No XML given.", ex)
        End Try
        Return Doc
    End Function

    ''' <summary>
    ''' The prefixes of a document. A prefix that the document does not declare stands for a
    ''' namespace of its own that no node of the document is in, so a path through it selects
    ''' nothing: an optional element that the writer left out together with its prefix, as the
    ''' application id of a function call.
    ''' </summary>
    Private Class CDocumentNamespaceManager
        Inherits XmlNamespaceManager

        Public Sub New(ByVal aNameTable As XmlNameTable)
            MyBase.New(aNameTable)
        End Sub

        Public Overrides Function LookupNamespace(ByVal aPrefix As String) As String
            Dim strNamespace As String = MyBase.LookupNamespace(aPrefix)
            If strNamespace Is Nothing Then Return "undeclared:" & aPrefix
            Return strNamespace
        End Function
    End Class

    ''' <summary>
    ''' A namespace manager knowing every prefix declared in the node's document.
    ''' </summary>
    Private Shared Function CreateNamespaceManager(ByVal aNode As XmlNode) As XmlNamespaceManager
        Dim Doc As XmlDocument = If(TypeOf aNode Is XmlDocument, CType(aNode, XmlDocument), aNode.OwnerDocument)
        Dim Mgr As New CDocumentNamespaceManager(Doc.NameTable)
        If Doc Is Nothing OrElse Doc.DocumentElement Is Nothing Then Return Mgr
        Dim Elements As New ArrayList
        Elements.Add(Doc.DocumentElement)
        Elements.AddRange(Doc.DocumentElement.GetElementsByTagName("*").Cast(Of Object)().ToArray())
        For Each Element As XmlElement In Elements
            For Each Attr As XmlAttribute In Element.Attributes
                If Attr.Prefix = "xmlns" AndAlso Not Mgr.HasNamespace(Attr.LocalName) Then
                    Mgr.AddNamespace(Attr.LocalName, Attr.Value)
                End If
            Next
        Next
        Return Mgr
    End Function

    Public Function SelectNodes(ByVal aNode As XmlNode, ByVal aXPath As String, Optional ByVal aMandatory As Boolean = True, Optional ByVal aNamespaceManager As XmlNamespaceManager = Nothing) As XmlNodeList
        If aNode Is Nothing Then Throw New CRTXmlException(String.Format("No node to select '{0}' from.", aXPath))
        If aNamespaceManager Is Nothing Then aNamespaceManager = CreateNamespaceManager(aNode)
        Dim Nodes As XmlNodeList
        Try
            Nodes = aNode.SelectNodes(aXPath, aNamespaceManager)
        Catch ex As System.Xml.XPath.XPathException
            Throw New CRTXmlException(ex.Message, ex)
        End Try
        If aMandatory AndAlso Nodes.Count = 0 Then
            Throw New CRTXmlException(String.Format("Node '{0}' not found below '{1}'.", aXPath, aNode.Name))
        End If
        Return Nodes
    End Function

    Public Function SelectSingleNode(ByVal aNode As XmlNode, ByVal aXPath As String, Optional ByVal aMandatory As Boolean = False, Optional ByVal aNamespaceManager As XmlNamespaceManager = Nothing) As XmlNode
        If aNode Is Nothing Then Throw New CRTXmlException(String.Format("No node to select '{0}' from.", aXPath))
        If aNamespaceManager Is Nothing Then aNamespaceManager = CreateNamespaceManager(aNode)
        Dim Node As XmlNode
        Try
            Node = aNode.SelectSingleNode(aXPath, aNamespaceManager)
        Catch ex As System.Xml.XPath.XPathException
            Throw New CRTXmlException(ex.Message, ex)
        End Try
        If aMandatory AndAlso Node Is Nothing Then
            Throw New CRTXmlException(String.Format("Node '{0}' not found below '{1}'.", aXPath, aNode.Name))
        End If
        Return Node
    End Function

    ''' <summary>
    ''' The attribute's value: by its qualified name, or with a namespace by its local name in
    ''' that namespace (an attribute of the plain name also counts). A missing mandatory attribute
    ''' raises CRTXmlException; a missing optional one gives Nothing.
    ''' </summary>
    Public Function ReadAttribute(ByVal aName As String, ByVal aNode As XmlNode, Optional ByVal aNamespaceURI As String = Nothing, Optional ByVal aMandatory As Boolean = True) As String
        Dim Attr As XmlNode = Nothing
        If aNode IsNot Nothing AndAlso aNode.Attributes IsNot Nothing Then
            If Not String.IsNullOrEmpty(aNamespaceURI) Then
                Attr = aNode.Attributes.GetNamedItem(aName.Substring(aName.IndexOf(":"c) + 1), aNamespaceURI)
            End If
            If Attr Is Nothing Then Attr = aNode.Attributes.GetNamedItem(aName)
        End If
        If Attr Is Nothing Then
            If aMandatory Then
                Throw New CRTXmlException(String.Format("Attribute '{0}' missing at '{1}'.", aName, If(aNode Is Nothing, "", aNode.Name)))
            End If
            Return Nothing
        End If
        Return Attr.Value
    End Function

    ''' <summary>The attribute of each node (Nothing where a node has none).</summary>
    Public Function ReadAttributeArray(ByVal aName As String, ByVal aNodes As XmlNodeList, Optional ByVal aNamespaceURI As String = Nothing) As Object()
        Dim Values(aNodes.Count - 1) As Object
        For i As Integer = 0 To aNodes.Count - 1
            Values(i) = ReadAttribute(aName, aNodes.Item(i), aNamespaceURI, False)
        Next
        Return Values
    End Function

    ''' <summary>
    ''' An array of aType (an IRTXmlNodeReader), one entry read from each node.
    ''' </summary>
    Public Function ReadElementArray(ByVal aType As Type, ByVal aNodes As XmlNodeList) As Array
        Dim Result As Array = Array.CreateInstance(aType, aNodes.Count)
        For i As Integer = 0 To aNodes.Count - 1
            Dim Item As IRTXmlNodeReader = CType(Activator.CreateInstance(aType), IRTXmlNodeReader)
            Item.ReadFromNode(aNodes.Item(i), Me)
            Result.SetValue(Item, i)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The namespace of a new node: the one given, else the prefix's namespace for a prefixed
    ''' name, else the parent's default namespace for an element and none for an attribute.
    ''' </summary>
    Private Shared Function NamespaceFor(ByVal aName As String, ByVal aContext As XmlNode, ByVal aNamespaceURI As String, ByVal aIsAttribute As Boolean) As String
        If Not String.IsNullOrEmpty(aNamespaceURI) Then Return aNamespaceURI
        Dim Colon As Integer = aName.IndexOf(":"c)
        If Colon < 0 Then
            If aIsAttribute Then Return String.Empty
            Return aContext.GetNamespaceOfPrefix(String.Empty)
        End If
        Return aContext.GetNamespaceOfPrefix(aName.Substring(0, Colon))
    End Function

    ''' <summary>
    ''' Appends an element. Without a namespace, a prefixed name takes the prefix's namespace and
    ''' a plain name the parent's default namespace.
    ''' </summary>
    Public Function AddElement(ByVal aName As String, ByVal aParent As XmlNode, Optional ByVal aNamespaceURI As String = Nothing) As XmlElement
        Dim Doc As XmlDocument = If(TypeOf aParent Is XmlDocument, CType(aParent, XmlDocument), aParent.OwnerDocument)
        Dim Element As XmlElement = Doc.CreateElement(aName, NamespaceFor(aName, aParent, aNamespaceURI, False))
        aParent.AppendChild(Element)
        Return Element
    End Function

    ''' <summary>
    ''' Sets an attribute to the value's text (see ValueToString).
    ''' </summary>
    Public Function AddAttribute(ByVal aName As String, ByVal aValue As Object, ByVal aElement As XmlElement, Optional ByVal aNamespaceURI As String = Nothing) As XmlAttribute
        Dim Attr As XmlAttribute
        If aName = "xmlns" Then
            Attr = aElement.OwnerDocument.CreateAttribute(aName, "http://www.w3.org/2000/xmlns/")
        Else
            Attr = aElement.OwnerDocument.CreateAttribute(aName, NamespaceFor(aName, aElement, aNamespaceURI, True))
        End If
        Attr.Value = ValueToString(aValue)
        aElement.Attributes.SetNamedItem(Attr)
        Return Attr
    End Function

    Public Sub RemoveSingleNode(ByVal aXPath As String, ByVal aNode As XmlNode)
        Dim Node As XmlNode = SelectSingleNode(aNode, aXPath, False, Nothing)
        If Node IsNot Nothing Then RemoveAnyXmlNode(Node)
    End Sub

    Public Sub RemoveNodes(ByVal aXPath As String, ByVal aNode As XmlNode)
        Dim Nodes As New ArrayList
        For Each Node As XmlNode In SelectNodes(aNode, aXPath, False, Nothing)
            Nodes.Add(Node)
        Next
        For Each Node As XmlNode In Nodes
            RemoveAnyXmlNode(Node)
        Next
    End Sub

    ''' <summary>
    ''' Removes an attribute from its element or any other node from its parent.
    ''' </summary>
    Public Shared Sub RemoveAnyXmlNode(ByVal aNode As XmlNode)
        If aNode Is Nothing Then Return
        If TypeOf aNode Is XmlAttribute Then
            Dim Attr As XmlAttribute = CType(aNode, XmlAttribute)
            If Attr.OwnerElement IsNot Nothing Then Attr.OwnerElement.RemoveAttributeNode(Attr)
        ElseIf aNode.ParentNode IsNot Nothing Then
            aNode.ParentNode.RemoveChild(aNode)
        End If
    End Sub

#End Region

End Class
