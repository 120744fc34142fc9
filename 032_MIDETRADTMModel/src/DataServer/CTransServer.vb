' Implements an abstract transaction server that turns the ICommunication read and write requests
' into process orders and command lists, and reports results back as events. Request methods build
' a statement and pass it to ExecuteAsyncGroup. That method hands it to the mirror with
' PrivateFunctionReadCallback or PrivateFunctionWriteCallback, which move the call onto the invoke
' control's thread and raise CreateEventStream followed by one event per item. Process orders go
' through ExecuteProcessOrder and ExecuteCommandList, which register each running list in
' m_CurrentExecuted until ExecuteCompleted removes it. StartCommunication must succeed before
' openConnection or OnDoTransaction will do anything, and Shutdown waits on the transaction
' counter that the device provider callbacks keep up to date.
Imports System.Windows.Forms

Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions

Namespace DataServer

  Public MustInherit Class CTransServer
    Inherits CVirtualTransServer
    Implements ICommunication
    Implements ICommunicationRemote
    Implements IDependParseProvider
    Implements IDeviceProvider

#Region "Private Vars"
    ''' <summary>
    ''' The state starts as csNotConnected, becomes csConnected in StartCommunication or the copy
    ''' constructor, and becomes csVirtual after StopCommunication; it never returns to
    ''' csNotConnected.
    ''' </summary>
    Public Enum eConnectState
      csNotConnected
      csVirtual
      csConnected
    End Enum
    Private m_ConnectState As eConnectState = eConnectState.csNotConnected

    ''' <summary>
    ''' Exists only while connected: StartCommunication and the copy constructor create it, and
    ''' StopCommunication clears it. Code that uses it checks m_ConnectState first.
    ''' </summary>
    Private m_ProgressManager As CProgressManager = Nothing


    ''' <summary>
    ''' Maps ServerInvokeId to the CAsyncCommandList that is running, from ExecuteCommandList until
    ''' ExecuteCompleted. CancelTransaction, abortAllAsync and Shutdown read it. Hashtable.Add
    ''' throws if the same id is added twice.
    ''' </summary>
    Private m_CurrentExecuted As New Hashtable
    ''' <summary>
    ''' Incremented by OnDoTransaction and decremented by OnTransactionDone through Interlocked,
    ''' because those calls can come from other threads. Shutdown polls this count.
    ''' </summary>
    Private m_nRunningTransactions As Integer = 0

    ''' <summary>
    ''' Set only when SetLanguage runs before a mirror exists; otherwise it is Nothing and text
    ''' lookups go through the mirror.
    ''' </summary>
    Private m_LanguageTable As CLanguageTable = Nothing
    Private m_Environment As CAppEnvironment = Nothing

    ''' <summary>
    ''' When set, callbacks that arrive on another thread are marshalled to this control's thread
    ''' before events are raised.
    ''' </summary>
    Private m_ICSyncControl As Control = Nothing
    ''' <summary>
    ''' Holds the validation mode chosen in openConnection. The value one is used up by the next
    ''' ExecuteAsyncGroup call, and closeConnection resets it to all.
    ''' </summary>
    Private m_nValidateType As TValidateType = TValidateType.all

    ''' <summary>
    ''' When this is Nothing, ReadProcessOrder and WriteProcessOrder fall back to the base class,
    ''' and ExecuteCommandList cancels every list it receives.
    ''' </summary>
    Protected m_ComModule As CZenvitecCommunicationModule = Nothing
    Protected m_ChannelModule As CZenvitecChannelModule = Nothing

#End Region

