' Describes one communication command: its address, type, priorities, response codes and an array
' of parameters. Create loads all of this from a command description obtained through
' CCommunicationBase. It also turns each parameter's order numbers into four index lists, for read
' and write requests and responses, plus the block size lists used to accept truncated responses.
' The copy constructor shares the description arrays, clones the parameters and records the pool
' command it came from, so IsPool separates pool commands from copies. The other members look up
' parameters by index or server key, compare the parameters with transaction id lists, and give
' CCmdOptimizer its metric. GetNotRequested sets per-parameter NotRequested flags, and Release
' clears them.
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Public MustInherit Class CCommand
    ''' <summary>
    ''' The underlying values are 0 to 3 and index m_TypeString. The extra names are aliases of
    ''' these same values.
    ''' </summary>
    Public Enum eType
        ctUndefined
        ctRead
        ctWrite
        ctReadWrite
        Read = ctRead
        Write = ctWrite
        ReadData = ctRead
        ePull = ctRead
    End Enum
    Public Enum eClass
        ccDevice
        ccPseudo
        DCC = ccDevice
        eCommand = ccDevice
        eDeviceStatus = ccPseudo
    End Enum
    Public Enum eCmdParamFilter
        cmAll
        cmNonOrdered
        cmSuspended
    End Enum
    Public Const MINPRIORITY As Integer = 0
    Public Const MAXPRIORITY As Integer = Integer.MaxValue

