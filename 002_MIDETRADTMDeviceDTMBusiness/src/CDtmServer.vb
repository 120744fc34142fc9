' Acts as a device-side transaction server that turns read and write command lists into device
' communication and serves the same data to GUI clients. A command list that is complete goes to
' the runtime's online-parameter service as one upload or download. Any other list runs as a
' transaction group stored under its server invoke id. Both paths report back through the
' IRTProgress callbacks with the command list as extra data, and end in ExecuteCompleted and then
' in the transaction-done hook, which notifies the client and queues the connection close. GUI
' queries for tables, icons, help entries and identification read a model database held by a
' nested cache that opens on demand and closes after a short idle time. Sub-servers are clones
' that share the parent's GUI observer and model cache.
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' The same object is passed to the runtime as the progress listener (Me) and to GUIs as data
''' server and observer, so progress callbacks, GUI events and server duties all meet here.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmServer
    Inherits CTransServer
    Implements IGUIDataServer
    Implements IGUIObserver
    Implements MIDETRA.DTM.FDT.Runtime.IRTProgress

#Region " Private members "

    ''' <summary>
    ''' File name appended to the runtime's form path to find the data model; the constructor then
    ''' stores it relative to the application root.
    ''' </summary>
    Private Const DATAMODELFILENAME As String = "DTMDataModel.xml"

    ' DTM-Server context, stores all visible private data of a DTM-Server
    Private m_DtmServerContext As CDtmServerContext
    ''' <summary>
    ''' LCID passed to CreateModelBase; SetLanguage closes the cached model base so the next open
    ''' uses the new value.
    ''' </summary>
    Private m_CurrentLanguage As Integer

    ''' <summary>
    ''' Transaction groups keyed by server invoke id: an entry is added or reused in
    ''' ExecuteTransGroup and removed in OnTransGroupFinished. CancelExecutingCommandList looks
    ''' groups up here. On the root server the table exists only after Startup.
    ''' </summary>
    Private m_TransGroups As Hashtable
    ''' <summary>
    ''' Client-started transactions keyed by client invoke id. An entry lives from TriggerReadWrite
    ''' or ReadDeviceStatus until the transaction-done hook, or is removed at once if the start
    ''' fails. A second request with an id already present is refused.
    ''' </summary>
    Private m_ClientTransactions As Hashtable
    ''' <summary>
    ''' Application root path, used to make the data model path relative and passed to
    ''' CreateModelBase.
    ''' </summary>
    Private m_RootPath As String = String.Empty
    ''' <summary>
    ''' Data model path with the root path removed, as built in the constructor.
    ''' </summary>
    Private m_DataModelPath As String = String.Empty
    ''' <summary>
    ''' Set in Startup from the device init data and used only when a model base is created.
    ''' </summary>
    Private m_VersionDesc As CVersionDesc

    ''' <summary>
    ''' Shared dispatcher to the registered GUIs; it stays Nothing until SetGUIObserver, and
    ''' GUIEvent and the comm-in-progress helpers return early while it is Nothing.
    ''' </summary>
    Private m_GuiObserver As Remoting.CDtmGUIObserver

    ''' <summary>
    ''' The clone constructor copies this reference, so a server and all its sub-servers share one
    ''' cache and one lock.
    ''' </summary>
    Private m_CachedModelBase As CCachedModelBase

    ''' <summary>
    ''' Keeps at most one opened model base. It opens lazily on request and closes through a
    ''' one-shot timer that every successful request pushes forward, so the database stays open only
    ''' while queries keep arriving.
    ''' </summary>
    Private Class CCachedModelBase

        ''' <summary>
        ''' Timer due time in milliseconds, so the model base closes 6 seconds after the last
        ''' successful request.
        ''' </summary>
        Private Const CleanupTime As Integer = 6000

        ''' <summary>
        ''' Owner whose CreateModelBase builds each new model base.
        ''' </summary>
        Private m_MainServer As CDtmServer
        ''' <summary>
        ''' Nothing while closed or after a failed open.
        ''' </summary>
        Private m_ModelBase As CModelBase
        ''' <summary>
        ''' Guards the model base and the timer; callers also lock it while they use the returned
        ''' model so the timer cannot close it under them.
        ''' </summary>
        Private m_SyncObject As Object
        ''' <summary>
        ''' Created on the first successful open and disposed on close.
        ''' </summary>
        Private m_Timer As System.Threading.Timer

        Sub New(ByVal aMainServer As CDtmServer)
            m_MainServer = aMainServer
            m_ModelBase = Nothing
            m_SyncObject = New Object
            m_Timer = Nothing
        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread; CloseModelBase takes the lock, so the close waits while
        ''' any caller still holds it.
        ''' </summary>
        Private Sub TimerCallback(ByVal state As Object)
            CloseModelBase()
        End Sub

        ''' <summary>
        ''' A period of -1 makes the timer fire once. An existing timer is only rescheduled, so
        ''' repeated requests keep one pending close 6 seconds after the latest call.
        ''' </summary>
        Private Sub StartTimer()
            If m_Timer Is Nothing Then
                m_Timer = New System.Threading.Timer(AddressOf TimerCallback, Nothing, CleanupTime, -1)
            Else
                m_Timer.Change(CleanupTime, -1)
            End If
        End Sub

        ''' <summary>
        ''' Disposing cancels any pending callback, so a closed cache schedules no further close.
        ''' </summary>
        Private Sub StopTimer()
            If Not (m_Timer Is Nothing) Then
                m_Timer.Dispose()
                m_Timer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Returns the open model base, creating it first if needed. If Open fails, Nothing is
        ''' returned and nothing is kept, so the next call tries again. Every non-Nothing result
        ''' restarts the 6-second countdown.
        ''' </summary>
        Public Function GetOpenedModelBase() As CModelBase
            SyncLock SyncObject
                If m_ModelBase Is Nothing Then
                    ' The owner decides how the model is built: path, version, language and
                    ' database creators.
                    Dim modelBase As CModelBase = CType(m_MainServer.CreateModelBase, CModelBase)
                    ' The model is kept only after Open succeeds, so m_ModelBase never holds an
                    ' unopened instance.
                    If modelBase.Open Then m_ModelBase = modelBase
                End If
                ' The timer is started only when there is something to close.
                If Not m_ModelBase Is Nothing Then StartTimer()
                GetOpenedModelBase = m_ModelBase
            End SyncLock
        End Function

        ''' <summary>
        ''' Called by the timer, by StopASR and by SetLanguage. It is safe to call when already
        ''' closed because the model base is only closed when present, and the timer is stopped
        ''' either way.
        ''' </summary>
        Public Sub CloseModelBase()
            SyncLock SyncObject
                If Not m_ModelBase Is Nothing Then
                    m_ModelBase.Close()
                    m_ModelBase = Nothing
                End If
                StopTimer()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Monitor locks are reentrant on the same thread, so callers can hold this lock around
        ''' GetOpenedModelBase, which takes it again.
        ''' </summary>
        Public ReadOnly Property SyncObject() As Object
            Get
                SyncObject = m_SyncObject
            End Get
        End Property

    End Class

#End Region