#Region "Constructors"
    Protected Sub New()
    End Sub

    Protected Sub New(ByVal aEnvironment As CAppEnvironment)
      m_Environment = aEnvironment
    End Sub

    ''' <summary>
    ''' The environment is cloned with this server as its owner. A connected source shares its
    ''' communication module with the copy, and the copy gets its own progress manager; a source in
    ''' any other state leaves the copy at csNotConnected.
    ''' </summary>
    Protected Sub New(ByVal aServer As CTransServer)
      MyBase.New(aServer, False)
      m_Environment = aServer.m_Environment.Clone(Me)
      If aServer.m_ConnectState = eConnectState.csConnected Then
        m_ConnectState = eConnectState.csConnected
        m_ComModule = aServer.m_ComModule
        m_ProgressManager = New CProgressManager
      End If
    End Sub

#End Region

#Region "Expose Communication methods"
    ''' <summary>
    ''' These events are private but implement the interface events, so subscribers can only attach
    ''' through ICommunication or ICommunicationRemote.
    ''' </summary>
    Private Event ICommunication_WriteAsyncEvent As CommunicationResultEventHandler Implements ICommunication.WriteAsyncEvent
    Private Event ICommunication_OnDisconnect As ICommunicationRemote.OnDisconnectEventHandler Implements ICommunicationRemote.OnDisconnect
    Private Event ICommunication_ErrorAsyncEvent As CommunicationResultEventHandler Implements ICommunication.ErrorAsyncEvent
    Private Event ICommunication_ReadAsyncEvent As ReadResultEventHandler Implements ICommunication.ReadAsyncEvent
    Private Event ICommunication_CreateEventStream As ICommunicationRemote.CreateEventStreamEventHandler Implements ICommunicationRemote.CreateEventStream

#End Region

#Region "Private functions"
    ''' <summary>
    ''' Raises one error event per item. An exception from a handler is logged, and the loop goes on
    ''' so the later items are still delivered; a Nothing array raises nothing.
    ''' </summary>
    Private Sub RaiseErrorEvents(ByVal aItems() As ICommunicationItemEventArgs)
      Dim aEventItem As ICommunicationItemEventArgs
      Dim nIndex As Integer

      If aItems Is Nothing Then Return
      For nIndex = 0 To aItems.Length - 1
        aEventItem = aItems(nIndex)
        Try
          RaiseEvent ICommunication_ErrorAsyncEvent(aEventItem)
        Catch ex As Exception
          CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try
      Next
    End Sub

    ''' <summary>
    ''' Same contract as RaiseErrorEvents, but for write results.
    ''' </summary>
    Private Sub RaiseWriteEvents(ByVal aItems() As ICommunicationItemEventArgs)
      Dim aEventItem As ICommunicationItemEventArgs
      Dim nIndex As Integer

      If aItems Is Nothing Then Return
      For nIndex = 0 To aItems.Length - 1
        aEventItem = aItems(nIndex)
        Try
          RaiseEvent ICommunication_WriteAsyncEvent(aEventItem)
        Catch ex As Exception
          CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try
      Next
    End Sub

    ''' <summary>
    ''' Same contract as RaiseErrorEvents, but for read results.
    ''' </summary>
    Private Sub RaiseReadEvents(ByVal aItems() As IReadItemEventArgs)
      Dim aEventItem As IReadItemEventArgs
      Dim nIndex As Integer

      If aItems Is Nothing Then Return
      For nIndex = 0 To aItems.Length - 1
        aEventItem = aItems(nIndex)
        Try
          RaiseEvent ICommunication_ReadAsyncEvent(aEventItem)
        Catch ex As Exception
          CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try
      Next
    End Sub

    ''' <summary>
    ''' A cancelled order produces no events. Otherwise CreateEventStream announces the total first,
    ''' then the read items and then the errors are raised. For example, 3 read items and 1 error
    ''' raise CreateEventStream(4), three read events and one error event. GetReadItems must fill
    ''' both arrays, since their lengths are added.
    ''' </summary>
    Private Function SyncPrivateFunctionReadCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
      Dim aErrorItems() As ICommunicationItemEventArgs = Nothing
      Dim aReadItems() As IReadItemEventArgs = Nothing
      ' Implicit narrowing from CProcessOrder; an order that is not a CCommandOrder throws
      ' InvalidCastException here.
      Dim aCommandOrder As CCommandOrder = aOrder
      Dim nNumOfItems As Integer

      If aOrder.IsCanceled Then Return True
      aCommandOrder.GetReadItems(aReadItems, aErrorItems)
      nNumOfItems = aReadItems.Length + aErrorItems.Length

      If nNumOfItems = 0 Then Return True
      RaiseEvent ICommunication_CreateEventStream(nNumOfItems)
      RaiseReadEvents(aReadItems)
      RaiseErrorEvents(aErrorItems)
      Return True
    End Function

    ''' <summary>
    ''' Control.Invoke runs the sync callback on the control's thread and blocks until it returns.
    ''' When no control is set, or the caller is already on its thread, the callback runs directly.
    ''' </summary>
    Private Function PrivateFunctionReadCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
      If Not m_ICSyncControl Is Nothing Then
        If m_ICSyncControl.InvokeRequired Then
          ' A Static local in an instance method is kept per instance, so the delegate is created
          ' once per server and reused.
          Static aDelegate As New CTransClient.DispatchDelegate(AddressOf SyncPrivateFunctionReadCallback)

          m_ICSyncControl.Invoke(aDelegate, aTransClient, aOrder)
        Else
          SyncPrivateFunctionReadCallback(aTransClient, aOrder)
        End If
      Else
        SyncPrivateFunctionReadCallback(aTransClient, aOrder)
      End If
      Return True
    End Function

    ''' <summary>
    ''' Mirrors the read callback: nothing is raised for a cancelled order or for zero items, and
    ''' the stream count is written items plus errors.
    ''' </summary>
    Private Function SyncPrivateFunctionWriteCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
      Dim aErrorItems() As ICommunicationItemEventArgs = Nothing
      Dim aWriteItems() As ICommunicationItemEventArgs = Nothing
      Dim aCommandOrder As CCommandOrder = aOrder
      Dim nNumOfItems As Integer

      If aOrder.IsCanceled Then Return True
      aCommandOrder.GetWriteItems(aWriteItems, aErrorItems)
      nNumOfItems = aWriteItems.Length + aErrorItems.Length

      If nNumOfItems = 0 Then Return True
      RaiseEvent ICommunication_CreateEventStream(nNumOfItems)
      RaiseWriteEvents(aWriteItems)
      RaiseErrorEvents(aErrorItems)
      Return True
    End Function

    ''' <summary>
    ''' Same marshalling as PrivateFunctionReadCallback, routing to the write handler.
    ''' </summary>
    Private Function PrivateFunctionWriteCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
      If Not m_ICSyncControl Is Nothing Then
        If m_ICSyncControl.InvokeRequired Then
          Static aDelegate As New CTransClient.DispatchDelegate(AddressOf SyncPrivateFunctionWriteCallback)

          m_ICSyncControl.Invoke(aDelegate, aTransClient, aOrder)
        Else
          SyncPrivateFunctionWriteCallback(aTransClient, aOrder)
        End If
      Else
        SyncPrivateFunctionWriteCallback(aTransClient, aOrder)
      End If
      Return True
    End Function

    ''' <summary>
    ''' Asks the communication module for the commands behind the order's transaction ids. With no
    ''' module, a Nothing result or an empty list, the order is cancelled with coNoCommand, anRes
    ''' receives psTError and Nothing is returned. Callers must test for Nothing and then use anRes.
    ''' </summary>
    Private Function CreateAsyncCommandList(ByVal aCmdType As CCommand.eType, _
                                                ByVal aOrder As CProcessOrder, _
                                                ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, _
                                                ByRef anRes As CProcessOrder.eState) As CAsyncCommandList

      Dim aList As CCommandList
      Dim aReadList As CAsyncCommandList
      Dim aTransIdList As CProcessTransIdList

      aTransIdList = aOrder.TransIdList

      aList = Nothing
      If Not m_ComModule Is Nothing Then
        aList = m_ComModule.GetMultiCommands(aTransIdList, aCmdType)
      End If
      If aList Is Nothing OrElse aList.Count = 0 Then
        anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coNoCommand)
        Return Nothing
      End If

      ' CreateFrom can still refuse the list, which is handled as the same no-command
      ' cancellation.
      aReadList = CAsyncCommandList.CreateFrom(aList, aOrder, apCallback)
      If aReadList Is Nothing Then
        anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coNoCommand)
        Return Nothing
      End If
      Return aReadList
    End Function

    ''' <summary>
    ''' If any parameter of the order fails the mirror's validation, the whole order is cancelled
    ''' with coValidateFailed and no commands are built.
    ''' </summary>
    Private Function CreateValidateCommandList(ByVal aCmdType As CCommand.eType, _
                                               ByVal aOrder As CProcessOrder, _
                                               ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, _
                                               ByRef anRes As CProcessOrder.eState) As CAsyncCommandList

      Dim aMirror As CMirror = CType(Mirror, CMirror)
      Dim aList As CProcessTagList

      aList = aMirror.GetValidateFailedParams(aOrder)
      If aList.Count > 0 Then
        anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coValidateFailed)
        Return Nothing
      End If
      ' Once validation passes, the list is built in the direction of the request.
      Return CreateAsyncCommandList(aCmdType, aOrder, apCallback, anRes)

    End Function

    ''' <summary>
    ''' Lines up the request values with the server keys by name. The result has one slot per server
    ''' key, and keys not found among the request keys stay Nothing. For example, request keys
    ''' {A,B}, values {1,2} and server keys {B,C} give {2, Nothing}.
    ''' </summary>
    Private Shared Function SyncRequestServerKeys(ByVal astrRequestKeys() As String, _
                                                  ByVal aRequestValues() As CProcessValue, _
                                                  ByVal astrServerKeys() As String) As CProcessValue()

      Dim aServerValues() As CProcessValue
      Dim nIndex As Integer
      Dim nRKIndex As Integer

      If astrServerKeys Is Nothing Then Return Nothing

      ReDim aServerValues(astrServerKeys.Length - 1)
      For nIndex = 0 To astrServerKeys.Length - 1
        ' Array.IndexOf throws ArgumentNullException if astrRequestKeys is Nothing.
        nRKIndex = Array.IndexOf(astrRequestKeys, astrServerKeys(nIndex))
        If nRKIndex <> -1 Then
          aServerValues(nIndex) = aRequestValues(nRKIndex)
        End If
      Next nIndex
      Return aServerValues
    End Function


