' Tracks one command order through a command flow: it loads each statement's values into the
' order's tags, keeps a response code for each tag, and splits the parameter rows into event items
' and error items for read or write handlers. CCommandOrder holds the per-tag values and response
' codes and can rebuild itself after a failed validation. CAsyncCommandList is created from a
' command list and an order, copies the order's values into the list, and later receives the
' transaction result in Invoke. Invoke copies command results back into the order, sets the
' order's final state, finishes the progress and then calls the callback or the order itself.
Option Explicit On 
Option Strict On

Imports MIDETRA.DTM.Model.CommunicationModel
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions

Namespace DataServer

Public Class CCommandOrder
    Inherits COrder

    ''' <summary>
    ''' Result categories for command processing; GetResponseCodeKey turns each one into a message
    ''' key by its numeric value.
    ''' </summary>
    Public Enum eResponseCode
        coSuccess
        coNoParameters
        coSDCEmpty
        coInvType
        coInvNumOfValues
        coNoCommand
        coBusy
        coValidateFailed
        coCommError
    End Enum

    ''' <summary>
    ''' Indexed directly by the numeric eResponseCode value, so entries must stay in enum order;
    ''' coSuccess maps to an empty key.
    ''' </summary>
    Private Shared ReadOnly m_strResponseCodeKey() As String = {String.Empty, _
        "CmdNoParameters", "CmdSCDEmpty", "CmdSCDEmpty", _
        "CmdInvNumOfValues", "CmdNoCommand", "CmdBusy", "CmdValidateFailed", "CmdCommError"}


    ''' <summary>
    ''' Response code per tag index, parallel to the base class's m_TransIds and m_Values; ReDim
    ''' takes an upper bound, so the array has one slot more than the tag count.
    ''' </summary>
    Private m_ResponseCodes() As CResponseCode = Nothing
    ''' <summary>
    ''' Set only by FirstCommand; NextCommand dereferences it, so FirstCommand must be called first.
    ''' </summary>
    Private m_CommandFlow As CCommandFlowClass = Nothing

    Public Sub New(ByVal nTagCount As Integer)
        MyBase.New(nTagCount)
        ReDim m_ResponseCodes(nTagCount)
    End Sub

    Protected Sub New(ByVal aOrder As CCommandOrder)
        MyBase.New(aOrder)
        ' Sizes the response array from the source's values but copies no response codes and no
        ' command flow, which gives CloneEmpty an order with no results.
        ReDim m_ResponseCodes(aOrder.m_Values.Length)
    End Sub

    ''' <summary>
    ''' Counts failed response codes from anFirst up to Count - 1, so only the parameter rows chosen
    ''' by GetFirstParam are counted.
    ''' </summary>
    Private Function GetErrorCount(ByVal anFirst As Integer) As Integer
        Dim i As Integer
        Dim anErrCount As Integer = 0
        Dim ResponseCode As CResponseCode

        For i = anFirst To Me.Count - 1
            ResponseCode = m_ResponseCodes(i)
            If ResponseCode.IsFailed Then anErrCount += 1
        Next i

        Return anErrCount
    End Function

    ''' <summary>
    ''' Parameter rows are taken to be the last tags of the order, one per server key of the current
    ''' statement's parent: with 5 tags and 3 keys the first parameter index is 2. Returns 0 when
    ''' there is no flow or no parent, and -1 (no items) when there is no current statement or the
    ''' parent has no keys.
    ''' </summary>
    Private Function GetFirstParam() As Integer
        Dim nLen As Integer = Me.Count
        Dim nRows As Integer
        Dim aStatement As ICommandStatement

        If m_CommandFlow Is Nothing Then
            Return 0
        End If

        aStatement = m_CommandFlow.CurrentStatement

        If aStatement Is Nothing Then
            Return -1
        End If

        aStatement = m_CommandFlow.CurrentStatement.Parent

        If aStatement Is Nothing Then
            Return 0
        End If

        nRows = aStatement.ServerKeys.Length

        If nRows = 0 Then
            Return -1
        Else
            Return nLen - nRows
        End If
    End Function

    ''' <summary>
    ''' Pairs a tag's transaction id with its response code; an out-of-range index gives Nothing
    ''' instead of an exception.
    ''' </summary>
    Private Function GetCommunicationItem(ByVal anIndex As Integer) As CCommunicationItem
        If anIndex < 0 OrElse anIndex >= Me.Count Then
            Return Nothing

        Else
            Return New CCommunicationItem(m_TransIds(anIndex), m_ResponseCodes(anIndex))
        End If
    End Function

    ''' <summary>
    ''' Merges by walking the tags and the statement's keys together, advancing to the next key only
    ''' when the current tag's server key matches, so keys must appear in tag order. With tags A,B,C
    ''' and keys A,C both match and it returns True; with keys C,A only C matches and it returns
    ''' False. Nothing values are skipped but still count as matched.
    ''' </summary>
    Private Function SetValues(ByVal aStatement As ICommandStatement) As Boolean
        Dim astrKeys() As String
        Dim aValues() As CProcessValue
        Dim i, j As Integer
        Dim aValue As CProcessValue

        astrKeys = aStatement.ServerKeys
        aValues = aStatement.Values
        j = 0

        For i = 0 To Me.Count - 1
            If j >= astrKeys.Length Then
                Exit For

            ElseIf Me.GetTransId(i).ServerKey = astrKeys(j) Then
                aValue = aValues(j)

                If Not aValue Is Nothing Then
                    SetProcessValue(i, aValue)
                End If

                j += 1
            End If
        Next i

        Return (j = astrKeys.Length)
    End Function

    ''' <summary>
    ''' Splits the parameter rows into successful event items and error items and returns the error
    ''' count. When abIsValid is False every parameter row is an error. Example: 5 tags, first
    ''' parameter 2, one failed row gives 2 event items and 1 error item.
    ''' </summary>
    Protected Function GetEventItems(ByVal abIsValid As Boolean, ByRef aEventItems() As ICommunicationItemEventArgs, ByRef aErrorItems() As ICommunicationItemEventArgs) As Integer
        Dim nLen As Integer
        Dim nErrCount As Integer
        Dim nFirstParam As Integer
        Dim nEvtIndex, nErrIndex As Integer
        Dim i As Integer
        Dim aItem As CCommunicationItem

        nLen = Me.Count

        If nLen = 0 Then
            Return 0
        End If

        nFirstParam = GetFirstParam()

        If nFirstParam = -1 Then
            Return 0
        End If

        nErrCount = GetErrorCount(nFirstParam)

        If Not abIsValid Then
            nErrCount = nLen - nFirstParam
        End If

        ' For reads the array is created as IReadItemEventArgs() so that GetReadItems can cast the
        ' whole array back to that type; an array created as the base interface type would fail
        ' that cast.
        If IsRead Then
            aEventItems = New IReadItemEventArgs(nLen - (nErrCount + nFirstParam) - 1) {}

        Else
            ReDim aEventItems(nLen - (nErrCount + nFirstParam) - 1)
        End If

        ReDim aErrorItems(nErrCount - 1)

        nErrIndex = 0
        nEvtIndex = 0
        For i = nFirstParam To nLen - 1

            aItem = GetCommunicationItem(i)

            If aItem.IsFailed OrElse Not abIsValid Then
                aErrorItems(nErrIndex) = aItem
                nErrIndex += 1

            Else
                If IsRead Then
                    ' Read items carry the tag's current value along with its id and response
                    ' code.
                    aItem = New CReadCommunicationItem(aItem, m_Values(i))
                End If

                aEventItems(nEvtIndex) = aItem
                nEvtIndex += 1
            End If
        Next i

        Return nErrCount
    End Function


    Protected Overrides Function CreateUnmanagedProgress() As IWorkProgress
        Return CCommunicationProgress.CreateUnManaged()
    End Function

    ''' <summary>
    ''' Before execution the progress is in the normal phase; any other validate type reports the
    ''' validation phase.
    ''' </summary>
    Protected Overrides Function GetProgressPhase(ByVal aValidateType As eValidateType) As Integer
        If aValidateType = eValidateType.vtBeforeExecute Then
            Return CCommunicationProgress.ePhase.cpNormal

        Else
            Return CCommunicationProgress.ePhase.cpValidate
        End If
    End Function


    ''' <summary>
    ''' Turns each string into a String-typed process value; an empty input gives Nothing rather
    ''' than an empty array.
    ''' </summary>
    Public Shared Function Convert(ByVal astrValues() As String) As CProcessValue()
        Dim i As Integer
        Dim astrValue() As CProcessValue

        If astrValues.Length = 0 Then
            Return Nothing
        End If

        ReDim astrValue(astrValues.Length - 1)

        For i = 0 To astrValues.Length - 1
            astrValue(i) = New CProcessValue(astrValues(i), TypeCode.String)
        Next i

        Return astrValue
    End Function

    Public Shared Function GetResponseCodeKey(ByVal anResponseCode As eResponseCode) As String
        ' The enum value is used as the array index; a value outside the defined members throws
        ' IndexOutOfRangeException.
        Return m_strResponseCodeKey(anResponseCode)
    End Function

    ''' <summary>
    ''' Stores the flow for later NextCommand and GetFirstParam calls and loads the current
    ''' statement's values; returns False when not every server key matched a tag.
    ''' </summary>
    Public Function FirstCommand(ByVal aCommandFlow As CCommandFlowClass) As Boolean
        m_CommandFlow = aCommandFlow
        Return SetValues(m_CommandFlow.CurrentStatement)
    End Function

    Public Function NextCommand() As Boolean
        ' Returns False at the end of the flow without touching the values.
        If Not m_CommandFlow.MoveNextStatement() Then
            Return False
        End If

        Return SetValues(m_CommandFlow.CurrentStatement)
    End Function

    Public Sub SetResponseCode(ByVal anIndex As Integer, ByVal aResponseCode As CResponseCode)
        ' Indexes at or beyond Count are ignored; a negative index throws.
        If anIndex >= Me.Count Then
            Return
        End If

        m_ResponseCodes(anIndex) = aResponseCode
    End Sub

    Public Function GetResponseCode(ByVal anIndex As Integer) As CResponseCode
        If anIndex >= Me.Count Then
            Return Nothing
        End If

        Return m_ResponseCodes(anIndex)
    End Function

    Public Function GetReadItems(ByRef aReadItems() As IReadItemEventArgs, ByRef aErrorItems() As ICommunicationItemEventArgs) As Integer
        Dim aEvtHandlerItm() As ICommunicationItemEventArgs = Nothing
        Dim nErrCount As Integer

        ' Passes IsRead as the validity flag, so on a write order every parameter row comes back
        ' as an error item.
        nErrCount = GetEventItems(Me.IsRead, aEvtHandlerItm, aErrorItems)
        aReadItems = CType(aEvtHandlerItm, IReadItemEventArgs())

        Return nErrCount
    End Function

    Public Function GetWriteItems(ByRef aWriteItems() As ICommunicationItemEventArgs, ByRef aErrorItems() As ICommunicationItemEventArgs) As Integer
        ' Likewise, on a read order every parameter row comes back as an error item.
        Return GetEventItems(Me.IsWrite, aWriteItems, aErrorItems)
    End Function


    '// Overridables
    Public Overrides Sub Clear()
        Dim i As Integer

        ' Response codes are cleared before the base Clear, while Count still reports the old tag
        ' count.
        For i = 0 To Me.Count - 1
            m_ResponseCodes(i) = Nothing
        Next i

        MyBase.Clear()
    End Sub

    Public Overrides Function CloneEmpty() As CProcessOrder
        Return New CCommandOrder(Me)
    End Function

    Public Overrides Sub SetErrorCode(ByVal anIndex As Integer, ByVal aErrorCode As CProcessTagErrorCode)
        SetResponseCode(anIndex, New CResponseCode(aErrorCode))
    End Sub

    ''' <summary>
    ''' The per-tag response code comes first, then the order-wide ErrorCode unless it is
    ''' UnknownError, then UnknownError.
    ''' </summary>
    Public Overrides Function GetErrorCode(ByVal anIndex As Integer) As CProcessTagErrorCode
        Dim aErrorCode As CProcessTagErrorCode = GetResponseCode(anIndex)

        If Not aErrorCode Is Nothing Then
            Return aErrorCode

        ElseIf Not ErrorCode Is CProcessTagErrorCode.UnknownError Then
            Return ErrorCode

        Else
            Return CProcessTagErrorCode.UnknownError
        End If
    End Function

    ''' <summary>
    ''' Only after validation, and only when a tag or the order failed, the order is rebuilt from
    ''' aParamList and every tag gets the same response code: the order's own error if it failed,
    ''' otherwise InvalidKey. Returns True when this rebuild happened.
    ''' </summary>
    Public Overrides Function RestoreOnValidateFailed(ByVal aParamList As CProcessTagList) As Boolean
        Dim ResponseCode As CResponseCode = CResponseCode.InvalidKey
        Dim i, j As Integer

        If ValidateType = eValidateType.vtBeforeExecute Then
            Return False

        ElseIf Not Me.IsAnyFailed AndAlso Not Me.ErrorCode.IsFailed Then
            Return False

        ElseIf Me.ErrorCode.IsFailed Then
            ResponseCode = New CResponseCode(Me.ErrorCode)
        End If

        Me.Clear()
        Me.ErrorCode = ResponseCode

        For i = 0 To aParamList.Count - 1
            Me.AddTag(aParamList(i))
        Next i

        For j = 0 To Me.Count - 1
            SetResponseCode(j, ResponseCode)
        Next j

        Return True
    End Function

End Class

''' <summary>
''' Command list used for one asynchronous transaction of a CCommandOrder: it keeps the order, the
''' callback and a server invoke id, and hands the results back to the order in Invoke.
''' </summary>
Public Class CAsyncCommandList
    Inherits CCommandList

    Private m_Order As CCommandOrder = Nothing
    Private m_ServerInvokeId As String = String.Empty
    Private m_nChanged As Integer = 0
    Private m_pCallback As CProcessOrder.ProcessCallbackDelegate = Nothing

    Protected Sub New()
        ' Every constructor passes ctSynchronize to the base list.
        MyBase.New(eType.ctSynchronize)
    End Sub

    Protected Sub New(ByVal aCommandList As CCommandList)
        MyBase.New(aCommandList, eType.ctSynchronize)

    End Sub

    ''' <summary>
    ''' Shares the source's order and callback but leaves the server invoke id empty; Create assigns
    ''' a new one.
    ''' </summary>
    Protected Sub New(ByVal aCommandList As CAsyncCommandList)
        MyBase.New(aCommandList, eType.ctSynchronize)

        m_Order = aCommandList.m_Order
        m_pCallback = aCommandList.m_pCallback
    End Sub

    ''' <summary>
    ''' For each non-suspended tag, FindNonPrior gives the command index in element 0 (-1 when not
    ''' found) and the value index in element 1. Tags with no command keep the default code: the
    ''' order's error if it failed, else InvalidKey. For reads, optional values are marked and
    ''' changed values are copied and counted in m_nChanged, which is also the return value.
    ''' </summary>
    Private Function UnpackCommand(ByVal aOrder As CCommandOrder) As Integer
        Dim ResponseCode As CResponseCode = CResponseCode.InvalidKey
        Dim i, j As Integer
        Dim astrIds() As Integer
        Dim ResponseCode2 As CResponseCode
        Dim aCommandStatus As CCommandStatus
        Dim aCommand As CCommand
        Dim bOptional As Boolean
        Dim aValue As CProcessValue

        If aOrder.ErrorCode.IsFailed Then
            ResponseCode = New CResponseCode(aOrder.ErrorCode)
        End If

        m_nChanged = 0

        For i = 0 To aOrder.Count - 1
            If Not aOrder.GetTransId(i).Suspend Then
                astrIds = FindNonPrior(aOrder.GetTransId(i), 0)

                ResponseCode2 = ResponseCode

                If astrIds(0) <> -1 Then
                    aCommand = Me(astrIds(0))
                    aCommandStatus = aCommand.Status

                    If Not aCommandStatus Is Nothing Then
                        If aCommandStatus.IsCommunicationError Then
                            ' A communication error takes precedence over the command's own
                            ' response code and is reported at protocol level.
                            ResponseCode2 = New CResponseCode(aCommandStatus.CommunicationError, CProcessTagErrorCode.eTier.cteProtocol, aCommandStatus.CommunicationErrorText)

                        Else
                            ResponseCode2 = aCommand.ResponseCode

                            If aOrder.IsRead Then
                                aValue = aCommand.GetValue(astrIds(1))
                                bOptional = aCommand.IsOptionalValue(astrIds(1))

                                If bOptional Then
                                    aOrder.SetOptionalValue(i)

                                ElseIf aOrder.IsValueChanged(i, aValue) Then
                                    m_nChanged += 1
                                    aOrder.SetProcessValue(i, aValue)
                                End If
                            End If

                            ' The status's additional text is appended only to failed codes, as
                            ' "text (additional)".
                            If ResponseCode2.IsFailed AndAlso aCommandStatus.AdditionalDescription <> "" Then
                                ResponseCode2.ErrorText = ResponseCode2.ErrorText & " (" & aCommandStatus.AdditionalDescription & ")"
                            End If
                        End If
                    End If
                End If

                aOrder.SetResponseCode(i, ResponseCode2)
            End If
        Next i

        Return m_nChanged
    End Function

    ''' <summary>
    ''' aOrder must be a CCommandOrder, since CType throws otherwise. Each tag's value is cloned
    ''' into the list, so later changes to the order do not reach the commands. A new GUID string is
    ''' assigned as the server invoke id on every call.
    ''' </summary>
    Protected Overloads Function Create(ByVal aCommandList As CCommandList, ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As Boolean
        Dim i As Integer

        If aOrder Is Nothing OrElse aCommandList Is Nothing Then
            Return False
        End If

        Create(aCommandList)

        m_Order = CType(aOrder, CCommandOrder)
        m_pCallback = apCallback
        m_ServerInvokeId = Guid.NewGuid.ToString

        For i = 0 To aOrder.Count - 1
            SetValue(aOrder.GetTransId(i), aOrder.GetProcessValue(i).Clone)
        Next i

        Return True
    End Function

    Protected Overloads Function Create(ByVal aAsyncCommandList As CAsyncCommandList, ByVal aCommandList As CCommandList, ByVal aOrder As CProcessOrder) As Boolean
        Return Create(aCommandList, aOrder, aAsyncCommandList.m_pCallback)
    End Function


    ''' <summary>
    ''' Without an order or order progress a new unmanaged progress is created on each read, so a
    ''' value set through it is not kept between calls.
    ''' </summary>
    Protected ReadOnly Property CommunicationProgress() As IWorkProgress
        Get
            If m_Order Is Nothing OrElse m_Order.Progress Is Nothing Then
                Return CCommunicationProgress.CreateUnManaged()

            Else
                Return m_Order.Progress
            End If
        End Get
    End Property


    Public Overloads Shared Function CreateFrom(ByVal aCommandList As CCommandList, ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CAsyncCommandList
        Dim aAsyncCommandList As New CAsyncCommandList

        aAsyncCommandList.Create(aCommandList, aOrder, apCallback)

        Return aAsyncCommandList
    End Function

    Public Overloads Shared Function CreateFrom(ByVal aCommandList As CCommandList, ByVal aOrder As CProcessOrder) As CAsyncCommandList
        Return CAsyncCommandList.CreateFrom(aCommandList, aOrder, Nothing)
    End Function

    Public ReadOnly Property TransIdList() As CProcessTransIdList
        Get
            If m_Order Is Nothing Then
                Return Nothing

            Else
                Return m_Order.TransIdList
            End If
        End Get
    End Property

    Public ReadOnly Property Order() As CCommandOrder
        Get
            Return m_Order
        End Get
    End Property

    Public ReadOnly Property IsPrivateFunc() As Boolean
        Get
            Return m_Order.IsPrivateFunc
        End Get
    End Property

    Public ReadOnly Property Callback() As CProcessOrder.ProcessCallbackDelegate
        Get
            Return m_pCallback
        End Get
    End Property

    ''' <summary>
    ''' Empty until an order has been assigned, even though the id field may already hold a value.
    ''' </summary>
    Public ReadOnly Property ServerInvokeId() As String
        Get
            If m_Order Is Nothing Then
                Return String.Empty

            Else
                Return m_ServerInvokeId
            End If
        End Get
    End Property

    Public ReadOnly Property ClientInvokeId() As String
        Get
            If m_Order Is Nothing OrElse m_Order.Progress Is Nothing Then
                Return String.Empty

            Else
                Return m_Order.Progress.Key
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only commands that still have no status receive aStatus; existing statuses are kept.
    ''' </summary>
    Public Sub SetUnassignedStatus(ByVal aStatus As CCommandStatus)
        Dim aCmd As CCommand
        Dim i As Integer

        For i = 0 To Me.Count - 1
            aCmd = Me(i)

            If aCmd.Status Is Nothing Then
                aCmd.Status = aStatus
            End If
        Next i
    End Sub

    Public WriteOnly Property Progress() As Integer
        Set(ByVal value As Integer)
            CommunicationProgress.Progress = value
        End Set
    End Property

    Public Sub SetProgressError(ByVal anPercent As Integer, ByVal astrErrorMsg As String)
        CommunicationProgress.SetMessage(anPercent, astrErrorMsg)
    End Sub

    Public ReadOnly Property Phase() As CCommunicationProgress.ePhase
        Get
            Return CType(CommunicationProgress.Phase, CCommunicationProgress.ePhase)
        End Get
    End Property

    Public ReadOnly Property Changed() As Integer
        Get
            Return m_nChanged
        End Get
    End Property

    Public Overridable ReadOnly Property IsComplete() As Boolean
        Get
            If m_Order Is Nothing Then
                Return False

            Else
                Return m_Order.IsComplete
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies results into the order first, then releases the list, maps aResult to the order's
    ''' final state (coFinishedWithError becomes SetCanceled), finishes the progress with success
    ''' only for coSucceeded, and returns the callback's result or, without a callback, the order's
    ''' own Invoke result. Without an order it returns True and does nothing.
    ''' </summary>
    Public Overridable Function Invoke(ByVal aResult As CCommandList.eTransResult) As Boolean
        If m_Order Is Nothing Then
            Return True
        End If

        UnpackCommand(m_Order)
        Release()

        If aResult = eTransResult.coSucceeded Then
            m_Order.SetProcSucceeded()

        ElseIf aResult = eTransResult.coFinishedWithError Then
            m_Order.SetCanceled()

        ElseIf aResult = eTransResult.coCanceled Then
            m_Order.SetProcCanceled()

        Else
            m_Order.SetProcFailed()
        End If

        With CommunicationProgress
            .Finished(aResult = eTransResult.coSucceeded)
        End With

        If Not m_pCallback Is Nothing Then
            Return m_pCallback.Invoke(m_Order)

        Else
            Return m_Order.Invoke()
        End If
    End Function

End Class

End Namespace