#Region " Protected members "

    ''' <summary>
    ''' Exceptions are reported to the tracer and not rethrown, so a failure here leaves a partly
    ''' set up server. The transaction tables are not created here; Startup creates them.
    ''' </summary>
    Protected Sub New(ByVal aRtContext As CRTContext, ByVal aEnvironment As CAppEnvironment)
        MyBase.New(aEnvironment)

        Try
            m_DtmServerContext = New CDtmServerContext(aRtContext)
            m_RootPath = aRtContext.XmlHelpers.AppPath
            ' GetFullPath normalizes the form path plus file name, for example an app path of
            ' C:\App\ and a form path of C:\App\Forms\ give C:\App\Forms\DTMDataModel.xml.
            Dim dataModelPath As String = System.IO.Path.GetFullPath(aRtContext.XmlHelpers.XMLFormPath & DATAMODELFILENAME)
            ' Replace removes the root path, so the example above becomes Forms\DTMDataModel.xml;
            ' CreateModelBase later receives root and relative path separately.
            m_DataModelPath = dataModelPath.Replace(m_RootPath, String.Empty)
            ' The cache calls back into this server's CreateModelBase.
            m_CachedModelBase = New CCachedModelBase(Me)
            ' Data set changes become a GUI event through OnDataSetChanged.
            AddHandler m_DtmServerContext.DataSetChanged, AddressOf OnDataSetChanged
        Catch exc As Exception
            aRtContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the default application environment from the runtime context before delegating.
    ''' </summary>
    Public Sub New(ByVal aRtContext As CRTContext)
        Me.New(aRtContext, New CDtmAppEnvironment(aRtContext))
    End Sub

    ''' <summary>
    ''' Builds a sub-server from the parent. The context is constructed from the parent's context,
    ''' while the observer, model cache, paths, version and language are copied. Transaction tables
    ''' start empty, so the clone tracks only its own transactions.
    ''' </summary>
    Protected Sub New(ByVal aServer As CDtmServer)
        MyBase.New(aServer)

        Try
            m_DtmServerContext = New CDtmServerContext(aServer.m_DtmServerContext)
            m_CurrentLanguage = aServer.m_CurrentLanguage
            m_TransGroups = New Hashtable
            m_ClientTransactions = New Hashtable
            m_RootPath = aServer.m_RootPath
            m_DataModelPath = aServer.m_DataModelPath
            m_VersionDesc = aServer.m_VersionDesc
            m_GuiObserver = aServer.m_GuiObserver
            m_CachedModelBase = aServer.m_CachedModelBase
            AddHandler m_DtmServerContext.DataSetChanged, AddressOf OnDataSetChanged
        Catch exc As Exception
            aServer.m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Increments the GUI observer's communication counter and broadcasts the observer's result as
    ''' CommunicationStateChanged. Each path that calls this calls ResetGuiCommInProgress on failure
    ''' or when the transaction finishes.
    ''' </summary>
    Private Sub SetGuiCommInProgress()
        If m_GuiObserver Is Nothing Then Return
        Try
            Dim result As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.CommInProgressIncrement)
            GUIEvent(IGUIObserver.GuiManEventType.CommunicationStateChanged, result)
        Catch exc As Exception
            m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Sends a reset rather than a decrement, so one call clears the counter however many
    ''' increments preceded it.
    ''' </summary>
    Private Sub ResetGuiCommInProgress()
        If m_GuiObserver Is Nothing Then Return
        Try
            Dim result As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.CommInProgressReset)
            GUIEvent(IGUIObserver.GuiManEventType.CommunicationStateChanged, result)
        Catch exc As Exception
            m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Percent progress for a transaction group goes out as TransactionStateChanged with invoke id,
    ''' percent and cyclic flag; GUIEvent itself drops the event when no observer is set.
    ''' </summary>
    Private Sub GuiProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aIsCyclic As Boolean)
        Try
            GUIEvent(IGUIObserver.GuiManEventType.TransactionStateChanged, _
                New Object() {aInvokeId, _
                aPercent, _
                aIsCyclic})
        Catch exc As Exception
            m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same TransactionStateChanged event with a percent of -1 to signal the end. It may
    ''' also raise ParameterLoadedFromDevice; it is invoked directly or queued through reflection
    ''' from the cancel paths.
    ''' </summary>
    Private Sub GuiProcessFinished(ByVal aInvokeId As String, ByVal aIsCyclic As Boolean, ByVal bSetParameterLoadedFromDevice As Boolean)
        If m_GuiObserver Is Nothing Then Return
        Try
            GUIEvent(IGUIObserver.GuiManEventType.TransactionStateChanged, _
                New Object() {aInvokeId, _
                CShort(-1), _
                aIsCyclic})
            ' The flag is only ever set here, never cleared; WriteToPropBag clears it.
            If bSetParameterLoadedFromDevice Then ParameterLoadedFromDevice = True
        Catch exc As Exception
            m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Resolves a table path against the application path. The absolute path is returned only if
    ''' the file exists; otherwise a localized message naming the key and table is logged and an
    ''' empty string is returned, and exceptions also give an empty string.
    ''' </summary>
    Private Function GetTableIconPath(ByVal aPath As String, ByVal aKey As String, ByVal aTable As String) As String
        Try
            Dim absolutePath As String = CDtmTranslator.GetAbsolutePath(m_DtmServerContext.XmlHelpers.AppPath, aPath)
            If IO.File.Exists(absolutePath) Then GetTableIconPath = absolutePath : Exit Function
            Dim strMsg As String = String.Format(GetLanguageText("GuiIdMsgNoImagePath"), aKey, aTable)
            m_DtmServerContext.LogErrorMessage(strMsg)
        Catch exc As Exception
            m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
        GetTableIconPath = String.Empty
    End Function

    ''' <summary>
    ''' Same resolution and failure handling as GetTableIconPath, used for the identification
    ''' images.
    ''' </summary>
    Private Function GetTableImagePath(ByVal aPath As String, ByVal aKey As String, ByVal aTable As String) As String
        Try
            Dim absolutePath As String = CDtmTranslator.GetAbsolutePath(m_DtmServerContext.XmlHelpers.AppPath, aPath)
            If IO.File.Exists(absolutePath) Then GetTableImagePath = absolutePath : Exit Function
            Dim strMsg As String = String.Format(GetLanguageText("GuiIdMsgNoImagePath"), aKey, aTable)
            m_DtmServerContext.LogErrorMessage(strMsg)
        Catch exc As Exception
            m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
        GetTableImagePath = String.Empty
    End Function

    ''' <summary>
    ''' An empty value or the "#NDEF#" marker returns empty at once. Only an absolute address with
    ''' the http scheme is returned unchanged; https and other schemes give empty. A relative path
    ''' makes the Uri constructor throw, which is reported and also gives empty.
    ''' </summary>
    Private Function GetTableImageUrlPath(ByVal aPath As String, ByVal aKey As String, ByVal aTable As String) As String
        If aPath = String.Empty Or aPath = "#NDEF#" Then Return String.Empty
        Try
            ' verify http import
            If (New Uri(aPath).Scheme = Uri.UriSchemeHttp) Then
                Return aPath
            End If
        Catch exc As Exception
            m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
        GetTableImageUrlPath = String.Empty
    End Function

    ''' <summary>
    ''' Maps direction and validation to an online state: read with validation gives Validating,
    ''' plain read gives Uploading, write with validation gives DevCheck, plain write gives
    ''' Downloading.
    ''' </summary>
    Private Function GetTransactionStateFromOrder(ByVal aOrder As COrder) As CRTOnlineParameters.RTOnlineTransactionState
        Dim bValidate As Boolean = Not (aOrder.ValidateType = COrder.eValidateType.voNone)
        If aOrder.IsRead Then
            If bValidate Then
                Return CRTOnlineParameters.RTOnlineTransactionState.Validating
            End If
            Return CRTOnlineParameters.RTOnlineTransactionState.Uploading
        End If
        If bValidate Then
            Return CRTOnlineParameters.RTOnlineTransactionState.DevCheck
        End If
        Return CRTOnlineParameters.RTOnlineTransactionState.Downloading
    End Function
    ''' <summary>
    ''' Validation takes precedence over direction when picking the message key, so a failed
    ''' validating read reports the validation message, not the upload one.
    ''' </summary>
    Private Sub ShowCommErrorMessage(ByVal aOrder As COrder)
        Dim bValidate As Boolean = Not (aOrder.ValidateType = COrder.eValidateType.voNone)
        Dim id As String = String.Empty
        Dim strMsg As String
        If bValidate Then
            id = "comm_err_at_device_validation"
        Else
            If aOrder.IsRead Then
                id = "comm_err_at_param_upload"
            Else
                id = "comm_err_at_param_download"
            End If
        End If
        ' The message goes to the order's progress at 100 percent if present, and to a warning
        ' dialog with a recovery hint only when the container's error logging mode is Auto.
        strMsg = m_DtmServerContext.GetRuntimeDictionaryMessage(id)
        Dim aProgress As IWorkProgress = aOrder.Progress
        If Not aProgress Is Nothing Then
            aProgress.SetMessage(100, strMsg)
        End If
        With RtContext
            If .FDTContainer.LogErrorsMode = CRTFdtContainerInterface.RTLogErrorsMode.Auto Then
                .DisplayMessage(strMsg & System.Environment.NewLine & System.Environment.NewLine & .GetRuntimeDictionaryMessage("comm_recover_hint"), Nothing, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning, Windows.Forms.MessageBoxDefaultButton.Button1, Nothing, Nothing)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns Nothing when no model base can be opened. It returns an empty table when the named
    ''' common table is missing or when reading its entries throws, because the empty result is
    ''' assigned before the read.
    ''' </summary>
    Private Function GetDtmCommonTableEntries(ByVal aTableName As String) As Hashtable
        ' Holding the cache lock for the whole read keeps the idle timer from closing the model
        ' mid-read.
        SyncLock m_CachedModelBase.SyncObject
            Dim modelBase As CModelBase = m_CachedModelBase.GetOpenedModelBase
            If modelBase Is Nothing OrElse Not modelBase.IsOpen Then Return Nothing

            GetDtmCommonTableEntries = New Hashtable

            Dim table As CZenvitecTable = CType(modelBase.ModelDatabase.GetCommonTable(aTableName), CZenvitecTable)
            If table IsNot Nothing Then
                Dim tableObj As New CDtmTable(table)
                Try
                    GetDtmCommonTableEntries = tableObj.GetEntries(True)
                Catch exc As Exception
                    m_DtmServerContext.Tracer.ReportMessage(System.Reflection.MethodInfo.GetCurrentMethod, Nothing, " ERROR in table '" & aTableName & "': " & exc.Message, ITracer.RTSeverity.Error)
                End Try
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' The HELP entry of the main table names a help table. For each row, Name and File starting
    ''' with "$" are replaced by dictionary text for the rest of the string. The file is resolved
    ''' against the application path and kept only if it exists, under the row index as key, so
    ''' missing files leave gaps such as keys 0 and 2 without 1.
    ''' </summary>
    Private Function GetHelpMenuEntries() As Hashtable
        SyncLock m_CachedModelBase.SyncObject
            Dim modelBase As CModelBase = m_CachedModelBase.GetOpenedModelBase
            If modelBase Is Nothing OrElse Not modelBase.IsOpen Then Return Nothing
            Dim ht As New Hashtable
            Dim items As Hashtable = GetMainTableValuesByKeys("HELP")
            ' Convert.ToString turns a missing entry into an empty string, which the next test
            ' skips.
            Dim lstResult As String = Convert.ToString(items("HELP"))
            If (Not lstResult.Equals("#NDEF#")) And (Not lstResult.Equals(String.Empty)) Then
                Dim oHelpMenuTable As New CDtmTable
                If oHelpMenuTable.TryOpen(modelBase.ModelDatabase, lstResult) Then
                    For i As Integer = 0 To oHelpMenuTable.RowCount - 1
                        Dim arrItems(1) As String
                        Dim strName As String = oHelpMenuTable.GetItemString(i, "Name")
                        Dim strFile As String = oHelpMenuTable.GetItemString(i, "File")
                        If strName.StartsWith("$") Then
                            strName = strName.Remove(0, 1)
                            arrItems(0) = GetAllDictonaryText(strName)
                        Else
                            arrItems(0) = strName
                        End If
                        If strFile.StartsWith("$") Then
                            strFile = strFile.Remove(0, 1)
                            arrItems(1) = GetAllDictonaryText(strFile)
                        Else
                            arrItems(1) = strFile
                        End If
                        Try
                            arrItems(1) = CDtmTranslator.GetAbsolutePath(m_DtmServerContext.XmlHelpers.AppPath, arrItems(1))
                            If IO.File.Exists(arrItems(1)) Then
                                ' Each value is a two-element array: display name first, absolute
                                ' file path second.
                                ht.Add(i.ToString, arrItems)
                            Else
                                Dim strMsg As String = String.Format(GetLanguageText("MsgFileNotExists"), arrItems(1))
                                m_DtmServerContext.Tracer.ReportMessage(System.Reflection.MethodInfo.GetCurrentMethod, strMsg, String.Empty, ITracer.RTSeverity.Warning)
                            End If
                        Catch exc As Exception
                            Dim strMsg As String = String.Format(GetLanguageText("MsgFileNotExists"), arrItems(1))
                            m_DtmServerContext.Tracer.ReportMessage(System.Reflection.MethodInfo.GetCurrentMethod, strMsg & "; Exception:" & exc.Message, String.Empty, ITracer.RTSeverity.Error)
                        End Try
                    Next i
                Else
                    Dim strMsg As String = String.Format(GetLanguageText("MsgTableNotExists"), lstResult)
                    m_DtmServerContext.Tracer.ReportMessage(System.Reflection.MethodInfo.GetCurrentMethod, strMsg, String.Empty, ITracer.RTSeverity.Warning)
                End If
            End If
            Return ht
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns Nothing when no model base can be opened or no main table exists. The ICONLIST
    ''' main-table entry names an icon table whose rows become icon id to icon name; an empty entry
    ''' or a table that fails to open gives an empty table.
    ''' </summary>
    Private Function GetIconList() As Hashtable
        SyncLock m_CachedModelBase.SyncObject
            Dim modelBase As CModelBase = m_CachedModelBase.GetOpenedModelBase
            If modelBase Is Nothing OrElse Not modelBase.IsOpen Then Return Nothing

            Dim mainTableIconList As CMainDependTable = DtmMirror.MainDependTable
            If mainTableIconList Is Nothing Then Return Nothing

            Dim strResult As String = mainTableIconList.GetItem("ICONLIST")

            GetIconList = New Hashtable
            Dim oIconTable As New CZenvitecIconTable

            If strResult <> String.Empty Then
                If oIconTable.Open(modelBase.ModelDatabase, strResult) Then
                    For iCount As Integer = 0 To oIconTable.RowCount - 1
                        Dim strValue As String = oIconTable.GetName(iCount)
                        GetIconList.Add(oIconTable.GetID(iCount), strValue)
                    Next iCount

                End If
            End If
        End SyncLock
    End Function


    ''' <summary>
    ''' Returns an empty table rather than Nothing when there is no main table, so GUI callers can
    ''' enumerate without a null check.
    ''' </summary>
    Private Function GetMainTableEntries() As Hashtable
        Dim table As CMainDependTable = DtmMirror.MainDependTable
        If table Is Nothing Then Return New Hashtable
        Return table.GetAllItems(True)
    End Function

    ''' <summary>
    ''' A write, or a read validated for write, becomes a download request; anything else becomes an
    ''' upload. Private functions pass an empty client invoke id. If the request is accepted, the
    ''' result arrives later in OnProcessFinished with aCommandList as extra data. If it is refused,
    ''' the list is completed at once with a communication error and the GUI counter is reset.
    ''' </summary>
    Private Function ExecuteOnlineParameters(ByVal aCommandList As CAsyncCommandList) As Boolean
        Dim bValidate As Boolean = aCommandList.Order.IsWrite Or CType(aCommandList.Order, COrder).ValidateType = COrder.eValidateType.voWrite
        ' True when the list is in its validate phase; passed as the request's third argument.
        Dim bValidateFirstPhase As Boolean = aCommandList.Phase = CCommunicationProgress.ePhase.Validate

        Dim transCmdList As IRTCommandList = New CDtmCommandList(aCommandList, CommunicationModule, DtmMirror, RtContext)
        Dim clientInvokeId As String = String.Empty
        If Not aCommandList.IsPrivateFunc Then
            clientInvokeId = aCommandList.ClientInvokeId
        End If
        SetGuiCommInProgress()
        If bValidate Then
            If RtContext.OnlineParameters.DownloadRequest(clientInvokeId, transCmdList, bValidateFirstPhase, True, Me, aCommandList) Then
                Return True
            End If
        Else
            If RtContext.OnlineParameters.UploadRequest(clientInvokeId, transCmdList, bValidateFirstPhase, True, Me, aCommandList) Then
                Return True
            End If
        End If
        ExecuteCompleted(aCommandList, CCommandList.eTransResult.eComError)
        ResetGuiCommInProgress()
        Return False
    End Function

    Private Sub OnOnlineParametersFinished(ByVal aInvokeId As String, ByVal aAsyncCommandList As CAsyncCommandList)
        ' Finishes whose invoke id does not match the online service's current group id, compared
        ' as GUIDs, are ignored.
        If Not CRTContext.GuidStringsMatch(aInvokeId, RtContext.OnlineParameters.GroupId) Then Return

        Try
            ' first evaluate result of communication
            Dim TransResult As CCommandList.eTransResult = m_DtmServerContext.DtmCommunicator.EvaluateTransactionResults(RtContext.OnlineParameters)
            ExecuteCompleted(aAsyncCommandList, TransResult)
        Finally
            ' The counter reset runs even if evaluating or committing the result throws.
            ResetGuiCommInProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Cancels a complete-list transaction. A validating order that did not succeed marks the
    ''' communicator disturbed. If both the order's progress and the online service are idle, the
    ''' cancel is handled directly. Otherwise EndProcess and the GUI finish are queued on the
    ''' runtime's inbound queue.
    ''' </summary>
    Private Sub CancelPendingOnlineParameters(ByVal aOrder As COrder)
        Dim bValidate As Boolean = Not (aOrder.ValidateType = COrder.eValidateType.voNone)
        Dim bSucceeded As Boolean = aOrder.IsSucceeded
        Dim aProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aOrder.Progress)

        ' abort with error in communication
        If bValidate And Not bSucceeded Then
            m_DtmServerContext.DtmCommunicator.SetDisturbed(True)
        End If

        If aProgress.State = CCommunicationProgress.eState.Idle AndAlso _
            RtContext.OnlineParameters.OnlineTransactionState = CRTOnlineParameters.RTOnlineTransactionState.Idle Then
            ' The communication was canceled by the user 
            bSucceeded = False
            ShowCommErrorMessage(aOrder)
            GUIEvent(IGUIObserver.GuiManEventType.DataArrived)
            GuiProcessFinished(aProgress.InvokeId, aProgress.IsCyclic, bSucceeded AndAlso Not bValidate)
        Else
            ' No dialog is shown when any part of the order was canceled.
            If Not bSucceeded AndAlso Not aOrder.IsAnyCanceled Then
                ' Show comm error dialog
                ShowCommErrorMessage(aOrder)
            End If

            With RtContext.DtmInterface.InQueue
                If bValidate Then
                    ' EndProcess(True) is queued only for a failed validation and
                    ' EndProcess(False) for every non-validating order, so a successful validation
                    ' queues no EndProcess.
                    If Not bSucceeded Then .AsyncInvoke(RtContext.OnlineParameters, "EndProcess", New Object() {True})
                Else
                    .AsyncInvoke(RtContext.OnlineParameters, "EndProcess", New Object() {False})
                End If
                ' The target is private, so it is looked up by reflection. The loaded-from-device
                ' flag is set only for a successful, non-validating transfer.
                .AsyncInvoke(Me, GetNonPublicInstanceMethod("GuiProcessFinished"), New Object() {aProgress.InvokeId, aProgress.IsCyclic, bSucceeded AndAlso Not bValidate})
            End With
        End If
    End Sub


    ''' <summary>
    ''' Runs a non-complete command list as a transaction group keyed by its server invoke id. Open,
    ''' add and execute are chained and stop at the first status other than Succeeded. Any failure
    ''' or exception completes the list with a communication error and resets the GUI counter, and
    ''' the method returns False.
    ''' </summary>
    Private Function ExecuteTransGroup(ByVal aCommandList As CAsyncCommandList, ByVal bWrite As Boolean) As Boolean
        Dim bSucceeded As Boolean = False
        SetGuiCommInProgress()
        Try
            Dim aServerInvokeId As String = aCommandList.ServerInvokeId
            Dim transCmdList As New CDtmCommandList(aCommandList, m_ComModule, DtmMirror, RtContext)
            Dim clientTransaction As CClientTransaction = Nothing
            ' Links a client-started transaction to the server invoke id of its command list.
            If m_ClientTransactions.ContainsKey(aCommandList.ClientInvokeId) Then
                clientTransaction = m_ClientTransactions.Item(aCommandList.ClientInvokeId)
                clientTransaction.ServerInvokeId = aServerInvokeId
            End If

            Dim strAuditTrailText As String = String.Empty
            ' Audit text is used only for writes: the client's own text first, otherwise
            ' dictionary text for a private function or for a GUI write.
            If bWrite Then
                If Not clientTransaction Is Nothing Then
                    strAuditTrailText = clientTransaction.AuditTrailText
                ElseIf aCommandList.IsPrivateFunc Then
                    strAuditTrailText = DtmMirror.GetDictonaryText("audittrail_write_private_func")
                Else
                    strAuditTrailText = DtmMirror.GetDictonaryText("audittrail_write_from_GUI_to_device")
                End If
            End If

            Dim cTransGroup As CRTTransactionGroup
            ' An existing group for the same id is reused after its requests are removed, so
            ' m_TransGroups never holds two groups for one id.
            If m_TransGroups.Contains(aServerInvokeId) Then
                cTransGroup = DirectCast(m_TransGroups.Item(aServerInvokeId), CRTTransactionGroup)
                cTransGroup.RemoveRequests()
            Else
                cTransGroup = New CRTTransactionGroup(RtContext)
                m_TransGroups.Add(aServerInvokeId, cTransGroup)
            End If

            cTransGroup.AssignGroupId(aServerInvokeId)

            Dim erg As CRTTransactionGroup.RTTransactionGroupStatus
            erg = cTransGroup.OpenConnection()
            If erg = CRTTransactionGroup.RTTransactionGroupStatus.Succeeded Then
                erg = cTransGroup.AddRequests(transCmdList)
                If erg = CRTTransactionGroup.RTTransactionGroupStatus.Succeeded Then
                    ' Me and aCommandList become the progress listener and extra data, so
                    ' OnProcessProgress and OnProcessFinished receive this command list. The fifth
                    ' argument is True on the root server and for every write.
                    erg = cTransGroup.ExecuteRequests(Me, aCommandList, True, True, (Not IsSubserver) Or bWrite, False, strAuditTrailText)
                End If
            End If
            If erg = CRTTransactionGroup.RTTransactionGroupStatus.Succeeded Then
                bSucceeded = True
            End If
        Catch exc As Exception
            m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
        If Not bSucceeded Then
            ExecuteCompleted(aCommandList, CCommandList.eTransResult.eComError)
            ResetGuiCommInProgress()
        End If
        Return bSucceeded
    End Function

    ''' <summary>
    ''' Ignores ids with no stored group. Otherwise it evaluates the group's results, shows a dialog
    ''' on a communication error and commits the list. The finally block removes and clears the
    ''' group and resets the counter even when the commit throws.
    ''' </summary>
    Private Sub OnTransGroupFinished(ByVal aInvokeId As String, ByVal aAsyncCommandList As CAsyncCommandList)
        Dim aServerInvokeId As String = aAsyncCommandList.ServerInvokeId
        Dim aClientInvokeId As String = aAsyncCommandList.ClientInvokeId

        If Not m_TransGroups.Contains(aInvokeId) Then Return
        Dim cTransGroup As CRTTransactionGroup = DirectCast(m_TransGroups.Item(aInvokeId), CRTTransactionGroup)

        Try
            Dim TransResult As CCommandList.eTransResult = m_DtmServerContext.DtmCommunicator.EvaluateTransactionResults(cTransGroup)
            If TransResult = CCommandList.eTransResult.eComError Then
                ShowCommErrorMessage(aAsyncCommandList.Order)
            End If

            m_DtmServerContext.Tracer.ReportMessage(String.Format("Communication task with {0} commands is processed and will be commited to data model.", CStr(aAsyncCommandList.Count)), ITracer.RTSeverity.Info)
            ExecuteCompleted(aAsyncCommandList, TransResult)
        Finally
            m_TransGroups.Remove(aInvokeId)
            cTransGroup.Clear()
            ResetGuiCommInProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Used to queue private or protected methods (GuiProcessFinished, CloseConnection) by
    ''' MethodBase on the runtime's inbound queue.
    ''' </summary>
    Private Function GetNonPublicInstanceMethod(ByVal aMethodName As String) As Reflection.MethodBase
        Return GetType(CDtmServer).GetMethod(aMethodName, CType(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Reflection.BindingFlags))
    End Function

    ''' <summary>
    ''' Here bSucceeded holds the negation of IsSucceeded. The disturbed flag is set for a
    ''' validating order that did not succeed, and the finish call passes True only for a succeeded,
    ''' non-validating order.
    ''' </summary>
    Private Sub CancelPendingTransGroup(ByVal aOrder As COrder)
        ' this is a transaction group
        Dim bValidate As Boolean = Not (aOrder.ValidateType = COrder.eValidateType.voNone)
        Dim bSucceeded As Boolean = Not aOrder.IsSucceeded
        Dim aProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aOrder.Progress)

        ' abort with error in communication
        If bValidate And bSucceeded Then
            m_DtmServerContext.DtmCommunicator.SetDisturbed(True)
        End If
        GuiProcessFinished(aProgress.InvokeId, aProgress.IsCyclic, Not bSucceeded AndAlso Not bValidate)
    End Sub

#End Region

#Region " CRTProcessObject overrides "

    ''' <summary>
    ''' The attribute RtContext reflects the RT-Context of the DTM
    ''' </summary>
    Protected ReadOnly Property RtContext() As CRTContext
        Get
            ' All runtime services are reached through the server context.
            RtContext = m_DtmServerContext.RTContext
        End Get
    End Property