#End Region

#Region "Protected functions"
    ''' <summary>
    ''' Called only from openConnection, and only while the state is csConnected.
    ''' </summary>
    Protected MustOverride Function OpenConnection() As Boolean
    Protected MustOverride Sub CloseConnection()


    ' This functions will be executed as a separate thread and the
    ' arguments read by the function will not be changed ;
    ' the args have not to be implemented as synchronized stream handles
    ' The function returns when if all data is read. The answer call back
    ' is transmitted automatically

    Protected Function Startup() As Boolean
      ' The return value is whatever StartThread reports; a failure is traced but not raised.
      CTraceLog.Trace("Starting transactionserver")
      Startup = StartThread()
      If Not Startup Then
        CTraceLog.Trace("Error starting transactionserver")
      End If
    End Function

    ''' <summary>
    ''' Subclasses perform the transfer. Returning False makes ExecuteCommandList report psSError.
    ''' </summary>
    Protected MustOverride Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
    Protected MustOverride Function WriteCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
    Protected MustOverride Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean

    ''' <summary>
    ''' The callback argument is not used here. The mirror performs the cancellation, and the result
    ''' is always psTError.
    ''' </summary>
    Protected Function CancelCommandOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, ByVal anErrorCode As CCommandOrder.eResponseCode) As CProcessOrder.eState
      Dim aMirror As CMirror = CType(Mirror, CMirror)

      aMirror.CancelCommandOrder(aOrder, anErrorCode)
      Return CProcessOrder.eState.psTError
    End Function

    Protected Function CancelCommandList(ByVal aAsyncCommandList As CAsyncCommandList, _
                      ByVal anErrorCode As CCommandOrder.eResponseCode) As CProcessOrder.eState

      Return CancelCommandOrder(aAsyncCommandList.Order, aAsyncCommandList.Callback, anErrorCode)
    End Function

    ''' <summary>
    ''' bRes stays False when there is no module or StartCommunicate fails, and the list is then
    ''' cancelled with coCommError. After a successful start, a failed Read or WriteCommandList
    ''' returns psSError without cancelling the order, and the list stays registered.
    ''' </summary>
    Protected Function ExecuteCommandList(ByVal aAsyncCommandList As CAsyncCommandList) As CProcessOrder.eState
      Dim aOrder As CProcessOrder
      Dim bRes As Boolean

      If Not m_ComModule Is Nothing Then
        bRes = m_ComModule.StartCommunicate(aAsyncCommandList)
      End If

      If bRes Then
        aOrder = aAsyncCommandList.Order
        aOrder.SetWaitProcessed()

        ' Registered before dispatch so that CancelTransaction and abortAllAsync can reach the
        ' list while the subclass works on it.
        m_CurrentExecuted.Add(aAsyncCommandList.ServerInvokeId, aAsyncCommandList)
        If aOrder.IsRead Then
          bRes = ReadCommandList(aAsyncCommandList)
        Else
          bRes = WriteCommandList(aAsyncCommandList)
        End If
        If Not bRes Then
          Return CProcessOrder.eState.psSError
        End If
      End If
      If Not bRes Then
        Return CancelCommandList(aAsyncCommandList, CCommandOrder.eResponseCode.coCommError)
      End If

      ' Signals that the order is now waiting; its outcome is reported later through
      ' ExecuteCompleted.
      Return CProcessOrder.eState.psWCommuication
    End Function

    ''' <summary>
    ''' Any validate type other than vtNone takes the validated path. If building the list fails,
    ''' eState carries the state set by the cancellation.
    ''' </summary>
    Protected Function ExecuteProcessOrder(ByVal aCmdType As CCommand.eType, _
                                           ByVal aOrder As CProcessOrder, _
                                           ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState

      Dim aCommandOrder As COrder = aOrder
      Dim aCommandList As CAsyncCommandList
      Dim eState As CProcessOrder.eState = CProcessOrder.eState.psTError

      aCommandList = Nothing
      If aCommandOrder.ValidateType = COrder.eValidateType.vtNone Then
        aCommandList = CreateAsyncCommandList(aCmdType, aOrder, apCallback, eState)
      Else
        aCommandList = CreateValidateCommandList(aCmdType, aOrder, apCallback, eState)
      End If
      If aCommandList Is Nothing Then
        Return eState
      End If

      Return ExecuteCommandList(aCommandList)
    End Function

    ''' <summary>
    ''' Each request gets a fresh GUID invoke id. If the flow class cannot be built, the response is
    ''' coInvNumOfValues. On any non-success response, a localized error is raised once per server
    ''' key, directly on the calling thread and without a CreateEventStream.
    ''' </summary>
    Protected Sub ExecuteAsyncGroup(ByVal aCmdType As CCommand.eType, ByVal aStatement As CCommandStatement)
      Dim aFlowClass As New CCommandFlowClass
      Dim aResponseCode As CCommandOrder.eResponseCode = CCommandOrder.eResponseCode.coSuccess
      Dim aMirror As CMirror = CType(Mirror, CMirror)
      Dim bValidate As Boolean
      Dim strInvokeId As String

      If aFlowClass.Create(aCmdType, aStatement) Then
        strInvokeId = System.Guid.NewGuid.ToString
        ' With mode one only the first request after openConnection is validated. For example,
        ' openConnection(one) validates the next readAsync, and the mode then drops to none for
        ' the calls that follow.
        bValidate = m_nValidateType <> TValidateType.none
        If m_nValidateType = TValidateType.one Then
          m_nValidateType = TValidateType.none
        End If

        If aCmdType = CCommand.eType.ctRead Then
          aResponseCode = aMirror.ReadCommandFlowClass(strInvokeId, aFlowClass, bValidate, _
                                                      AddressOf PrivateFunctionReadCallback)
        Else
          aResponseCode = aMirror.WriteCommandFlowClass(strInvokeId, aFlowClass, bValidate, _
                                                      AddressOf PrivateFunctionWriteCallback)
        End If
      Else
        aResponseCode = CCommandOrder.eResponseCode.coInvNumOfValues
      End If
      If aResponseCode <> CCommandOrder.eResponseCode.coSuccess Then
        Dim strError As String
        Dim aItemList() As ICommunicationItemEventArgs
        Dim aError As CProcessTagErrorCode

        ' The response code is turned into a dictionary key, so the error text follows the current
        ' language.
        strError = aMirror.GetDictonaryText(CCommandOrder.GetResponseCodeKey(aResponseCode))
        aError = New CProcessTagErrorCode(aResponseCode, CProcessTagErrorCode.eTier.ctCommunication, strError)
        aItemList = CCommunicationItem.CreateFrom(aStatement.ServerKeys, aError)
        RaiseErrorEvents(aItemList)
      End If
    End Sub


    ''' <summary>
    ''' A Nothing trigger returns False without touching the mirror; the same holds for
    ''' DeregisterGlobalUpdate.
    ''' </summary>
    Protected Function RegisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
      If aTrigger Is Nothing Then Return False
      Dim aMirror As CMirror = CType(Mirror, CMirror)

      Return aMirror.RegisterGlobalUpdate(anContext, aTrigger)
    End Function

    Protected Function DeregisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
      If aTrigger Is Nothing Then Return False
      Dim aMirror As CMirror = CType(Mirror, CMirror)

      Return aMirror.DeregisterGlobalUpdate(anContext, aTrigger)
    End Function

    ''' <summary>
    ''' Tells subscribers the connection is gone. Only a subserver then shuts itself down.
    ''' </summary>
    Protected Sub OnTerminateGUI()
      RaiseEvent ICommunication_OnDisconnect(True)
      If IsSubserver Then
        Shutdown()
      End If
    End Sub

    ''' <summary>
    ''' Stops communication on the module, where no module counts as failure, removes the
    ''' registration and enters the order's global action if it has one. It then invokes the list's
    ''' callback and returns True only if everything succeeded and the result is trSuccess.
    ''' </summary>
    Protected Overridable Function ExecuteCompleted(ByVal aAsyncCommandList As CAsyncCommandList, ByVal aResult As CCommandList.eTransResult) As Boolean
      Dim bRes As Boolean
      Dim eAction As CCallContext.eAction
      Dim aIMirrorGlobalData As IMirrorGlobalData

      bRes = False
      If Not m_ComModule Is Nothing Then
        bRes = m_ComModule.StopCommunicate(aAsyncCommandList)
      End If
      ' Hashtable.Remove does nothing when the key is absent, so a list that was never registered
      ' is not an error here.
      m_CurrentExecuted.Remove(aAsyncCommandList.ServerInvokeId)
      eAction = aAsyncCommandList.Order.CurrentAction
      ' An action value other than zero converts to True and means an action is pending; zero
      ' skips the call.
      If eAction Then
        aIMirrorGlobalData = CType(Mirror, CMirror)
        aIMirrorGlobalData.CallContext.EnterGlobalAction(eAction)
      End If
      ' And does not short-circuit, so the callback is invoked even when StopCommunicate failed.
      bRes = bRes And aAsyncCommandList.Invoke(aResult)
      If bRes AndAlso aResult = CCommandList.eTransResult.trSuccess Then
        Return True
      Else
        Return False
      End If
    End Function

