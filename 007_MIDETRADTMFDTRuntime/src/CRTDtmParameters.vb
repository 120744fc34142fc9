Imports System.Reflection
Imports system.xml

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CRTDtmParameters

#Region "Public types "

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Simplified channel descriptor. Used for XML fragment generation.
    ''' </summary>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    <System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Structure RTChannelReference
        Implements CRTXmlHelpers.IRTXmlNodeReader

        Public ID As String
        Public BusCategory As String

        Public Sub ReadFromNode(ByVal aNode As System.Xml.XmlNode, ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.ReadFromNode
            ' When ChannelInformation has no BusCategory, BusCategory stays Nothing.
            ' FillIntoXMLFrag then writes the variant without a bus category.
            ID = aXMLHelpers.ReadAttribute("idref", aNode, Nothing, True)
            Dim InfoNode As System.Xml.XmlNode
            InfoNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:ChannelInformation/fdt:BusCategories/fdt:BusCategory", False, Nothing)
            If InfoNode IsNot Nothing Then
                ' the channel specifies a particular bus category - read it from the ChannelInformation node
                BusCategory = aXMLHelpers.ReadAttribute("busCategory", InfoNode, Nothing, False)
            Else
                ' BusCategory - use the default channel attribute
                BusCategory = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Exactly one of the two channelInformationNodeId variants is removed, chosen by whether
        ''' BusCategory is Nothing. Only the other variant also receives a busCategory value.
        ''' </summary>
        Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, ByVal aXMLHelpers As CRTXmlHelpers) Implements CRTXmlHelpers.IRTXmlNodeReader.FillIntoXMLFrag
            Dim RemovedNodePosition As Integer
            If BusCategory Is Nothing Then
                ' remove one of the variants of the Channel Information Node reference
                aXMLHelpers.ExtractXMLFormTaggedElement(aXmlFrag, "channelInformationNodeId", RemovedNodePosition)
            Else
                ' remove one of the variants of the Channel Information Node reference
                aXMLHelpers.ExtractXMLFormTaggedAttribute(aXmlFrag, "channelInformationNodeId", RemovedNodePosition)
                ' add the new bus category information node reference
                aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "busCategory", BusCategory, True)
            End If
            ' set the new channel reference assigned to this BusCategory
            aXMLHelpers.ReplaceXMLFormTag(aXmlFrag, "idref", ID, True)
        End Sub
    End Structure

#End Region

    ''' <summary>
    ''' Depth counter rather than a flag: ReadXML increments it on entry and decrements it in
    ''' Finally. InReadXML therefore stays true until the outermost call returns, even when ReadXML
    ''' is re-entered while a read is running. It also drops back to zero when an exception leaves
    ''' ReadXML.
    ''' </summary>
    Dim m_nParameterReadingDepth As Integer = 0

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Creates new variant fdt:DtmVariable or CreateXMLVariables fdt:DtmVariables nodes
    ''' starting from aRoot as a root item. Collect all items having common path
    ''' aRootPath.
    ''' </summary>
    ''' <param name="XMLHelpers">The XML utilities object, project specific.</param>
    ''' <param name="aRoot">The destination node for the next output. May also the root node.</param>
    ''' <param name="aRootPath">The starting point of parameters to be substituted by this method.
    ''' This is the full path of aRoot output node.</param>
    ''' <param name="aParameterList">The input RTP list.</param>
    ''' <param name="CurrentElement">The iteration current element.</param>
    ''' <returns>True if whole operation succeeded, False if failed.</returns>
    ''' <remarks>This is the implementation class of the XML fragment generator.
    ''' According to intended commit/reject semantics, this operation must not change anything
    ''' in the active data model of the running device, since its intended treatment is reversible.</remarks>
    ''' ------------------------------------------------------------------------
    Private Function CreateXMLVariables(ByVal XMLHelpers As CRTXmlHelpers, _
                                        ByVal aRoot As System.Xml.XmlNode, _
                                        ByVal aRootPath As String, _
                                        ByVal aParameterList As IRTParameterList, _
                                        ByVal CurrentElement As IRTParameter) As Boolean

        ' Any node that is not a DtmVariables element, or no node at all, makes generation fail at
        ' once.
        If (aRoot Is Nothing) OrElse (aRoot.LocalName <> "DtmVariables") Then Return False

        'Extract the base path name, if the root path is not given in the call
        If aRootPath Is Nothing Then
            ' this is not a recursive call - keep aRoot intact
            aRootPath = XMLHelpers.ReadAttribute("name", aRoot, Nothing, True)
        End If

        ' Supply mandatory leading and trailing separators to both aRootPath variants,
        ' both to this instance and to each recursive call.

        ' Here we don't add a possible trailing separator character
        ' to the names of terminal traversed node, but we can add it
        ' for the non-terminal hierarchy node of our current root directory.
        CRTParameterPath.SupplyLeadingSeparator(aRootPath)
        ' The trailing separator makes the StartsWith test below match whole path segments only. A
        ' root "Cfg" would otherwise also take an element named "Cfg2".
        CRTParameterPath.SupplyTrailingSeparator(aRootPath)

        Dim ResultPath As String
        While CurrentElement IsNot Nothing

            ResultPath = CurrentElement.FullName

            ' Only a leading separator is added, so the path can be compared with aRootPath. A
            ' parameter name keeps no trailing separator; directories get one just below.
            CRTParameterPath.SupplyLeadingSeparator(ResultPath)

            'Only go do something if the current item path is preceded by the current root path
            If ResultPath.StartsWith(aRootPath) Then

                'Extract the portion of path name without the initial aRootPath part,
                ResultPath = ResultPath.Remove(0, aRootPath.Length)

                'Act depending on whether this is a directory or actual parameter node
                If CurrentElement.IsDirectory Then
                    ' this is a directory - add the directory resp. a group node (a directory)
                    CRTParameterPath.SupplyTrailingSeparator(ResultPath)
                    Dim sdr As Xml.XmlElement
                    sdr = XMLHelpers.AddElement("fdt:DtmVariables", aRoot, Nothing)
                    XMLHelpers.AddAttribute("name", ResultPath, sdr, Nothing)

                    ' The combined path becomes the child's root, so child FullNames are stripped
                    ' relative to this directory. A False from any depth aborts the whole
                    ' generation. Nodes already added stay in the document, but CreateXML discards
                    ' that document when the result is False.
                    If Not CreateXMLVariables(XMLHelpers, _
                                                sdr, _
                                                CRTParameterPath.CombinePaths(aRootPath, ResultPath), _
                                                aParameterList, _
                                                aParameterList.FirstChildOf(CurrentElement)) Then
                        Return False
                    End If
                Else
                    'The current element is a parameter node
                    Dim sdr As Xml.XmlElement
                    sdr = XMLHelpers.AddElement("fdt:DtmVariable", aRoot, Nothing)
                    XMLHelpers.AddAttribute("name", ResultPath, sdr, Nothing)
                    ' A parameter that cannot write its value aborts generation of the whole
                    ' variables tree.
                    If Not CurrentElement.WriteToDtmVariable(sdr) Then
                        Return False
                    End If
                End If
            End If

            ' Next element in the list
            CurrentElement = aParameterList.NextOf(CurrentElement)

        End While

        Return True

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Reads the contents of all fdt:DtmVariables X nodes starting from aRoot as a root item.
    ''' and looks for fdt:DtmVariable children in aParameterList used as a 'template list'.
    ''' Collect all items having common path aRootPath.
    ''' </summary>
    ''' <param name="XmlHelpers">The XMl helpers object to be used.</param>
    ''' <param name="aRoot">The root node to be read. It must be in the scheme of
    ''' fdt:DtmVariables object.</param>
    ''' <param name="aRootPath">The path of aRoot node in the variables hierarchy.</param>
    ''' <param name="aParameterList">The aParameterList to be used as a 'template' list.
    ''' Each fdt:DtmVariable entry found in aRoot and below will be searched there.</param>
    ''' <returns>True if success, False if failed.</returns>
    ''' ------------------------------------------------------------------------
    Private Function ReadXMLVariables(ByVal XmlHelpers As CRTXmlHelpers, _
                                        ByVal aRoot As System.Xml.XmlNode, _
                                        ByVal aRootPath As String, _
                                        ByVal aParameterList As IRTParameterList) As Boolean


        ' Reading fails unless the root is a DtmVariables element.
        If (aRoot Is Nothing) OrElse (aRoot.LocalName <> "DtmVariables") Then Return False


        'Extract the base path name, if the root path is not given in the call
        If aRootPath Is Nothing Then
            ' this is not a recursive call - keep aRoot intact
            aRootPath = XmlHelpers.ReadAttribute("name", aRoot, Nothing, True)
        End If

        ' Supply mandatory leading and trailing separators to both aRootPath variants,
        ' both to this instance and to each recursive call.

        ' Here we don't add a possible trailing separator character
        ' to the names of terminal traversed node, but we can add it
        ' for the non-terminal hierarchy node of our current root directory.
        CRTParameterPath.SupplyLeadingSeparator(aRootPath)
        CRTParameterPath.SupplyTrailingSeparator(aRootPath)

        Dim sdr As System.Xml.XmlNode
        sdr = aRoot.FirstChild

        While sdr IsNot Nothing

            ' Whitespace, comments and other non-element children are skipped. The sibling must be
            ' advanced before Continue, or the loop would never end.
            If sdr.NodeType <> System.Xml.XmlNodeType.Element Then
                ' loop control
                sdr = sdr.NextSibling
                Continue While
            End If

            Dim ResultPath As String
            'Get the parameter path attribute for the currently processed node
            ResultPath = CRTParameterPath.CombinePaths(aRootPath, XmlHelpers.ReadAttribute("name", sdr, Nothing, True))

            'Act depending on whether this is a directory or actual parameter node
            Select Case sdr.Name
                ' The match uses the qualified Name, so only the literal "fdt:" prefix is
                ' recognised here. Other elements fall through the Select without error and are
                ' ignored.
                Case "fdt:DtmVariables"
                    If Not ReadXMLVariables(XmlHelpers, sdr, ResultPath, aParameterList) Then Return False

                Case "fdt:DtmVariable"
                    ' Lookup uses the full combined path. An element with no matching parameter
                    ' aborts the read. Nothing here undoes parameters already read earlier in the
                    ' same pass.
                    Dim aPar As IRTParameter = aParameterList.Lookup(ResultPath)
                    If aPar IsNot Nothing Then

                        If Not aPar.ReadFromDtmVariable(CType(sdr, System.Xml.XmlElement)) Then
                            Return False
                        End If
                    Else
                        'The XMl variable cannot match with the underlying parameter model
                        Return False
                    End If
            End Select

            ' Advantage: when nested calls return, we still get the correct nextsibling.
            sdr = sdr.NextSibling
        End While

        Return True

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Reads the contents of all fdt:DtmVariables X nodes starting from aRoot as a root item.
    ''' and looks for fdt:DtmVariable children in aParameterList.
    ''' Collect all items having common path aRootPath.
    ''' </summary>
    ''' <param name="XmlHelpers">The XMl helpers object to be used.</param>
    ''' <param name="aRoot">The root node to be read. It must be in the scheme of
    ''' fdt:DtmVariables object.</param>
    ''' <param name="aRootPath">The path of aRoot node in the variables hierarchy.</param>
    ''' <param name="aParameterList">The aParameterList to be used as a 'template' list.
    ''' Each fdt:DtmVariable entry found in aRoot and below will be searched there.</param>
    ''' <returns>True if success, False if failed.</returns>
    ''' ------------------------------------------------------------------------
    Private Function CompareXMLVariables(ByVal XmlHelpers As CRTXmlHelpers, _
                                        ByVal aRoot As System.Xml.XmlNode, _
                                        ByVal aRootPath As String, _
                                        ByVal aParameterList As IRTParameterList, _
                                        ByRef aXMLParameterCount As Long) As Boolean

        ' Comparison fails unless the root is a DtmVariables element.
        If (aRoot Is Nothing) OrElse (aRoot.LocalName <> "DtmVariables") Then Return False

        'Extract the base path name, if the root path is not given in the call
        If aRootPath Is Nothing Then
            ' this is not a recursive call - keep aRoot intact
            aRootPath = XmlHelpers.ReadAttribute("name", aRoot, Nothing, True)
        End If

        ' Supply mandatory leading and trailing separators to both aRootPath variants,
        ' both to this instance and to each recursive call.

        ' Here we don't add a possible trailing separator character
        ' to the names of terminal traversed node, but we can add it
        ' for the non-terminal hierarchy node of our current root directory.
        CRTParameterPath.SupplyLeadingSeparator(aRootPath)
        CRTParameterPath.SupplyTrailingSeparator(aRootPath)

        Dim sdr As System.Xml.XmlNode
        sdr = aRoot.FirstChild

        While sdr IsNot Nothing

            ' Whitespace, comments and other non-element children are skipped. The sibling must be
            ' advanced before Continue, or the loop would never end.
            If sdr.NodeType <> System.Xml.XmlNodeType.Element Then
                ' loop control
                sdr = sdr.NextSibling
                Continue While
            End If

            Dim ResultPath As String
            'Get the parameter path attribute for the currently processed node
            ResultPath = CRTParameterPath.CombinePaths(aRootPath, XmlHelpers.ReadAttribute("name", sdr, Nothing, True))

            'Act depending on whether this is a directory or actual parameter node
            Select Case sdr.Name
                Case "fdt:DtmVariables"
                    If Not CompareXMLVariables(XmlHelpers, sdr, ResultPath, aParameterList, aXMLParameterCount) Then Return False

                Case "fdt:DtmVariable"
                    ' The counter rises before the lookup and counts every DtmVariable at any
                    ' depth, but no DtmVariables directory nodes. CompareXML compares this total
                    ' with the list enumeration.
                    aXMLParameterCount += 1

                    Dim aPar As IRTParameter = aParameterList.Lookup(ResultPath)
                    ' A parameter that does not implement IRTParameter2 cannot be compared, so it
                    ' is treated the same as a missing one.
                    If (aPar IsNot Nothing) AndAlso (TypeOf aPar Is IRTParameter2) Then
                        If Not CType(aPar, IRTParameter2).CompareDtmVariable(CType(sdr, System.Xml.XmlElement)) Then
                            Return False
                        End If
                    Else
                        Return False
                    End If
            End Select

            ' Advantage: when nested calls return, we still get the correct nextsibling.
            sdr = sdr.NextSibling
        End While

        Return True

    End Function


    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Creates the XML reference about the current DTM instance inside this DTM.
    ''' </summary>
    ''' <param name="aParameterList">The parameter list to be involved.
    ''' The ordering provided by this list will serve also as the ordering in XML.</param>
    ''' <returns>The XML string or nothing in a case of error.</returns>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public Function CreateXML(ByVal RTContext As CRTContext, ByVal aParameterList As IRTParameterList) As String

        'The variable which will receive the result as to be returned
        Dim aRetVal As String = String.Empty
        Dim aXMLForm As String

        Try

            ' ----------------------------------------------------------
            ' A. Create a contents of the dev:DTMParameters node
            ' ----------------------------------------------------------

            Dim XMLHelpers As CRTXmlHelpers = RTContext.XmlHelpers
            aXMLForm = XMLHelpers.GetInstanceXMLForm("DTMParameters", True, Nothing)

            Dim ProjectFdtVersion As CRTFdtVersionInfo.FdtVersion = RTContext.DtmInterface.DtmFdtVersion
            ' Bus category and modified-in-device are produced only for FDT 1.2.1 or later.
            ' Otherwise both stay Nothing and their attributes are removed below.
            Dim IncludeEnhancedElements As Boolean = ProjectFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121)

            Dim IsPersistent As Boolean = RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent
            XMLHelpers.ReplaceXMLFormTag(aXMLForm, _
                                         "fdt:storageState", _
                                         IIf(IsPersistent, _
                                             "persistent", _
                                             "transient"), _
                                         True)

            'Fix the right dataset state and content
            Dim DataSetState As String = Nothing
            Select Case RTContext.DtmDataState.DataSetState
                Case CRTDtmDataState.RTDtmDataSetState.dssDefault
                    DataSetState = "default"

                Case CRTDtmDataState.RTDtmDataSetState.dssValidModified
                    DataSetState = "validModified"

                Case CRTDtmDataState.RTDtmDataSetState.dssInvalidModified
                    DataSetState = "invalidModified"

                Case CRTDtmDataState.RTDtmDataSetState.dssAllDataLoaded
                    DataSetState = "allDataLoaded"

                Case CRTDtmDataState.RTDtmDataSetState.dssZombie
                    DataSetState = "zombie"
                    ' A zombie data set is still written out, but the attempt is logged as an
                    ' error.
                    RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("cannot_access_zombie_params"))

                Case Else
                    ' An unknown data set state is written as "default".
                    DataSetState = "default"
            End Select
            XMLHelpers.ReplaceXMLFormTag(aXMLForm, "fdt:dataSetState", DataSetState, True)

            ' DTM device definition
            XMLHelpers.ReplaceXMLFormTag(aXMLForm, "DTMDeviceInfo", RTContext.DtmDeviceInfo.CreateDtmDeviceTypeElementXML(RTContext), False)

            'Substitute for device address and user-defined bus information
            Dim IndepBusPart As Object = RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.UserDefinedBusPart)
            Dim MasterBusPart As Object
            Dim RemovedNodePosition As Integer = -1
            ' Exactly one addressing form remains in the output. It is the user-defined bus alone,
            ' the master configuration with busAddress, or slaveAddress alone.
            If IndepBusPart Is Nothing Then
                ' Nothing giving dependence on either a user defined bus or the master-slave bus.
                XMLHelpers.ExtractXMLFormTaggedElement(aXMLForm, "UserDefinedBus", RemovedNodePosition)
                MasterBusPart = RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.BusMasterConfigurationPart)

                If MasterBusPart Is Nothing Then
                    ' There is no BusConfiguration XML information
                    XMLHelpers.ExtractXMLFormTaggedElement(aXMLForm, "busMasterConfigurationPart", RemovedNodePosition)
                    'NB: it is not allowed to refer to a master bus slave address unless
                    'there are busMasterConfigurationPart
                    XMLHelpers.ReplaceXMLFormTag(aXMLForm, "slaveAddress", RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Address), True)
                Else
                    ' Replace the BusConfigurationPart and Addresses
                    XMLHelpers.ExtractXMLFormTaggedElement(aXMLForm, "slaveAddress", RemovedNodePosition)
                    XMLHelpers.ReplaceXMLFormTag(aXMLForm, "busAddress", RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Address), True)
                    XMLHelpers.ReplaceXMLFormTag(aXMLForm, "busMasterConfigurationPart", MasterBusPart, True)
                End If
            Else
                ' There is a user defined bus - so we must remove all pre-defined bus pats
                ' We keep the user defined bus information
                XMLHelpers.ExtractXMLFormTaggedElement(aXMLForm, "busMasterConfigurationPart", RemovedNodePosition)
                XMLHelpers.ExtractXMLFormTaggedElement(aXMLForm, "slaveAddress", RemovedNodePosition)
                XMLHelpers.ReplaceXMLFormTag(aXMLForm, "UserDefinedBus", IndepBusPart, False)
            End If

            ' Handle device specific information
            Dim ActiveBusCategory As String = Nothing
            Dim ModifiedInDevice As Object = Nothing
            If IncludeEnhancedElements Then
                ' We can add the actual active bus category and actuality flag
                ActiveBusCategory = RTContext.DataModel.ActiveBusCategory
                ModifiedInDevice = RTContext.DtmDataState.ModifiedInDevice
            End If

            ' Handle device specific information - bus catgory
            If ActiveBusCategory Is Nothing OrElse ActiveBusCategory.Length = 0 Then
                XMLHelpers.ExtractXMLFormTaggedAttribute(aXMLForm, "fdt:busCategory", RemovedNodePosition)
            Else
                XMLHelpers.ReplaceXMLFormTag(aXMLForm, "fdt:busCategory", ActiveBusCategory, True)
            End If

            ' Handle device specific information - actual flag
            If ModifiedInDevice Is Nothing Then
                XMLHelpers.ExtractXMLFormTaggedAttribute(aXMLForm, "fdt:modifiedInDevice", RemovedNodePosition)
            Else
                XMLHelpers.ReplaceXMLFormTag(aXMLForm, "fdt:modifiedInDevice", ModifiedInDevice, True)
            End If

            XMLHelpers.ReplaceXMLFormTag(aXMLForm, "fdt:tag", RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Tag), True)

            XMLHelpers.ReplaceXMLFormTag(aXMLForm, "fdt:readAccess", "1", True)
            XMLHelpers.ReplaceXMLFormTag(aXMLForm, "fdt:writeAccess", "1", True)

            ' The root variables node is named "/". CreateXMLVariables reads this name as the root
            ' path it strips from each parameter's FullName.
            XMLHelpers.ReplaceXMLFormTag(aXMLForm, "rootDtmVariables", "/"c, True)

            ' Handle the channel references ...
            Dim aChannelList As IRTChannelList = RTContext.DataModel.GetChannelList()
            Dim aChannelEntry As RTChannelReference
            ' Upper bound -1 gives an empty array, so with no active channels the Length test
            ' below takes the else branch.
            Dim aChannelReferenceArray(-1) As RTChannelReference
            If (aChannelList IsNot Nothing) Then
                Dim aCurrentChannel As IRTChannel = aChannelList.First
                While (aCurrentChannel IsNot Nothing)
                    If aCurrentChannel.Active Then
                        ' ReDim to the current Length adds exactly one slot. For example, Length 2
                        ' becomes upper bound 2, three elements, and lPos is 2.
                        ReDim Preserve aChannelReferenceArray(aChannelReferenceArray.Length)
                        Dim lPos As Integer = aChannelReferenceArray.Length - 1
                        aChannelEntry.ID = aCurrentChannel.ChannelId
                        If IncludeEnhancedElements Then
                            ' there is a bus category part of the active channel
                            aChannelEntry.BusCategory = aCurrentChannel.BusCategory
                        Else
                            aChannelEntry.BusCategory = Nothing
                        End If
                        ' RTChannelReference is a structure, so this stores a copy. Reusing
                        ' aChannelEntry is harmless because both fields are set on every pass.
                        aChannelReferenceArray(lPos) = aChannelEntry
                    End If
                    ' next position iteration
                    aCurrentChannel = aChannelList.NextOf(aCurrentChannel)
                End While
            End If

            ' With channels, the attribute variant is removed and the idref element is repeated
            ' once per array entry. Without channels, the whole element variant is removed.
            If aChannelReferenceArray.Length > 0 Then
                XMLHelpers.ExtractXMLFormTaggedAttribute(aXMLForm, "channelReferencesNodeId", RemovedNodePosition)
                XMLHelpers.ProcessXMLFormTagElementArray(Of RTChannelReference)(aXMLForm, "idref", aChannelReferenceArray)
            Else
                XMLHelpers.ExtractXMLFormTaggedElement(aXMLForm, "channelReferencesNodeId", RemovedNodePosition)
            End If

            ' ----------------------------------------------------------
            ' B. Parameter substitution into DtmVariable
            ' ----------------------------------------------------------

            ' Until the parameter substitution fails, this output will remain not touched by the
            ' function below.
            Dim VariablesDoc As Xml.XmlDocument = XMLHelpers.CreateDocFromXML(aXMLForm, False)

            ' If CreateXMLVariables fails, including when no DtmVariables node is found, aXMLForm
            ' keeps the filled template text from part A. That text is still returned, and the
            ' partly built VariablesDoc is dropped.
            If CreateXMLVariables(RTContext.XmlHelpers, _
                        XMLHelpers.SelectSingleNode(VariablesDoc.DocumentElement, "DtmDevice/ExportedVariables/fdt:DtmVariables", False, Nothing), _
                        Nothing, _
                        aParameterList, _
                        aParameterList.First()) Then

                ' Parameter substitution succeeded, the DtmVariable variables are in the aXMLForm variable
                aXMLForm = VariablesDoc.OuterXml
            End If

            XMLHelpers = Nothing
            ' Only when all attempts to fill the output variable succeeded,
            ' use the output variable for the ultimate XML result.
            aRetVal = aXMLForm

        Catch ex As System.ApplicationException
            aRetVal = String.Empty
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_create_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

        ' Result
        Return aRetVal

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Reads the information from the xmlString XML source processing its
    ''' dtm:DtmVariable parameters against aParameterList.
    ''' </summary>
    ''' <param name="xmlString">The XML information to be read.</param>
    ''' <returns>True if succeeded, False if failed</returns>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public Function ReadXML(ByVal xmlString As String, _
                            ByVal RTContext As CRTContext, _
                            ByVal aParameterList As IRTParameterList) As Boolean

        ReadXML = False
        m_nParameterReadingDepth += 1
        Try

            ''PARSING THE XML INPUT CONTENT.
            Dim XMLHelpers As CRTXmlHelpers
            Dim ReadDoc As System.Xml.XmlDocument
            Dim aNode As System.Xml.XmlNode
            Dim IsPersistent As Boolean

            XMLHelpers = RTContext.XmlHelpers
            ReadDoc = XMLHelpers.CreateDocFromXML(xmlString, False)
            ' The label is captured before any change, so the event below fires only when the read
            ' actually changed the label.
            Dim sGuiLabelOrg As String = RTContext.GetAppropriateGuiLabel()

            IsPersistent = XMLHelpers.ReadAttribute("fdt:storageState", ReadDoc.DocumentElement, Nothing, True) = "persistent"

            Dim DataSetState As CRTDtmDataState.RTDtmDataSetState
            Select Case XMLHelpers.ReadAttribute("fdt:dataSetState", ReadDoc.DocumentElement, Nothing, True)
                Case "default"
                    DataSetState = CRTDtmDataState.RTDtmDataSetState.dssDefault

                Case "validModified"
                    DataSetState = CRTDtmDataState.RTDtmDataSetState.dssValidModified

                Case "invalidModified"
                    DataSetState = CRTDtmDataState.RTDtmDataSetState.dssInvalidModified

                Case "allDataLoaded"
                    DataSetState = CRTDtmDataState.RTDtmDataSetState.dssAllDataLoaded

                Case "zombie"
                    DataSetState = CRTDtmDataState.RTDtmDataSetState.dssZombie

                Case Else
                    DataSetState = CRTDtmDataState.RTDtmDataSetState.dssDefault
            End Select

            'Device type info
            aNode = XMLHelpers.SelectSingleNode(ReadDoc.DocumentElement, "fdt:DtmDeviceType", True, Nothing)
            ' Only ddmOK continues. An invalid type logs its own message, and every other outcome,
            ' such as vendor or version, logs the version message.
            Select Case (RTContext.DtmDeviceInfo.MatchesWithDtmDeviceTypeElement(RTContext.XmlHelpers, aNode))
                Case CRTDtmInit.DtmDeviceMatch.ddmInvalidType
                    RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("reject_params_devtype_invalid"))
                    ' Exit Try still runs Finally, so the depth counter is restored and ReadXML
                    ' stays False.
                    Exit Try

                Case CRTDtmInit.DtmDeviceMatch.ddmOK
                    ' do nothing

                Case Else
                    ' Any other computation, that is including DtmDeviceMatch.ddmInvalidVendor
                    ' and DtmDeviceMatch.ddmInvalidVersion must fail here.
                    RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("reject_params_devversion_invalid"))
                    Exit Try
            End Select

            ' ----------------------------------------------------------
            ' A. Parameter reading in
            ' ----------------------------------------------------------

            ' Handle the variables
            aNode = XMLHelpers.SelectSingleNode(ReadDoc.DocumentElement, "DtmDevice/ExportedVariables/fdt:DtmVariables", False, Nothing)
            If aNode IsNot Nothing Then
                ' Variables are read before the bus, category and tag data. Part B runs only when
                ' this succeeds, so a failed variable read leaves the device data untouched.
                ReadXML = ReadXMLVariables(RTContext.XmlHelpers, aNode, Nothing, aParameterList)
            Else
                ' no variables available
                ReadXML = True
            End If

            ' ----------------------------------------------------------
            ' B. Handle the rest of information
            ' ----------------------------------------------------------

            If ReadXML Then
                ' Handle the non-XML items of the XML instance
                With RTContext.DataModel
                    ' Handle device slave address
                    aNode = XMLHelpers.SelectSingleNode(ReadDoc.DocumentElement, "DtmDevice/BusInformation/SlaveAddress", False, Nothing)
                    If aNode IsNot Nothing Then
                        .DeviceData(IRTDataModel.RTDeviceDataKey.Address) = XMLHelpers.ReadAttribute("slaveAddress", aNode, Nothing, True)
                    End If

                    ' Handle device address
                    aNode = XMLHelpers.SelectSingleNode(ReadDoc.DocumentElement, "DtmDevice/BusInformation/MasterSlaveBus", False, Nothing)
                    If aNode IsNot Nothing Then
                        ' This runs after the SlaveAddress branch. When both nodes are present,
                        ' busAddress from MasterSlaveBus is the address that remains.
                        .DeviceData(IRTDataModel.RTDeviceDataKey.Address) = XMLHelpers.ReadAttribute("busAddress", aNode, Nothing, True)

                        ' Handle Master-Slave bus part of the addressing
                        .DeviceData(IRTDataModel.RTDeviceDataKey.BusMasterConfigurationPart) = XMLHelpers.ReadAttribute("busMasterConfigurationPart", aNode, Nothing, True)
                    End If

                    ' Handle user-defined Bus part of the addressing
                    aNode = XMLHelpers.SelectSingleNode(ReadDoc.DocumentElement, "DtmDevice/BusInformation/UserDefinedBus", False, Nothing)
                    If aNode IsNot Nothing Then
                        ' The inner XML is stored as is. CreateXML writes this same device data
                        ' back into the UserDefinedBus tag.
                        .DeviceData(IRTDataModel.RTDeviceDataKey.UserDefinedBusPart) = aNode.InnerXml
                    End If

                    ' Handle bus catgory
                    Dim BusCategory As String
                    aNode = XMLHelpers.SelectSingleNode(ReadDoc.DocumentElement, "DtmDevice/BusInformation", False, Nothing)
                    If aNode IsNot Nothing Then
                        BusCategory = XMLHelpers.ReadAttribute("fdt:busCategory", aNode, Nothing, False)
                        ' A missing or empty category leaves the active bus category unchanged. A
                        ' rejected value is only traced, so the tag below is still read.
                        If BusCategory <> "" Then
                            Try
                                .ActiveBusCategory = BusCategory
                            Catch ex As Exception
                                RTContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
                            End Try
                        End If
                    End If


                    ' Handle the device tag assignment is needed
                    aNode = XMLHelpers.SelectSingleNode(ReadDoc.DocumentElement, "DtmDevice", True, Nothing)
                    ' The tag is always overwritten once the variables were read successfully.
                    .DeviceData(IRTDataModel.RTDeviceDataKey.Tag) = XMLHelpers.ReadAttribute("fdt:tag", aNode, Nothing, True)

                End With
            End If

            ' Handle GUI aspects again
            If sGuiLabelOrg <> RTContext.GetAppropriateGuiLabel() Then
                RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.GuiAppropriateGuiLabelChanged,
                                                Nothing)
            End If

            XMLHelpers = Nothing

        Catch ex As System.ApplicationException
            ReadXML = False
            RTContext.LogErrorMessage(Me.GetType().FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        Finally
            m_nParameterReadingDepth -= 1
        End Try

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Compares the information in the xmlString XML source with the DTM instance
    ''' parameter information.
    ''' </summary>
    ''' <param name="xmlString">The XML information to be compared.</param>
    ''' <param name="aParameterList">The  parameter list of the DTM instance.
    ''' </param>
    ''' <param name="aDeviceInfo">Device info to be used for compatibility check.
    ''' Nothing must be used if no check is needed.</param>
    ''' <returns>True if the XML contents is identical to the current parameter list
    ''' image, False otherwise.</returns>
    ''' <remarks>The implementation assumes that each parameter element in XML corresponds
    ''' to the Directory or application parameter from the branch defined by the root
    ''' variables element.</remarks>
    ''' ------------------------------------------------------------------------
    Public Function CompareXML(ByVal xmlString As String, _
                                ByVal RTContext As CRTContext, _
                                ByVal aParameterList As IRTParameterList, _
                                Optional ByVal aDeviceInfo As CRTDtmInit = Nothing) As Boolean

        CompareXML = False
        Try
            Dim XMLHelpers As CRTXmlHelpers
            Dim aNode As System.Xml.XmlNode
            Dim ReadDoc As System.Xml.XmlDocument
            XMLHelpers = RTContext.XmlHelpers
            ReadDoc = XMLHelpers.CreateDocFromXML(xmlString, False)

            ' The device type check runs only when aDeviceInfo is given. Passing Nothing skips it.
            If aDeviceInfo IsNot Nothing Then
                'Device type info
                aNode = XMLHelpers.SelectSingleNode(ReadDoc.DocumentElement, "fdt:DtmDeviceType", True, Nothing)
                Dim DeviceMatch As CRTDtmInit.DtmDeviceMatch = aDeviceInfo.MatchesWithDtmDeviceTypeElement(RTContext.XmlHelpers, aNode)
                If (DeviceMatch <> CRTDtmInit.DtmDeviceMatch.ddmOK) Then
                    RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("compare_devtype_invalid"))
                    CompareXML = False
                    Exit Try
                End If
            End If

            ' ----------------------------------------------------------
            ' A. Parameter contents comparison
            ' ----------------------------------------------------------

            ' Handle the variables
            aNode = XMLHelpers.SelectSingleNode(ReadDoc.DocumentElement, "DtmDevice/ExportedVariables/fdt:DtmVariables", False, Nothing)
            If aNode IsNot Nothing Then
                ' We perform some simple parameter counting in order to suport the feature
                ' rejection in a case when the XML contains more information than parameters.
                Dim XMLStateCount As Long = 0
                ' XMLStateCount accumulates across all recursion levels through the ByRef
                ' argument.
                CompareXML = CompareXMLVariables(RTContext.XmlHelpers, aNode, Nothing, aParameterList, XMLStateCount)

                ' NB: IRTParameterList does not contain a Count property; for this reason
                ' we must perform a common enumeration.
                If CompareXML Then
                    ' Comparion succeeded so far. Let's count the parameters for IRTParameter only case.
                    Dim mPar As IRTParameter
                    Dim lStateCount As Long = 0
                    mPar = aParameterList.First()
                    While mPar IsNot Nothing
                        lStateCount += 1
                        mPar = aParameterList.NextOf(mPar)
                    End While

                    ' Both sides must have the same count, so extra or missing entries make the
                    ' result False. For example, three matching DtmVariable elements against a
                    ' list that yields four items gives False.
                    CompareXML = (XMLStateCount = lStateCount)
                End If


            Else
                ' no variables available
                CompareXML = (aParameterList.First Is Nothing)
            End If
            XMLHelpers = Nothing
        Catch ex As System.ApplicationException
            CompareXML = False
            RTContext.LogErrorMessage(Me.GetType().FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

    End Function

#Region "Helper constants and routines"

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Returns true if the proposed string argument is a FDT Application Domain string.
    ''' </summary>
    ''' <param name="anAppDomain">A string to be tested.</param>
    ''' <returns>True if the parameter is one of the valid FDT Application Domains.</returns>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public Shared Function IsFDTApplicationDomain(ByVal anAppDomain As String) As Boolean

        ' Only these four exact strings are accepted. Nothing or an empty string gives False.
        Select Case anAppDomain
            Case FDT_DOMAIN_HART, FDT_DOMAIN_PROFIBUS_PA, FDT_DOMAIN_PROFIBUS_DPV1, FDT_DOMAIN_FF
                Return True
            Case Else
                Return False
        End Select

    End Function

    ' Generic application domain identification values for FDT 1.2

    'Application Domain for HART data as specified in Part 4.
    Public Const FDT_DOMAIN_HART As String = "FDT_HART"

    'Application Domain for Profibus PA.
    Public Const FDT_DOMAIN_PROFIBUS_PA As String = "FDT_PROFIBUS_PA"

    'Application Domain for Profibus DPV1
    Public Const FDT_DOMAIN_PROFIBUS_DPV1 As String = "FDT_PROFIBUS_DPV1"

    'Application Domain for Foundation Fieldbus
    Public Const FDT_DOMAIN_FF As String = "FDT_FoundationFieldbus"

#End Region

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Returns true if the ReadXML() function is running.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public ReadOnly Property InReadXML() As Boolean
        Get
            Return (m_nParameterReadingDepth > 0)
        End Get
    End Property

End Class
