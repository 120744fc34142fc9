Imports System
Imports System.Reflection
Imports System.Xml
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports MIDETRA.DTM.Global.Tracing

''' <summary>
''' Provides xml creation and reading of the optional device-specific interface persistency.
''' </summary>
<ComVisible(False)> _
Public Class CRTDtmParamPersist

    ''' <summary>
    ''' Creates XML data for the property bag contents.
    ''' </summary>
    ''' <param name="aRTContext">The runtime context.</param>
    ''' <param name="aPersistentName">Name under which the persistence information is stored. Must be unique 
    ''' inside the DTM Catalog XML.</param>
    ''' <param name="aPropertyBag">Persistent information to be converted into XML. Must not be Null.</param>
    ''' <returns>Generated XML. Empty string on error.</returns>
    Public Shared Function CreatePrivatePersistenceXML(ByVal aRTContext As CRTContext, ByVal aPersistentName As String, _
    ByVal aPropertyBag As CRTPropertyBag) As String
        ' The empty string is the error signal. SaveDataToFile checks for it and stops before
        ' writing a file.
        Dim RetVal As String = String.Empty
        Try
            With aRTContext.XmlHelpers
                Dim XmlDoc As XmlDocument = .CreateDocFromXML("<?xml version=""1.0""?><DTMPrivate>&#10;</DTMPrivate>", True)

                Dim PersistenceNode As XmlElement = .AddElement("PersistenceData", XmlDoc.DocumentElement, Nothing)
                .AddAttribute("name", aPersistentName, PersistenceNode, Nothing)
                ' The read side compares this runtime type name with the bag it fills. Renaming
                ' the bag type, or passing a subclass, makes stored data unreadable.
                .AddAttribute("format", aPropertyBag.GetType().Name, PersistenceNode, Nothing)
                ' The bag bytes are stored as hex text. ReadPrivatePersistenceXML decodes them
                ' with HexStrToByteArray.
                PersistenceNode.InnerText = CRTConvStr.ByteArrayToHexStr(aPropertyBag.Contents)

                RetVal = XmlDoc.OuterXml()
            End With
        Catch ex As ApplicationException
            ' Only ApplicationException is caught. Other exceptions propagate, so callers cannot
            ' rely on getting an empty string for every failure.
            aRTContext.LogErrorMessage("CRTDtmParamPersist: " & aRTContext.GetRuntimeDictionaryMessage("xml_create_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Creates XML data containing the device-specific interface persistency of the passed 
    ''' <see cref="IRTPersist"/> object.
    ''' </summary>
    ''' <param name="aRTContext">The runtime context.</param>
    ''' <param name="aPersistObject">Object to be persisted. Must not be Null.</param>
    ''' <returns>Generated XML. Empty string on error.</returns>
    Public Shared Function CreatePrivatePersistenceXML(ByVal aRTContext As CRTContext, ByVal aPersistObject As IRTPersist) As String
        Dim PropertyBag As New CRTPropertyBag
        ' The stored name is the object's runtime type name. Only an object with the same type
        ' name finds this entry when reading it back.
        aPersistObject.WriteToPropBag(PropertyBag)
        Return CreatePrivatePersistenceXML(aRTContext, aPersistObject.GetType.Name, PropertyBag)
    End Function

    ''' <summary>
    ''' Reads XML data <paramref name="aXmlString"/> and stores the result in the property bag
    ''' <paramref name="aPropertyBag"/> if the persistence format fits to the previous DTM version.
    ''' </summary>
    ''' <param name="aRTContext">The runtime context.</param>
    ''' <param name="aXmlString">XML to create the persistent object from.</param>
    ''' <param name="aPersistentName">Name under which the persistence information is identified with.</param>
    ''' <param name="aPropertyBag">Result.</param>
    ''' <returns>Success status.</returns>
    Public Shared Function ReadPrivatePersistenceXML(ByVal aRTContext As CRTContext, _
    ByVal aXmlString As String, ByVal aPersistentName As String, ByVal aPropertyBag As CRTPropertyBag) As Boolean

        Dim RetVal As Boolean = False
        Dim StorageNode As XmlNode = Nothing

        Try
            With aRTContext.XmlHelpers
                Dim XmlDoc As XmlDocument = .CreateDocFromXML(aXmlString, True)
                ' This selects the PersistenceData element written by CreatePrivatePersistenceXML
                ' under the same name.
                StorageNode = .SelectSingleNode(XmlDoc.DocumentElement, _
                    "PersistenceData[@name = """ & aPersistentName & """]", True, Nothing)

                ' If the format does not match, aPropertyBag keeps its previous contents and the
                ' method returns False.
                If .ReadAttribute("format", StorageNode, Nothing, True) = aPropertyBag.GetType().Name Then
                    aPropertyBag.Contents = CRTConvStr.HexStrToByteArray(StorageNode.InnerText, False)
                    RetVal = True
                Else
                    aRTContext.LogErrorMessage("CRTDtmParamPersist: " & aRTContext.GetRuntimeDictionaryMessage("invalid_data_format"))
                End If
            End With
        Catch ex As ApplicationException
            aRTContext.LogErrorMessage("CRTDtmParamPersist: " & aRTContext.GetRuntimeDictionaryMessage("xml_read_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Reads XML data <paramref name="aXmlString"/> and stores the result in the property bag
    ''' of the passed <see cref="IRTPersist"/> object if the persistence format fits to the 
    ''' previous DTM version.
    ''' </summary>
    ''' <param name="aRTContext">The runtime context.</param>
    ''' <param name="aXmlString">XML to create the persistent object from.</param>
    ''' <param name="aPersistObject">object to get the persistent information.</param>
    ''' <returns>Success status.</returns>
    Public Shared Function ReadPrivatePersistenceXML(ByVal aRTContext As CRTContext, _
    ByVal aXmlString As String, ByVal aPersistObject As IRTPersist) As Boolean

        Dim PropertyBag As New CRTPropertyBag

        ' ReadFromPropBag is called only after a successful read, so a failed read leaves
        ' aPersistObject unchanged.
        If ReadPrivatePersistenceXML(aRTContext, aXmlString, aPersistObject.GetType.Name, PropertyBag) Then
            aPersistObject.ReadFromPropBag(PropertyBag)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Loads the data of the DTM locally from a file and displays open file dialog.
    ''' </summary>
    ''' <param name="aRTContext">The runtime context.</param>
    ''' <param name="aDefaultPath">Containing the default path.</param>
    ''' <param name="aShowOpenDialog">If False, then the dialog is not displayed but the default path used. 
    ''' Otherwise the dialog is only displayed, if some objects are actually managed.</param>
    ''' <returns>Success status.</returns>
    Public Shared Function LoadDataFromFile(ByVal aRTContext As CRTContext, _
    ByVal aDefaultPath As String, ByVal aShowOpenDialog As Boolean) As Boolean

        Dim ErrorString As String = String.Empty
        Dim UserCanceled As Boolean = False

        'Initialize method tracing
        With aRTContext.Tracer
            ' Every path ends at LeaveMethod in the outer Finally, so enter and leave always pair.
            .EnterMethod(System.Reflection.MethodBase.GetCurrentMethod, _
                aDefaultPath, aShowOpenDialog)

            Dim RetVal As Boolean = False
            ' The queue lock is taken before the Try, and the outer Finally is its only release.
            ' Every Exit Try, cancel or exception therefore unlocks it.
            aRTContext.DtmInterface.InQueue.LockQueue()
            Try
                '####
                'Check if we can perform the setting of the data.
                '####
                If aRTContext.DtmInterface.ProhibitKeyOperation( _
                    CRTDtmInterface.RTKeyOperation.LoadData) Then
                    ' Exiting with an empty ErrorString still logs the generic "cannot load" text,
                    ' because RetVal is False and nothing was canceled.
                    Exit Try
                End If

                '*** Accept only if DTM is not viewer: because certain actions cannot be carried out.
                If aRTContext.UserInformation.UserLevel = CRTUserInformation.RTDtmUserLevel.dulObserver Then
                    Exit Try
                End If

                '*** Check if datasets are loaded: otherwise we cannot operate with values.
                If Not ((aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsConfigured) Or _
                (aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOffline) Or _
                (aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsOnline) Or _
                (aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOnline) Or _
                (aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet)) Then
                    ' Only the configured, going offline, online, going online and communication
                    ' set states are accepted. Any other state fails here.
                    ErrorString = String.Format(aRTContext.GetRuntimeDictionaryMessage("operation_invalid_fdt_state"), _
                        aRTContext.GetRuntimeDictionaryMessage("loading_data_from_file"))
                    Exit Try
                End If

                '####
                'Display the optional file dialog.
                '####
                If aDefaultPath = "" Then
                    ' Nothing instead of "" lets File.Exists, Path.GetDirectoryName and
                    ' Directory.Exists below return False or Nothing. Path.GetDirectoryName would
                    ' throw on "".
                    aDefaultPath = Nothing
                End If

                If aShowOpenDialog Then
                    If aRTContext.PrivateDialogEnabled Then
                        Dim OpenDialog As New OpenFileDialog

                        ' The dialog prefers the existing file, then its folder, then the
                        ' application path.
                        If File.Exists(aDefaultPath) Then
                            OpenDialog.FileName = aDefaultPath
                        ElseIf Directory.Exists(Path.GetDirectoryName(aDefaultPath)) Then
                            OpenDialog.InitialDirectory = Path.GetDirectoryName(aDefaultPath)
                        Else
                            OpenDialog.InitialDirectory = aRTContext.XmlHelpers.AppPath
                        End If

                        OpenDialog.Title = aRTContext.GetAppropriateGuiLabel() & ": " & aRTContext.GetRuntimeDictionaryMessage("loading_data_from_file")
                        OpenDialog.Filter = "Private store files (*.dtm)|*.dtm"
                        OpenDialog.FilterIndex = 1
                        OpenDialog.RestoreDirectory = True
                        OpenDialog.AddExtension = True
                        OpenDialog.CheckFileExists = True

                        ' UserCanceled suppresses the error log in the outer Finally.
                        If OpenDialog.ShowDialog <> DialogResult.OK Then
                            UserCanceled = True
                            Exit Try
                        End If

                        aDefaultPath = OpenDialog.FileName
                    Else
                        ' With dialogs disabled, the load continues with the default path instead
                        ' of failing.
                        aRTContext.LogErrorMessage(aRTContext.GetRuntimeDictionaryMessage("cannot_display_file_dialog"))
                    End If
                End If

                '####
                'Check if we have an existing file.
                '####
                If Not File.Exists(aDefaultPath) Then
                    ' This also catches a path that was empty and no dialog was shown.
                    ErrorString = String.Format(aRTContext.GetRuntimeDictionaryMessage("file_x_not_found"), aDefaultPath)
                    Exit Try
                End If

                '####
                'Lock the data set.
                '####
                If Not aRTContext.DtmDataState.LockData Then
                    ' The inner Try starts only after a successful lock, so UnlockData never runs
                    ' for a lock that was not taken.
                    ErrorString = aRTContext.GetRuntimeDictionaryMessage("cannot_lock_data_set")
                    Exit Try
                End If

                ' Lock, audit sequence and update start are acquired in this order. The inner
                ' Finally releases them in reverse.
                Dim AuditCookie As String = aRTContext.AuditTrail.StartSequence("LoadDataFromFile", CRTAuditTrail.RTAuditTrailEventType.attpVariableEvent, CRTAuditTrail.RTAuditTrailEventTarget.attgInstanceDataSet)
                aRTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.ReversableParamUpdateStart, Nothing)

                Try
                    Dim PropBag As CRTPropertyBag

                    '*** Create the property bag
                    PropBag = New CRTPropertyBag

                    '*** Load the actual data from a defined file
                    Dim StringReader As New StreamReader(aDefaultPath)
                    Dim InputString As String = StringReader.ReadToEnd
                    StringReader.Close()

                    '*** Fill the property bag from the XML string
                    If Not ReadPrivatePersistenceXML(aRTContext, InputString, "DTMSpecificStorage", PropBag) Then
                        ' ReadPrivatePersistenceXML already logged the reason. ErrorString stays
                        ' empty, so only the generic prefix is added.
                        Exit Try
                    End If

                    '*** Read the objects from the property bag.
                    Dim RTDtmInit As New CRTDtmInit

                    '*** Compare the Manufacturer, DeviceType and SubDeviceId with the values
                    '*** of the current DTM and of the DTM which was saved in this file
                    RTDtmInit.ReadFromPropBag(PropBag)
                    Dim devtypeMatchError As CRTDtmInit.DtmDeviceMatch

                    devtypeMatchError = aRTContext.DtmDeviceInfo.MatchesWithDtmInit(RTDtmInit)
                    ' Any match result other than ddmOK rejects the file before data state is
                    ' touched.
                    If devtypeMatchError <> CRTDtmInit.DtmDeviceMatch.ddmOK Then
                        ErrorString = String.Format(aRTContext.GetRuntimeDictionaryMessage("devtype_x_y_z_not_supported"), RTDtmInit.ManufacturerId, RTDtmInit.DeviceTypeId, RTDtmInit.SubDeviceType)
                        Exit Try
                    End If

                    '*** Examine the CurrentDataSetFormat: Check only if both formats are initialized and different.
                    If Not (aRTContext.DtmDeviceInfo.CurrentDataSetFormat.ID = "" Or _
                    RTDtmInit.CurrentDataSetFormat.ID = "") AndAlso _
                    Not CRTContext.GuidStringsMatch(aRTContext.DtmDeviceInfo.CurrentDataSetFormat.ID, RTDtmInit.CurrentDataSetFormat.ID) Then
                        ' The format check runs only if both IDs are set and differ. The file's
                        ' format must then appear in SupportedDataSetFormats. If that list is
                        ' Nothing, a differing format is always rejected.
                        Dim DatasetMatch As Boolean = False

                        '*** Carry out the check only if it is generated in the DTM initialization file
                        If Not aRTContext.DtmDeviceInfo.SupportedDataSetFormats Is Nothing Then
                            Dim Index As Integer
                            For Index = 0 To aRTContext.DtmDeviceInfo.SupportedDataSetFormats.Length - 1
                                If CRTContext.GuidStringsMatch(RTDtmInit.CurrentDataSetFormat.ID, _
                                    aRTContext.DtmDeviceInfo.SupportedDataSetFormats(Index).ID) Then
                                    DatasetMatch = True
                                    Exit For
                                End If
                            Next Index
                        End If
                        If Not DatasetMatch Then
                            ErrorString = String.Format(aRTContext.GetRuntimeDictionaryMessage("datasetformat_x_y_not_supported"), _
                                RTDtmInit.CurrentDataSetFormat.ID, RTDtmInit.CurrentDataSetFormat.Description)
                            Exit Try
                        End If
                    End If

                    '*** Read the extracted property bag into the data state object
                    aRTContext.DtmDataState.ReadFromPropBag(PropBag)

                    '*** Succeeded: return true.
                    RetVal = True
                Finally
                    ' RetVal tells listeners whether the reversible update took effect. All three
                    ' steps run even when a check above exited the Try.
                    aRTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.ReversableParamUpdateEnd, RetVal)
                    aRTContext.AuditTrail.EndSequence(AuditCookie)
                    aRTContext.DtmDataState.UnlockData()
                End Try
                Exit Try
            Catch ex As Exception
                aRTContext.Tracer.ReportException(ex)
            Finally
                ' The queue is released before the error is logged.
                aRTContext.DtmInterface.InQueue.UnlockQueue()

                '####
                'On failed result show the error string in the message box and also generate an error on the log device.
                '####
                If Not RetVal And Not UserCanceled Then
                    ' ErrorString may be empty here. The message then holds only the generic text.
                    ErrorString = aRTContext.GetRuntimeDictionaryMessage("cannot_load_data_from_file") & " " & ErrorString
                    aRTContext.LogErrorMessage(ErrorString)
                End If

                .LeaveMethod(RetVal)
            End Try
            Return RetVal
        End With
    End Function


    ''' <summary>
    ''' Saves the data into a file and displays save file dialog.
    ''' </summary>
    ''' <param name="aRTContext">The runtime context.</param>
    ''' <param name="aDefaultPath">Containing the default path.</param>
    ''' <param name="aShowSaveDialog">If False, then the dialog is not displayed but the default path used. 
    ''' Otherwise the dialog is only displayed, if some objects are actually managed.</param>
    ''' <returns>Success status.</returns>
    Public Shared Function SaveDataToFile(ByVal aRTContext As CRTContext, _
    ByVal aDefaultPath As String, ByVal aShowSaveDialog As Boolean) As Boolean

        Dim ErrorString As String = String.Empty
        Dim UserCanceled As Boolean = False

        'Initialize method tracing
        With aRTContext.Tracer
            .EnterMethod(System.Reflection.MethodBase.GetCurrentMethod, _
                aDefaultPath, aShowSaveDialog)

            Dim RetVal As Boolean = False
            Dim PropBag As CRTPropertyBag

            '*** Saves the actual data (only one file) to permanent storage

            aRTContext.DtmInterface.InQueue.LockQueue()
            ' The queue lock is taken just before this Try. The Finally below is its only release.
            Try
                '####
                'Check if we can perform the setting of the data.
                '####
                If aRTContext.DtmInterface.ProhibitKeyOperation( _
                    CRTDtmInterface.RTKeyOperation.SaveData) Then
                    Exit Try
                End If

                '*** Check if datasets are loaded: otherwise we cannot operate with values.
                If Not ((aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsConfigured) Or _
                (aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOffline) Or _
                (aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsOnline) Or _
                (aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOnline) Or _
                (aRTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet)) Then
                    ErrorString = String.Format(aRTContext.GetRuntimeDictionaryMessage("operation_invalid_fdt_state"), _
                        aRTContext.GetRuntimeDictionaryMessage("saving_data_to_file"))
                    Exit Try
                End If

                '####
                'Display the optional file dialog.
                '####
                If aDefaultPath = "" Then
                    ' Converting "" to Nothing keeps Path.GetDirectoryName from throwing. A
                    ' missing path then fails at the directory check unless the dialog supplies
                    ' one.
                    aDefaultPath = Nothing
                End If

                '*** Prepare default filename.
                Dim DeviceTypeName As String = CStr(aRTContext.DataModel(IRTDataModel.RTDtmPropertyKey.DtmName)).Replace(" ", "")
                ' For example, DtmName "Flow Meter X" and DtmVersion "1.2" give
                ' "DTM_FlowMeterX_1.2.dtm". Spaces are removed from the name only.
                Dim DefaultFilename As String = String.Format("DTM_{0}_{1}.dtm", _
                    DeviceTypeName, aRTContext.DataModel(IRTDataModel.RTDtmPropertyKey.DtmVersion))

                If aShowSaveDialog Then
                    If aRTContext.PrivateDialogEnabled Then
                        Dim SaveDialog As New SaveFileDialog

                        Dim InitialDirectory As String = String.Empty
                        If Directory.Exists(Path.GetDirectoryName(aDefaultPath)) Then
                            InitialDirectory = Path.GetDirectoryName(aDefaultPath)
                        Else
                            InitialDirectory = aRTContext.XmlHelpers.AppPath
                        End If

                        Dim InitialFilename As String = Path.GetFileName(aDefaultPath)
                        ' Path.GetFileName returns Nothing for a Nothing path, hence the check
                        ' before Length.
                        If (Not InitialFilename Is Nothing) AndAlso (InitialFilename.Length > 0) Then
                            SaveDialog.FileName = Path.Combine(InitialDirectory, InitialFilename)
                        Else
                            SaveDialog.FileName = Path.Combine(InitialDirectory, DefaultFilename)
                        End If

                        SaveDialog.Title = aRTContext.GetAppropriateGuiLabel() & ": " & aRTContext.GetRuntimeDictionaryMessage("saving_data_to_file")
                        SaveDialog.Filter = "Private store files (*.dtm)|*.dtm"
                        SaveDialog.FilterIndex = 1
                        SaveDialog.RestoreDirectory = True
                        SaveDialog.AddExtension = True

                        ' UserCanceled suppresses the error log in the Finally.
                        If SaveDialog.ShowDialog <> DialogResult.OK Then
                            UserCanceled = True
                            Exit Try
                        End If

                        aDefaultPath = SaveDialog.FileName
                    Else
                        ' With dialogs disabled, the save continues with the default path instead
                        ' of failing.
                        aRTContext.LogErrorMessage(aRTContext.GetRuntimeDictionaryMessage("cannot_display_file_dialog"))
                    End If
                End If

                '####
                'Check if the directory exists.
                '####
                If Not Directory.Exists(Path.GetDirectoryName(aDefaultPath)) Then
                    ' This also rejects a Nothing path and a bare file name, since both give no
                    ' directory that exists.
                    ErrorString = String.Format(aRTContext.GetRuntimeDictionaryMessage("directory_x_not_found"), Path.GetDirectoryName(aDefaultPath))
                    Exit Try
                End If

                '*** If the file name is empty then use the proposal.
                If Path.GetFileName(aDefaultPath).Length = 0 Then
                    ' A path ending in a separator gets the proposed name. For example, "C:\Data\"
                    ' becomes "C:\Data\DTM_FlowMeterX_1.2.dtm".
                    aDefaultPath = Path.Combine(aDefaultPath, DefaultFilename)
                End If

                '*** Last chance to check whether parameters are valid.
                aRTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.GuiValidateData, Nothing)

                '*** Store the actual data into the PropertyBag
                PropBag = New CRTPropertyBag

                '*** Write the data from the dataState to the property bag.
                aRTContext.DtmDataState.WriteToPropBag(PropBag)

                '*** Create the XML string from the property bag
                Dim XmlString As String = CreatePrivatePersistenceXML(aRTContext, "DTMSpecificStorage", PropBag)
                ' The reason was already logged by CreatePrivatePersistenceXML.
                If XmlString = String.Empty Then
                    Exit Try
                End If

                '*** Save this string into an XML file.
                Using StringWriter As New StreamWriter(aDefaultPath)
                    ' This constructor overwrites an existing file instead of appending.
                    StringWriter.Write(XmlString)
                    StringWriter.Flush()
                    StringWriter.Close()
                End Using

                '*** Succeeded - return true
                RetVal = True
                Exit Try
            Catch ex As Exception
                aRTContext.Tracer.ReportException(ex)
            Finally
                aRTContext.DtmInterface.InQueue.UnlockQueue()

                '####
                'On failed result show the error string in the message box and also generate an error on the log device.
                '####
                If Not RetVal And Not UserCanceled Then
                    ErrorString = aRTContext.GetRuntimeDictionaryMessage("cannot_save_data_to_file") & " " & ErrorString
                    aRTContext.LogErrorMessage(ErrorString)
                End If

                .LeaveMethod(RetVal)
            End Try
            Return RetVal
        End With
    End Function
End Class