#End Region

#Region "Overrides"
    Protected Overrides Function InitASR() As Boolean
      If Not MyBase.InitASR() Then Return False

      Return True
    End Function

    ''' <summary>
    ''' Depends on m_Environment, which Shutdown sets to Nothing at its end.
    ''' </summary>
    Protected Overrides ReadOnly Property EventLog() As LANTAVIA.Libraries.EventLog.IEventLog
      Get
        Return m_Environment.EventLog
      End Get
    End Property

    ''' <summary>
    ''' Orders registered as synchronous, and every order while no module exists, are handled by the
    ''' base class.
    ''' </summary>
    Protected Overrides Function ReadProcessOrder(ByVal aOrder As CProcessOrder, _
                                                    ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState

      If aOrder.IsSyncRegistered OrElse m_ComModule Is Nothing Then
        Return MyBase.ReadProcessOrder(aOrder, apCallback)
      End If
      Return ExecuteProcessOrder(CCommand.eType.ctRead, aOrder, apCallback)
    End Function

    Protected Overrides Function WriteProcessOrder(ByVal aOrder As CProcessOrder, _
                                                   ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState

      If aOrder.IsSyncRegistered OrElse m_ComModule Is Nothing Then
        Return MyBase.WriteProcessOrder(aOrder, apCallback)
      End If
      Return ExecuteProcessOrder(CCommand.eType.ctWrite, aOrder, apCallback)
    End Function

    ''' <summary>
    ''' Hashtable.Item returns Nothing for an unknown id, so unknown or finished transactions are
    ''' ignored. The result is always True.
    ''' </summary>
    Protected Overrides Function CancelTransaction(ByVal astrInvokeId As String) As Boolean
      Dim aAsyncCommandList As CAsyncCommandList

      aAsyncCommandList = m_CurrentExecuted.Item(astrInvokeId)
      If Not aAsyncCommandList Is Nothing Then
        CancelExecutingCommandList(aAsyncCommandList)
      End If
      Return True
    End Function

#End Region

#Region "Internal functions"
    ''' <summary>
    ''' The environment always takes the language id. Without a mirror the table is kept locally for
    ''' the text lookups; with a mirror the mirror takes it and the local copy is cleared, so only
    ''' one source answers.
    ''' </summary>
    Friend Function SetLanguage(ByVal aModelBase As CModelBase) As Boolean
      Dim aLanguageTable As CLanguageTable = aModelBase.LanguageTable
      Dim aMirror As CMirror = CType(Mirror, CMirror)
      ' the private functions of this server read the language from its environment
      m_Environment.Language = aLanguageTable.LanguageId

      If aMirror Is Nothing Then
        m_LanguageTable = aLanguageTable
      Else
        m_LanguageTable = Nothing
        aMirror.SetLanguage(aLanguageTable, IsSubserver)
      End If
      Return True
    End Function

    ''' <summary>
    ''' Does nothing once connected. If the mirror cannot initialise, no state changes; on success
    ''' the module, state, progress manager and environment link are set together.
    ''' </summary>
    Friend Function StartCommunication(ByVal aModelBase As CModelBase, _
                                       ByVal aComBase As CCommunicationBase, _
                                       ByVal aComModule As CZenvitecCommunicationModule) As Boolean

      If m_ConnectState = eConnectState.csConnected Then Return True
      Dim aMirror As CMirror = CType(Mirror, CMirror)
      If Not aMirror.InitCommunication(aModelBase, aComBase, aComModule) Then Return False
      m_ComModule = aComModule
      m_ConnectState = eConnectState.csConnected
      m_ProgressManager = New CProgressManager
      m_Environment.SetCommunication(Me)
      Return True
    End Function

    ''' <summary>
    ''' Runs in every state and leaves csVirtual. After this OnDoTransaction refuses work and the
    ''' module paths fall back to the base class.
    ''' </summary>
    Friend Function StopCommunication() As Boolean
      m_ComModule = Nothing
      m_ConnectState = eConnectState.csVirtual
      m_ProgressManager = Nothing
      Dim aMirror As CMirror = CType(Mirror, CMirror)
      aMirror.ClearCommunication()
      m_Environment.SetCommunication(Nothing)
      Return True
    End Function