#Region " Variablen "
    Private m_strId As String
    Private m_Address As CCommandAddress
    Private m_Type As eType
    Private m_ReadPriority As Integer
    Private m_WritePriority As Integer
    Protected m_ResponseCodes As CCommandRespCodes
    Private m_Status As CCommandStatus
    ''' <summary>
    ''' Each of the four order arrays holds parameter indexes into m_CmdParams, sorted by the
    ''' parameter's order number for that direction.
    ''' </summary>
    Private m_ReadRequest() As Integer
    Private m_WriteRequest() As Integer
    Private m_ReadResponse() As Integer
    Private m_WriteResponse() As Integer
    ''' <summary>
    ''' Response lengths at which a block ends, counted from the start of the response (see
    ''' CreateBlockSizeList).
    ''' </summary>
    Private m_ReadBlockSizeList() As Integer
    Private m_WriteBlockSizeList() As Integer
    Private m_CmdParams() As CCommandParameter
    ''' <summary>
    ''' The pool command this instance was copied from; Nothing for a pool command itself.
    ''' </summary>
    Private m_Origin As CCommand

    Protected m_EventLog As IEventLog

    Private Shared m_TypeString() As String = New String() {"undefined", "read", "write", "read/write"}
    ''' <summary>
    ''' Indexed in the same order as the order tables in Create: read request, write request, read
    ''' response, write response.
    ''' </summary>
    Private Shared m_strOrderTypes() As String = New String() {"read request", "write request", "read response", "write response"}
#End Region


#Region " Konstruktion "
    Public Sub New()
        m_strId = Nothing
        m_Address = Nothing
        m_Type = CCommand.eType.ctUndefined
        m_ReadPriority = MINPRIORITY
        m_WritePriority = MINPRIORITY
        m_ResponseCodes = Nothing
        m_Status = Nothing
        m_ReadRequest = Nothing
        m_WriteRequest = Nothing
        m_ReadResponse = Nothing
        m_WriteResponse = Nothing
        m_ReadBlockSizeList = Nothing
        m_WriteBlockSizeList = Nothing
        m_CmdParams = Nothing
        m_Origin = Nothing
        m_EventLog = Nothing
    End Sub

    Protected Sub New(ByVal aCommand As CCommand)
        m_strId = Nothing
        m_Address = Nothing
        m_Type = CCommand.eType.ctUndefined
        m_ReadPriority = MINPRIORITY
        m_WritePriority = MINPRIORITY
        m_ResponseCodes = Nothing
        m_Status = Nothing
        m_ReadRequest = Nothing
        m_WriteRequest = Nothing
        m_ReadResponse = Nothing
        m_WriteResponse = Nothing
        m_ReadBlockSizeList = Nothing
        m_WriteBlockSizeList = Nothing
        m_CmdParams = Nothing
        m_Origin = Nothing
        m_EventLog = Nothing

        ' Description data, including the order arrays, is shared with the source by reference.
        ' Parameters are cloned so that values and flags stay per instance.
        m_strId = aCommand.m_strId
        m_Address = aCommand.m_Address
        m_Type = aCommand.m_Type

        m_ReadPriority = aCommand.m_ReadPriority
        m_WritePriority = aCommand.m_WritePriority

        m_ResponseCodes = aCommand.m_ResponseCodes
        ' Status is not copied; a copy starts without one.
        m_Status = Nothing
        m_ReadRequest = aCommand.m_ReadRequest
        m_WriteRequest = aCommand.m_WriteRequest
        m_ReadResponse = aCommand.m_ReadResponse
        m_WriteResponse = aCommand.m_WriteResponse
        m_ReadBlockSizeList = aCommand.m_ReadBlockSizeList
        m_WriteBlockSizeList = aCommand.m_WriteBlockSizeList
        ReDim m_CmdParams(aCommand.m_CmdParams.Length - 1)
        Dim i As Integer
        For i = 0 To aCommand.m_CmdParams.Length - 1
            m_CmdParams(i) = aCommand.m_CmdParams(i).Clone
        Next
        ' Copies of copies still point to the original pool command, so m_Origin never forms a
        ' chain.
        If aCommand.m_Origin Is Nothing Then
            m_Origin = aCommand
        Else
            m_Origin = aCommand.m_Origin
        End If
    End Sub
#End Region


#Region " Private "
    ''' <summary>
    ''' Records anOrder as key and anIndex as value. An order of -1 means "not part of this list"
    ''' and is accepted without an entry. A repeated key is logged and reported as False.
    ''' </summary>
    Private Function AddOrderToTable(ByVal anOrder As Integer, _
            ByVal anIndex As Integer, ByVal aOrderTable As SortedList, _
            ByVal aCmdParameter As CCommandParameter, _
            ByVal astrOrderType As String) As Boolean
        If anOrder = -1 Then
            Return True
        End If

        If aOrderTable.Contains(anOrder) Then
            CTraceLog.TraceErrorCC(m_EventLog, "Command: {0} Parameter: {1} - {2} order {3} was defined more than once", ID, aCmdParameter.Id, astrOrderType, anOrder)
            Return False
        End If
        aOrderTable.Add(anOrder, anIndex)
        Return True
    End Function

    ''' <summary>
    ''' SortedList enumerates by key, so the result lists the values in ascending order of key. For
    ''' example, orders 3 and 1 for parameters 0 and 1 give {1, 0}.
    ''' </summary>
    Private Function CreateOrderList(ByVal aOrderTable As SortedList) As Integer()
        If aOrderTable.Count = 0 Then
            Return Nothing
        End If

        Dim anOrder(aOrderTable.Count - 1) As Integer
        Dim i As Integer
        For i = 0 To aOrderTable.Count - 1
            anOrder(i) = aOrderTable.GetByIndex(i)
        Next
        Return anOrder
    End Function

    ''' <summary>
    ''' Walks the response order and adds up parameter sizes without resetting the sum. At each
    ''' change of block id it records the total so far. Sizes 2, 3, 4 with block ids 1, 1, 2 give
    ''' {5, 9}.
    ''' </summary>
    Private Function CreateBlockSizeList(ByVal aOrderTable As SortedList, ByVal aBlockIdTable As SortedList) As Integer()
        If aOrderTable.Count = 0 OrElse aOrderTable.Count > aBlockIdTable.Count Then
            Return Nothing
        End If

        Dim aBlockSizeList As New ArrayList
        Dim nBlockId As Integer = -1
        Dim nRespLength As Integer = 0

        Dim i As Integer
        For i = 0 To aOrderTable.Count - 1
            Dim nIndex As Integer = aOrderTable.GetByIndex(i)
            ' aBlockIdTable is keyed by parameter index, added in ascending order, so position
            ' nIndex is that parameter's block id.
            Dim nThisBlockId As Integer = aBlockIdTable.GetByIndex(nIndex)
            Dim aCmdParameter As CCommandParameter = m_CmdParams(nIndex)
            If nThisBlockId <> nBlockId Then
                ' A switch to block id -1 from a real block is rejected.
                If nThisBlockId = -1 Then
                    CTraceLog.TraceErrorCC(m_EventLog, "Command: {0} Parameter: {1} - invalid block id", ID, aCmdParameter.Id)
                    Return Nothing
                End If
                If nRespLength > 0 Then aBlockSizeList.Add(nRespLength)
                nBlockId = nThisBlockId
            End If
            nRespLength += aCmdParameter.SizeOf
        Next
        aBlockSizeList.Add(nRespLength)

        Return aBlockSizeList.ToArray(GetType(Integer))
    End Function

    Private Function IsValid(ByVal anIndex As Integer) As Boolean
        If anIndex < 0 OrElse anIndex >= Count Then
            Return False
        End If
        Return True
    End Function

    Private Function OrderCount(ByVal anOrder() As Integer) As Integer
        If m_CmdParams Is Nothing Then
            Return 0
        End If
        If Not anOrder Is Nothing Then
            Return anOrder.Length
        End If
        Return 0
    End Function

    ''' <summary>
    ''' anIndex is a position in the order list, not a parameter index.
    ''' </summary>
    Private Function GetOrderItem(ByVal anIndex As Integer, ByVal anOrder() As Integer) As CCommandParameter
        If m_CmdParams Is Nothing Then
            Return Nothing
        End If
        If anOrder Is Nothing Then
            Return Nothing
        End If
        If anIndex >= 0 AndAlso anIndex < anOrder.Length Then
            Return m_CmdParams(anOrder(anIndex))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' abIsLast is passed on to the parameter's check. Results not named here are logged with an
    ''' empty message.
    ''' </summary>
    Private Function IsDataTypeDefined(ByVal aCmdParameter As CCommandParameter, _
        ByVal abIsLast As Boolean) As Boolean
        Dim eIsValid As CCommandDataType.eValidate = aCmdParameter.CheckValid(abIsLast)
        If eIsValid = CCommandDataType.eValidate.dtValid Then
            Return True
        End If

        Dim strError As String = String.Empty
        If eIsValid = CCommandDataType.eValidate.dtUnknown Then
            strError = "Unknown type"
        ElseIf eIsValid = CCommandDataType.eValidate.dtMissingTermChar Then
            strError = "Missing terminal string character"
        ElseIf eIsValid = CCommandDataType.eValidate.dtNoSizeDefined Then
            strError = "No size defined"
        End If

        CTraceLog.TraceErrorCC(m_EventLog, "Command: {0} Parameter: {1} - DataType: {2} - {3}", ID, aCmdParameter.Id, aCmdParameter.DataType.ToString, strError)
        Return False
    End Function
#End Region


#Region " Properties "
    Public Shared Function ToTypeString(ByVal aType As eType) As String
        Return m_TypeString(aType)
    End Function

    Public ReadOnly Property IsDefined() As Boolean
        Get
            If m_Type = eType.ctUndefined Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A read/write reference type matches read, write and read/write. Any other type matches only
    ''' itself. So IsTypeOf(ctReadWrite, ctRead) is True and IsTypeOf(ctRead, ctReadWrite) is False.
    ''' </summary>
    Public Shared Function IsTypeOf(ByVal aRefType As eType, ByVal aType As eType) As Boolean
        If aType = eType.ctUndefined OrElse aRefType = eType.ctUndefined Then
            Return False
        End If

        If aType <> aRefType AndAlso aRefType <> CCommand.eType.ctReadWrite Then
            Return False
        End If
        Return True
    End Function

    Public ReadOnly Property IsPool() As Boolean
        Get
            Return m_Origin Is Nothing
        End Get
    End Property

    Public Function IsTypeOf(ByVal aType As eType) As Boolean
        Return IsTypeOf(m_Type, aType)
    End Function

    Public Function IsClassOf(ByVal aClass As eClass) As Boolean
        Return aClass = [Class]
    End Function

    Public ReadOnly Property ID() As String
        Get
            Return m_strId
        End Get
    End Property

    Public ReadOnly Property Type() As eType
        Get
            Return m_Type
        End Get
    End Property

    ''' <summary>
    ''' Returns the first parameter with this server key, or -1.
    ''' </summary>
    Public Function FindServerKey(ByVal astrServerKey As String) As Integer
        If m_CmdParams Is Nothing Then
            Return -1
        End If
        Dim i As Integer
        For i = 0 To m_CmdParams.Length - 1
            If m_CmdParams(i).ServerKey = astrServerKey Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function Find(ByVal aTransId As IProcessTransId) As Integer
        Return FindServerKey(aTransId.ServerKey)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            If m_CmdParams Is Nothing Then
                Return 0
            End If
            Return m_CmdParams.Length
        End Get
    End Property

    Public Function GetParameter(ByVal anIndex As Integer) As CCommandParameter
        If Not IsValid(anIndex) Then
            Return Nothing
        End If
        Return m_CmdParams(anIndex)
    End Function

    ''' <summary>
    ''' Default property, so cmd(True) gives the number of write request entries.
    ''' </summary>
    Default Public ReadOnly Property RequestCount(ByVal bWrite As Boolean) As Integer
        Get
            If bWrite Then
                Return OrderCount(m_WriteRequest)
            End If
            Return OrderCount(m_ReadRequest)
        End Get
    End Property

    Public ReadOnly Property ResponseCount(ByVal bWrite As Boolean) As Integer
        Get
            If bWrite Then
                Return OrderCount(m_WriteResponse)
            End If
            Return OrderCount(m_ReadResponse)
        End Get
    End Property

    Public ReadOnly Property Priority(ByVal bWrite As Boolean) As Integer
        Get
            If bWrite Then
                Return m_WritePriority
            End If
            Return m_ReadPriority
        End Get
    End Property

    Public Function GetRequest(ByVal bWrite As Boolean, ByVal anIndex As Integer) As CCommandParameter
        If bWrite Then
            Return GetOrderItem(anIndex, m_WriteRequest)
        End If
        Return GetOrderItem(anIndex, m_ReadRequest)
    End Function

    Public Function GetResponse(ByVal bWrite As Boolean, ByVal anIndex As Integer) As CCommandParameter
        If bWrite Then
            Return GetOrderItem(anIndex, m_WriteResponse)
        End If
        Return GetOrderItem(anIndex, m_ReadResponse)
    End Function

    ''' <summary>
    ''' More than one block size means a response may end early at a block boundary.
    ''' </summary>
    Public Function IsTruncated(ByVal bWrite As Boolean) As Boolean
        If bWrite Then
            If m_WriteBlockSizeList Is Nothing Then
                Return False
            End If
            Return (m_WriteBlockSizeList.Length > 1)
        End If

        If m_ReadBlockSizeList Is Nothing Then
            Return False
        End If
        Return (m_ReadBlockSizeList.Length > 1)
    End Function

    ''' <summary>
    ''' Accepts only lengths that end exactly at one of the recorded block boundaries.
    ''' </summary>
    Public Function IsValidSize(ByVal bWrite As Boolean, ByVal anRespLength As Integer) As Boolean
        If bWrite Then
            If m_WriteBlockSizeList Is Nothing Then
                Return False
            End If
            Return (Array.IndexOf(m_WriteBlockSizeList, anRespLength) <> -1)
        End If

        If m_ReadBlockSizeList Is Nothing Then
            Return False
        End If
        Return (Array.IndexOf(m_ReadBlockSizeList, anRespLength) <> -1)
    End Function

    Public Function GetServerKey(ByVal anIndex As Integer) As String
        If Not IsValid(anIndex) Then
            Return String.Empty
        End If
        Return m_CmdParams(anIndex).ServerKey
    End Function

    Public ReadOnly Property Address() As CCommandAddress
        Get
            Return m_Address
        End Get
    End Property

    Public Function GetValue(ByVal anIndex As Integer) As CProcessValue
        If Not IsValid(anIndex) Then
            Return CProcessValue.Empty
        End If
        Return m_CmdParams(anIndex).Value
    End Function

    Public Function SetValue(ByVal anIndex As Integer, ByVal aValue As CProcessValue) As Boolean
        If Not IsValid(anIndex) Then
            Return False
        End If
        m_CmdParams(anIndex).Value = aValue
        Return True
    End Function

    Public Function GetValue(ByVal aTransId As IProcessTransId) As CProcessValue
        Dim nIndex As Integer = Find(aTransId)
        If nIndex = -1 Then
            Return CProcessValue.Empty
        End If
        Return m_CmdParams(nIndex).Value
    End Function

    Public Function SetValue(ByVal aTransId As IProcessTransId, ByVal aValue As CProcessValue) As Boolean
        Dim nIndex As Integer = Find(aTransId)
        If nIndex = -1 Then
            Return False
        End If
        m_CmdParams(nIndex).Value = aValue
        Return True
    End Function

    Public Function IsOptionalValue(ByVal anIndex As Integer) As Boolean
        If Not IsValid(anIndex) Then
            Return False
        End If
        Return (m_CmdParams(anIndex).ConversionError = CCommandParameter.ConvertErrorType.cetReadNoOptionalValue)
    End Function

    Public Property Status() As CCommandStatus
        Get
            Return m_Status
        End Get
        Set(ByVal Value As CCommandStatus)
            m_Status = Value
        End Set
    End Property

    ''' <summary>
    ''' True when every non-constant parameter has a non-suspended transaction id in the list. An
    ''' empty command or empty list counts as complete. The NotRequested flags are cleared only up
    ''' to the parameter where the check stops.
    ''' </summary>
    Public Function IsCompletely(ByVal aTransIdList As CProcessTransIdList) As Boolean
        If Count = 0 OrElse aTransIdList.Count = 0 Then
            Return True
        End If

        Dim i As Integer
        For i = 0 To Count - 1
            Dim aCmdParameter As CCommandParameter = m_CmdParams(i)
            aCmdParameter.NotRequested = False
            If Not aCmdParameter.IsConstant Then
                Dim strServerkey As String = aCmdParameter.ServerKey
                Dim nIndex As Integer = aTransIdList.FindServerKey(strServerkey)
                If nIndex = -1 Then
                    Return False
                End If
                Dim aTransId As IProcessTransId = aTransIdList(nIndex)
                If aTransId.Suspend Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' True when no matched parameter is active: parameters without a transaction id are ignored.
    ''' If none match at all, the result is also True.
    ''' </summary>
    Public Function IsSuspended(ByVal aTransIdList As CProcessTransIdList) As Boolean
        If Count = 0 Then
            Return False
        End If
        Dim i As Integer
        For i = 0 To Count - 1
            Dim strServerkey As String = GetServerKey(i)
            Dim nIndex As Integer = aTransIdList.FindServerKey(strServerkey)
            If nIndex <> -1 Then
                Dim aTransId As IProcessTransId = aTransIdList(nIndex)
                If Not aTransId.Suspend Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Collects the transaction ids this command would carry but that the caller did not request.
    ''' Missing non-constant parameters get a new id, for cmAll and cmNonOrdered. Listed but
    ''' suspended ids are included for cmAll and cmSuspended. Each parameter's NotRequested flag is
    ''' set to match.
    ''' </summary>
    Public Function GetNotRequested(ByVal aTransIdList As CProcessTransIdList, ByVal aFilter As eCmdParamFilter) As CProcessTransIdList
        If Count = 0 OrElse aTransIdList Is Nothing OrElse aTransIdList.Count = 0 Then
            Return New CProcessTransIdList
        End If

        Dim aTransIdListBack As New CProcessTransIdList
        ' Read/write commands count as write here, so their write request order decides which
        ' parameters are considered.
        Dim bIsWrite As Boolean = Me.IsTypeOf(eType.ctWrite)
        Dim i As Integer
        For i = 0 To Count - 1
            Dim aCmdParameter As CCommandParameter = m_CmdParams(i)
            Dim aTransId As IProcessTransId = Nothing
            If (bIsWrite AndAlso aCmdParameter.WriteRequestOrder <> -1) OrElse Not bIsWrite AndAlso aCmdParameter.ReadRequestOrder <> -1 Then
                Dim strServerkey As String = aCmdParameter.ServerKey
                Dim nIndex As Integer = aTransIdList.FindServerKey(strServerkey)
                If nIndex = -1 AndAlso Not aCmdParameter.IsConstant Then
                    If aFilter = eCmdParamFilter.cmAll OrElse aFilter = eCmdParamFilter.cmNonOrdered Then
                        aTransId = CreateTransIdFromServerKey(strServerkey)
                    End If
                ElseIf nIndex <> -1 AndAlso (aFilter = eCmdParamFilter.cmAll OrElse aFilter = eCmdParamFilter.cmSuspended) Then
                    aTransId = aTransIdList(nIndex)
                    If Not aTransId.Suspend Then
                        aTransId = Nothing
                    End If
                End If
            End If
            If Not aTransId Is Nothing Then
                aCmdParameter.NotRequested = True
                ' The collected ids are returned in a new list, and aTransIdList itself is not
                ' changed.
                aTransIdListBack.Add(aTransId, True)
            Else
                aCmdParameter.NotRequested = False
            End If
        Next
        Return aTransIdListBack
    End Function

    ''' <summary>
    ''' Read and undefined commands always pass. Other commands pass when either all or none of
    ''' their server keys are in the list. A partial match yields False, because undefined commands
    ''' have already returned.
    ''' </summary>
    Public Function CheckClientSide(ByVal aTransIdList As CProcessTransIdArray) As Boolean
        If Count = 0 OrElse aTransIdList.Count = 0 Then
            Return True
        End If

        If m_Type = CCommand.eType.ctUndefined OrElse m_Type = CCommand.eType.ctRead Then
            Return True
        End If

        Dim alNotMatch As New ArrayList
        Dim i As Integer
        For i = 0 To Count - 1
            Dim strServerKey As String = GetServerKey(i)
            Dim nIndex As Integer = aTransIdList.FindServerKey(strServerKey)
            If nIndex = -1 Then
                alNotMatch.Add(strServerKey)
            End If
        Next
        If alNotMatch.Count = 0 OrElse alNotMatch.Count = Count Then
            Return True
        End If

        Return (m_Type = CCommand.eType.ctUndefined)
    End Function

#End Region


#Region " Oeffentliche Methoden "
    ''' <summary>
    ''' Clears the NotRequested flags set by GetNotRequested or IsCompletely.
    ''' </summary>
    Public Sub Release()
        Dim i As Integer
        For i = 0 To Count - 1
            Dim aCmdParameter As CCommandParameter = m_CmdParams(i)
            aCmdParameter.NotRequested = False
        Next
    End Sub

    Public Overridable ReadOnly Property [Class]() As eClass
        Get
            Return eClass.ccDevice
        End Get
    End Property

    ''' <summary>
    ''' True for a command of the device's communication database, False for a pseudo command.
    ''' </summary>
    Public ReadOnly Property IsSdcCommand() As Boolean
        Get
            Return [Class] = eClass.ccDevice
        End Get
    End Property

    ''' <summary>
    ''' Returns False without loading anything if the description cannot be opened. After a
    ''' successful open, the description is closed on both exit paths below.
    ''' </summary>
    Public Overridable Function Create(ByVal aComBase As CCommunicationBase, ByVal astrId As String) As Boolean
        Dim aCmdDesc As CCommandDesc = aComBase.CreateCommandDesc
        If Not aCmdDesc.Open(astrId) Then
            Return False
        End If
        m_EventLog = aComBase.EventLog

        Dim aAddress As CCommandAddress = aCmdDesc.Address
        If Not aAddress.IsValid Then
            CTraceLog.TraceErrorCC(m_EventLog, "Invalid command address {0} of command {1}", aAddress.ToString, astrId)
            aCmdDesc.Close()
            Return False
        End If

        m_strId = astrId
        m_Address = aCmdDesc.Address
        m_Type = aCmdDesc.Type
        ' If the communication base cannot handle read/write commands, the command becomes
        ' undefined.
        If m_Type = CCommand.eType.ctReadWrite AndAlso Not aComBase.IsSupportReadWrite Then
            m_Type = CCommand.eType.ctUndefined
        End If
        m_ReadPriority = aCmdDesc.ReadPriority
        m_WritePriority = aCmdDesc.WritePriority
        If [Class] = eClass.ccDevice Then
            m_ResponseCodes = aComBase.CreateResponseCodes(aCmdDesc.ResponseCodeTable)
            ' Missing response codes are only logged and do not make Create fail.
            If m_ResponseCodes Is Nothing Then
                CTraceLog.TraceErrorCC(m_EventLog, "Response codes for command {0} not defined", astrId)
            End If
        End If

        ReDim m_CmdParams(aCmdDesc.ParamCount - 1)
        Dim aOrderTables() As SortedList = New SortedList(3) {}
        Dim i As Integer
        For i = 0 To 3
            aOrderTables(i) = New SortedList
        Next
        Dim aBlockTables() As SortedList = New SortedList(1) {}
        For i = 0 To 1
            aBlockTables(i) = New SortedList
        Next
        ' Reused buffer holding first the four order numbers, then the two block ids, of the
        ' current parameter.
        Dim anOrders(3) As Integer

        Dim bRet As Boolean = True
        Dim nCount As Integer = 0
        For i = 0 To m_CmdParams.Length - 1
            ' Parameters that fail to create are skipped. nCount is the next free slot, so the
            ' stored indexes refer to the compacted array.
            Dim aCmdParameter As CCommandParameter = CreateParameter()
            If aCmdParameter.Create(i, aCmdDesc) Then
                m_CmdParams(nCount) = aCmdParameter
                anOrders(0) = aCmdParameter.ReadRequestOrder
                anOrders(1) = aCmdParameter.WriteRequestOrder
                anOrders(2) = aCmdParameter.ReadResponseOrder
                anOrders(3) = aCmdParameter.WriteResponseOrder
                Dim j As Integer
                For j = 0 To aOrderTables.Length - 1
                    ' And (not AndAlso) keeps checking the remaining tables, so every duplicate
                    ' order is logged.
                    bRet = bRet And AddOrderToTable(anOrders(j), nCount, aOrderTables(j), aCmdParameter, m_strOrderTypes(j))
                Next

                anOrders(0) = aCmdParameter.ReadBlockSizeId
                anOrders(1) = aCmdParameter.WriteBlockSizeId
                For j = 0 To aBlockTables.Length - 1
                    ' Here the parameter index is the key and the block id the value. The key is
                    ' never -1, so every created parameter gets an entry.
                    bRet = bRet And AddOrderToTable(nCount, anOrders(j), aBlockTables(j), aCmdParameter, String.Empty)
                Next
                nCount += 1
                ' AndAlso skips the data type check once an earlier error occurred. The
                ' last-parameter flag uses the description index, not nCount.
                bRet = bRet AndAlso IsDataTypeDefined(aCmdParameter, (i = m_CmdParams.Length - 1))
            End If
        Next

        ' Any skipped parameter makes Create return False, but the command keeps the parameters
        ' that did load.
        bRet = bRet AndAlso (nCount = m_CmdParams.Length)
        If nCount <> m_CmdParams.Length Then
            Dim aNewCmdParams(nCount - 1) As CCommandParameter
            Array.Copy(m_CmdParams, aNewCmdParams, nCount)
            m_CmdParams = aNewCmdParams
        End If

        ' The order lists are built from the compacted indexes, so they stay valid after the array
        ' is trimmed.
        m_ReadRequest = CreateOrderList(aOrderTables(0))
        m_WriteRequest = CreateOrderList(aOrderTables(1))
        m_ReadResponse = CreateOrderList(aOrderTables(2))
        m_WriteResponse = CreateOrderList(aOrderTables(3))

        m_ReadBlockSizeList = CreateBlockSizeList(aOrderTables(2), aBlockTables(0))
        m_WriteBlockSizeList = CreateBlockSizeList(aOrderTables(3), aBlockTables(1))

        aCmdDesc.Close()
        aCmdDesc = Nothing
        Return bRet
    End Function

    Public Overridable Function Init(ByVal aComBase As CCommunicationBase) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Sum of parameter sizes; for example sizes 2 and 4 give 6. A command without parameters
    ''' returns Double.MaxValue, so the optimizer never prefers it.
    ''' </summary>
    Public Overridable Function CalcMetric() As Double
        If m_CmdParams Is Nothing OrElse m_CmdParams.Length = 0 Then
            Return Double.MaxValue
        End If
        Dim nLen As Double = 0
        Dim i As Integer
        For i = 0 To m_CmdParams.Length - 1
            nLen += m_CmdParams(i).SizeOf
        Next
        Return nLen
    End Function

    Protected MustOverride Function CreateParameter() As CCommandParameter

    Protected MustOverride Function CreateTransIdFromServerKey(ByVal astrServerKey As String) As IProcessTransId

    Public MustOverride Function ParamClone() As CCommand

    Public Overridable ReadOnly Property ResponseCode() As CResponseCode
        Get
            ' Empty unless both the response code table and a status are present.
            If m_ResponseCodes Is Nothing OrElse m_Status Is Nothing Then
                Return CResponseCode.Empty
            End If
            Dim mResponseCode As CResponseCode = m_ResponseCodes.GetResponseCode(m_Status.ResponseCodes)
            Return mResponseCode
        End Get
    End Property

    Public Function CheckValid() As Boolean
        Dim bRet As Boolean = True
        Dim i As Integer
        For i = 0 To m_CmdParams.Length - 1
            Dim bIsLast As Boolean = (i = m_CmdParams.Length - 1)
            ' And (not AndAlso) checks and logs every parameter even after a failure.
            bRet = bRet And IsDataTypeDefined(m_CmdParams(i), bIsLast)
        Next
        Return bRet
    End Function

    ''' <summary>
    ''' In separate mode, the read request, write request, read response and write response lists
    ''' are written in that order, one line per parameter ending in Cr. anRespRow is the row where
    ''' responses start; if both response lists exist, it ends at the write response start.
    ''' anRespRow is left unchanged when there are no responses.
    ''' </summary>
    Public Function Dump(ByVal abSeparate As Boolean, ByRef anRows As Integer, ByRef anCols As Integer, ByRef anRespRow As Integer) As String
        anRows = 0
        Dim strRet As String = String.Empty

        If abSeparate Then
            Dim i As Integer
            If Not m_ReadRequest Is Nothing Then
                For i = 0 To m_ReadRequest.Length - 1
                    Dim aCmdParameter As CCommandParameter = GetOrderItem(i, m_ReadRequest)
                    If Not aCmdParameter Is Nothing Then
                        strRet &= aCmdParameter.Dump(anCols) & ControlChars.Cr
                        anRows += 1
                    End If
                Next
            End If
            If Not m_WriteRequest Is Nothing Then
                For i = 0 To m_WriteRequest.Length - 1
                    Dim aCmdParameter As CCommandParameter = GetOrderItem(i, m_WriteRequest)
                    If Not aCmdParameter Is Nothing Then
                        strRet &= aCmdParameter.Dump(anCols) & ControlChars.Cr
                        anRows += 1
                    End If
                Next
            End If
            If Not m_ReadResponse Is Nothing Then
                anRespRow = anRows
                For i = 0 To m_ReadResponse.Length - 1
                    Dim aCmdParameter As CCommandParameter = GetOrderItem(i, m_ReadResponse)
                    If Not aCmdParameter Is Nothing Then
                        strRet &= aCmdParameter.Dump(anCols) & ControlChars.Cr
                        anRows += 1
                    End If
                Next
            End If
            If Not m_WriteResponse Is Nothing Then
                anRespRow = anRows
                For i = 0 To m_WriteResponse.Length - 1
                    Dim aCmdParameter As CCommandParameter = GetOrderItem(i, m_WriteResponse)
                    If Not aCmdParameter Is Nothing Then
                        strRet &= aCmdParameter.Dump(anCols) & ControlChars.Cr
                        anRows += 1
                    End If
                Next
            End If
        Else
            Dim i As Integer
            ' Without separation, parameters are dumped in array order.
            For i = 0 To Count - 1
                Dim aCmdParameter As CCommandParameter = m_CmdParams(i)
                If Not aCmdParameter Is Nothing Then
                    strRet &= aCmdParameter.Dump(anCols) & ControlChars.Cr
                    anRows += 1
                End If
            Next
        End If
        Return strRet
    End Function
#End Region
End Class