#End Region

#Region " IServer overrides "

    ''' <summary>
    ''' Commits a finished command list and returns whether the data set changed. Commands left
    ''' without a status get communication-error status 101. Values needed afterwards are read
    ''' before the base commit because the order may be released then. Then the transaction-done
    ''' hook runs, and for group lists the GUIs are notified.
    ''' </summary>
    Protected Overrides Function ExecuteCompleted(ByVal aAsyncCommandList As CAsyncCommandList, ByVal aResult As CCommandList.eTransResult) As Boolean
        If aAsyncCommandList Is Nothing Then Return False
        Dim bDatasetChanged As Boolean
        Dim aOrder As COrder
        ' Message text for status 101 taken from the dictionary through the comm-error key table.
        Dim strMsg As String = DtmMirror.GetDictonaryText(CCommErrorTable.GetCommErrorKey(101))
        Dim commStatus As CCommandStatus = New CCommErrorCommandStatus(101, strMsg)
        aAsyncCommandList.SetUnassignedStatus(commStatus)
        aOrder = aAsyncCommandList.Order
        ' The order's client may release it (progress and direction) as soon as the base class has committed.
        Dim aProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aOrder.Progress)
        ' Group lists (not complete) are the ones reported to GUIs below; complete lists report
        ' through the online-parameter service.
        Dim bGuiGroup As Boolean = Not aAsyncCommandList.IsComplete
        Dim strClientInvokeId As String = aAsyncCommandList.ClientInvokeId
        Dim bWrite As Boolean = aOrder.Write
        bDatasetChanged = MyBase.ExecuteCompleted(aAsyncCommandList, aResult)
        ' The order's transaction ends with its command list: its client is told, the connection released.
        If aProgress IsNot Nothing Then IDeviceProvider_OnTransactionDone(aProgress)
        ' A group read or write that a GUI asked for under its own invoke id ends for that GUI,
        ' after the GUIs have taken up the values read.
        If m_GuiObserver IsNot Nothing AndAlso bGuiGroup Then
            ' A write's answer may change what depends on the values written (a unit): it is
            ' resolved before the GUIs take up the values.
            If bWrite Then DtmMirror.ResolveDepends()
            GUIEvent(IGUIObserver.GuiManEventType.DataArrived)
            For Each Gui As IGUIObserver In m_GuiObserver.RegisteredGuis
                ' Only a GUI whose own invoke id is non-empty and equals the list's client invoke
                ' id gets the Done read or write event, carrying that id.
                If Gui.InvokeId <> String.Empty AndAlso Gui.InvokeId = strClientInvokeId Then Gui.GUIEvent(If(bWrite, IGUIObserver.GuiManEventType.DoneWriteNodeParameter, IGUIObserver.GuiManEventType.DoneReadNodeParameter), strClientInvokeId)
            Next
        End If

        ' A change counts only if the base reported one, the result is eOK and the order's
        ' communication status is 0; for example a changed set with eComError returns False.
        bDatasetChanged = (bDatasetChanged AndAlso aResult = CCommandList.eTransResult.eOK AndAlso aOrder.ErrorCode.CommunicationStatus = 0)
        'set persist state from dirty to modified
        If bDatasetChanged AndAlso aAsyncCommandList.Changed > 0 Then m_DtmServerContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.Modified
        Return bDatasetChanged
    End Function

    ''' <summary>
    ''' The cached model base is closed before the base stop so no open database outlives the
    ''' server.
    ''' </summary>
    Protected Overrides Function StopASR() As Boolean
        m_CachedModelBase.CloseModelBase()
        Return MyBase.StopASR()
    End Function

    ''' <summary>
    ''' On failure the user sees a warning dialog and the caller gets False.
    ''' </summary>
    Protected Overrides Function OpenConnection() As Boolean
        If m_DtmServerContext.DtmCommunicator.OpenConnection() Then Return True
        m_DtmServerContext.DisplayMessage(m_DtmServerContext.GetRuntimeDictionaryMessage("cannot_con_to_dev"), Nothing, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning, Windows.Forms.MessageBoxDefaultButton.Button1, Nothing, Nothing)
        Return False
    End Function
    Protected Overrides Sub CloseConnection()
        m_DtmServerContext.DtmCommunicator.CloseConnection()
    End Sub


    ''' <summary>
    ''' A complete list goes to the online-parameter path and any other list to a transaction group.
    ''' The preset False is the result when an exception is caught and reported.
    ''' </summary>
    Protected Overrides Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        With m_DtmServerContext.Tracer
            .EnterMethod(Reflection.MethodInfo.GetCurrentMethod, aCommandList)

            m_DtmServerContext.Tracer.ReportMessage(String.Format("Communication task for read of {0} commands is received and will be processed.", CStr(aCommandList.Count)), ITracer.RTSeverity.Info)

            ReadCommandList = False
            Try
                If aCommandList.IsComplete Then
                    Return ExecuteOnlineParameters(aCommandList)
                End If
                Return ExecuteTransGroup(aCommandList, False)
            Catch exc As Exception
                .ReportException(exc)
            Finally
                .LeaveMethod(ReadCommandList)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Same dispatch as ReadCommandList, with the group path run as a write so it gets audit text.
    ''' </summary>
    Protected Overrides Function WriteCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        With m_DtmServerContext.Tracer
            .EnterMethod(Reflection.MethodInfo.GetCurrentMethod, aCommandList)

            m_DtmServerContext.Tracer.ReportMessage(String.Format("Communication task for write of {0} commands is received and will be processed.", CStr(aCommandList.Count)), ITracer.RTSeverity.Info)

            WriteCommandList = False
            Try
                If aCommandList.IsComplete Then
                    Return ExecuteOnlineParameters(aCommandList)
                End If
                Return ExecuteTransGroup(aCommandList, True)
            Catch exc As Exception
                .ReportException(exc)
            Finally
                .LeaveMethod(WriteCommandList)
            End Try
        End With
    End Function


    ''' <summary>
    ''' Complete lists are canceled through the online service, with an empty id for private
    ''' functions. Group lists cancel the stored group's requests, and an unknown id returns False.
    ''' True means a cancel was issued, not that it took effect.
    ''' </summary>
    Protected Overrides Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        Dim serverInvokeId As String = aCommandList.ServerInvokeId
        If aCommandList.IsComplete Then
            If aCommandList.IsPrivateFunc Then serverInvokeId = String.Empty
            RtContext.OnlineParameters.CancelUpDownload(serverInvokeId)
        Else
            If Not m_TransGroups.Contains(serverInvokeId) Then Return False
            Dim transGroup As CRTTransactionGroup = DirectCast(m_TransGroups.Item(serverInvokeId), CRTTransactionGroup)
            transGroup.CancelRequests()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Called by the model cache. It combines paths, version, language, event log and the database
    ''' creators from the runtime data model's protocol factory, so m_VersionDesc must be set by
    ''' Startup first.
    ''' </summary>
    Protected Overrides Function CreateModelBase() As CProcessModelBase
        Return New CZenvitecModelBase(m_RootPath, m_DataModelPath, m_VersionDesc, m_CurrentLanguage, EventLog, CType(RtContext.DataModel, CDtmDataModel).ProtocolFactory.GetDatabaseCreators)
    End Function

    Protected Overrides Function CreateMirror() As CProcessMirror
        Return New CDtmMirror(Me)
    End Function

    ''' <summary>
    ''' Sub-servers use the clone constructor, which shares the observer and model cache.
    ''' </summary>
    Protected Overrides Function CloneSubServer() As CProcessTransServer
        Return New CDtmServer(Me)
    End Function

    ''' <summary>
    ''' Cyclic transactions return True without opening a connection and without calling the base.
    ''' </summary>
    Protected Overrides Function IDeviceProvider_OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
        ' no connection openning for cyclic communication
        If aProgress.IsCyclic Then Return True

        If Not OpenConnection() Then Return False
        Return MyBase.IDeviceProvider_OnDoTransaction(aProgress)
    End Function

    ''' <summary>
    ''' After the base handles the end, a matching client transaction is removed and the client's
    ''' OnProcessFinished is queued with an interrupted flag. CloseConnection is always queued. Both
    ''' are queued on the inbound queue rather than called inside this hook.
    ''' </summary>
    Protected Overrides Function IDeviceProvider_OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean
        Dim bSucceeded As Boolean = MyBase.IDeviceProvider_OnTransactionDone(aProgress)

        With RtContext.DtmInterface.InQueue
            If m_ClientTransactions.ContainsKey(aProgress.InvokeId) Then
                ' bInterrupted is True when the transfer did not succeed (no device, lost connection).
                Dim bInterrupted As Boolean = (aProgress.State <> CCommunicationProgress.eState.cpSucceeded)
                Dim clientTransaction As CClientTransaction = DirectCast(m_ClientTransactions.Item(aProgress.InvokeId), CClientTransaction)
                m_ClientTransactions.Remove(aProgress.InvokeId)
                .AsyncInvoke(clientTransaction.Client, "OnProcessFinished", New Object() {aProgress.InvokeId, bInterrupted})
            End If
            .AsyncInvoke(Me, GetNonPublicInstanceMethod("CloseConnection"))
        End With
        Return bSucceeded
    End Function

    Protected Overrides Sub IDeviceProvider_CancelPendingTransaction(ByVal aOrder As COrder)
        ' Complete orders belong to the online-parameter path and the rest to transaction groups,
        ' matching the split in Read/WriteCommandList.
        Dim bOnlineParameters As Boolean = aOrder.IsComplete
        If bOnlineParameters Then
            CancelPendingOnlineParameters(aOrder)
        Else
            CancelPendingTransGroup(aOrder)
        End If
    End Sub


#End Region

#Region " IDTMServer implementation "

    ''' <summary>
    ''' The function sets the specified configuration to the server
    ''' </summary>
    ''' <param name="aConfigFile">The configuration of the DTM-Server</param>
    Public Function SetConfig(ByVal aConfigFile As CDtmConfigFile) As Boolean
        ' set configuration to this server
        Dim aDtmMirror As CDtmMirror = DtmMirror
        ' The user level comes from the runtime's current user role; the root mirror and each
        ' sub-server's mirror get the same level and validation setting.
        aDtmMirror.SetUserLevelFromUserRole(CType(CDtmMirror.FDTUserRoleToGUIUserRole(RtContext.UserInformation), Integer))
        ' Validation is suppressed only if the configuration says so; the default is False.
        aDtmMirror.SuppressValidation = CBool(aConfigFile.GetConfigValue("Model.SuppressValidation", False))

        ' set configuration to sub devices

        For Each aDtmServer As CDtmServer In GetSubServers()
            aDtmMirror = aDtmServer.DtmMirror
            aDtmMirror.SetUserLevelFromUserRole(CType(CDtmMirror.FDTUserRoleToGUIUserRole(RtContext.UserInformation), Integer))
            aDtmMirror.SuppressValidation = CBool(aConfigFile.GetConfigValue("Model.SuppressValidation", False))
        Next
    End Function

    ''' <summary>
    ''' The function reads all appropriate variables for the device
    ''' </summary>
    ''' <param name="aPropBag">The property bag, to read the variables from</param>
    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
        ' Returns without changes when there is no mirror; a successful load marks the instance
        ' data set as loaded.
        Dim aDtmMirror As CDtmMirror = DtmMirror
        If aDtmMirror Is Nothing Then Exit Sub
        aDtmMirror.ReadFromPropBag(aPropBag)
        InstanceDataSetLoaded = True
    End Sub

    ''' <summary>
    ''' The function writes all appropriate variables.
    ''' </summary>
    ''' <param name="aPropBag">The property bag to write the variables to</param>
    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)
        Dim aDtmMirror As CDtmMirror = DtmMirror
        If aDtmMirror Is Nothing Then Exit Sub
        aDtmMirror.WriteToPropBag(aPropBag)
        ' After saving, the data no longer counts as loaded from the device but the instance data
        ' set does count as loaded.
        ParameterLoadedFromDevice = False
        InstanceDataSetLoaded = True
    End Sub


    ''' <summary>
    ''' Assign before transactions start; until then GUI events are dropped.
    ''' </summary>
    Public Sub SetGUIObserver(ByVal aGUIObserver As Remoting.CDtmGUIObserver)
        m_GuiObserver = aGUIObserver
    End Sub

    Public Overrides Function SetLanguage(ByVal anLCID As Integer) As Boolean
        ' The lock keeps queries from using the model while the language switches; closing forces
        ' the next GetOpenedModelBase to rebuild with the new LCID.
        SyncLock m_CachedModelBase.SyncObject
            m_CachedModelBase.CloseModelBase()
            ' Execute set language for server
            m_CurrentLanguage = anLCID
        End SyncLock
        Return MyBase.SetLanguage(anLCID)
    End Function

    ''' <summary>
    ''' Returns each requested key with its main-table value, or an empty table if there is no main
    ''' table. A key repeated in astrKeys makes Hashtable.Add throw.
    ''' </summary>
    Public Function GetMainTableValuesByKeys(ByVal ParamArray astrKeys() As String) As Hashtable
        GetMainTableValuesByKeys = New Hashtable
        Dim aDtmTable As CMainDependTable = DtmMirror.MainDependTable
        If aDtmTable Is Nothing Then Exit Function
        Dim strValue As String, strKey As String
        For Each strKey In astrKeys
            strValue = aDtmTable.GetItem(strKey)
            GetMainTableValuesByKeys.Add(strKey, strValue)
        Next strKey
    End Function

    ''' <summary>
    ''' Returns Nothing when no model base can be opened or the table cannot be opened. Otherwise
    ''' each key maps to its value in aColumn, and a repeated key makes Add throw.
    ''' </summary>
    Public Function GetTableEntriesByKeys(ByVal aTableName As String, ByVal aKeys() As String, ByVal aColumn As String) As Hashtable
        SyncLock m_CachedModelBase.SyncObject
            Dim modelBase As CModelBase = m_CachedModelBase.GetOpenedModelBase
            If modelBase Is Nothing OrElse Not modelBase.IsOpen Then Return Nothing
            Dim strValue As String
            Dim ht As Hashtable = Nothing
            Dim aDtmTable As New CDtmTable
            If aDtmTable.TryOpen(modelBase.ModelDatabase, aTableName) Then
                ht = New Hashtable
                For i As Integer = 0 To aKeys.Length - 1
                    strValue = aDtmTable.GetEntryByKey(aKeys(i), aColumn)
                    ht.Add(aKeys(i), strValue)
                Next
            End If
            Return ht
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns Nothing when no model base is available and an empty string when the version table
    ''' is missing; otherwise the value left in strValue by GetVersionString.
    ''' </summary>
    Public Function GetVersionEntry(ByVal astrColumn As String) As String
        SyncLock m_CachedModelBase.SyncObject
            Dim modelBase As CModelBase = m_CachedModelBase.GetOpenedModelBase
            If modelBase Is Nothing OrElse Not modelBase.IsOpen Then Return Nothing
            Dim strValue As String = String.Empty
            If Not modelBase.Open Then Return String.Empty

            Dim modelDB As CZenvitecModelDatabase = CType(modelBase.ModelDatabase, CZenvitecModelDatabase)
            Dim table As CZenvitecVersionTable = modelDB.Database.GetThisVersionTable()
            If table Is Nothing Then Return String.Empty
            table.GetVersionString(astrColumn, strValue)
            Return strValue
        End SyncLock
    End Function


    ''' <summary>
    ''' Flag values tested with And against the configured FDT.AutoSaveRequest levels.
    ''' </summary>
    <Flags()> _
    Public Enum AutoSaveRequestLevels
        None = 0
        UpDownLoad = 4
    End Enum


    ''' <summary>
    ''' Saves only when the configured levels include the requested one: with levels 4 and a request
    ''' of UpDownLoad (4), 4 And 4 is non-zero, so it continues. With levels 0 it returns False.
    ''' With no environment, the configuration check is skipped.
    ''' </summary>
    Public Function DoSaveRequest(ByVal aRequestedBy As AutoSaveRequestLevels) As Boolean
        Dim environment As CDtmAppEnvironment = CType(DtmMirror.Environment, CDtmAppEnvironment)
        If Not environment Is Nothing Then
            Dim levels As AutoSaveRequestLevels = CType(environment.GetConfigValue("FDT.AutoSaveRequest", AutoSaveRequestLevels.None), AutoSaveRequestLevels)
            If levels = AutoSaveRequestLevels.None OrElse ((levels And aRequestedBy) = AutoSaveRequestLevels.None) Then Return False
        End If
        Select Case aRequestedBy
            Case AutoSaveRequestLevels.None
                ' Nothing in a Boolean function yields False, so a request with level None never
                ' saves.
                Return Nothing
            Case Else
                Return DoSaveRequest()
        End Select
    End Function


    Public Function DoSaveRequest() As Boolean
        ' Only the root server asks the container to save; a sub-server returns False.
        If IsSubserver Then Return Nothing
        Return RtContext.FDTContainer.SaveRequest(RtContext.SystemTag)
    End Function

    ''' <summary>
    ''' Raises ParameterStateChanged only when the stored value actually changes, so repeated sets
    ''' cause no extra events.
    ''' </summary>
    Public WriteOnly Property ParameterLoadedFromDevice() As Boolean
        Set(ByVal Value As Boolean)
            With m_DtmServerContext.DtmDataState
                If .LoadedfromDevice = Value Then Exit Property
                .LoadedfromDevice = Value
                GUIEvent(IGUIObserver.GuiManEventType.ParameterStateChanged)
            End With
        End Set
    End Property

    ''' <summary>
    ''' Raises DataSetLoadedStateChanged only on an actual change.
    ''' </summary>
    Public WriteOnly Property InstanceDataSetLoaded() As Boolean
        Set(ByVal Value As Boolean)
            With m_DtmServerContext.DtmDataState
                If .InstanceDataSetLoaded = Value Then Exit Property
                .InstanceDataSetLoaded = Value
                GUIEvent(IGUIObserver.GuiManEventType.DataSetLoadedStateChanged)
            End With
        End Set
    End Property

    Public Function GetRootNode() As IGUINavigationNode
        Dim aDtmMirror As CDtmMirror = DtmMirror
        ' Without a mirror, Exit Function returns Nothing.
        If aDtmMirror Is Nothing Then Exit Function
        Return aDtmMirror.GetRootGroup()
    End Function

    Public Function GetNode(ByVal aNodeId As String) As IGUINavigationNode
        Dim aDtmMirror As CDtmMirror = DtmMirror
        If aDtmMirror Is Nothing Then Exit Function
        Return aDtmMirror.GetGroup(aNodeId)
    End Function

    Public Function Startup(ByVal aDtmInit As CRTDtmInit) As Boolean
        ' Version data for the model base and fresh transaction tables are set before the base
        ' startup, so both are ready for any later transaction.
        m_VersionDesc = New CVersionDesc(aDtmInit.DeviceVersion, aDtmInit.ManufacturerId, aDtmInit.DeviceTypeId, aDtmInit.SubDeviceType)
        m_TransGroups = New Hashtable
        m_ClientTransactions = New Hashtable
        Return MyBase.Startup()
    End Function


    Public Function GetParameters() As ArrayList
        Return DtmMirror.GetParameters("_PARAMETER")
    End Function

    Public Function GetParameter(ByVal aName As String) As CDtmParameter
        Return CType(DtmMirror.GetParameter(aName), CDtmParameter)
    End Function


    Public Function IsReferencedMainParameter(ByVal aName As String) As Boolean
        Return DtmMirror.IsReferencedMainParameter(aName)
    End Function

    Public Function CancelReadWrite(ByVal aInvokeId As String) As Boolean
        Return DtmMirror.CancelTransaction(aInvokeId)
    End Function

    Public Function ReadDeviceStatus(ByVal aInvokeId As String, ByVal listener As IRTProgress) As Boolean
        ' A duplicate id is refused. The entry is added before the diagnosis starts so the done
        ' hook finds it, and removed again if the start fails.
        If m_ClientTransactions.ContainsKey(aInvokeId) Then Return False
        Dim clientTransaction As CClientTransaction = New CClientTransaction(aInvokeId, listener)
        m_ClientTransactions.Add(aInvokeId, clientTransaction)
        Dim success As Boolean = CType(Mirror, CMirror).DoOnlineDiagnosis(aInvokeId)

        If Not success Then m_ClientTransactions.Remove(aInvokeId)
        Return success
    End Function

    ''' <summary>
    ''' Selects the named parameters and reads or writes them under the caller's invoke id. The
    ''' audit text is kept on the client transaction for ExecuteTransGroup. The entry is removed if
    ''' the mirror refuses to start.
    ''' </summary>
    Public Function TriggerReadWrite(ByVal aInvokeId As String, ByVal aParameters() As String, ByVal abWrite As Boolean, ByVal aAuditTrailText As String, ByVal listener As IRTProgress) As Boolean
        If m_ClientTransactions.ContainsKey(aInvokeId) Then Return False
        Dim clientTransaction As CClientTransaction = New CClientTransaction(aInvokeId, listener)
        clientTransaction.AuditTrailText = aAuditTrailText
        m_ClientTransactions.Add(aInvokeId, clientTransaction)

        Dim condition As CProcessSelectFromNamesCondition = New CProcessSelectFromNamesCondition(aParameters)
        Dim tagList As CProcessTagList = DtmMirror.SelectParameters(condition)

        Dim success As Boolean = False
        If abWrite Then
            ' DTM Api compatibility
            ' At this time no event from date changed is fired
            ' Write triggers also no date changed events.
            ' A date changed event is always fired by a complete parameter upload
            success = DtmMirror.WriteParamList(aInvokeId, tagList)
        Else
            success = DtmMirror.ReadParamList(aInvokeId, tagList)
        End If
        If Not success Then m_ClientTransactions.Remove(aInvokeId)
        Return success
    End Function

    ''' <summary>
    ''' The attribute DtmMirror reflects the DTM mirror
    ''' </summary>
    Public ReadOnly Property DtmMirror() As CDtmMirror
        Get
            DtmMirror = CType(MyBase.Mirror, CDtmMirror)
        End Get
    End Property

    ''' <summary>
    ''' The attribute CommunicationModule reflects the Communication module
    ''' </summary>
    Public ReadOnly Property CommunicationModule() As CCommunicationModule
        Get
            CommunicationModule = m_ComModule
        End Get
    End Property

    ''' <summary>
    ''' The attribute DtmServerContext reflects the DTM server context
    ''' </summary>
    Public ReadOnly Property DtmServerContext() As CDtmServerContext
        Get
            DtmServerContext = m_DtmServerContext
        End Get
    End Property

    ''' <summary>
    ''' aExtraData is the command list passed with the request, and a call without it is ignored.
    ''' The percent is stored on the list. Group lists also update the GUIs, and a registered client
    ''' gets the percent under its own invoke id.
    ''' </summary>
    Public Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object) Implements IRTProgress.OnProcessProgress
        If aExtraData Is Nothing Then Exit Sub
        Dim aCommandList As CAsyncCommandList = DirectCast(aExtraData, CAsyncCommandList)
        aCommandList.Progress = aPercent
        ' check for cyclic transaction
        If Not aCommandList.IsComplete Then
            Dim aProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aCommandList.Order.Progress)
            GuiProcessProgress(aInvokeId, aPercent, aProgress.IsCyclic)
        End If
        If m_ClientTransactions.ContainsKey(aCommandList.ClientInvokeId) Then
            Dim clientTransaction As CClientTransaction = DirectCast(m_ClientTransactions.Item(aCommandList.ClientInvokeId), CClientTransaction)
            clientTransaction.Client.OnProcessProgress(aCommandList.ClientInvokeId, aPercent, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Routes by the same complete or group split used when the list was started; exceptions are
    ''' reported and not passed back to the runtime.
    ''' </summary>
    Public Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object) Implements IRTProgress.OnProcessFinished
        With m_DtmServerContext.Tracer
            .EnterMethod(Reflection.MethodInfo.GetCurrentMethod, aInvokeId, aExtraData)
            Try
                Dim aAsyncCommandList As CAsyncCommandList = DirectCast(aExtraData, CAsyncCommandList)
                If aAsyncCommandList.IsComplete Then
                    OnOnlineParametersFinished(aInvokeId, aAsyncCommandList)
                Else
                    OnTransGroupFinished(aInvokeId, aAsyncCommandList)
                End If
            Catch exc As Exception
                m_DtmServerContext.Tracer.ReportException(exc)
            Finally
                m_DtmServerContext.Tracer.LeaveMethod()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Builds a validated command list for the path, marks its order submitted and waiting, and
    ''' starts an online download or upload under the caller's id. The validate flag comes from the
    ''' order. A refused request completes the list with a communication error and resets the GUI
    ''' counter.
    ''' </summary>
    Public Function TriggerUpDownload(ByVal astrInvokeId As String, ByVal astrParameterPath As String, ByVal abDownload As Boolean) As Boolean
        Dim aCommandList As CAsyncCommandList = Nothing
        If abDownload Then
            aCommandList = GetWriteValidatedCommandList(astrInvokeId, astrParameterPath, True)
        Else
            aCommandList = GetReadValidatedCommandList(astrInvokeId, astrParameterPath, True)
        End If
        If aCommandList Is Nothing Then Return False

        Dim bValidate As Boolean = Not (aCommandList.Order.ValidateType = COrder.eValidateType.voNone)

        aCommandList.Order.SetSubmitted()
        aCommandList.Order.SetWaitProcessed()

        SetGuiCommInProgress()
        Dim transCmdList As IRTCommandList = New CDtmCommandList(aCommandList, CommunicationModule, DtmMirror, RtContext)

        If abDownload Then
            If RtContext.OnlineParameters.DownloadRequest(astrInvokeId, transCmdList, bValidate, True, Me, aCommandList) Then
                Return True
            End If
        Else
            If RtContext.OnlineParameters.UploadRequest(astrInvokeId, transCmdList, bValidate, True, Me, aCommandList) Then
                Return True
            End If
        End If
        ExecuteCompleted(aCommandList, CCommandList.eTransResult.eComError)
        ResetGuiCommInProgress()
    End Function

    Public Function CancelUpDownload(ByVal astrInvokeId As String) As Boolean
        ' Uses the same invoke id that was passed to TriggerUpDownload.
        Return RtContext.OnlineParameters.CancelUpDownload(astrInvokeId)
    End Function