#End Region

#Region "Public methods"
    Public ReadOnly Property Environment() As CAppEnvironment
      Get
        Return m_Environment
      End Get
    End Property

    ''' <summary>
    ''' While connected, every registered transaction is cancelled about every 100 ms until the
    ''' running count reaches zero or 5000 ms have been used, which is at most 50 rounds. The keys
    ''' are copied first so the table can change while the loop cancels.
    ''' </summary>
    Public Sub Shutdown()
      Dim nTimeOut As Integer
      Dim aInvokeIds As ArrayList
      Dim strInvokeId As String

      'Wait until all transactions are finished
      If m_ConnectState = eConnectState.csConnected Then
        nTimeOut = 5000
        While (m_nRunningTransactions > 0) And (nTimeOut > 0)
          aInvokeIds = New ArrayList
          aInvokeIds.AddRange(m_CurrentExecuted.Keys)
          For Each strInvokeId In aInvokeIds
            CancelTransaction(strInvokeId)
          Next
          System.Threading.Thread.Sleep(100)
          nTimeOut = nTimeOut - 100
        End While
      End If

      ' If the server never reached the initialised state, it returns here without stopping the
      ' base and keeps its environment.
      If ASRState <> LANTAVIA.Libraries.IpcNet.CTransServer.eState.pstInitialized Then Return
      CTraceLog.TraceCC(EventLog, "Start terminating Server ...")
      MyBase.Stop()
      CTraceLog.TraceCC(EventLog, "Server terminated ...")
      m_Environment = Nothing
    End Sub

    ''' <summary>
    ''' The local table wins whenever it is set or no mirror exists; the static overload is given
    ''' that table even when it is Nothing.
    ''' </summary>
    Public Function GetLanguageText(ByVal astrKey As String) As String
      Dim aMirror As CMirror = CType(Mirror, CMirror)

      If m_LanguageTable IsNot Nothing OrElse aMirror Is Nothing Then
        Return CMirror.GetDictonaryText(m_LanguageTable, astrKey)
      End If
      Return aMirror.GetDictonaryText(astrKey)
    End Function

    Public Function GetAllDictonaryText(ByVal astrKey As String) As String
      Dim aMirror As CMirror = CType(Mirror, CMirror)

      If m_LanguageTable IsNot Nothing OrElse aMirror Is Nothing Then
        Return CMirror.GetAllDictonaryText(m_LanguageTable, astrKey)
      End If
      Return aMirror.GetAllDictonaryText(astrKey)
    End Function

    ''' <summary>
    ''' When the dictionary argument equals String.Empty, each key goes through GetAllDictonaryText,
    ''' otherwise through GetLanguageText; the argument is not used beyond that test. A Nothing key
    ''' array throws.
    ''' </summary>
    Public Function GetDictionaryTexts(ByVal aDictionary As String, ByVal aKeys() As String) As String()
      Dim aTexts() As String

      ReDim aTexts(aKeys.Length - 1)
      For nIndex As Integer = 0 To aKeys.Length - 1
        If aDictionary = String.Empty Then
          aTexts(nIndex) = GetAllDictonaryText(aKeys(nIndex))
        Else
          aTexts(nIndex) = GetLanguageText(aKeys(nIndex))
        End If
      Next
      Return aTexts
    End Function

    ''' <summary>
    ''' Opens a model base and builds the communication base and module from it. It then starts
    ''' communication on each subserver first and on this server last, and the model base is closed
    ''' on every path after it opened. And does not short-circuit, so every server is started even
    ''' after an earlier one fails, and the result is False if any of them failed.
    ''' </summary>
    Public Function CreateCommunicationModule() As Boolean
      Dim aModelBase As CModelBase
      Dim aMirror As CMirror
      Dim aCommunicationModule As CZenvitecCommunicationModule
      Dim nIndex As Integer
      Dim aCommunicationBase As CCommunicationBase

      aModelBase = CreateModelBase()
      If Not aModelBase.Open Then
        Return False
      End If

      aMirror = CType(Mirror, CMirror)
      aCommunicationBase = aMirror.CreateCommunicationBase(aModelBase)
      If aCommunicationBase Is Nothing Then
        aModelBase.Close()
        Return False
      End If

      aCommunicationModule = aModelBase.CreateCommunicationModule()
      If aCommunicationModule Is Nothing Then
        aModelBase.Close()
        Return False
      End If

      CreateCommunicationModule = aCommunicationModule.Create(aCommunicationBase)
      If CreateCommunicationModule Then
        Dim aSubServers() As CProcessTransServer = GetSubServers()

        For nIndex = 0 To aSubServers.Length - 1
          Dim aTransServer As CTransServer = aSubServers(nIndex)
          CreateCommunicationModule = CreateCommunicationModule And aTransServer.StartCommunication(aModelBase, aCommunicationBase, aCommunicationModule)
        Next
        CreateCommunicationModule = CreateCommunicationModule And StartCommunication(aModelBase, aCommunicationBase, aCommunicationModule)
      End If
      aModelBase.Close()
    End Function

    ''' <summary>
    ''' Subservers are stopped before this server, then disconnect subscribers are notified; the
    ''' result is always True.
    ''' </summary>
    Public Function StopCommunicationModule() As Boolean
      Dim aSubServers() As CProcessTransServer = GetSubServers()
      Dim aTransServer As CTransServer
      Dim nIndex As Integer

      For nIndex = 0 To aSubServers.Length - 1
        aTransServer = aSubServers(nIndex)
        aTransServer.StopCommunication()
      Next
      StopCommunication()
      RaiseEvent ICommunication_OnDisconnect(True)
      Return True
    End Function

    ''' <summary>
    ''' The channel base must open before the module is built. The result is True only if Create
    ''' succeeds and then Init succeeds, and the model base is closed on every path after it opened.
    ''' </summary>
    Public Function CreateChannelModule() As Boolean
      Dim aModelBase As CModelBase
      Dim aMirror As CMirror
      Dim aChannelBase As CChannelBase

      aModelBase = CreateModelBase()
      If Not aModelBase.Open Then
        Return False
      End If

      aMirror = CType(Mirror, CMirror)
      aChannelBase = aMirror.CreateChannelBase(aModelBase)
      If aChannelBase Is Nothing Then
        aModelBase.Close()
        Return False
      End If

      If Not aChannelBase.Open() Then
        CTraceLog.TraceErrorCC(EventLog, "Error opening channel database {0}", aChannelBase.Name)
        aModelBase.Close()
        Return False
      End If

      m_ChannelModule = aModelBase.CreateChannelModule()
      If m_ChannelModule Is Nothing Then
        aModelBase.Close()
        Return False
      End If

      CreateChannelModule = False
      If m_ChannelModule.Create(aChannelBase) Then
        If m_ChannelModule.Init(aChannelBase) Then
          CreateChannelModule = True
        End If
      End If
      aModelBase.Close()
    End Function

    ''' <summary>
    ''' No callback is supplied, so a cancellation is recorded only through the mirror. The state
    ''' returned in aResult is discarded, and callers see only Nothing.
    ''' </summary>
    Public Function GetReadValidatedCommandList(ByVal astrInvokeId As String, _
                                                ByVal astrGroupPath As String, _
                                                ByVal abReadChilds As Boolean) As CAsyncCommandList
      Dim aOrder As COrder
      Dim aMirror As CMirror = CType(Mirror, CMirror)
      Dim aResult As CProcessOrder.eState

      aOrder = aMirror.GetReadGroupValidatedOrder(astrInvokeId, astrGroupPath, abReadChilds)
      If aOrder Is Nothing Then Return Nothing
      aResult = CProcessOrder.eState.psRunning

      If aOrder.ValidateType = COrder.eValidateType.vtNone Then
        Return CreateAsyncCommandList(CCommand.eType.ctRead, aOrder, Nothing, aResult)
      Else
        Return CreateValidateCommandList(CCommand.eType.ctRead, aOrder, Nothing, aResult)
      End If
    End Function

    ''' <summary>
    ''' Same flow as GetReadValidatedCommandList, but for write commands.
    ''' </summary>
    Public Function GetWriteValidatedCommandList(ByVal astrInvokeId As String, _
                                                 ByVal astrGroupPath As String, _
                                                 ByVal abWriteChilds As Boolean) As CAsyncCommandList
      Dim aOrder As COrder
      Dim aMirror As CMirror = CType(Mirror, CMirror)
      Dim aResult As CProcessOrder.eState

      aOrder = aMirror.GetWriteGroupValidatedOrder(astrInvokeId, astrGroupPath, abWriteChilds)
      If aOrder Is Nothing Then Return Nothing
      aResult = CProcessOrder.eState.psRunning

      If aOrder.ValidateType = COrder.eValidateType.vtNone Then
        Return CreateAsyncCommandList(CCommand.eType.ctWrite, aOrder, Nothing, aResult)
      Else
        Return CreateValidateCommandList(CCommand.eType.ctWrite, aOrder, Nothing, aResult)
      End If
    End Function

    ''' <summary>
    ''' The third argument is passed straight to the mirror as its child flag.
    ''' </summary>
    Public Function WriteGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean) As Boolean
      Dim aMirror As CMirror = CType(Mirror, CMirror)

      Return aMirror.WriteGroup(astrInvokeId, astrGroupPath, abReadChilds)
    End Function

    Public Sub DoGlobalValidate(ByVal aAction As CCallContext.eAction)
      Dim aMirror As CMirror = CType(Mirror, CMirror)

      aMirror.DoGlobalValidate(aAction)
    End Sub

    Public ReadOnly Property ChannelModule() As CChannelModule
      Get
        Return m_ChannelModule
      End Get
    End Property

    ''' <summary>
    ''' Opens a model base and checks that the communication and channel bases can be created for
    ''' the modules that exist. It then opens the language, gives each module its table and sets the
    ''' language on this server and every subserver. Inside this function the bare name is the
    ''' return value, and with an argument it calls the Friend overload.
    ''' </summary>
    Public Overridable Function SetLanguage(ByVal anLCID As Integer) As Boolean
      Dim aModelBase As CModelBase
      Dim aMirror As CMirror

      aModelBase = CreateModelBase()
      If Not aModelBase.Open() Then
        Return False
      End If

      aMirror = CType(Mirror, CMirror)
      If Not m_ComModule Is Nothing Then
        Dim aComBase As CCommunicationBase
        aComBase = aMirror.CreateCommunicationBase(aModelBase)
        If aComBase Is Nothing Then
          aModelBase.Close()
          Return False
        End If
      End If
      If Not m_ChannelModule Is Nothing Then
        Dim aChannelBase As CChannelBase

        aChannelBase = aMirror.CreateChannelBase(aModelBase)
        If aChannelBase Is Nothing Then
          aModelBase.Close()
          Return False
        End If
      End If
      SetLanguage = aModelBase.OpenLanguage(anLCID)
      If SetLanguage Then
        Dim aLanguageTable As CLanguageTable = Nothing
        Dim nIndex As Integer

        If Not m_ComModule Is Nothing Then
          aLanguageTable = aModelBase.ComLanguageTable()
          m_ComModule.SetLanguage(aLanguageTable)
        End If
        If Not m_ChannelModule Is Nothing Then
          aLanguageTable = aModelBase.ChannelLanguageTable()
          m_ChannelModule.SetLanguage(aLanguageTable)
        End If
        SetLanguage = SetLanguage(aModelBase)
        Dim aSubServers() As CProcessTransServer = GetSubServers()
        For nIndex = 0 To aSubServers.Length - 1
          Dim aTransServer As CTransServer = aSubServers(nIndex)
          SetLanguage = SetLanguage And aTransServer.SetLanguage(aModelBase)
        Next
      End If
      aModelBase.Close()
    End Function


