' Creates the DTM information XML from the "DTMInformation" form and loads its version data and
' device types into this object. Form filling runs in passes that repeat global tags, dataset
' formats and extension references until no form variable remains, or until the second pass ends.
' The shared Supply methods fill language, DTM property and path tags and are also called by the
' other XML builders. Before LoadDtmInformation succeeds, the read-only properties return their
' initial values.
Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Xml.XPath
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Globalization
Imports MIDETRA.DTM.FDT.Runtime.CRTConvStr

<ComVisible(False)> Public Class CRTDtmInformation
    Private m_DtmName As String = Nothing
    Private m_DtmVendor As String = Nothing
    Private m_DtmVersion As String = Nothing
    ''' <summary>
    ''' Nothing assigned to a Date gives the default Date value, not a null reference.
    ''' </summary>
    Private m_DtmDate As Date = Nothing
    Private m_DtmDescriptor As String = Nothing
    Private m_DtmDeviceTypes As MIDETRA.DTM.FDT.Runtime.CRTDtmInit() = Nothing

    ''' <summary>
    ''' Fills LanguageId with the last four characters of the hex form of the current LCID.
    ''' PrimaryLanguageId gets the last three characters of the parent culture's LCID when the
    ''' current culture is specific and not invariant; otherwise the current LCID is used unchanged.
    ''' Example: en-US, 1033, has parent en, 9, so the primary tag is built from 9.
    ''' </summary>
    Public Shared Sub SupplyLanguageFormVariables(ByRef aXmlFrag As String, ByVal aRTContext As MIDETRA.DTM.FDT.Runtime.CRTContext)
        Dim IsoLanguage As System.Globalization.CultureInfo
        Dim LanguageId As Integer
        With aRTContext.XmlHelpers
            LanguageId = aRTContext.CurrentLanguageId
            .ReplaceXMLFormTag(aXmlFrag, "LanguageId", Right(GetIntegerHexStr(LanguageId), 4), True)
            ' CultureInfo raises an exception for an LCID it does not know, and that exception is
            ' not an ApplicationException.
            IsoLanguage = New System.Globalization.CultureInfo(LanguageId)
            If IsoLanguage.LCID <> System.Globalization.CultureInfo.InvariantCulture.LCID And Not IsoLanguage.IsNeutralCulture Then
                LanguageId = IsoLanguage.Parent.LCID
            End If
            .ReplaceXMLFormTag(aXmlFrag, "PrimaryLanguageId", Right(GetIntegerHexStr(LanguageId), 3), True)
            ' Uses the ISO name of the culture built from the current LCID, not its parent.
            .ReplaceXMLFormTag(aXmlFrag, "ThreeLetterISOLanguageName", IsoLanguage.ThreeLetterISOLanguageName, True)
        End With ' XMLHelpers
    End Sub ' SupplyLanguageFormVariables

    ''' <summary>
    ''' Fills the same five DTM tags that CRTDtmDocumentation sets inline. Every value except the
    ''' date is cast to String first.
    ''' </summary>
    Public Shared Sub SupplyDtmPropertyFormVariables(ByRef aXmlFrag As String, ByVal aRTContext As MIDETRA.DTM.FDT.Runtime.CRTContext)
        Dim DataModel As IRTDataModel = aRTContext.DataModel
        With aRTContext.XmlHelpers
            .ReplaceXMLFormTag(aXmlFrag, "DTMName", CType(DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmName), String), True)
            .ReplaceXMLFormTag(aXmlFrag, "DTMVendor", CType(DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmVendor), String), True)
            .ReplaceXMLFormTag(aXmlFrag, "DTMVersion", CType(DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmVersion), String), True)
            .ReplaceXMLFormTag(aXmlFrag, "DTMDate", DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmDate), True)
            .ReplaceXMLFormTag(aXmlFrag, "DTMDescriptor", CType(DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmDescriptor), String), True)
        End With ' .XMLHelpers
    End Sub ' SupplyDtmPropertyFormVariables

    Public Shared Sub SupplyPathFormVariables(ByRef aXmlFrag As String, ByVal aRTContext As MIDETRA.DTM.FDT.Runtime.CRTContext)
        With aRTContext.XmlHelpers
            .ReplaceXMLFormTag(aXmlFrag, "XMLDataPath", .XMLFormPath, True)
            .ReplaceXMLFormTag(aXmlFrag, "AppPath", .AppPath, True)
        End With ' XMLHelpers
    End Sub ' SupplyPathFormVariables

    ''' <summary>
    ''' Returns the filled DTM information XML, or an empty string after logging an
    ''' ApplicationException.
    ''' </summary>
    Public Function CreateXML(ByVal RTContext As MIDETRA.DTM.FDT.Runtime.CRTContext) As String
        Dim Result As String = String.Empty
        Dim XMLFrag As String
        Dim UseFdt121Xml As Boolean
        Dim FormVarIdx As Integer, FormVarEnd As Integer, FormElementIdx As Integer, MaxIfLvl As Integer
        Dim FormVarName As String, FormVarElement As String
        Dim DataSetFormatsNodeId As Integer
        Dim DocumentXml As Xml.XmlDocument
        Dim DtmDeviceTypeNode As XmlNode

        Try
            With RTContext
                With .XmlHelpers
                    XMLFrag = .GetInstanceXMLForm("DTMInformation", True, Nothing)
                    UseFdt121Xml = RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121)
                    ' Mehrphasen-Übersetzen:
                    MaxIfLvl = 2
                    Do
                        ' Schritt 1: globale Variablen füllen
                        RTContext.DtmInterface.DtmFdtVersion.FillIntoXMLFrag(XMLFrag, RTContext.XmlHelpers, UseFdt121Xml)
                        CRTDtmInformation.SupplyDtmPropertyFormVariables(XMLFrag, RTContext)
                        CRTDtmInformation.SupplyPathFormVariables(XMLFrag, RTContext)
                        CRTDtmInformation.SupplyLanguageFormVariables(XMLFrag, RTContext)
                        ' Schritt 2: Dataset-Formats befüllen
                        FormElementIdx = -1
                        ' Each dataSetFormatsNodeId element is filled with the supported generic
                        ' dataset formats and inserted back at FormElementIdx, but only for FDT
                        ' 1.2.1. A negative index ends the loop.
                        Do
                            FormVarElement = .ExtractXMLFormTaggedElement(XMLFrag, "dataSetFormatsNodeId", FormElementIdx)
                            If UseFdt121Xml And FormElementIdx >= 0 Then
                                .ExtractXMLFormTaggedAttribute(FormVarElement, "dataSetFormatsNodeId", DataSetFormatsNodeId)
                                .ProcessXMLFormTagElementArray(FormVarElement, "dataSetLevelOfSupport", CRTDtmInterface.SupportedGenericDataSetFormats)
                                CRTDtmInterface.GenericDataSetFormat.FillIntoXMLFrag(FormVarElement, RTContext.XmlHelpers)
                                XMLFrag = XMLFrag.Insert(FormElementIdx, FormVarElement)
                            End If ' fdtDataSetFormats
                        Loop Until FormElementIdx < 0
                        ' Schritt 3: Extension Referenzen auflösen
                        CRTExtResolver.ResolveReferences(RTContext, XMLFrag, "DTMInformation")
                        ' Schritt 4.: Iteration bestimmen:
                        FormVarName = Nothing
                        ' Looks only for whether any form variable remains from position 0; the
                        ' name and positions found are not used.
                        If CRTXmlHelpers.GetNextFormVariable(XMLFrag, 0, FormVarName, FormVarIdx, FormVarEnd) Then
                            MaxIfLvl -= 1
                        Else
                            MaxIfLvl = 0
                        End If ' GetNextFormVariable(XMLFrag, 0, FormVarName, FormVarIdx, FormVarEnd)
                    Loop While MaxIfLvl > 0
                    ' For versions before FDT 1.2.1, each DtmDeviceType element in the parsed
                    ' document is converted to its FDT 1.2 form before reserializing.
                    If Not UseFdt121Xml Then
                        DocumentXml = .CreateDocFromXML(XMLFrag, True)
                        For Each DtmDeviceTypeNode In .SelectNodes(DocumentXml.DocumentElement, "DtmInfo//fdt:DtmDeviceType", True, Nothing)
                            CRTDtmInit.TransformToFdt12DtmDeviceTypeElement(RTContext, DtmDeviceTypeNode)
                        Next ' DtmDeviceTypeNode
                        XMLFrag = DocumentXml.OuterXml
                    End If ' Not UseFdt121Xml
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
    ''' Builds the information XML and reads the fdt:VersionInformation attributes and every
    ''' fdt:DtmDeviceType below DtmInfo. It returns False without touching the fields when the XML
    ''' comes back empty. If an ApplicationException occurs partway, fields already assigned keep
    ''' their new values.
    ''' </summary>
    Public Function LoadDtmInformation(ByVal aRTContext As CRTContext) As Boolean
        Dim Result As Boolean = False
        Dim Xml As String, Node As XmlNode, VersionInfoNode As XmlNode
        Dim DtmDeviceTypeNodes As XmlNodeList
        Dim DtmDeviceTypeIndex As Integer
        Dim DocumentXml As System.Xml.XmlDocument
        Try
            Xml = CreateXML(aRTContext)
            If Xml <> "" Then
                With aRTContext.XmlHelpers
                    DocumentXml = .CreateDocFromXML(Xml, False)
                    Node = .SelectSingleNode(DocumentXml.DocumentElement, "DtmInfo", True, Nothing)
                    VersionInfoNode = .SelectSingleNode(Node, "fdt:VersionInformation", True, Nothing)
                    ' Name is the only attribute read with True as the last argument; the other
                    ' four pass False.
                    m_DtmName = .ReadAttribute("name", VersionInfoNode, Nothing, True)
                    m_DtmVendor = .ReadAttribute("vendor", VersionInfoNode, Nothing, False)
                    m_DtmVersion = .ReadAttribute("version", VersionInfoNode, Nothing, False)
                    ' An empty date attribute becomes Nothing, which converts to the default Date.
                    m_DtmDate = CType(EmptyStringToNothing(.ReadAttribute("date", VersionInfoNode, Nothing, False)), Date)
                    m_DtmDescriptor = .ReadAttribute("descriptor", VersionInfoNode, Nothing, False)
                    DtmDeviceTypeNodes = .SelectNodes(Node, ".//fdt:DtmDeviceType", True, Nothing)
                    ' With no device type nodes this is ReDim (-1), an empty array rather than
                    ' Nothing.
                    ReDim m_DtmDeviceTypes(DtmDeviceTypeNodes.Count - 1)
                    For DtmDeviceTypeIndex = 0 To DtmDeviceTypeNodes.Count - 1
                        m_DtmDeviceTypes(DtmDeviceTypeIndex) = New CRTDtmInit
                        m_DtmDeviceTypes(DtmDeviceTypeIndex).ReadFromDtmDeviceTypeElement(aRTContext, DtmDeviceTypeNodes.Item(DtmDeviceTypeIndex))
                    Next ' DtmDeviceTypeIndex
                    Result = True
                End With ' aRTContext.XmlHelpers
            End If ' CreateXML <> ""
        Catch ex As ApplicationException
            ' Error!
            Result = False
            aRTContext.LogErrorMessage(Me.GetType.FullName & ": " & aRTContext.GetRuntimeDictionaryMessage("xml_read_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try
        Return Result
    End Function ' LoadDtmInformation

    Public ReadOnly Property DtmName() As String
        Get
            Return m_DtmName
        End Get
    End Property

    Public ReadOnly Property DtmVendor() As String
        Get
            Return m_DtmVendor
        End Get
    End Property

    Public ReadOnly Property DtmVersion() As String
        Get
            Return m_DtmVersion
        End Get
    End Property

    Public ReadOnly Property DtmDate() As Date
        Get
            Return m_DtmDate
        End Get
    End Property

    Public ReadOnly Property DtmDescriptor() As String
        Get
            Return m_DtmDescriptor
        End Get
    End Property

    ''' <summary>
    ''' Collection of DeviceTypes supported by the DTM
    ''' </summary>
    Public ReadOnly Property DtmDeviceTypes() As MIDETRA.DTM.FDT.Runtime.CRTDtmInit()
        Get
            ' Stays Nothing until LoadDtmInformation succeeds, and is an empty array when the
            ' information lists no device types.
            Return m_DtmDeviceTypes
        End Get
    End Property
End Class ' CRTDtmInformation
