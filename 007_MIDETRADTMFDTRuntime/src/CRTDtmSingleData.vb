' Serves FDT single-data access for a DTM. Instance items are read and written synchronously
' against the SINGLE_INSTANCE_DATA parameter list, while device items go through a call queue and
' the data model. The item-list builders number the exported items and record id-to-parameter-name
' maps in m_InstanceItems and m_DeviceItems; later read and write requests use these maps to turn
' requested ids back into parameters. Each public device request registers its invoke id in
' m_DeviceAccessRequests and queues a private Internal* method by name. That method locks the
' queue, fills the m_cur* session fields and either answers at once or hands off to the data
' model, whose IRTProgress callbacks end in OnDeviceDataResponse. Removing an invoke id before its
' queued method runs turns that method into a no-op.
Imports System.Xml
Imports MIDETRA.DTM.FDT.Runtime.Comm

<System.Runtime.InteropServices.ComVisible(False)> Public Class CRTDtmSingleData
    Implements IRTProgress

#Region "Constants"
    ' dummy ID for internal requests
    Const C_ONDEVICEITEMLISTCHANGED_ID As String = "OnDeviceItemListChanged"
#End Region

#Region "Nested Classes"
#End Region

#Region "Class Data"
    ' RT context owning this object
    Private m_RTContext As CRTContext
    ' access data
    Private m_InstanceItems As Hashtable
    ''' <summary>
    ''' Cached DtmItemInfoList XML for instance data. An empty string means it must be rebuilt, and
    ''' OnInstanceItemListChanged clears it together with the id map above.
    ''' </summary>
    Private m_InstanceItemListXML As String
    ''' <summary>
    ''' Serialises device access. Each Internal* method runs from here and locks the queue on entry;
    ''' the lock is released in its Finally block, in OnDeviceDataResponse or in a successful
    ''' DeviceCancelRequest.
    ''' </summary>
    Private m_DeviceAccessQueue As CRTCallQueue
    ''' <summary>
    ''' Invoke ids (stored as both key and value) of device requests that are queued or running. A
    ''' request counts as active only while its id is here, so removing it turns a queued call into
    ''' a no-op and makes OnDeviceDataResponse skip the answer.
    ''' </summary>
    Private m_DeviceAccessRequests As Hashtable
    ''' <summary>
    ''' Maps device item ids ("1", "2", ...) to parameter full names. It is filled by
    ''' InternalDeviceItemListRequest and reset when the device item list changes.
    ''' </summary>
    Private m_DeviceItems As Hashtable
    ''' <summary>
    ''' Cached device DtmItemInfoList XML. It stays empty until the first successful item list
    ''' request, and again after a reset.
    ''' </summary>
    Private m_DeviceItemListXML As String
    ''' <summary>
    ''' Dataset for SINGLE_DEVICE_DATA. It is created lazily by the first device request that still
    ''' finds it equal to Guid.Empty.
    ''' </summary>
    Private m_DeviceDatasetId As Guid

    ' current access session
    Private m_curInvokeId As String
    ''' <summary>
    ''' Decides whether OnDeviceDataResponse answers with OnWriteResponse or OnReadResponse, and
    ''' whether OnProcessFinished flags ModifiedInDevice.
    ''' </summary>
    Private m_curIsWriteRequest As Boolean
    ''' <summary>
    ''' Parameters resolved for the running device request. They are kept after the response, and
    ''' CreateSingleDeviceItemList also replaces them.
    ''' </summary>
    Private m_curParameterList As IRTParameterList
    ''' <summary>
    ''' The original request XML, which OnDeviceDataResponse parses again to list the ids it must
    ''' answer.
    ''' </summary>
    Private m_curRequestList As String
    ''' <summary>
    ''' Per-item errors. Reset to Nothing for each request and, for writes, filled by
    ''' EvaluateXMLListItems.
    ''' </summary>
    Private m_curDataErrors As Hashtable
    ''' <summary>
    ''' Progress title from the runtime dictionary, reused for every OnProgress call of the session,
    ''' including the one sent on cancel.
    ''' </summary>
    Private m_curProgressTitle As String
    ''' <summary>
    ''' Invoke id handed to the data model for the running read or write. Progress callbacks are
    ''' matched against it, and it is emptied when the operation finishes, fails to start or is
    ''' cancelled.
    ''' </summary>
    Private m_curReadWriteInvokeId As String
    ''' <summary>
    ''' True while this object holds a Communicator connection. A request that finds it already True
    ''' skips OpenConnection; OnDeviceDataResponse or a successful cancel releases the connection
    ''' and clears the flag.
    ''' </summary>
    Private m_curbOpenedConnection As Boolean
#End Region

#Region "Types"
    ' DTM specific data errors
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum RTSingleDataError As Integer
        ''' <summary>
        ''' The numeric values do not set precedence between errors; PrioritizeSingleDataError
        ''' defines that order.
        ''' </summary>
        sderNone = 0
        sderDTMSpecific = 1
        sderNoLock = 2
        sderNotLongerValid = 3
        sderOutOfResources = 4
        sderInvalidValue = 5
        ''' <summary>
        ''' Has no text in EncodeSingleDataError; CreateXMLListItems writes it as a communication
        ''' error element instead.
        ''' </summary>
        sderNoConnection = 6
    End Enum
#End Region

#Region "Construction / Destruction"
    Public Sub New(ByVal aRTContext As CRTContext)
        ' call base-class constructor
        MyBase.New()

        m_RTContext = aRTContext

        ' create lists and active items
        m_InstanceItems = New Hashtable
        m_InstanceItemListXML = String.Empty
        m_DeviceAccessQueue = New CRTCallQueue(True)
        m_DeviceAccessRequests = New Hashtable
        m_DeviceItems = New Hashtable
        m_DeviceItemListXML = String.Empty
        ' Guid.Empty marks the device dataset as not yet created.
        m_DeviceDatasetId = Guid.Empty
    End Sub

#End Region