#End Region

#Region "Process orders"
    ''' <summary>
    ''' Returns the enum as its integer: 0 for not connected, 1 for virtual and 2 for connected.
    ''' </summary>
    Public Overrides ReadOnly Property ConnectState() As Integer
      Get
        Return m_ConnectState
      End Get
    End Property

    Public Overrides Function CreateProcessOrder() As CProcessOrder
      Return New CCommandOrder(Mirror.MaxTransId.MirrorId)
    End Function

    ''' <summary>
    ''' An undefined id is created by the base class and wrapped in a CSDCTransId. A defined id is
    ''' returned unchanged unless at least two server arguments are given, both non-Nothing, and the
    ''' second is exactly a CSDCParameterTable; GetType.Equals rejects subclasses. Otherwise its
    ''' server key is set, and any additional keys are registered with the mirror as reference
    ''' parameters.
    ''' </summary>
    Public Overrides Function GetTransId(ByVal astrBlockName As String, ByVal astrTagAdress As String, _
                              ByVal aType As System.TypeCode, ByVal aTransId As IProcessTransId, ByVal aServerArgs() As Object) As IProcessTransId

      Dim aProcessTransId As IProcessTransId
      Dim aSDCTransId As CSDCTransId

      If Not (aTransId.IsDefined) Then
        aProcessTransId = MyBase.GetTransId(astrBlockName, astrTagAdress, aType, aTransId, aServerArgs)
        aSDCTransId = New CSDCTransId(aProcessTransId)
        Return aSDCTransId
      End If
      If aServerArgs Is Nothing OrElse aServerArgs.Length < 2 OrElse aServerArgs(0) Is Nothing OrElse aServerArgs(1) Is Nothing OrElse aServerArgs(1).GetType.Equals(GetType(CSDCParameterTable)) = False Then Return aTransId
      Dim aParamTable As CSDCParameterTable = CType(aServerArgs(1), CSDCParameterTable)
      Dim aServerKeys() As String = Nothing
      Dim aServerKey As String = aParamTable.GetServerKey(astrBlockName, astrTagAdress, aServerKeys)
      If Not aServerKeys Is Nothing AndAlso aServerKeys.Length > 0 Then
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        aMirror.AddComRefParams(aTransId, astrBlockName, aServerKeys)
      End If
      aTransId.ServerKey = aServerKey
      GetTransId = aTransId
    End Function
