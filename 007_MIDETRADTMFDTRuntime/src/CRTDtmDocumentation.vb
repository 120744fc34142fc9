' Builds the DTM documentation XML for a named instance form and returns it as a string, or an
' empty string after logging an ApplicationException. The form text is filled in stages: language
' and path tags, DTM properties, device information, the FDT-version-dependent system GUI label,
' today's date, every device-data key, then each parameter value by full name. The text is then
' parsed, and a DocumentVariables tree mirroring the parameter hierarchy is appended under the
' form's DocumentVariables element. Finally the serialized document gets its extension references
' resolved and its path tags filled a second time. Both tree walks move through the parameter list
' with FirstChildOf and NextOf.
Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Xml.XPath
Imports System.Runtime.InteropServices

<ComVisible(False)> Public Class CRTDtmDocumentation
    ''' <summary>
    ''' Depth-first walk over the siblings from CurrentElement to the end of the list. A directory
    ''' is never replaced itself; the walk descends into its first child. A leaf parameter uses its
    ''' FullName as the form tag and its Value as the replacement. Passing Nothing does nothing.
    ''' </summary>
    Private Sub ReplaceDtmParameters(ByVal XMLHelpers As MIDETRA.DTM.FDT.Runtime.CRTXmlHelpers, ByRef anXmlString As String, ByVal aParameterList As MIDETRA.DTM.FDT.Runtime.IRTParameterList, ByVal CurrentElement As MIDETRA.DTM.FDT.Runtime.IRTParameter)
        While Not CurrentElement Is Nothing
            If CurrentElement.IsDirectory Then
                ' anXmlString is ByRef, so replacements made inside nested directories stay in the
                ' caller's text.
                ReplaceDtmParameters(XMLHelpers, anXmlString, aParameterList, aParameterList.FirstChildOf(CurrentElement))
            Else ' parameter
                XMLHelpers.ReplaceXMLFormTag(anXmlString, CurrentElement.FullName, CurrentElement.Value, True)
            End If ' CurrentElement.IsDirectory
            CurrentElement = aParameterList.NextOf(CurrentElement)
        End While
    End Sub ' ReplaceDtmParameters

    ''' <summary>
    ''' Appends child elements to aRoot for the parameters under aRootPath: DocumentVariables for a
    ''' directory and DocumentVariable for a parameter, each with an fdt:name attribute holding the
    ''' label. It returns False when aRoot is missing or is not a DocumentVariables element, when a
    ''' parameter cannot write its value, or when a nested call fails. Elements added before a
    ''' failure stay in the document.
    ''' </summary>
    Private Function CreateDocVariables(ByVal XMLHelpers As CRTXmlHelpers, ByVal aRoot As XmlNode, ByVal aRootPath As String, ByVal aParameterList As IRTParameterList, ByVal CurrentElement As IRTParameter) As Boolean
        Dim NamespaceOfPrefix As String
        Dim Path As String
        Dim Element As XmlElement
        Dim VariableElement As XmlElement

        If aRoot Is Nothing OrElse aRoot.LocalName <> "DocumentVariables" Then
            Return False
        End If ' aRoot Is Nothing
        If aRootPath Is Nothing Then aRootPath = String.Empty

        ' Both ends of the root path are normalized with the same helpers used on each element
        ' path, so the StartsWith prefix test compares like with like.
        CRTParameterPath.SupplyLeadingSeparator(aRootPath)
        CRTParameterPath.SupplyTrailingSeparator(aRootPath)
        ' The namespace URI bound to the fdt prefix at aRoot is reused so the new fdt:name
        ' attributes resolve to the same namespace as the form.
        NamespaceOfPrefix = aRoot.GetNamespaceOfPrefix("fdt")

        While Not CurrentElement Is Nothing
            Path = CurrentElement.FullName
            CRTParameterPath.SupplyLeadingSeparator(Path)
            ' Elements outside aRootPath are skipped, but the walk still continues to their next
            ' sibling.
            If Path.StartsWith(aRootPath) Then
                ' Strips the root prefix, leaving the path relative to aRoot.
                Path = Path.Remove(0, aRootPath.Length)
                If CurrentElement.IsDirectory Then
                    CRTParameterPath.SupplyTrailingSeparator(Path)
                    Element = XMLHelpers.AddElement("DocumentVariables", aRoot, Nothing)
                    XMLHelpers.AddAttribute("fdt:name", CurrentElement.Label, Element, NamespaceOfPrefix)
                    ' Recurses with the new element as root, the combined path as the new prefix,
                    ' and the directory's first child as the start.
                    If Not CreateDocVariables(XMLHelpers, Element, CRTParameterPath.CombinePaths(aRootPath, Path), aParameterList, aParameterList.FirstChildOf(CurrentElement)) Then
                        Return False
                    End If ' Not CreateDocVariables(XMLHelpers, Element, CRTParameterPath.CombinePaths(aRootPath, Path), aParameterList, aParameterList.FirstChildOf(CurrentElement))
                Else ' parameter
                    VariableElement = XMLHelpers.AddElement("DocumentVariable", aRoot, Nothing)
                    XMLHelpers.AddAttribute("fdt:name", CurrentElement.Label, VariableElement, NamespaceOfPrefix)
                    ' The parameter object writes its own value into the element, and its failure
                    ' stops the whole build.
                    If Not CurrentElement.WriteToDocVariable(VariableElement) Then
                        Return False
                    End If ' Not CurrentElement.WriteToDocVariable(VariableElement)
                End If
            End If ' Path.StartsWith(aRootPath)
            CurrentElement = aParameterList.NextOf(CurrentElement)
        End While
        Return True
    End Function ' CreateDocVariables

    ''' <summary>
    ''' Returns the filled documentation XML for aDocName. Tag replacement happens on the raw text
    ''' before parsing, so every tag must be filled before CreateDocFromXML sees the fragment.
    ''' </summary>
    Public Function CreateXML(ByVal RTContext As CRTContext, ByVal aDocName As String, ByVal aParameterList As MIDETRA.DTM.FDT.Runtime.IRTParameterList) As String
        Dim Result As String = String.Empty
        Dim XMLFrag As String, Value As String
        Dim DeviceInfo As CRTDtmInit
        Dim DocumentXml As XmlDocument

        Try
            With RTContext
                With .XmlHelpers
                    XMLFrag = .GetInstanceXMLForm(aDocName, True, Nothing)
                    CRTDtmInformation.SupplyLanguageFormVariables(XMLFrag, RTContext)
                    CRTDtmInformation.SupplyPathFormVariables(XMLFrag, RTContext)
                    .ReplaceXMLFormTag(XMLFrag, "DTMName", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmName), True)
                    .ReplaceXMLFormTag(XMLFrag, "DTMVendor", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmVendor), True)
                    .ReplaceXMLFormTag(XMLFrag, "DTMVersion", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmVersion), True)
                    .ReplaceXMLFormTag(XMLFrag, "DTMDate", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmDate), True)
                    .ReplaceXMLFormTag(XMLFrag, "DTMDescriptor", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmDescriptor), True)
                    ' Device Info
                    DeviceInfo = RTContext.DtmDeviceInfo
                    .ReplaceXMLFormTag(XMLFrag, "ManufacturerId", DeviceInfo.ManufacturerId, True)
                    .ReplaceXMLFormTag(XMLFrag, "DeviceTypeId", DeviceInfo.DeviceTypeId, True)
                    .ReplaceXMLFormTag(XMLFrag, "SubDeviceType", DeviceInfo.SubDeviceType, True)
                    .ReplaceXMLFormTag(XMLFrag, "DeviceTypeInformation", DeviceInfo.DeviceTypeInformation, True)
                    .ReplaceXMLFormTag(XMLFrag, "ClassificationId", DeviceInfo.ClassificationId, True)
                    .ReplaceXMLFormTag(XMLFrag, "DevName", DeviceInfo.DeviceName, True)
                    .ReplaceXMLFormTag(XMLFrag, "DevVendor", DeviceInfo.DeviceVendor, True)
                    .ReplaceXMLFormTag(XMLFrag, "DevVersion", DeviceInfo.DeviceVersion, True)
                    .ReplaceXMLFormTag(XMLFrag, "DevDate", DeviceInfo.DeviceDate, True)
                    .ReplaceXMLFormTag(XMLFrag, "DevDescriptor", DeviceInfo.DeviceDescriptor, True)
                    ' Path:
                    Value = Nothing
                    ' The system GUI label is only passed for FDT 1.2.1 or later; otherwise
                    ' Nothing goes to ProcessXMLFormTagAttribute.
                    If RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121) Then
                        Value = RTContext.SystemGuiLabel
                    End If
                    .ProcessXMLFormTagAttribute(XMLFrag, "SystemGuiLabel", Value)
                    .ReplaceXMLFormTag(XMLFrag, "Date", Date.Today, True)
                    ' data model installations service
                    Dim DevDataKey As IRTDataModel.RTDeviceDataKey
                    ' One tag per member of RTDeviceDataKey: a member named X fills the tag
                    ' "DeviceDataX" with that key's device data.
                    For Each DevDataKey In [Enum].GetValues(GetType(IRTDataModel.RTDeviceDataKey))
                        .ReplaceXMLFormTag(XMLFrag, "DeviceData" & DevDataKey.ToString(), RTContext.DataModel.DeviceData(DevDataKey), True)
                    Next ' DevDataKey
                    ' Resolve parameters
                    ReplaceDtmParameters(RTContext.XmlHelpers, XMLFrag, aParameterList, aParameterList.First)
                    ' Parsing happens only after all text replacements, so the form must be
                    ' well-formed XML once its tags are filled.
                    DocumentXml = .CreateDocFromXML(XMLFrag, False)
                    ' The Boolean result is not checked. When no DocumentVariables element is
                    ' found, nothing is appended and the build continues.
                    CreateDocVariables(RTContext.XmlHelpers, .SelectSingleNode(DocumentXml.DocumentElement, "DocumentVariables", False, Nothing), Nothing, aParameterList, aParameterList.First)
                    XMLFrag = DocumentXml.OuterXml
                    CRTExtResolver.ResolveReferences(RTContext, XMLFrag, "DTMDocumentation")
                    ' Applied again after reference resolution, so path tags present in the
                    ' resolved text are filled as well.
                    CRTDtmInformation.SupplyPathFormVariables(XMLFrag, RTContext)
                End With ' .XmlHelpers
            End With ' RTContext
            Result = XMLFrag
        Catch ex As ApplicationException
            Result = String.Empty
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_create_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

        Return Result
    End Function ' CreateXML

End Class ' CRTDtmDocumentation
