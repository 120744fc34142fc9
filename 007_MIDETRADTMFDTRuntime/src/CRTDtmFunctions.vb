' Produces the DTM function list XML from an instance form and caches a CRTFunctionInfo for each
' function that has a Status element, keyed by numeric function id. Each such function can be
' filtered for the current operation phase. A filter comes from the EnumeratedFunctionFilter
' delegate first, or else from the table filled by SetFunctionFilter under a "name::phase" key. A
' filter either deletes the function element or rewrites its Status attributes from status flags.
' For FDT 1.2.1 the configured DefaultFunctionID is written into the document when that function
' stays present and enabled. For older versions the defaultFunctionId and moduleId attributes are
' dropped and application ids are mapped to their FDT 1.2 form. GetCachedFunctionInfo reflects
' only the most recent CreateXML call.
Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Xml.XPath
Imports System.Runtime.InteropServices

<ComVisible(False)> Public Class CRTDtmFunctions
    ''' <summary>
    ''' Bit flags combined with Or. CreateXML writes only the five bits from fsfToggle to
    ''' fsfSeparator into Status attributes, so Secured never reaches the XML.
    ''' </summary>
    <ComVisible(False)> Public Enum RTFunctionStatusFlags As Integer
        fsfNone = &H0
        fsfToggle = &H1
        fsfChecked = &H2
        fsfEnabled = &H4
        fsfHidden = &H8
        fsfSeparator = &H10
        ''' <summary>The function needs a licence; it has no status attribute of its own.</summary>
        Secured = &H20
        ' Other spellings: Demo is the plain available (enabled) function, Hide hidden, and
        ' RTInHibitedByApplication no flag at all (disabled).
        Demo = fsfEnabled
        Hide = fsfHidden
        RTInHibitedByApplication = fsfNone
    End Enum

    ''' <summary>
    ''' A filter that keeps the function, with only the toggle bit set, unless changed.
    ''' </summary>
    <ComVisible(False)> Public Class CRTFunctionFilter
        Public bRemove As Boolean = False
        Public nStatusFlags As MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions.RTFunctionStatusFlags = RTFunctionStatusFlags.fsfToggle
    End Class

    <ComVisible(False)> Public Class CRTFunctionInfo
        Public Name As String
        Public FunctionId As Integer
        ''' <summary>
        ''' Bitwise Or of every application id found below the function element; it starts at
        ''' faiNone.
        ''' </summary>
        Public ApplicationId As CRTFunctionCall.RTFdtApplicationId
        Public IsStandard As Boolean ' an FDT standard function
        Public Printable As Boolean
        Public Resizable As Boolean
        Public HasGui As Boolean
    End Class

    ''' <summary>
    ''' The callback runs for each named function during CreateXML. Returning Nothing falls back to
    ''' the filter table.
    ''' </summary>
    Public Delegate Function DEnumeratedFunctionFilter(ByVal aOpPhase As MIDETRA.DTM.FDT.Runtime.CRTOperationPhase.RTDtmOperationPhase, ByVal aFunctionName As String, ByVal aFunctionNode As XmlElement) As MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions.CRTFunctionFilter
    ''' <summary>
    ''' Compared against FunctionId.ToString, so it must be in plain decimal form: "7" matches
    ''' function 7, "07" never does.
    ''' </summary>
    Private m_DefaultFunctionId As String = String.Empty
    ''' <summary>
    ''' Maps a key built by BuildFunctionFilterKey to a CRTFunctionFilter. One filter object is
    ''' shared by every phase key created in the same SetFunctionFilter call.
    ''' </summary>
    Private m_Filters As New Hashtable
    ''' <summary>
    ''' Function id to CRTFunctionInfo. It is cleared at the start of each CreateXML, and
    ''' Hashtable.Add raises ArgumentException if the form repeats a function id.
    ''' </summary>
    Private m_Functions As New Hashtable
    Private m_EnumeratedFunctionFilterDelegate As DEnumeratedFunctionFilter = Nothing

    ''' <summary>
    ''' Looks for defaultFunctionId attributes anywhere in the document. With exactly one, its value
    ''' is overwritten; with none, the attribute is added to the document element. With more than
    ''' one, the document is left unchanged and Nothing is returned. The caller ignores the return
    ''' value because the document is changed in place.
    ''' </summary>
    Private Function SetDefaultFunction(ByVal xmlDoc As System.Xml.XmlDocument, ByVal defaultFunctionID As String) As System.Xml.XmlDocument
        Dim xmlHelp As New MIDETRA.DTM.FDT.Runtime.CRTXmlHelpers
        Dim xml_nodes As XmlNodeList
        Dim xpath_expr As String
        xpath_expr = "//@defaultFunctionId"

        xml_nodes = xmlHelp.SelectNodes(xmlDoc.DocumentElement, xpath_expr, False, Nothing)

        If xml_nodes.Count() = 1 AndAlso xml_nodes(0).NodeType = XmlNodeType.Attribute Then
            Dim node As System.Xml.XmlNode = xml_nodes(0)
            node.Value = defaultFunctionID
            Return xmlDoc
        ElseIf (xml_nodes.Count() = 0) Then
            xmlHelp.AddAttribute("defaultFunctionId", defaultFunctionID, CType(xmlDoc.DocumentElement, XmlElement), Nothing)
            Return xmlDoc
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Example: function "Diag" in phase 4 gives the key "Diag::4".
    ''' </summary>
    Protected Function BuildFunctionFilterKey(ByVal nOpPhase As Integer, ByVal aFunctionName As String) As String
        Return aFunctionName & "::" & CStr(nOpPhase)
    End Function ' BuildFunctionFilterKey

    ''' <summary>
    ''' Builds the function XML for aDocName in operation phase aOpPhase and refreshes the function
    ''' cache as it goes. References are resolved on the text before parsing, so filters see the
    ''' resolved function elements.
    ''' </summary>
    Public Function CreateXML(ByVal RTContext As MIDETRA.DTM.FDT.Runtime.CRTContext, ByVal aDocName As String, ByVal aOpPhase As MIDETRA.DTM.FDT.Runtime.CRTOperationPhase.RTDtmOperationPhase) As String
        Dim Result As String = String.Empty
        Dim XMLFrag As String
        Dim FilterObject As MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions.CRTFunctionFilter
        Dim UseFdt121Xml As Boolean
        Dim StatusNodes As XmlNodeList
        Dim DocumentXml As Xml.XmlDocument, TmpStr As String, FunctionId As String
        Dim FunctionNode As XmlElement, StatusNode As XmlElement, StatusName As String
        Dim ApplicationContext As CRTFunctionCall.RTFdtApplicationId
        Dim OrgApplicationContext As CRTFunctionCall.RTFdtApplicationId
        Dim FunctionInfo As CRTFunctionInfo
        Dim ApplicationIdAttribute As XmlAttribute

        Try
            With RTContext
                With .XmlHelpers
                    XMLFrag = .GetInstanceXMLForm(aDocName, True, Nothing)
                    UseFdt121Xml = RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121)
                    CRTDtmInformation.SupplyLanguageFormVariables(XMLFrag, RTContext)
                    CRTDtmInformation.SupplyPathFormVariables(XMLFrag, RTContext)
                    CRTExtResolver.ResolveReferences(RTContext, XMLFrag, "DTMFunctions")
                    DocumentXml = .CreateDocFromXML(XMLFrag, Not UseFdt121Xml)
                    If Not UseFdt121Xml Then
                        ' Documents for versions before FDT 1.2.1 carry neither the
                        ' defaultFunctionId root attribute nor any moduleId attribute.
                        .RemoveSingleNode("@defaultFunctionId", DocumentXml.DocumentElement)
                        .RemoveNodes(".//@moduleId", DocumentXml.DocumentElement)
                    End If ' Not UseFdt121Xml
                    m_Functions.Clear()
                    ' Each Status element below Functions identifies one function through its
                    ' parent element, which holds the functionId and fdt:name attributes.
                    StatusNodes = .SelectNodes(DocumentXml.DocumentElement, "Functions//Status", False, Nothing)
                    For Each StatusNode In StatusNodes
                        FunctionNode = CType(StatusNode.ParentNode, XmlElement)
                        FunctionId = FunctionNode.GetAttribute("functionId")
                        StatusName = FunctionNode.GetAttribute("fdt:name")
                        ' A function lacking either attribute (GetAttribute returns "") is left
                        ' untouched: it is not cached, filtered or made the default.
                        If StatusName.Length > 0 And FunctionId.Length > 0 Then

                            FunctionInfo = New CRTFunctionInfo()
                            FunctionInfo.Name = StatusName
                            FunctionInfo.FunctionId = CInt(FunctionId)
                            FunctionInfo.ApplicationId = CRTFunctionCall.RTFdtApplicationId.faiNone
                            FunctionInfo.IsStandard = FunctionNode.Name = "StandardFunction"

                            ' Missing attributes read as "". A standard function is therefore
                            ' printable and resizable unless the attribute is "0", and always has
                            ' a GUI. Other functions need "1" for each of the three.
                            If FunctionInfo.IsStandard Then
                                TmpStr = FunctionNode.GetAttribute("printableStandardFunction")
                                FunctionInfo.Printable = Not TmpStr = "0"
                                TmpStr = FunctionNode.GetAttribute("resizableStandardFunction")
                                FunctionInfo.Resizable = Not TmpStr = "0"
                                FunctionInfo.HasGui = True
                            Else
                                TmpStr = FunctionNode.GetAttribute("printable")
                                FunctionInfo.Printable = TmpStr = "1"
                                TmpStr = FunctionNode.GetAttribute("resizable")
                                FunctionInfo.Resizable = TmpStr = "1"
                                TmpStr = FunctionNode.GetAttribute("hasGUI")
                                FunctionInfo.HasGui = TmpStr = "1"
                            End If

                            ' For older FDT versions each applicationId is mapped to its FDT 1.2
                            ' value. The attribute is rewritten only when the mapped value
                            ' differs, and the mapped value is what gets Or'ed into the function
                            ' info.
                            For Each ApplicationIdAttribute In FunctionNode.SelectNodes(".//*[@applicationId]/@applicationId")
                                ApplicationContext = CRTFunctionCall.DecodeApplicationID(ApplicationIdAttribute.Value)
                                If Not UseFdt121Xml Then
                                    OrgApplicationContext = CRTFunctionCall.TransformToFdt12ApplicationID(ApplicationContext)
                                    If Not OrgApplicationContext = ApplicationContext Then
                                        ApplicationIdAttribute.Value = CRTFunctionCall.EncodeApplicationID(OrgApplicationContext)
                                        ApplicationContext = OrgApplicationContext
                                    End If
                                End If ' Not UseFdt121Xml
                                FunctionInfo.ApplicationId = FunctionInfo.ApplicationId Or ApplicationContext
                            Next ' ApplicationIdAttribute
                            m_Functions.Add(FunctionInfo.FunctionId, FunctionInfo)

                            FilterObject = Nothing
                            If Not m_EnumeratedFunctionFilterDelegate Is Nothing Then
                                ' The delegate is asked first and can override a table filter for
                                ' the same name and phase.
                                FilterObject = m_EnumeratedFunctionFilterDelegate.Invoke(aOpPhase, StatusName, FunctionNode)
                            End If ' Not m_EnumeratedFunctionFilterDelegate Is Nothing
                            ' Hashtable.Item returns Nothing for an unknown key, so functions
                            ' without a filter keep the Status attributes from the form.
                            If FilterObject Is Nothing Then FilterObject = DirectCast(m_Filters.Item(BuildFunctionFilterKey(aOpPhase, StatusName)), CRTFunctionFilter)

                            If Not FilterObject Is Nothing Then
                                If FilterObject.bRemove Then
                                    ' The removed element loses its parent. The default-function
                                    ' check below tests ParentNode for this, so a removed function
                                    ' is never made the default.
                                    FunctionNode.ParentNode.RemoveChild(FunctionNode)
                                Else ' need filter
                                    ' Each flag bit becomes "1" or "0". Example: flags fsfToggle
                                    ' Or fsfHidden (&H9) give toggle 1, checked 0, enabled 0,
                                    ' hidden 1, separator 0.
                                    StatusNode.SetAttribute("toggle", CStr(IIf((FilterObject.nStatusFlags And RTFunctionStatusFlags.fsfToggle) <> 0, "1", "0")))
                                    StatusNode.SetAttribute("checked", CStr(IIf((FilterObject.nStatusFlags And RTFunctionStatusFlags.fsfChecked) <> 0, "1", "0")))
                                    StatusNode.SetAttribute("enabled", CStr(IIf((FilterObject.nStatusFlags And RTFunctionStatusFlags.fsfEnabled) <> 0, "1", "0")))
                                    StatusNode.SetAttribute("hidden", CStr(IIf((FilterObject.nStatusFlags And RTFunctionStatusFlags.fsfHidden) <> 0, "1", "0")))
                                    StatusNode.SetAttribute("separator", CStr(IIf((FilterObject.nStatusFlags And RTFunctionStatusFlags.fsfSeparator) <> 0, "1", "0")))
                                End If ' FilterObject.bRemove
                            End If ' not FilterObject is Nothing

                            'Set default function
                            If UseFdt121Xml AndAlso Not m_DefaultFunctionId.Equals(String.Empty) AndAlso FunctionInfo.FunctionId.ToString = m_DefaultFunctionId Then
                                ' The enabled attribute read here is the one a filter just wrote,
                                ' or the form's own value if no filter applied.
                                If StatusNode.GetAttribute("enabled") = "1" AndAlso FunctionNode.ParentNode IsNot Nothing Then
                                    SetDefaultFunction(DocumentXml, m_DefaultFunctionId)
                                End If ' StatusNode.GetAttribute("enabled") = "1"
                            End If ' UseFdt121Xml AndAlso m_DefaultFunctionId matches

                        End If ' StatusName.Length
                    Next ' StatusNode
                    XMLFrag = DocumentXml.OuterXml
                End With ' .XmlHelpers
            End With ' RTContext
            Result = XMLFrag
        Catch ex As ApplicationException
            Result = String.Empty
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_create_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

        Return Result
    End Function ' CreateXML
    ''' <summary>
    ''' Removes the filter keys for each phase bit present in aOpPhaseSet. Example: a set of 5
    ''' visits flags 1, 2 and 4 and removes "name::1" and "name::4".
    ''' </summary>
    Public Sub RemoveFunctionFilter(ByVal aFunctionName As String, Optional ByVal aOpPhaseSet As CRTOperationPhase.RTDtmOperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopFilterAll)
        Dim OpPhaseFlag As Integer

        OpPhaseFlag = 1
        ' Doubling stops once the flag exceeds the set's value, so no bit above the highest one
        ' present is visited.
        While OpPhaseFlag <= CInt(aOpPhaseSet)
            If (OpPhaseFlag And CInt(aOpPhaseSet)) <> 0 Then
                Try
                    ' Any exception raised while removing a key is swallowed, so removing a filter
                    ' that was never set has no effect.
                    m_Filters.Remove(BuildFunctionFilterKey(OpPhaseFlag, aFunctionName))
                Catch
                    ' ignore
                End Try
            End If
            OpPhaseFlag *= 2
        End While
    End Sub ' RemoveFunctionFilter
    ''' <summary>
    ''' Stores one shared filter object under one key per phase bit in aOpPhaseSet, replacing any
    ''' earlier filter for the same name and phase.
    ''' </summary>
    Public Sub SetFunctionFilter(ByVal aFunctionName As String, ByVal aStatusFlags As MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions.RTFunctionStatusFlags, ByVal aRemove As Boolean, Optional ByVal aOpPhaseSet As MIDETRA.DTM.FDT.Runtime.CRTOperationPhase.RTDtmOperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopFilterAll)
        Dim FilterObject As New MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions.CRTFunctionFilter()
        Dim OpPhaseFlag As Integer
        FilterObject.nStatusFlags = aStatusFlags
        FilterObject.bRemove = aRemove

        OpPhaseFlag = 1
        While OpPhaseFlag <= CInt(aOpPhaseSet)
            If (OpPhaseFlag And CInt(aOpPhaseSet)) <> 0 Then
                ' Assigning through Item inserts or overwrites, so calling again for the same name
                ' and phase replaces the old filter.
                m_Filters.Item(BuildFunctionFilterKey(OpPhaseFlag, aFunctionName)) = FilterObject
            End If
            OpPhaseFlag *= 2
        End While
    End Sub ' SetFunctionFilter

    Public Function GetCachedFunctionInfo(ByVal aFunctionId As Integer) As CRTFunctionInfo
        ' Returns Nothing for an id that the last CreateXML did not cache, including before any
        ' CreateXML call.
        Return DirectCast(m_Functions.Item(aFunctionId), CRTFunctionInfo)
    End Function ' GetCachedFunctionInfo

    Public Property EnumeratedFunctionFilter() As DEnumeratedFunctionFilter
        Get
            Return m_EnumeratedFunctionFilterDelegate
        End Get
        Set(ByVal Value As DEnumeratedFunctionFilter)
            ' Setting Nothing returns to filtering from the SetFunctionFilter table only.
            m_EnumeratedFunctionFilterDelegate = Value
        End Set
    End Property

    ''' <summary>
    ''' DefaultFunctionID die XML-Codierte Nummer der Defaultfunktion
    ''' </summary>
    Public Property DefaultFunctionID() As String
        Get
            Return m_DefaultFunctionId
        End Get
        Set(ByVal Value As String)
            ' Only used by CreateXML for FDT 1.2.1, and only when the value is not empty.
            m_DefaultFunctionId = Value
        End Set
    End Property
End Class ' CRTDtmFunctions