#End Region

#Region "Communication"
    ''' <summary>
    ''' The private interface members forward to protected overridables so that subclasses can
    ''' change device behaviour. The defaults refuse connect and disconnect.
    ''' </summary>
    Protected Overridable Function IDeviceProvider_Connect(ByVal astrProtcol As String) As Boolean
      Return False
    End Function
    Private Function DeviceProvider_Connect(ByVal astrProtcol As String) As Boolean Implements IDeviceProvider.Connect
      Return IDeviceProvider_Connect(astrProtcol)
    End Function

    Protected Overridable Function IDeviceProvider_Disconnect() As Boolean
      Return False
    End Function
    Private Function DeviceProvider_Disconnect() As Boolean Implements IDeviceProvider.Disconnect
      Return IDeviceProvider_Disconnect()
    End Function

    ''' <summary>
    ''' Refuses when not connected or when the progress manager does not accept the transaction. The
    ''' running count rises only for accepted transactions.
    ''' </summary>
    Protected Overridable Function IDeviceProvider_OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
      If m_ConnectState <> eConnectState.csConnected Then
        Return False
      End If
      If Not m_ProgressManager.StartTransaction(aProgress) Then
        Return False
      End If

      Threading.Interlocked.Increment(m_nRunningTransactions)
      Return True
    End Function
    Private Function DeviceProvider_OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean Implements IDeviceProvider.OnDoTransaction
      Return IDeviceProvider_OnDoTransaction(aProgress)
    End Function

    Protected Overridable Function IDeviceProvider_OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean
      ' Decremented before the state check, so the count falls even after a disconnect and
      ' Shutdown's wait can end.
      Threading.Interlocked.Decrement(m_nRunningTransactions)

      If m_ConnectState <> eConnectState.csConnected Then
        Return False
      End If
      Return m_ProgressManager.TransactionFinished(aProgress)
    End Function
    Private Function DeviceProvider_OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean Implements IDeviceProvider.OnTransactionDone
      Return IDeviceProvider_OnTransactionDone(aProgress)
    End Function

    ''' <summary>
    ''' Does nothing unless a subclass overrides it.
    ''' </summary>
    Protected Overridable Sub IDeviceProvider_CancelPendingTransaction(ByVal aOrder As COrder)
    End Sub
    Private Sub DeviceProvider_CancelPendingTransaction(ByVal aOrder As COrder) Implements IDeviceProvider.CancelPendingTransaction
      IDeviceProvider_CancelPendingTransaction(aOrder)
    End Sub

    'Parser provider for DTM
    Private Function IDependParserProvider_Create() As CZenvitecDependParser Implements IDependParseProvider.Create
      ' The model base stays open for the parser's lifetime, and Completed closes it through
      ' CloseModelBase. It is closed here only when no parser is created; when Open fails, Nothing
      ' is returned directly.
      Dim aModelBase As CProcessModelBase = CreateModelBase()
      Dim aParser As CZenvitecDependParser

      If Not aModelBase.Open() Then Return Nothing
      Dim aMirror As CMirror = CType(Mirror, CMirror)

      aParser = aMirror.CreateParser(aModelBase, True)
      If aParser Is Nothing Then
        aModelBase.Close()
      End If
      Return aParser
    End Function

    ''' <summary>
    ''' The mirror processes the parse result before the parser's model base is closed.
    ''' </summary>
    Private Sub IDependParserProvider_Completed(ByVal aParser As CZenvitecDependParser) Implements IDependParseProvider.Completed
      Dim aMirror As CMirror = CType(Mirror, CMirror)

      aMirror.ParseCompleted(aParser)
      aParser.CloseModelBase()
    End Sub