#Region "Instance data support"
    ''' <summary>
    ''' Returns the cached list when one is present. Otherwise it walks the SINGLE_INSTANCE_DATA
    ''' parameter list from its first element and numbers each exported item, so ids only hold until
    ''' the next OnInstanceItemListChanged.
    ''' </summary>
    Public Function CreateInstanceItemList() As String
        If m_InstanceItemListXML <> String.Empty Then
            Return m_InstanceItemListXML
        End If

        Try
            ' create DtmItemList
            Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers
            Dim sInstanceXmlForm As String = xmlHlp.GetInstanceXMLForm("DTMItemList", True, Nothing)
            ' create document
            Dim xmlValuesDoc As XmlDocument = xmlHlp.CreateDocFromXML(sInstanceXmlForm, True)
            ' append parameter values
            Dim lstElement As XmlElement = xmlHlp.AddElement("DtmItemInfoList", xmlValuesDoc.DocumentElement, Nothing)
            ' then create xml data
            Dim aParameterList As IRTParameterList = m_RTContext.DataModel.GetParameterList("SINGLE_INSTANCE_DATA", CType(Nothing, CRTFunctionCall))
            ' update instance item list
            m_InstanceItems = New Hashtable
            ' The XML is cached only if at least one item or group was exported. Otherwise the
            ' previous value, an empty string here, is returned and the next call rebuilds.
            If CreateXMLInfoListItems(lstElement, Nothing, aParameterList, m_InstanceItems, aParameterList.First()) Then
                m_InstanceItemListXML = xmlValuesDoc.OuterXml
            End If
            xmlHlp = Nothing
            Return m_InstanceItemListXML
        Catch ex As ApplicationException
            ' Only ApplicationException is caught. By this point m_InstanceItems may already have
            ' been replaced and partly refilled.
            m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Relies on m_InstanceItems from CreateInstanceItemList. Ids missing there are left out of the
    ''' parameter lookup and come back with an invalidValue error. A forced error other than
    ''' sderNone is applied to every item.
    ''' </summary>
    Public Function ReadInstanceData(ByVal anItemSelectionList As String, Optional ByVal aForcedError As CRTDtmSingleData.RTSingleDataError = RTSingleDataError.sderNone) As String
        Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers

        ' get requested item ids
        Dim requestItems As String()
        Dim requestItemIds As String()
        ' Parsing failures are logged as read errors and building failures as create errors; both
        ' return an empty string.
        Try
            Dim requestListXml As XmlDocument = m_RTContext.XmlHelpers.CreateDocFromXML(anItemSelectionList, False)
            requestItems = GetRequestedItemIds(requestListXml)
            ' get proper parameter names from instance data set
            requestItemIds = GetParameterNames(requestItems, m_InstanceItems)
        Catch ex As ApplicationException
            m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("xml_read_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
            Return String.Empty
        End Try

        Try
            ' create DtmItemList
            Dim sInstanceXmlForm As String = xmlHlp.GetInstanceXMLForm("DTMItemList", True, Nothing)
            ' create document
            Dim xmlValuesDoc As XmlDocument = xmlHlp.CreateDocFromXML(sInstanceXmlForm, True)
            ' append parameter values
            Dim lstElement As XmlElement = xmlHlp.AddElement("DtmItemList", xmlValuesDoc.DocumentElement, Nothing)
            ' then create xml data
            Dim aParameterList As IRTParameterList = m_RTContext.DataModel.GetParameterList(requestItemIds)
            ' Answers every requested id, including unknown ones, using instance values (device
            ' access False).
            CreateXMLListItems(lstElement, requestItems, False, aParameterList, m_InstanceItems, Nothing, aForcedError)
            Return xmlValuesDoc.OuterXml
        Catch ex As ApplicationException
            m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Writes synchronously. EvaluateXMLListItems copies each item value into its parameter and
    ''' collects per-item errors, then the response lists every requested id with its value or
    ''' error. With a forced error the values are not evaluated at all, and each item reports that
    ''' error.
    ''' </summary>
    Public Function WriteInstanceData(ByVal anItemList As String, Optional ByVal aForcedError As CRTDtmSingleData.RTSingleDataError = RTSingleDataError.sderNone) As String
        Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers
        ' Starts as Nothing. EvaluateXMLListItems takes it ByRef and creates the table when it
        ' records the first error.
        Dim aDataErrors As Hashtable = Nothing

        ' get requested item ids
        Dim requestItems As String()
        Dim requestItemIds As String()
        Try
            Dim requestListXml As XmlDocument = m_RTContext.XmlHelpers.CreateDocFromXML(anItemList, False)
            requestItems = GetRequestedItemIds(requestListXml)
            ' get proper parameter names from instance data set
            requestItemIds = GetParameterNames(requestItems, m_InstanceItems)
            Dim aParameterList As IRTParameterList = m_RTContext.DataModel.GetParameterList(requestItemIds)
            ' check generic errors (reported by DTM instead of DD backend)
            If aForcedError = RTSingleDataError.sderNone Then
                EvaluateXMLListItems(requestListXml, False, aParameterList, m_InstanceItems, aDataErrors)
            End If
        Catch ex As ApplicationException
            m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("xml_read_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
            Return String.Empty
        End Try

        Try
            ' create DtmItemList
            Dim sInstanceXmlForm As String = xmlHlp.GetInstanceXMLForm("DTMItemList", True, Nothing)
            ' create document
            Dim xmlValuesDoc As XmlDocument = xmlHlp.CreateDocFromXML(sInstanceXmlForm, True)
            ' append parameter values
            Dim lstElement As XmlElement = xmlHlp.AddElement("DtmItemList", xmlValuesDoc.DocumentElement, Nothing)
            ' then create xml data
            Dim aResultParameterList As IRTParameterList = m_RTContext.DataModel.GetParameterList(requestItemIds)
            CreateXMLListItems(lstElement, requestItems, False, aResultParameterList, m_InstanceItems, aDataErrors, aForcedError)
            Return xmlValuesDoc.OuterXml
        Catch ex As ApplicationException
            m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Drops the id map and the cache so the next CreateInstanceItemList renumbers the items, then
    ''' notifies the container with the system tag.
    ''' </summary>
    Public Sub OnInstanceItemListChanged()
        ' reset InstanceList and fire event
        m_InstanceItems = New Hashtable
        m_InstanceItemListXML = String.Empty
        m_RTContext.FDTContainer.OnInstanceItemListChanged(m_RTContext.SystemTag)
    End Sub
#End Region

#Region "Single Data Helper Functions"
    ''' <summary>
    ''' Registers the invoke id, then queues the named method with the given arguments. An id that
    ''' is already active is logged and nothing is queued, so that duplicate request gets no
    ''' response from here.
    ''' </summary>
    Private Sub QueueDeviceAccessRequest(ByVal aMethodName As String, ByVal aInvokeId As String, ByVal ParamArray aParameters() As Object)
        If m_DeviceAccessRequests.ContainsKey(aInvokeId) = True Then
            m_RTContext.LogErrorMessage(aMethodName & ": " & m_RTContext.GetRuntimeDictionaryMessage("invokeid_already_active"))
        Else
            m_DeviceAccessRequests.Add(aInvokeId, aInvokeId)
            ' The name must match a private instance method, because only Instance and NonPublic
            ' members are searched; the Internal* methods qualify.
            Dim aMethod As System.Reflection.MethodInfo = Me.GetType.GetMethod(aMethodName, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            m_DeviceAccessQueue.QueueCall(Me, aMethod, aParameters)
        End If
    End Sub
#End Region

#Region "IDtmSingleDeviceInfoList implementation support"
    ''' <summary>
    ''' The answer arrives later through the container's OnItemListResponse, under the same invoke
    ''' id.
    ''' </summary>
    Public Sub DeviceItemListRequest(ByVal aInvokeId As String)
        QueueDeviceAccessRequest("InternalDeviceItemListRequest", aInvokeId, New Object() {aInvokeId})
    End Sub

    ''' <summary>
    ''' Builds the device item list at most once per reset. A cached list returns early inside the
    ''' Try, so the Finally still answers and unlocks the queue.
    ''' </summary>
    Private Sub InternalDeviceItemListRequest(ByVal aInvokeId As String)
        ' request still active?
        If m_DeviceAccessRequests.ContainsKey(aInvokeId) = True Then
            ' lock device access queue
            m_DeviceAccessQueue.LockQueue()
            ' Then finally remove the request anyway
            Try
                ' This Return still runs through Finally, which responds with the cached XML.
                If m_DeviceItemListXML <> String.Empty Then Return

                ' create DtmItemList
                Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers
                Dim sInstanceXmlForm As String = xmlHlp.GetInstanceXMLForm("DTMItemList", True, Nothing)
                ' create document
                Dim xmlValuesDoc As XmlDocument = xmlHlp.CreateDocFromXML(sInstanceXmlForm, True)
                ' append parameter values
                Dim lstElement As XmlElement = xmlHlp.AddElement("DtmItemInfoList", xmlValuesDoc.DocumentElement, Nothing)
                ' then create xml data
                Dim iGuidEmpty As Guid = Guid.Empty
                ' Creates the dataset on first use. The read and write requests repeat the same
                ' check, so whichever device request runs first creates it.
                If iGuidEmpty.ToString = m_DeviceDatasetId.ToString Then
                    m_DeviceDatasetId = m_RTContext.DataModel.CreateDataset("SINGLE_DEVICE_DATA")
                End If
                Dim aParameterList As IRTParameterList = m_RTContext.DataModel.GetParameterList("SINGLE_DEVICE_DATA", m_DeviceDatasetId)
                ' update instance item list
                m_DeviceItems = New Hashtable
                ' A False result means no item was exported. m_DeviceItems then stays empty and
                ' the response carries the cached XML, which is still empty on this path.
                If CreateXMLInfoListItems(lstElement, Nothing, aParameterList, m_DeviceItems, aParameterList.First()) Then
                    m_DeviceItemListXML = xmlValuesDoc.OuterXml
                End If ' if not successfull, don't respond to container internal, there's nothing to read
                xmlHlp = Nothing
            Catch ex As Exception
                m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("single_device_data_request_failed") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
            Finally
                m_DeviceAccessRequests.Remove(aInvokeId)
                ' respond allways to at least latest ItemListChanged
                m_RTContext.FDTContainer.OnItemListResponse(aInvokeId, m_DeviceItemListXML)
                ' unlock device access queue
                m_DeviceAccessQueue.UnlockQueue()
            End Try
        End If
    End Sub
#End Region

#Region "IDtmSingleDeviceDataAccess implementation support"
    ''' <summary>
    ''' The read answer comes back through OnReadResponse, either directly from
    ''' InternalDeviceReadRequest or after the data model finishes.
    ''' </summary>
    Public Sub DeviceReadRequest(ByVal aInvokeId As String, ByVal anItemSelectionList As String, Optional ByVal aForcedError As CRTDtmSingleData.RTSingleDataError = RTSingleDataError.sderNone)
        QueueDeviceAccessRequest("InternalDeviceReadRequest", aInvokeId, New Object() {aInvokeId, anItemSelectionList, aForcedError})
    End Sub

    ''' <summary>
    ''' Records the request in the m_cur* fields and resolves the ids to parameters of the device
    ''' dataset. It then opens or reuses a connection and asks the data model to read. If the data
    ''' model accepts, bFinishResponse becomes True and the response is left to OnProcessFinished.
    ''' In every other case the Finally answers at once through OnDeviceDataResponse, which also
    ''' unlocks the queue.
    ''' </summary>
    Private Sub InternalDeviceReadRequest(ByVal aInvokeId As String, ByVal anItemSelectionList As String, Optional ByVal aForcedError As CRTDtmSingleData.RTSingleDataError = RTSingleDataError.sderNone)
        Dim bFinishResponse As Boolean = False
        Dim bReadWriteException As Boolean = False

        ' request still active?
        If m_DeviceAccessRequests.ContainsKey(aInvokeId) = True Then
            ' lock device access queue
            m_DeviceAccessQueue.LockQueue()
            Try
                ' some preconditions:
                Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers
                m_curInvokeId = aInvokeId
                m_curIsWriteRequest = False
                m_curRequestList = anItemSelectionList
                m_curDataErrors = Nothing
                m_curProgressTitle = m_RTContext.GetRuntimeDictionaryMessage("single_device_data_reading")

                ' get requested item ids
                Dim requestItemIds As String()
                Try
                    Dim requestListXml As XmlDocument = m_RTContext.XmlHelpers.CreateDocFromXML(anItemSelectionList, False)
                    Dim requestItems As String() = GetRequestedItemIds(requestListXml)
                    ' get proper parameter names from device data set
                    requestItemIds = GetParameterNames(requestItems, m_DeviceItems)

                    ' then check that all names are logically available and map them to physically available parameters, generating error entries for those parameters,
                    ' which do not physically exist
                    Dim iGuidEmpty As Guid = Guid.Empty
                    If iGuidEmpty.ToString = m_DeviceDatasetId.ToString Then
                        m_DeviceDatasetId = m_RTContext.DataModel.CreateDataset("SINGLE_DEVICE_DATA")
                    End If
                    ' Ids unknown in m_DeviceItems are absent from this list; CreateXMLListItems
                    ' later reports them as invalidValue.
                    m_curParameterList = m_RTContext.DataModel.GetParameterList(requestItemIds, m_DeviceDatasetId)
                Catch ex As ApplicationException
                    bReadWriteException = True
                    m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("xml_read_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
                    ' The Return still passes through the outer Finally. Because
                    ' bReadWriteException is set, the response there is an empty string.
                    Return
                End Try

                ' then check generic errors (reported by DTM instead of DD backend)
                If aForcedError = RTSingleDataError.sderNone Then
                    ' if not yet active, try to open connection and queue request
                    If m_curbOpenedConnection = True OrElse m_RTContext.Communicator.OpenConnection() Then
                        ' Set before the data model call, so OnDeviceDataResponse releases the
                        ' connection even when the trigger is refused.
                        m_curbOpenedConnection = True
                        m_curReadWriteInvokeId = CRTContext.CreateInvokeId
                        ' Me is passed as the IRTProgress sink. Its OnProcessProgress and
                        ' OnProcessFinished accept only callbacks whose id matches
                        ' m_curReadWriteInvokeId.
                        bFinishResponse = m_RTContext.DataModel.TriggerReadWrite(m_curReadWriteInvokeId, m_curParameterList, False, "IDtmSingleDeviceDataAccess::ReadRequest()", Me)
                        ' reset invode id, if request not queued
                        If bFinishResponse = False Then
                            m_curReadWriteInvokeId = String.Empty
                            ' A refused trigger is reported as dtmSpecific on every known item.
                            aForcedError = RTSingleDataError.sderDTMSpecific
                        End If
                    Else
                        ' Every known item is then answered with a communication error.
                        aForcedError = RTSingleDataError.sderNoConnection
                    End If
                End If
                xmlHlp = Nothing
            Catch ex As Exception
                bReadWriteException = True
                m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("single_device_data_request_failed") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
            Finally
                ' only finish response here, if the whole stuff is not queued in way to datamodel
                If bFinishResponse = False Then
                    OnDeviceDataResponse(aInvokeId, bReadWriteException, aForcedError)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Locks the DTM data state before queueing, and queues UnlockData right behind the write
    ''' request. UnlockData is queued even when the write was rejected as a duplicate id, so the
    ''' lock and unlock stay paired.
    ''' </summary>
    Public Sub DeviceWriteRequest(ByVal aInvokeId As String, ByVal anItemList As String, Optional ByVal aForcedError As CRTDtmSingleData.RTSingleDataError = RTSingleDataError.sderNone)
        Dim bDataLocked As Boolean = m_RTContext.DtmDataState.LockData()
        QueueDeviceAccessRequest("InternalDeviceWriteRequest", aInvokeId, New Object() {aInvokeId, anItemList, aForcedError})
        ' queue unlockdata
        If bDataLocked Then
            m_DeviceAccessQueue.QueueCall(m_RTContext.DtmDataState, "UnlockData", New Object() {})
        End If
    End Sub

    ''' <summary>
    ''' Follows the same flow as InternalDeviceReadRequest, except that item values are first copied
    ''' into the parameters by EvaluateXMLListItems. The per-item errors it finds are kept in
    ''' m_curDataErrors for the response.
    ''' </summary>
    Private Sub InternalDeviceWriteRequest(ByVal aInvokeId As String, ByVal anItemList As String, Optional ByVal aForcedError As CRTDtmSingleData.RTSingleDataError = RTSingleDataError.sderNone)
        Dim bFinishResponse As Boolean = False
        Dim bReadWriteException As Boolean = False

        ' request still active?
        If m_DeviceAccessRequests.ContainsKey(aInvokeId) = True Then
            ' lock device access queue
            m_DeviceAccessQueue.LockQueue()
            Try
                ' some preconditions:
                Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers
                m_curInvokeId = aInvokeId
                m_curIsWriteRequest = True
                m_curRequestList = anItemList
                m_curDataErrors = Nothing
                m_curProgressTitle = m_RTContext.GetRuntimeDictionaryMessage("single_device_data_writing")

                ' get requested item ids
                Dim requestItemIds As String()
                Try
                    Dim requestListXml As XmlDocument = m_RTContext.XmlHelpers.CreateDocFromXML(anItemList, False)
                    Dim requestItems As String() = GetRequestedItemIds(requestListXml)
                    ' get proper parameter names from device data set
                    requestItemIds = GetParameterNames(requestItems, m_DeviceItems)
                    ' get proper parameter names from device data set
                    Dim iGuidEmpty As Guid = Guid.Empty
                    If iGuidEmpty.ToString = m_DeviceDatasetId.ToString Then
                        m_DeviceDatasetId = m_RTContext.DataModel.CreateDataset("SINGLE_DEVICE_DATA")
                    End If
                    m_curParameterList = m_RTContext.DataModel.GetParameterList(requestItemIds, m_DeviceDatasetId)
                    ' check generic errors (reported by DTM instead of DD backend)
                    If aForcedError = RTSingleDataError.sderNone Then
                        ' Values that fail to be read are flagged invalidValue, but the write is
                        ' still triggered for the whole parameter list.
                        EvaluateXMLListItems(requestListXml, True, m_curParameterList, m_DeviceItems, m_curDataErrors)
                    End If
                Catch ex As ApplicationException
                    bReadWriteException = True
                    m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("xml_read_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
                    Return
                End Try

                ' then check generic errors (reported by DTM instead of DD backend)
                If aForcedError = RTSingleDataError.sderNone Then
                    ' if not yet active, try to open connection and queue request
                    If m_curbOpenedConnection = True OrElse m_RTContext.Communicator.OpenConnection() Then
                        m_curbOpenedConnection = True
                        m_curReadWriteInvokeId = CRTContext.CreateInvokeId
                        bFinishResponse = m_RTContext.DataModel.TriggerReadWrite(m_curReadWriteInvokeId, m_curParameterList, True, "IDtmSingleDeviceDataAccess::WriteRequest()", Me)
                        ' reset invode id, if request not queued
                        If bFinishResponse = False Then
                            m_curReadWriteInvokeId = String.Empty
                            aForcedError = RTSingleDataError.sderDTMSpecific
                        End If
                    Else
                        aForcedError = RTSingleDataError.sderNoConnection
                    End If
                End If
                xmlHlp = Nothing
            Catch ex As Exception
                bReadWriteException = True
                m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("single_device_data_request_failed") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
            Finally
                ' only finish response here, if the whole stuff is not queued in way to datamodel
                If bFinishResponse = False Then
                    OnDeviceDataResponse(aInvokeId, bReadWriteException, aForcedError)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Ends a device read or write session. For an id that is no longer registered it only unlocks
    ''' the queue. Otherwise it rebuilds the DtmItemList from the stored request XML and parameter
    ''' list, or leaves an empty string after an exception. It then sends the result as a write or
    ''' read response, releases the connection and unlocks the queue.
    ''' </summary>
    Private Sub OnDeviceDataResponse(ByVal aInvokeId As String, ByVal bException As Boolean, Optional ByVal aForcedError As CRTDtmSingleData.RTSingleDataError = RTSingleDataError.sderNone)
        ' respond
        Dim sItemValuesListXML As String = String.Empty
        If m_DeviceAccessRequests.ContainsKey(aInvokeId) = False Then
            ' Then unlock device access queue if it was locked
            m_DeviceAccessQueue.UnlockQueue()
            Return
        End If
        Try
            ' create values
            Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers
            If bException = False AndAlso m_curParameterList IsNot Nothing Then
                ' create DtmItemList
                Dim listXml As XmlDocument = m_RTContext.XmlHelpers.CreateDocFromXML(m_curRequestList, False)
                Dim listItemIds As String() = GetRequestedItemIds(listXml)
                Dim sInstanceXmlForm As String = xmlHlp.GetInstanceXMLForm("DTMItemList", True, Nothing)
                ' create document
                Dim xmlValuesDoc As XmlDocument = xmlHlp.CreateDocFromXML(sInstanceXmlForm, True)
                ' append parameter values
                Dim lstElement As XmlElement = xmlHlp.AddElement("DtmItemList", xmlValuesDoc.DocumentElement, Nothing)
                ' then create xml data
                CreateXMLListItems(lstElement, listItemIds, True, m_curParameterList, m_DeviceItems, m_curDataErrors, aForcedError)
                sItemValuesListXML = xmlValuesDoc.OuterXml
            End If
            xmlHlp = Nothing
        Catch ex As ApplicationException
            m_RTContext.LogErrorMessage(Me.GetType.FullName & ": " & m_RTContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
        Finally
            ' The id is removed before the container is answered, so IsDeviceAccessActive no
            ' longer counts it at that point.
            m_DeviceAccessRequests.Remove(aInvokeId)
            If m_curIsWriteRequest Then
                m_RTContext.FDTContainer.OnWriteResponse(aInvokeId, sItemValuesListXML)
            Else
                m_RTContext.FDTContainer.OnReadResponse(aInvokeId, sItemValuesListXML)
            End If
            ' release connection, if open
            If m_curbOpenedConnection Then
                m_RTContext.Communicator.ReleaseConnection()
                m_curbOpenedConnection = False
            End If
            ' unlock device access queue
            m_DeviceAccessQueue.UnlockQueue()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the request will no longer be answered through this flow. A queued request
    ''' is simply deregistered; the running one is dropped only if the data model agrees to cancel
    ''' its operation. In that case this method itself releases the connection, turns progress off
    ''' and unlocks the queue, and it sends no read or write response.
    ''' </summary>
    Public Function DeviceCancelRequest(ByVal aInvokeId As String) As Boolean
        ' check id
        If m_DeviceAccessRequests.ContainsKey(aInvokeId) = False Then
            Return False
        End If

        ' A request that is not the current one is still queued. Removing its id is enough,
        ' its Internal* method then does nothing.
        If aInvokeId <> m_curInvokeId Then
            m_DeviceAccessRequests.Remove(aInvokeId)
            Return True
        End If

        ' Cancellation targets the in-flight data model operation held in
        ' m_curReadWriteInvokeId. If the data model refuses, nothing changes and the
        ' request runs to completion.
        If m_RTContext.DataModel.CancelReadWrite(m_curReadWriteInvokeId, m_curParameterList) = True Then
            m_DeviceAccessRequests.Remove(aInvokeId)
            m_curReadWriteInvokeId = String.Empty

            ' release connection, if open
            If m_curbOpenedConnection Then
                m_RTContext.Communicator.ReleaseConnection()
                m_curbOpenedConnection = False
            End If

            ' progress off => no final MIDETRA.DTM.FDT.Runtime.IRTProgress.OnProcessFinished will occur
            m_RTContext.FDTContainer.OnProgress(m_RTContext.SystemTag, m_curProgressTitle, 0, False)

            ' unlock device access queue
            m_DeviceAccessQueue.UnlockQueue()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Uses a fixed dummy id, so at most one reset is pending; further notifications while one is
    ''' queued are dropped.
    ''' </summary>
    Public Sub DeviceOnItemListChanged()
        ' request still active?
        If m_DeviceAccessRequests.ContainsKey(C_ONDEVICEITEMLISTCHANGED_ID) = True Then
            Return
        End If
        QueueDeviceAccessRequest("InternalDeviceOnItemListChanged", C_ONDEVICEITEMLISTCHANGED_ID)
    End Sub

    ''' <summary>
    ''' Waits for every other device request to finish before resetting. Example: with one read
    ''' still registered, Count is 1 after removing the dummy id, so this call queues itself again.
    ''' A later run that finds Count 0 clears the device item map and cache and notifies the
    ''' container.
    ''' </summary>
    Private Sub InternalDeviceOnItemListChanged()
        ' request still active?
        If m_DeviceAccessRequests.ContainsKey(C_ONDEVICEITEMLISTCHANGED_ID) = False Then
            ' Reaching this Return means the pending reset was removed from m_DeviceAccessRequests
            ' before it ran.
            Return
        End If

        ' Then finally remove the request anyway
        m_DeviceAccessRequests.Remove(C_ONDEVICEITEMLISTCHANGED_ID)
        If m_DeviceAccessRequests.Count > 0 Then
            QueueDeviceAccessRequest("InternalDeviceOnItemListChanged", C_ONDEVICEITEMLISTCHANGED_ID)
        Else    ' finally reset InstanceList and fire event
            m_DeviceItems = New Hashtable
            m_DeviceItemListXML = String.Empty
            m_RTContext.FDTContainer.OnDeviceItemListChanged(m_RTContext.SystemTag)
        End If
    End Sub
#End Region

#Region "IRTProgress implementation"
    ''' <summary>
    ''' Only progress for the running data model operation is forwarded; callbacks for any other
    ''' invoke id are ignored.
    ''' </summary>
    Public Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object) Implements IRTProgress.OnProcessProgress
        If CRTContext.GuidStringsMatch(aInvokeId, m_curReadWriteInvokeId) Then
            m_RTContext.FDTContainer.OnProgress(m_RTContext.SystemTag, m_curProgressTitle, aPercent, True)
        End If
    End Sub

    ''' <summary>
    ''' Completes a triggered read or write. It clears the operation id, flags the device data as
    ''' modified after a write, sets progress to 100 and off, and answers the container through
    ''' OnDeviceDataResponse under m_curInvokeId.
    ''' </summary>
    Public Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object) Implements IRTProgress.OnProcessFinished
        If CRTContext.GuidStringsMatch(aInvokeId, m_curReadWriteInvokeId) Then
            m_curReadWriteInvokeId = String.Empty

            ' send device modified if necessary
            If m_curIsWriteRequest Then
                m_RTContext.DtmDataState.ModifiedInDevice = True
            End If

            ' progress back to final
            m_RTContext.FDTContainer.OnProgress(m_RTContext.SystemTag, m_curProgressTitle, 100, False)

            ' check whether the call was interrupted
            Dim bCommunicationInterrupted As Boolean = CBool(aExtraData)
            ' aExtraData must convert to Boolean. True means the communication was cut, so each
            ' known item is answered with a no-connection error instead of its value.
            If bCommunicationInterrupted Then
                ' collect and respond invoke id at MasterThread
                OnDeviceDataResponse(m_curInvokeId, False, RTSingleDataError.sderNoConnection)
            Else
                ' collect and respond invoke id at MasterThread
                OnDeviceDataResponse(m_curInvokeId, False, RTSingleDataError.sderNone)
            End If
        End If
    End Sub
#End Region

#Region "Handle device access queue"
    ''' <summary>
    ''' True while any device request, including a pending item-list reset, is queued or running.
    ''' </summary>
    Public ReadOnly Property IsDeviceAccessActive() As Boolean
        Get
            Return (m_DeviceAccessRequests.Count > 0)
        End Get
    End Property

    ''' <summary>
    ''' Callers must pair this with UnlockDeviceAccessQueue, just as the internal request methods
    ''' balance their own locks.
    ''' </summary>
    Public Sub LockDeviceAccessQueue()
        m_DeviceAccessQueue.LockQueue()
    End Sub

    Public Sub UnlockDeviceAccessQueue()
        m_DeviceAccessQueue.UnlockQueue()
    End Sub

#End Region


#Region "Export single data"
    ''' <summary>
    ''' Builds a DtmItemList for given ids and text values outside the request flow. Each id known
    ''' in m_DeviceItems has its value set on the matching parameter, then the list is written with
    ''' device access True. aItemValues is indexed by the position of its id, so it needs at least
    ''' as many entries as aItemIds. The call replaces m_curParameterList and reuses m_curDataErrors
    ''' from the last device session.
    ''' </summary>
    Public Function CreateSingleDeviceItemList(ByVal aItemIds() As String, ByVal aItemValues() As String) As String
        ' create DtmItemList
        Dim sInstanceXmlForm As String = m_RTContext.XmlHelpers.GetInstanceXMLForm("DTMItemList", True, Nothing)
        ' create document
        Dim xmlValuesDoc As XmlDocument = m_RTContext.XmlHelpers.CreateDocFromXML(sInstanceXmlForm, True)
        ' append parameter values
        Dim lstElement As XmlElement = m_RTContext.XmlHelpers.AddElement("DtmItemList", xmlValuesDoc.DocumentElement, Nothing)

        ' set corresponding values
        Dim aSingleDataNames As String() = GetParameterNames(aItemIds, m_DeviceItems)
        ' then create xml data
        m_curParameterList = m_RTContext.DataModel.GetParameterList(aSingleDataNames, m_DeviceDatasetId)
        If m_DeviceItems IsNot Nothing AndAlso m_DeviceItems.Count > 0 Then
            For iCnt As Integer = 0 To aItemIds.Length - 1
                If m_DeviceItems.ContainsKey(aItemIds(iCnt)) Then
                    ' The lookup goes through the parameter full name stored for the id.
                    Dim aParameter As IRTParameter2 = CType(m_curParameterList.Lookup(CStr(m_DeviceItems(aItemIds(iCnt)))), IRTParameter2)
                    aParameter.Value = aItemValues(iCnt)
                End If
            Next
        End If
        CreateXMLListItems(lstElement, aItemIds, True, m_curParameterList, m_DeviceItems, m_curDataErrors, RTSingleDataError.sderNone)

        Return xmlValuesDoc.OuterXml
    End Function
#End Region

#Region "Internal helper methods"
    ''' <summary>
    ''' Walks the siblings from aCurrentElement via NextOf and exports those whose full name lies
    ''' under aRootPath, writing their names relative to it. Directories become DtmItemInfoGroup
    ''' elements, filled by recursion on their first child and kept only if something inside was
    ''' exported. Parameters become DtmItemInfo elements. Returns True if at least one group or item
    ''' was appended.
    ''' </summary>
    Private Function CreateXMLInfoListItems(ByVal aRoot As XmlNode, ByVal aRootPath As String, ByVal aParameterList As IRTParameterList, ByVal aDatasetItems As Hashtable, ByVal aCurrentElement As IRTParameter) As Boolean
        Dim bHasRWAccess As Boolean = False

        If aRootPath Is Nothing Then aRootPath = "/"
        CRTParameterPath.SupplyLeadingSeparator(aRootPath)
        CRTParameterPath.SupplyTrailingSeparator(aRootPath)
        Dim sFdtNamespace As String = aRoot.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")
        While Not aCurrentElement Is Nothing
            Dim aElementName As String = aCurrentElement.FullName
            CRTParameterPath.SupplyLeadingSeparator(aElementName)
            ' Example: with root "/Grp/", the full name "/Grp/Speed" leaves the name "Speed". A
            ' name under a different root fails this test and is skipped.
            If aElementName.StartsWith(aRootPath) Then
                ' remove leading parts
                aElementName = aElementName.Remove(0, aRootPath.Length)
                ' parameterref is a dataset
                If aCurrentElement.IsDirectory Then
                    CRTParameterPath.SupplyTrailingSeparator(aElementName)
                    Dim groupRoot As XmlElement = aRoot.OwnerDocument.CreateElement("DtmItemInfoGroup", aRoot.NamespaceURI)
                    m_RTContext.XmlHelpers.AddAttribute("name", aElementName, groupRoot, sFdtNamespace)
                    m_RTContext.XmlHelpers.AddAttribute("label", aCurrentElement.Label, groupRoot, Nothing)
                    If CreateXMLInfoListItems(groupRoot, CRTParameterPath.CombinePaths(aRootPath, aElementName), aParameterList, aDatasetItems, aParameterList.FirstChildOf(aCurrentElement)) = True Then
                        aRoot.AppendChild(groupRoot)
                        bHasRWAccess = True
                    End If
                Else
                    Dim oParameter As IRTParameter2 = TryCast(aCurrentElement, IRTParameter2)
                    If oParameter IsNot Nothing Then

                        Dim itemRoot As XmlElement = aRoot.OwnerDocument.CreateElement("DtmItemInfo", aRoot.NamespaceURI)
                        ' Ids count up across the whole tree because the recursion shares one map:
                        ' the first exported item gets "1", the next "2". An item the parameter
                        ' refuses to describe is not added, so the next item reuses its id.
                        Dim sId As String = (aDatasetItems.Count + 1).ToString
                        m_RTContext.XmlHelpers.AddAttribute("id", sId, itemRoot, sFdtNamespace)
                        m_RTContext.XmlHelpers.AddAttribute("name", aElementName, itemRoot, sFdtNamespace)
                        ' let parameter create its contents
                        If oParameter.WriteToDtmItemInfo(itemRoot) = True Then
                            ' The map stores the full name, which is what later Lookup calls on
                            ' the parameter list receive.
                            aDatasetItems.Add(sId, aCurrentElement.FullName)
                            aRoot.AppendChild(itemRoot)
                            bHasRWAccess = True
                        End If
                    End If
                End If
            End If
            ' next element, might be the first again
            aCurrentElement = aParameterList.NextOf(aCurrentElement)
        End While
        Return bHasRWAccess
    End Function

    ''' <summary>
    ''' Writes one DtmItem per requested id, each with a UTC time stamp, quality "good", and then
    ''' either an error or the parameter's value. An id's error combines the forced error, an
    ''' invalidValue for an unknown id and any error collected earlier, using
    ''' PrioritizeSingleDataError. Example: a forced sderNoConnection on an unknown id yields
    ''' invalidValue, so that item gets an ItemErrorDescription instead of a communication error.
    ''' </summary>
    Private Sub CreateXMLListItems(ByVal aRoot As XmlNode, ByVal aItemIds As String(), ByVal bDeviceAccess As Boolean, ByVal aParameterList As IRTParameterList, ByVal aDatasetItems As Hashtable, ByVal aDataErrors As Hashtable, ByVal aForcedError As CRTDtmSingleData.RTSingleDataError)
        Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers

        Dim sFdtNamespace As String = aRoot.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")
        For Each aCurId As String In aItemIds
            ' set error state
            SetDataError(aCurId, aDataErrors, aForcedError)

            ' insert and set item
            Dim itemRoot As XmlElement = xmlHlp.AddElement("DtmItem", aRoot, Nothing)
            m_RTContext.XmlHelpers.AddAttribute("id", aCurId, itemRoot, sFdtNamespace)

            ' add time stamp att root element (current time in UTC)
            Dim dsAttribute As XmlElement = xmlHlp.AddElement("TimeStamp", itemRoot, Nothing)
            xmlHlp.AddAttribute("time", System.DateTime.Now.ToUniversalTime, dsAttribute, sFdtNamespace)

            ' add quality att root element
            Dim qualityAttribute As XmlElement = xmlHlp.AddElement("Quality", itemRoot, Nothing)
            xmlHlp.AddAttribute("qualityBits", "good", qualityAttribute, Nothing)

            ' check for dtm specific errors: if item is not referenced in dataset (e.g. not available on device)
            If aDatasetItems.ContainsKey(aCurId) = False Then
                SetDataError(aCurId, aDataErrors, RTSingleDataError.sderInvalidValue)
            End If

            Dim aDataError As RTSingleDataError = GetDataError(aCurId, aDataErrors)
            ' No connection is written as an FDT communication error carrying the device tag, not
            ' as an item error description.
            If aDataError = RTSingleDataError.sderNoConnection Then
                ' no connection
                Dim itemError As XmlElement = xmlHlp.AddElement("ItemError", itemRoot, Nothing)
                Dim commError As XmlElement = xmlHlp.AddElement("fdt:CommunicationError", itemError, sFdtNamespace)
                xmlHlp.AddAttribute("communicationError", CRTCommPacket.EncodeCommunicationError(CRTCommPacket.RTCommErrorCode.cecNoConnection), commError, Nothing)
                xmlHlp.AddAttribute("tag", m_RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Tag), commError, Nothing)
            ElseIf aDataError <> RTSingleDataError.sderNone Then
                ' dtm specific error
                Dim itemError As XmlElement = xmlHlp.AddElement("ItemError", itemRoot, Nothing)
                Dim errorDesc As XmlElement = xmlHlp.AddElement("ItemErrorDescription", itemError, Nothing)
                xmlHlp.AddAttribute("itemErrorDescription", EncodeSingleDataError(aDataError), errorDesc, Nothing)
            Else
                ' let parameter create its contents
                Dim oParameter As IRTParameter2 = DirectCast(aParameterList.Lookup(CStr(aDatasetItems(aCurId))), IRTParameter2)
                ' A parameter that cannot write itself is reported as dtmSpecific.
                If oParameter.WriteToDtmItem(itemRoot, bDeviceAccess) = False Then
                    Dim itemError As XmlElement = xmlHlp.AddElement("ItemError", itemRoot, Nothing)
                    Dim errorDesc As XmlElement = xmlHlp.AddElement("ItemErrorDescription", itemError, Nothing)
                    xmlHlp.AddAttribute("itemErrorDescription", EncodeSingleDataError(RTSingleDataError.sderDTMSpecific), errorDesc, Nothing)
                End If
            End If
        Next
        xmlHlp = Nothing
    End Sub

    ''' <summary>
    ''' Copies the value of each DtmItem in the request into its parameter. Unknown ids and values
    ''' the parameter rejects are flagged invalidValue in aDataErrors, which is created on first use
    ''' and handed back ByRef.
    ''' </summary>
    Private Sub EvaluateXMLListItems(ByVal aXmlDoc As XmlDocument, ByVal bDeviceAccess As Boolean, ByVal aParameterList As IRTParameterList, ByVal aDatasetItems As Hashtable, ByRef aDataErrors As Hashtable)
        Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers
        Dim itemList As XmlNodeList = xmlHlp.SelectNodes(aXmlDoc.DocumentElement, "DtmItemList//DtmItem", True, Nothing)

        For Each aCurItemList As XmlElement In itemList
            Dim sFdtNamespace As String = aCurItemList.OwnerDocument.DocumentElement.GetNamespaceOfPrefix("fdt")
            Dim sId As String = xmlHlp.ReadAttribute("id", aCurItemList, sFdtNamespace, False)

            If aDatasetItems.ContainsKey(sId) Then
                ' process parameter with list value
                Dim aParameter As IRTParameter2 = CType(aParameterList.Lookup(CStr(aDatasetItems(sId))), IRTParameter2)
                If Not aParameter.ReadFromDtmItem(aCurItemList, bDeviceAccess) Then
                    SetDataError(sId, aDataErrors, RTSingleDataError.sderInvalidValue)
                End If
            Else
                ' this can only happen, if OnInstanceListChanged() was sent at the same time
                SetDataError(sId, aDataErrors, RTSingleDataError.sderInvalidValue)
            End If
        Next
        xmlHlp = Nothing
    End Sub

    ''' <summary>
    ''' Accepts either a DtmItemSelectionList or a DtmItemList and returns their fdt:id values; any
    ''' other document gives an empty array. The result follows Hashtable key order, not document
    ''' order, and a repeated id makes Hashtable.Add throw.
    ''' </summary>
    Private Function GetRequestedItemIds(ByVal aXmlDoc As XmlDocument) As String()
        Dim sPath As String = Nothing
        Dim xmlHlp As CRTXmlHelpers = m_RTContext.XmlHelpers
        If xmlHlp.SelectSingleNode(aXmlDoc.DocumentElement, "DtmItemSelectionList", False, Nothing) IsNot Nothing Then
            sPath = "DtmItemSelectionList//DtmItemSelection"
        ElseIf xmlHlp.SelectSingleNode(aXmlDoc.DocumentElement, "DtmItemList", False, Nothing) IsNot Nothing Then
            sPath = "DtmItemList//DtmItem"
        Else
            Return New String(-1) {}
        End If
        ' check valid items, e.g. presence in instance
        Dim itemList As XmlNodeList = xmlHlp.SelectNodes(aXmlDoc.DocumentElement, sPath, True, Nothing)

        ' read id's
        Dim tmpList As New Hashtable
        For Each aCurItemList As XmlNode In itemList
            Dim sFdtNamespace As String = aXmlDoc.DocumentElement.GetNamespaceOfPrefix("fdt")
            Dim sId As String = xmlHlp.ReadAttribute("id", aCurItemList, sFdtNamespace, False)
            tmpList.Add(sId, sId)
        Next
        ' With no items, Count - 1 is -1, which declares an empty array.
        Dim aItemList(tmpList.Count - 1) As String
        tmpList.Keys.CopyTo(aItemList, 0)
        Return aItemList
    End Function

    ''' <summary>
    ''' Turns item ids into parameter full names through the id map and drops ids the map lacks, so
    ''' the result may be shorter than the input. Its order follows the Hashtable, and a name
    ''' reached twice makes Hashtable.Add throw.
    ''' </summary>
    Private Function GetParameterNames(ByVal aItemIds As String(), ByVal aDatasetItems As Hashtable) As String()
        Dim tmpList As New Hashtable

        For Each aCurId As String In aItemIds
            ' check, whether request item is available in current data model
            ' If not, just leave it out. An error dataItem will be generated later
            If aDatasetItems.ContainsKey(aCurId) Then
                tmpList.Add(aDatasetItems(aCurId), aDatasetItems(aCurId))
            End If
        Next

        Dim aParameterArray(tmpList.Count - 1) As String
        tmpList.Keys.CopyTo(aParameterArray, 0)
        Return aParameterArray
    End Function

    ''' <summary>
    ''' Both sderNone and sderNoConnection map to an empty string; DecodeSingleDataError maps any
    ''' unrecognised text back to sderNone.
    ''' </summary>
    Public Shared Function EncodeSingleDataError(ByVal aSingleDataError As RTSingleDataError) As String
        Select Case aSingleDataError
            Case RTSingleDataError.sderDTMSpecific : Return "dtmSpecific"
            Case RTSingleDataError.sderNoLock : Return "noLock"
            Case RTSingleDataError.sderNotLongerValid : Return "notLongerValid"
            Case RTSingleDataError.sderOutOfResources : Return "outOfResources"
            Case RTSingleDataError.sderInvalidValue : Return "invalidValue"
            Case Else : Return String.Empty
        End Select
    End Function

    Public Shared Function DecodeSingleDataError(ByVal aSingleDataError As String) As RTSingleDataError
        Select Case aSingleDataError
            Case "dtmSpecific" : Return RTSingleDataError.sderDTMSpecific
            Case "noLock" : Return RTSingleDataError.sderNoLock
            Case "notLongerValid" : Return RTSingleDataError.sderNotLongerValid
            Case "outOfResources" : Return RTSingleDataError.sderOutOfResources
            Case "invalidValue" : Return RTSingleDataError.sderInvalidValue
            Case Else : Return RTSingleDataError.sderNone
        End Select
    End Function

    ''' <summary>
    ''' Precedence from highest: notLongerValid, invalidValue, dtmSpecific, noLock, outOfResources,
    ''' noConnection, none. Example: sderNoConnection combined with sderDTMSpecific gives
    ''' sderDTMSpecific.
    ''' </summary>
    Private Shared Function PrioritizeSingleDataError(ByVal anError1 As RTSingleDataError, ByVal anError2 As RTSingleDataError) As RTSingleDataError
        If anError1 = RTSingleDataError.sderNotLongerValid Or anError2 = RTSingleDataError.sderNotLongerValid Then
            Return RTSingleDataError.sderNotLongerValid
        ElseIf anError1 = RTSingleDataError.sderInvalidValue Or anError2 = RTSingleDataError.sderInvalidValue Then
            Return RTSingleDataError.sderInvalidValue
        ElseIf anError1 = RTSingleDataError.sderDTMSpecific Or anError2 = RTSingleDataError.sderDTMSpecific Then
            Return RTSingleDataError.sderDTMSpecific
        ElseIf anError1 = RTSingleDataError.sderNoLock Or anError2 = RTSingleDataError.sderNoLock Then
            Return RTSingleDataError.sderNoLock
        ElseIf anError1 = RTSingleDataError.sderOutOfResources Or anError2 = RTSingleDataError.sderOutOfResources Then
            Return RTSingleDataError.sderOutOfResources
        ElseIf anError1 = RTSingleDataError.sderNoConnection Or anError2 = RTSingleDataError.sderNoConnection Then
            Return RTSingleDataError.sderNoConnection
        Else
            Return RTSingleDataError.sderNone
        End If
    End Function

    ''' <summary>
    ''' Merges an error into the table. A new id stores the error as given; an existing id keeps
    ''' whichever of the two errors has the higher priority.
    ''' </summary>
    Private Shared Sub SetDataError(ByVal aId As String, ByRef aDataErrors As Hashtable, ByVal anError As RTSingleDataError)
        ' create datasset if not existent
        If aDataErrors Is Nothing Then aDataErrors = New Hashtable

        ' check for error handling
        If aDataErrors.ContainsKey(aId) = True Then
            aDataErrors(aId) = PrioritizeSingleDataError(anError, CType(aDataErrors(aId), RTSingleDataError))
        Else
            aDataErrors.Add(aId, anError)
        End If
    End Sub

    ''' <summary>
    ''' An id without an entry counts as sderNone.
    ''' </summary>
    Private Shared Function GetDataError(ByVal aId As String, ByRef aDataErrors As Hashtable) As RTSingleDataError
        If aDataErrors IsNot Nothing And aDataErrors.ContainsKey(aId) = True Then
            Return CType(aDataErrors(aId), RTSingleDataError)
        Else
            Return RTSingleDataError.sderNone
        End If
    End Function
#End Region

End Class
