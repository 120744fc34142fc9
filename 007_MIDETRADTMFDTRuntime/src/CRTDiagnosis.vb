Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Tracing
Imports System.Xml

''' <summary>
''' Provides functions of the fdt:Diagnosis node of the business object.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CRTDiagnosis
    Implements IRTProgress
    ' The loaded device.
    Private m_RTContext As CRTContext
    ' The current comparision DTM.
    Private m_compareDTM As Jigfdt.Fdt100.IDtmParameter
    ' A unique string for the DTM in comparision.
    Private m_compareDTMSystemTag As String
    ' Indicates whether a comparision is currently active. Necessary
    ' to avoid reentrant call of the comparision function.
    Private m_bIsCompareInProgress As Boolean

    ' Indicates whether an online comparision is currently performed.
    Private m_bIsOnlineCompareInProgress As Boolean
    ' The title of the progress (only used on UI level).
    Private m_OnlineCompareProgressTitle As String
    ' The GUID of the dataset that is currently used.
    Private m_OnlineCompareDatasetId As System.Guid
    ' The GUID that represents the comparision read transaction.
    Private m_OnlineCompareInvokeId As String
    ' A comm error that is used by the progress and the waiting function.
    Private m_OnlineCompareCommError As String
    ' A private helper class to perform asynchronous reads/writes.
    Private m_OnlineCompareWait As New CRTSyncAsync

    ' Indicates whether a communication device state is currently performed.
    Private m_bIsDeviceStatusInProgress As Boolean
    ' The title of the progress (only used on UI level).
    Private m_DeviceStatusProgressTitle As String
    ' The GUID of the dataset that is currently used.
    Private m_DeviceStatusDatasetId As System.Guid
    ' The GUID that represents the device status read transaction.
    Private m_DeviceStatusInvokeId As String
    ' A private helper class to perform asynchronous reads/writes.
    Private m_DeviceStatusWait As New CRTSyncAsync
    ' A comm error that is used by the progress and the waiting function.
    Private m_DeviceStatusCommError As String

    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext

        m_compareDTM = Nothing
        m_compareDTMSystemTag = String.Empty
        m_bIsCompareInProgress = False

        m_bIsOnlineCompareInProgress = False
        m_OnlineCompareProgressTitle = String.Empty
        ' Guid.Empty marks a dataset that has not been created yet; the first online compare
        ' or status read creates it.
        m_OnlineCompareDatasetId = System.Guid.Empty
        m_OnlineCompareInvokeId = String.Empty
        m_OnlineCompareCommError = String.Empty

        m_bIsDeviceStatusInProgress = False
        m_DeviceStatusProgressTitle = String.Empty
        m_DeviceStatusDatasetId = System.Guid.Empty
        m_DeviceStatusInvokeId = String.Empty
        m_DeviceStatusCommError = String.Empty
    End Sub

    ''' <summary>
    ''' Allows to assign a second device to be used for comparing.
    ''' </summary>
    ''' <param name="systemTag">The system tag of the device that shall be
    ''' used for comparing.</param>
    ''' <returns>True if comparision device set successfully, false 
    ''' otherwise.</returns>
    Public Function InitCompare(ByVal systemTag As String) As Boolean
        ' While a compare is running the current target is kept, so Compare never sees it
        ' change underneath.
        If (m_bIsCompareInProgress = True) Then
            Return False
        End If

        Dim compareDTM As Jigfdt.Fdt100.IDtmParameter
        Try
            ' CType throws if the returned DTM does not implement IDtmParameter. The Catch
            ' turns that, and any lookup failure, into False.
            compareDTM = CType( _
                m_RTContext.FDTContainer.GetDtmForSystemTag(systemTag), _
                Jigfdt.Fdt100.IDtmParameter)
            If (compareDTM Is Nothing) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Dim xmlDoc As XmlDocument
        Dim xmlXML As String
        ' This call sits outside the Try above, so an exception from the other DTM reaches the
        ' caller.
        xmlXML = compareDTM.GetParameters("OFFLINE_COMPARE")
        xmlDoc = m_RTContext.XmlHelpers.CreateDocFromXML(xmlXML, False)

        Dim NodeDeviceType As XmlNode
        NodeDeviceType = _
            m_RTContext.XmlHelpers.SelectSingleNode( _
            xmlDoc.DocumentElement, _
            "fdt:DtmDeviceType", _
            True)
        Dim deviceTypeResult As CRTDtmInit.DtmDeviceMatch
        deviceTypeResult = _
            m_RTContext.DtmDeviceInfo.MatchesWithDtmDeviceTypeElement( _
                m_RTContext.XmlHelpers, NodeDeviceType)
        ' Only an exact ddmOK match is accepted. Every other match result rejects the device
        ' and leaves the previous compare DTM in place.
        If (deviceTypeResult <> CRTDtmInit.DtmDeviceMatch.ddmOK) Then
            ' An error message will be logged, so that a GUI layer can 
            ' present it to the user.
            m_RTContext.LogErrorMessage( _
                m_RTContext.GetRuntimeDictionaryMessage( _
                "compare_devtype_invalid"))
            m_RTContext.FDTContainer.ReleaseDtmForSystemTag(systemTag)
            Return False
        End If

        ' The fields are assigned only after all checks pass, so a failed InitCompare never
        ' leaves a half-set compare target.
        If (m_compareDTMSystemTag <> String.Empty) Then
            m_RTContext.FDTContainer.ReleaseDtmForSystemTag(m_compareDTMSystemTag)
        End If
        m_compareDTMSystemTag = systemTag
        m_compareDTM = compareDTM

        Return True
    End Function

    ''' <summary>
    ''' Compares the currently loaded DTM with the DTM that was specified
    ''' using InitCompare(). 
    ''' </summary>
    ''' <returns>True if compare successful (attention: differences can be
    ''' found nevertheless), false if no compare could be executed.</returns>
    Public Function Compare() As Boolean
        ' Compare needs a successful InitCompare beforehand. Both fields are set together
        ' there and cleared together in ReleaseCompare.
        If (m_compareDTM Is Nothing = True _
            Or m_compareDTMSystemTag = String.Empty _
            Or m_bIsCompareInProgress = True) Then
            Return False
        End If
        Try

            m_bIsCompareInProgress = True

            Dim xmlCompare As String
            ' Both sides use the OFFLINE_COMPARE selection, so only parameters in that
            ' selection are compared.
            xmlCompare = m_compareDTM.GetParameters("OFFLINE_COMPARE")

            Dim paramList As IRTParameterList
            paramList = m_RTContext.DataModel.GetParameterList( _
                "OFFLINE_COMPARE", DirectCast(Nothing, CRTFunctionCall))

            Return m_RTContext.DtmParameters.CompareXML(xmlCompare, _
                m_RTContext, paramList, m_RTContext.DtmDeviceInfo)
        Finally
            ' The flag is cleared whether CompareXML returns or throws, so an exception cannot
            ' block later compares or ReleaseCompare.
            m_bIsCompareInProgress = False
        End Try
    End Function 'Compare

    ''' <summary>
    ''' Releases the current comparision DTM, if any set.
    ''' </summary>
    ''' <returns>True if release successful, false otherwise.</returns>
    Public Function ReleaseCompare() As Boolean
        ' Release is refused while a compare is running, so the DTM used by Compare stays
        ' available until it finishes.
        If (m_compareDTM Is Nothing = True _
                Or m_compareDTMSystemTag = String.Empty _
                Or m_bIsCompareInProgress = True) Then
            Return False
        End If

        ' The fields are cleared only after the container confirms the release. A failed
        ' release keeps the target, and the release can be tried again.
        If (m_RTContext.FDTContainer.ReleaseDtmForSystemTag( _
            m_compareDTMSystemTag) = False) Then
            Return False
        End If

        m_compareDTMSystemTag = String.Empty
        m_compareDTM = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Compares the currently loaded DTM with the real hardware, if
    ''' online.
    ''' </summary>
    ''' <returns>The resulting compare XML document.</returns>
    ''' <remarks>It is ensured that no new online compare is possible by
    ''' the member variables. But if a device (supporting device swapping) is 
    ''' replaced until onlinecompare has finished with result, a new device can 
    ''' then run an own onlinecompare. This may leed to mixed progressbar displayings 
    ''' on the different devices. But this should be acceptable, because changing the
    ''' device has the same effect.</remarks>
    Public Function OnlineCompare() As String
        Dim strOnlineResult As String = String.Empty
        Dim bOpenConnection As Boolean = False
        'Disable online compare to avoid general exception about null object
        'or process the online compare but terminate when result is shut down
        If m_bIsOnlineCompareInProgress Then
            Return String.Empty
        End If
        Try

            m_OnlineCompareCommError = String.Empty
            m_bIsOnlineCompareInProgress = True
            ' The version is taken before the connection is opened. It is only used when the
            ' parameter list turns out to be empty.
            Dim bIs121 As Boolean = m_RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121)
            If (m_RTContext.Communicator.OpenConnection()) Then
                bOpenConnection = True
                ' An empty GUID means the dataset has not been created yet. After the first
                ' call the same dataset is reused for every later online compare.
                If (m_OnlineCompareDatasetId.ToString() = System.Guid.Empty.ToString()) Then
                    ' Creates the OnlineCompare dataset in case of  a new compare.
                    m_OnlineCompareDatasetId = m_RTContext.DataModel.CreateDataset("ONLINE_COMPARE")
                End If

                ' Reads all device parameters 
                ' Note: If this step takes to much time some political 
                ' discussion may be raised. Throughput can be increased by
                ' giving a specific parameter list to read within.
                Dim paramList As IRTParameterList
                Dim paramListOnlXml As IRTParameterList
                paramList = m_RTContext.DataModel.GetParameterList(
                    "ONLINE_COMPARE", m_OnlineCompareDatasetId)
                Dim xmlStrOfflineParams As String
                ' An empty parameter list means nothing is read from the device. The result
                ' then depends only on the FDT version: 1.2.1 reports noComparableData, older
                ' versions report equal.
                If (Not paramList.First Is Nothing) Then
                    m_OnlineCompareProgressTitle = m_RTContext.GetRuntimeDictionaryMessage("online_compare_running")
                    ' The id must be set before TriggerReadWrite, because the progress and
                    ' finish callbacks are matched against it and may arrive during the call.
                    m_OnlineCompareInvokeId = CRTContext.CreateInvokeId
                    If (Not m_RTContext.DataModel.TriggerReadWrite( _
                        m_OnlineCompareInvokeId, paramList, False, _
                        String.Empty, Me)) Then
                        ' Something has gone wrong: try to return to a normal 
                        ' state.
                        m_OnlineCompareInvokeId = String.Empty
                        Return String.Empty
                    End If

                    ' Returns only after OnProcessFinished calls Proceed on this object. On
                    ' False, nothing is compared and the connection is still released in
                    ' Finally.
                    If (Not m_OnlineCompareWait.WaitWithMessageLoop()) Then
                        m_RTContext.LogErrorMessage(m_RTContext.GetRuntimeDictionaryMessage(
                            "async_reading_failed"))
                        Return String.Empty
                    End If

                    ' If no communication error occured the result can be accessed
                    ' by comparing XML strings back/forth. 
                    ' Potential improvement: adapt the DtmParameter.Compare 
                    ' method to be usable with datasets/paramlists, and use it here.
                    If (m_OnlineCompareCommError = String.Empty) Then
                        ' Without a dataset id this list supplies the offline side. It is
                        ' serialized and then compared against paramList, which holds the
                        ' values just read into the dataset.
                        paramListOnlXml = m_RTContext.DataModel.GetParameterList(
                            "ONLINE_COMPARE", DirectCast(Nothing, CRTFunctionCall))
                        xmlStrOfflineParams = m_RTContext.DtmParameters.CreateXML(m_RTContext, paramListOnlXml)

                        If (m_RTContext.DtmParameters.CompareXML(xmlStrOfflineParams, _
                            m_RTContext, paramList) = True) Then
                            strOnlineResult = "equal"
                        Else
                            strOnlineResult = "notEqual"
                        End If
                    End If
                Else 'paramList.First Is Nothing
                    If bIs121 Then
                        strOnlineResult = "noComparableData"
                    Else
                        strOnlineResult = "equal"
                    End If
                End If
            Else ' No connection
                ' With no connection strOnlineResult stays empty, and the reply carries a
                ' CommunicationError with cecNoConnection instead of a CompareResult.
                m_OnlineCompareCommError = CRTCommPacket.EncodeCommunicationError( _
                    CRTCommPacket.RTCommErrorCode.cecNoConnection)
            End If
            'Create XML builder function
            Dim XML As CRTXmlHelpers = m_RTContext.XmlHelpers
            Try
                Dim strXML As String = XML.GetInstanceXMLForm("DTMOnlineCompare", True)
                Dim docCompareXML As XmlDocument = XML.CreateDocFromXML(strXML, True)
                Dim newElement As XmlElement
                Dim prefix As String
                If (m_OnlineCompareCommError = String.Empty) Then
                    newElement = XML.AddElement("CompareResult", docCompareXML.DocumentElement)
                    XML.AddAttribute("statusFlag", strOnlineResult, newElement)
                Else
                    ' Communication error case
                    prefix = docCompareXML.DocumentElement.GetNamespaceOfPrefix("fdt")
                    newElement = XML.AddElement("fdt:CommunicationError", docCompareXML.DocumentElement, prefix)
                    XML.AddAttribute("communicationError", m_OnlineCompareCommError, newElement, prefix)
                    XML.AddAttribute("tag", m_RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Tag), newElement, prefix)
                End If
                Return docCompareXML.OuterXml
            Catch ae As ApplicationException
                m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & _
                    m_RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                    Environment.NewLine & Environment.NewLine & ae.Message)
                Return String.Empty
            End Try

        Catch ex As Exception
            m_RTContext.Tracer.ReportException(ex)
        Finally
            ' The connection is released only if OpenConnection succeeded. This keeps every
            ' open paired with exactly one release.
            If bOpenConnection Then
                m_RTContext.Communicator.ReleaseConnection()
            End If
            m_bIsOnlineCompareInProgress = False
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns an XML string that represents the online device status 
    ''' (ok/warning/error).
    ''' </summary>
    ''' <returns>An xml string as defined in the FDT specification for the
    ''' Diagnosis.ReadDeviceStatus function.</returns>
    Public Function ReadDeviceStatus() As String
        ' "invalid" remains the reply when there is no connection, the read cannot be
        ' triggered, a comm error occurs, or the status value is Nothing or none of the three
        ' known values. Unlike OnlineCompare, no CommunicationError element is produced.
        Dim deviceStatus As String = "invalid"
        Dim bOpenConnection As Boolean = False
        ' Disable this function to avoid reentrant call of the
        ' device status function.
        If (m_bIsDeviceStatusInProgress = True) Then
            Return String.Empty
        End If
        Try
            Try
                m_DeviceStatusCommError = String.Empty
                m_bIsDeviceStatusInProgress = True

                Dim paramList As IRTParameterList
                Dim deviceStatusValue As Object

                If (m_RTContext.Communicator.OpenConnection() = True) Then
                    bOpenConnection = True
                    ' Same lazy creation as the online compare dataset: the empty GUID marks
                    ' it as not yet created.
                    If (m_DeviceStatusDatasetId.ToString() = System.Guid.Empty.ToString()) Then
                        ' Creates the device status dataset if not yet created.
                        m_DeviceStatusDatasetId = m_RTContext.DataModel.CreateDataset("DEVICE_STATUS")
                    End If

                    ' Reads all device status in the dataset and query 
                    paramList = m_RTContext.DataModel.GetParameterList( _
                        "DEVICE_STATUS", m_DeviceStatusDatasetId)
                    m_DeviceStatusProgressTitle = m_RTContext.GetRuntimeDictionaryMessage("device_status_reading")
                    ' Each read gets a fresh invoke id, so callbacks from an earlier read
                    ' cannot complete this one.
                    m_DeviceStatusInvokeId = CRTContext.CreateInvokeId()

                    If (m_RTContext.DataModel.ReadDeviceStatus(m_DeviceStatusInvokeId, paramList, Me)) Then
                        If Not m_DeviceStatusWait.WaitWithMessageLoop() Then
                            m_RTContext.LogErrorMessage(m_RTContext.GetRuntimeDictionaryMessage("async_reading_failed"))
                            Return String.Empty
                        End If

                        ' Communication result
                        If (m_DeviceStatusCommError = String.Empty) Then
                            deviceStatusValue = m_RTContext.DataModel.DeviceData( _
                                IRTDataModel.RTDeviceDataKey.FDTDeviceStatus)
                            If (Not deviceStatusValue Is Nothing) Then
                                ' Values other than FDT_ERROR, FDT_WARNING and FDT_OK leave
                                ' deviceStatus at "invalid".
                                Select Case (CType(deviceStatusValue, Integer))
                                    Case Jigfdt.Fdt100.FdtDeviceStatus.FDT_ERROR
                                        deviceStatus = "error"
                                    Case Jigfdt.Fdt100.FdtDeviceStatus.FDT_WARNING
                                        deviceStatus = "warning"
                                    Case Jigfdt.Fdt100.FdtDeviceStatus.FDT_OK
                                        deviceStatus = "ok"
                                End Select
                            End If
                        End If
                    Else
                        'Reset invokeId
                        m_DeviceStatusInvokeId = String.Empty
                    End If
                End If

                ' Create the fdt result xml string.
                Dim xmlHelper As CRTXmlHelpers = m_RTContext.XmlHelpers

                Dim xmlReply As String
                xmlReply = xmlHelper.GetInstanceXMLForm("DTMDeviceStatus", True)
                xmlHelper.ReplaceXMLFormTag(xmlReply, "statusFlag", deviceStatus, True)
                Return xmlReply

            Catch ex As ApplicationException
                m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & _
                    m_RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                    Environment.NewLine & Environment.NewLine & ex.Message)
                Return String.Empty
            End Try

        Catch ex As Exception
            m_RTContext.Tracer.ReportException(ex)
        Finally
            If bOpenConnection Then
                m_RTContext.Communicator.ReleaseConnection()
            End If
            m_bIsDeviceStatusInProgress = False
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Handles the progress of a reading action of an IRTProgress.
    ''' </summary>
    ''' <param name="aInvokeId">The id of the invoke that reports current
    ''' progress.</param>
    ''' <param name="aPercent">The current progress value between 0 and 100.
    ''' </param>
    ''' <param name="aExtraData">The parameter itself or any other datatype.
    ''' This parameter is used for receiving the result</param>
    Public Sub OnProcessProgress(ByVal aInvokeId As String, _
    ByVal aPercent As Short, ByVal aExtraData As Object) Implements IRTProgress.OnProcessProgress
        ' Callbacks are routed by invoke id. Online compare and device status use separate ids
        ' and flags, so both can be pending at once. A callback matching neither id is
        ' ignored, and aExtraData is not used here.
        If CRTContext.GuidStringsMatch( _
            aInvokeId, m_OnlineCompareInvokeId) Then

            m_RTContext.FDTContainer.OnProgress(m_RTContext.SystemTag, _
                m_OnlineCompareProgressTitle, aPercent, True)
        ElseIf CRTContext.GuidStringsMatch( _
            aInvokeId, m_DeviceStatusInvokeId) Then

            m_RTContext.FDTContainer.OnProgress(m_RTContext.SystemTag, _
                m_DeviceStatusProgressTitle, aPercent, True)
        End If
    End Sub

    ''' <summary>
    ''' Handles the end of a reading action of an IRTProgress.
    ''' </summary>
    ''' <param name="aInvokeId">The id of the invoke.</param>
    ''' <param name="aExtraData">The parameter itself or any other datatype.
    ''' This parameter is used for receiving the result</param>
    Public Sub OnProcessFinished(ByVal aInvokeId As String, _
    ByVal aExtraData As Object) Implements IRTProgress.OnProcessFinished
        If CRTContext.GuidStringsMatch( _
            aInvokeId, m_OnlineCompareInvokeId) = True Then
            ' The id is cleared before Proceed, so any further progress or finish callback for
            ' this transaction no longer matches and is ignored.
            m_OnlineCompareInvokeId = String.Empty
            ' aExtraData is read as an error flag: True records a DTM-specific communication
            ' error. Nothing converts to False and counts as success.
            Dim bError As Boolean = CBool(aExtraData)
            If bError Then
                m_OnlineCompareCommError = CRTCommPacket.EncodeCommunicationError( _
                    CRTCommPacket.RTCommErrorCode.cecDtmSpecific)
            Else
                m_OnlineCompareCommError = String.Empty
            End If

            ' Final report at 100 passes False as the last argument, where intermediate
            ' reports in OnProcessProgress pass True.
            m_RTContext.FDTContainer.OnProgress(m_RTContext.SystemTag, _
                m_OnlineCompareProgressTitle, 100, False)
            ' Proceed releases WaitWithMessageLoop in the method that started this read. The
            ' comm error is stored first so that method sees it when it resumes.
            m_OnlineCompareWait.Proceed()
        ElseIf CRTContext.GuidStringsMatch( _
            aInvokeId, m_DeviceStatusInvokeId) = True Then
            m_DeviceStatusInvokeId = String.Empty
            Dim bError As Boolean = CBool(aExtraData)
            If bError Then
                m_DeviceStatusCommError = CRTCommPacket.EncodeCommunicationError( _
                    CRTCommPacket.RTCommErrorCode.cecDtmSpecific)
            Else
                m_DeviceStatusCommError = String.Empty
            End If

            m_RTContext.FDTContainer.OnProgress(m_RTContext.SystemTag, _
                m_DeviceStatusProgressTitle, 100, False)
            m_DeviceStatusWait.Proceed()
        End If
    End Sub

    ''' <summary>
    ''' Indicates whether a comparision is currently active.
    ''' </summary>
    ''' <value>True if a comparision is active at present, false if no
    ''' comparision is in progress.</value>
    Public ReadOnly Property IsCompareInProgress() As Boolean
        Get
            Return m_bIsCompareInProgress
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether an online comparision is currently active.
    ''' </summary>
    ''' <value>True if an online comparision is active at present, false if no
    ''' comparision is in progress.</value>
    Public ReadOnly Property IsOnlineCompareInProgress() As Boolean
        Get
            Return m_bIsOnlineCompareInProgress
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether a device status reading is currently active.
    ''' </summary>
    ''' <value>True if a device status reading is active at present, false if no
    ''' device status reading is in progress.</value>
    Public ReadOnly Property IsDeviceStatusInProgress() As Boolean
        Get
            Return m_bIsDeviceStatusInProgress
        End Get
    End Property

End Class