#End Region

#Region "Private functions"

    ''' <summary>
    ''' Cancels only the lists flagged IsPrivateFunc; other registered lists keep running. The keys
    ''' are copied before the loop.
    ''' </summary>
    Private Sub ICommunication_abortAllAsync() Implements ICommunication.abortAllAsync
      Dim aInvokeIds As New ArrayList
      aInvokeIds.AddRange(m_CurrentExecuted.Keys)
      Dim aAsynList As CAsyncCommandList
      Dim nIndex As Integer
      Dim strInvokeId As String

      For nIndex = 0 To aInvokeIds.Count - 1
        strInvokeId = aInvokeIds(nIndex)
        aAsynList = m_CurrentExecuted.Item(strInvokeId)
        If Not aAsynList Is Nothing AndAlso aAsynList.IsPrivateFunc Then
          CancelExecutingCommandList(aAsynList)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Setting Nothing makes the callbacks run on whatever thread completes the order.
    ''' </summary>
    Private Property ICommunication_invokeControl() As Control Implements ICommunication.invokeControl
      Get
        Return m_ICSyncControl
      End Get
      Set(ByVal value As Control)
        m_ICSyncControl = value
      End Set
    End Property

    ''' <summary>
    ''' A Nothing item is passed on as a Nothing array and is not wrapped.
    ''' </summary>
    Private Sub ICommunication_readAsync(ByVal a_strItem As String) Implements ICommunication.readAsync
      Dim aItems() As String = Nothing
      If Not a_strItem Is Nothing Then
        Dim aItemArray(0) As String
        aItemArray(0) = a_strItem
        aItems = aItemArray
      End If
      ICommunication_readAsyncGroup(aItems)
    End Sub

    Private Sub ICommunication_readAsyncGroup(ByVal a_strItems() As String) Implements ICommunication.readAsyncGroup
      ExecuteAsyncGroup(CCommand.eType.ctRead, New CCommandStatement(a_strItems, Nothing))
    End Sub

    ''' <summary>
    ''' Same wrapping as the single-item readAsync, extended with the request parameters.
    ''' </summary>
    Private Sub ICommunication_readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String) Implements ICommunication.readAsync
      Dim aItems() As String = Nothing
      Dim anItemArray(0) As String

      If Not a_strItem Is Nothing Then
        anItemArray(0) = a_strItem
        aItems = anItemArray
      End If
      ICommunication_readAsyncGroup(a_strRequestParameters, a_strRequestParameterValues, aItems)
    End Sub

    ''' <summary>
    ''' With neither parameters nor values this is a plain group read. Otherwise the values are
    ''' converted; with no items the request parameters become the items together with their values,
    ''' and with items the values are lined up by key through SyncRequestServerKeys.
    ''' </summary>
    Private Sub ICommunication_readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, _
                ByVal a_strItems() As String) Implements ICommunication.readAsyncGroup

      If a_strRequestParameters Is Nothing AndAlso a_strRequestParameterValues Is Nothing Then
        ICommunication_readAsyncGroup(a_strItems)
      Else
        Dim aRequestValues() As CProcessValue = CCommandOrder.Convert(a_strRequestParameterValues)
        Dim aServerValues() As CProcessValue = Nothing
        If a_strItems Is Nothing Then
          a_strItems = a_strRequestParameters
          aServerValues = aRequestValues
        Else
          aServerValues = SyncRequestServerKeys(a_strRequestParameters, aRequestValues, a_strItems)
        End If

        Dim aStatement As CMultiEnumeratedStatement
        aStatement = New CMultiEnumeratedStatement(a_strRequestParameters, aRequestValues, New CCommandStatement(a_strItems, aServerValues))
        ExecuteAsyncGroup(CCommand.eType.ctRead, aStatement)
      End If
    End Sub

    ''' <summary>
    ''' Reads the whole device: the empty group path is passed with children included. Progress goes
    ''' to the delegate through a wrapper tagged with a new invoke id, and no ICommunication events
    ''' are raised here.
    ''' </summary>
    Private Sub ICommunication_readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunication.readCompleteDeviceAsync
      Dim aMirror As CMirror = CType(Mirror, CMirror)
      Dim strInvokeId As String

      strInvokeId = System.Guid.NewGuid.ToString
      aMirror.ReadGroup(strInvokeId, String.Empty, True, New CPrivateFunctionsProgress(strInvokeId, a_ProgressDelegate))
    End Sub

    ''' <summary>
    ''' Wraps the single item and value into one-element arrays for the group write.
    ''' </summary>
    Public Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String) Implements ICommunication.writeAsync
      ICommunication_writeAsyncGroup(New String() {a_strItem}, New String() {a_strValue})
    End Sub

    ''' <summary>
    ''' The string values are converted before the statement is built, so items and values must line
    ''' up by index.
    ''' </summary>
    Private Sub ICommunication_writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String) Implements ICommunication.writeAsyncGroup
      Dim aValues() As CProcessValue = CCommandOrder.Convert(a_strValues)
      ExecuteAsyncGroup(CCommand.eType.ctWrite, New CCommandStatement(a_strItems, aValues))
    End Sub

    ''' <summary>
    ''' Whole-device counterpart of writeAsync, with progress reported through the delegate.
    ''' </summary>
    Private Sub ICommunication_writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunication.writeCompleteDeviceAsync
      Dim aMirror As CMirror = CType(Mirror, CMirror)
      Dim strInvokeId As String

      strInvokeId = System.Guid.NewGuid.ToString
      aMirror.WriteGroup(strInvokeId, String.Empty, True, New CPrivateFunctionsProgress(strInvokeId, a_ProgressDelegate))
    End Sub

    ''' <summary>
    ''' Fails unless the state is csConnected. The validation mode is stored before the subclass
    ''' opens the connection, so it applies even if OpenConnection fails.
    ''' </summary>
    Private Function ICommunication_openConnection(ByVal anValidate As TValidateType) As Boolean Implements ICommunication.openConnection
      If m_ConnectState <> eConnectState.csConnected Then
        Return False
      End If
      m_nValidateType = anValidate
      Return OpenConnection()
    End Function

    ''' <summary>
    ''' The validation mode resets to all in every state; CloseConnection runs only while connected.
    ''' </summary>
    Private Sub ICommunication_closeConnection() Implements ICommunication.closeConnection
      m_nValidateType = TValidateType.all
      If m_ConnectState = eConnectState.csConnected Then
        CloseConnection()
      End If
    End Sub

#End Region

  End Class

End Namespace