#End Region

#Region " IGUIDataServer members "

#Region " IGUIDataServer members "

    ''' <summary>
    ''' Always in-process for GUIs.
    ''' </summary>
    Public ReadOnly Property IsRemote() As Boolean Implements IGUIDataServer.IsRemote
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Returns this server for an empty function name, a function call that is not online, or when
    ''' the base reports Guid.Empty. Otherwise it returns the sub-server stored under the new
    ''' instance GUID.
    ''' </summary>
    Public Overloads Function StartSubServer(ByVal astrFunction As String) As IGUIDataServer Implements IGUIDataServer.StartSubServer
        If astrFunction = String.Empty Then Return Me
        Dim aFunctionCall As CDtmFunctionCall = New CDtmFunctionCall(RtContext, astrFunction)
        If Not aFunctionCall.IsOnline Then Return Me
        Dim aInstanceGuid As Guid = MyBase.StartSubServer(New CSelectConditionSet)
        If aInstanceGuid.Equals(Guid.Empty) Then  'Server was allready raised?
            Return Me
        End If
        Dim aRetServer As CDtmServer = CType(GetSubServer(aInstanceGuid), CDtmServer)
        Return aRetServer

    End Function

    ''' <summary>
    ''' A trigger is registered for every context. The control-property context stops there, and
    ''' every other context also registers the GUI with the shared observer.
    ''' </summary>
    Private Function RegisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean Implements IGUIDataServer.RegisterGuiObserver
        Dim aTrigger As CDtmTrigger = New CDtmTrigger(aGuiObserver)
        RegisterGlobalUpdate(anContext, aTrigger)
        If anContext = IGUIObserver.eControlingContext.CtxControlProperty Then Return True 'Kine Triggers needed, only DTMEvents()
        Return m_GuiObserver.Register(aGuiObserver)
    End Function

    ''' <summary>
    ''' Mirrors RegisterGuiObserver so each registration is undone through the same two steps.
    ''' </summary>
    Private Function DeregisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean Implements IGUIDataServer.DeregisterGuiObserver
        Dim aTrigger As CDtmTrigger = New CDtmTrigger(aGuiObserver)
        DeregisterGlobalUpdate(anContext, aTrigger)
        If anContext = IGUIObserver.eControlingContext.CtxControlProperty Then Return True 'Kine Triggers needed, only DTMEvents()
        Return m_GuiObserver.Deregister(aGuiObserver)
    End Function


    Public ReadOnly Property RegisteredGuiCount() As Integer Implements IGUIDataServer.RegisteredGuiCount
        Get
            Return m_GuiObserver.RegisteredGuiCount
        End Get
    End Property

    Private ReadOnly Property IGUIDataServer_Mirror() As IGUIMirror Implements IGUIDataServer.Mirror
        Get
            Return DtmMirror
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the base so GUIs read dictionary text through the server.
    ''' </summary>
    Private Function IGUIDataServer_GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String() Implements IGUIDataServer.GetDictionaryTexts
        Return MyBase.GetDictionaryTexts(astrDictionary, astrKeys)
    End Function

    Private Function IGUIDataServer_GetLanguageText(ByVal astrKey As String) As String Implements IGUIDataServer.GetLanguageText
        Return MyBase.GetLanguageText(astrKey)
    End Function

    Private Function GetTableEntries(ByVal astrTableName As String) As Hashtable Implements IGUIDataServer.GetTableEntries
        GetTableEntries = GetDtmCommonTableEntries(astrTableName)
    End Function

    Private Function IGUIDataServer_GetMainTableEntries() As Hashtable Implements IGUIDataServer.GetMainTableEntries
        Return GetMainTableEntries()
    End Function

    Private Function IGUIDataServer_GetHelpMenuEntries() As Hashtable Implements IGUIDataServer.GetHelpMenuEntries
        Return GetHelpMenuEntries()
    End Function

    ''' <summary>
    ''' Returns a data object that supports all supported application properties.
    ''' See: IGUIApplicationArea
    ''' </summary>
    Private ReadOnly Property ApplicationData() As IGUIApplicationArea Implements IGUIDataServer.ApplicationData
        Get
            ' Builds the icon id to absolute path map from the icon table; icons whose file is
            ' missing are left out, and ShowInvisibleParameter defaults to False.
            Dim strIcon As String
            Dim strPath As String
            Dim bShowInvisibleParameter As Boolean

            Dim HTIconItems As Hashtable
            Dim ApplicationArea As New Hashtable
            Dim strIconId As String

            ' Read icon list out of MAINTABLE
            HTIconItems = GetIconList()
            If Not HTIconItems Is Nothing Then
                'Loop through the icons
                For Each strIconId In HTIconItems.Keys
                    'store relative path to image file in strPath
                    strIcon = CStr(HTIconItems(strIconId))
                    strPath = GetTableIconPath(strIcon, strIcon, "ICONLIST")
                    If strPath <> String.Empty Then ApplicationArea.Add(strIconId, strPath)
                Next strIconId
            End If

            With DtmMirror
                bShowInvisibleParameter = .Environment.GetConfigValue("GUI.ShowInvisibleParameter", False)
            End With

            Return New CGUIApplicationData(ApplicationArea, bShowInvisibleParameter)

        End Get

    End Property

    ''' <summary>
    ''' Returns a data object that supports all supported identification properties.
    ''' See: IGUIIdentificationData
    ''' </summary>
    Private ReadOnly Property IdentificationData() As IGUIIdentificationData Implements IGUIDataServer.IdentificationData
        Get
            ' Image keys become existing absolute file paths, URL keys are kept only if they use
            ' http, and the info line is passed raw. Without a main table every value stays empty.
            Dim htMainTableInfo As Hashtable = GetMainTableValuesByKeys("COMPANY_IMAGE", "DEVICE_IMAGE", "COMPANY_IMAGE_URL", "DEVICE_IMAGE_URL", "ADDITIONAL_INFO_LINE")
            Dim imgCompany As String = String.Empty
            Dim imgDevice As String = String.Empty
            Dim imgCompanyUrl As String = String.Empty
            Dim imgDeviceUrl As String = String.Empty
            Dim imgAdditionalInfoLine As String = String.Empty
            If Not htMainTableInfo Is Nothing Then
                If htMainTableInfo.Contains("COMPANY_IMAGE") Then
                    imgCompany = GetTableImagePath(CStr(htMainTableInfo("COMPANY_IMAGE")), "COMPANY_IMAGE", "Maintable")
                End If
                If htMainTableInfo.Contains("DEVICE_IMAGE") Then
                    imgDevice = GetTableImagePath(CStr(htMainTableInfo("DEVICE_IMAGE")), "DEVICE_IMAGE", "Maintable")
                End If
                If htMainTableInfo.Contains("COMPANY_IMAGE_URL") Then
                    imgCompanyUrl = GetTableImageUrlPath(CStr(htMainTableInfo("COMPANY_IMAGE_URL")), "COMPANY_IMAGE_URL", "Maintable")
                End If
                If htMainTableInfo.Contains("DEVICE_IMAGE_URL") Then
                    imgDeviceUrl = GetTableImageUrlPath(CStr(htMainTableInfo("DEVICE_IMAGE_URL")), "DEVICE_IMAGE_URL", "Maintable")
                End If
                If htMainTableInfo.Contains("ADDITIONAL_INFO_LINE") Then
                    imgAdditionalInfoLine = CStr(htMainTableInfo("ADDITIONAL_INFO_LINE"))
                End If
            End If
            Return New CGUIIdentificationData(RtContext.DtmDeviceInfo.DeviceName, _
                RtContext.DtmDeviceInfo.DeviceDescriptor, _
                imgAdditionalInfoLine, _
                imgCompany, _
                imgDevice, _
                imgCompanyUrl, _
                imgDeviceUrl)
        End Get
    End Property

    ''' <summary>
    ''' Six data-source states count as a device data source; any other state returns False.
    ''' </summary>
    Private Function IsDeviceDataSource() As Boolean Implements IGUIDataServer.IsDeviceDataSource
        Dim aDataSourceStates As DataSourceStates = CType(m_DtmServerContext.DtmDataState.DataSourceState, DataSourceStates)
        Select Case aDataSourceStates
            Case DataSourceStates.DataSourceDevice, DataSourceStates.DataSourceApplication, _
                 DataSourceStates.DataSetLoadedFromDevice, DataSourceStates.DataSetLoadedFromApplication, _
                 DataSourceStates.ParameterLoadedFromDevice, DataSourceStates.ParameterLoadedFromApplication
                Return True
        End Select
        Return False
    End Function

    Private ReadOnly Property Communicator() As IGUICommunicator Implements IGUIDataServer.Communicator
        Get
            Communicator = m_DtmServerContext.DtmCommunicator
        End Get
    End Property

    Private ReadOnly Property DataState() As IGUIDataState Implements IGUIDataServer.DataState
        Get
            DataState = m_DtmServerContext.DtmDataState
        End Get
    End Property

    Private ReadOnly Property DeviceState() As Integer Implements IGUIDataServer.DeviceState
        Get
            Return DtmMirror.GetDeviceDiagnosisState
        End Get
    End Property

    Private Function GetFunctionCall(ByVal astrFunctionCall As String) As IGUIFunctionCall Implements IGUIDataServer.GetFunctionCall
        Return New CDtmFunctionCall(RtContext, astrFunctionCall)
    End Function

    ''' <summary>
    ''' The persist state always becomes Modified. The data set state becomes ValidateModified if
    ''' the function's root group has invalid modifications, otherwise DownloadModified if it has
    ''' valid ones. A state of ValidateModified drops to DownloadModified once the whole root group
    ''' has no invalid modifications left.
    ''' </summary>
    Private Function SetDataSetModified(ByVal astrFuncId As String) As Boolean Implements IGUIDataServer.SetDataSetModified
        Dim bValidateModified As Boolean
        Dim bDownloadModified As Boolean
        Dim aRootGroup As IGUINavigationNode = DtmMirror.GetRootGroupOfFunction(astrFuncId)
        Dim userLevel As Integer = DtmMirror.UserLevel
        bValidateModified = aRootGroup.IsInvalidModified(True, userLevel)
        bDownloadModified = aRootGroup.IsValidModified(True, userLevel)
        With m_DtmServerContext.DtmDataState
            .DataPersistState = IRTPersist.RTDataPersistState.Modified
            If bValidateModified Then
                .DataSetState = CRTDtmDataState.RTDtmDataSetState.ValidateModified
            ElseIf bDownloadModified Then
                .DataSetState = CRTDtmDataState.RTDtmDataSetState.DownloadModified
            ElseIf .DataSetState = CRTDtmDataState.RTDtmDataSetState.ValidateModified AndAlso Not DtmMirror.GetRootGroup.IsInvalidModified(True, userLevel, False) Then
                .DataSetState = CRTDtmDataState.RTDtmDataSetState.DownloadModified
            End If
        End With
    End Function

    ''' <summary>
    ''' Exceptions from OnTerminateGUI are only reported, so the container is still told the
    ''' application closed, and the result is True.
    ''' </summary>
    Private Function IGUIDataServer_OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.OnTerminateGUI
        Try
            OnTerminateGUI()
        Catch exc As Exception
            m_DtmServerContext.Tracer.ReportException(exc, Reflection.MethodBase.GetCurrentMethod)
        End Try
        RtContext.FDTContainer.OnApplicationClosed(astrInvokeId)
        Return True
    End Function

    Private Function IGUIDataServer_DoSaveRequest() As Boolean Implements IGUIDataServer.DoSaveRequest
        Return DoSaveRequest()
    End Function

    Private Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.CloseActiveXControlRequest
        Return RtContext.FDTContainer.CloseActiveXControlRequest(astrInvokeId)
    End Function


#End Region

#Region " IGUIObserver members "



    ''' <summary>
    ''' Returns False while no observer is set; otherwise it returns the observer's result.
    ''' </summary>
    Public Function GUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean Implements IGUIObserver.GUIEvent
        If m_GuiObserver Is Nothing Then Return False
        GUIEvent = m_GuiObserver.GUIEvent(aEvent, aEventParameter)
    End Function

    Public ReadOnly Property InvokeId() As String Implements IGUIObserver.InvokeId
        Get
            ' An empty id, so this server never matches a client id in the Done dispatch of
            ' ExecuteCompleted.
            InvokeId = String.Empty
        End Get
    End Property

    Public Function Release() As Integer Implements IGUIObserver.Release
        Return 0
    End Function


#End Region


#Region " FDT ARCHIVING ----------------------------------------------------------- "



    ''' <summary>
    ''' Data set changed
    ''' </summary>
    Private Sub OnDataSetChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Each data set change signalled by the context reaches the GUIs as a loaded-state change.
        GUIEvent(IGUIObserver.GuiManEventType.DataSetLoadedStateChanged)
    End Sub


#End Region

#End Region

End Class
