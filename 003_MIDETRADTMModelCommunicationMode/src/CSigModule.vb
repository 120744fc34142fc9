' Defines the data types that a communication module draws on: response codes, the communication
' base contract, command tables, command status, and response-code tables. CCommandTransTable maps
' each transaction id, by its MirrorId, to the pool commands that FindNonPrior selects, and
' answers per-id and per-list lookups by command type. CCommandStatus subclasses carry the outcome
' of one exchange. They fall back to a default response code when no codes were received.
' CCommandRespCodes holds byte-range patterns with class and text, set up by Create and SetItem.
' It turns raw response bytes into a CResponseCode.
#Region "imports"

Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel

#End Region

Public Class CResponseCode
    Inherits CProcessTagErrorCode

#Region "declarations/public"
    ''' <summary>
    ''' The position of each name is the numeric eClass value it maps to, so this order must match
    ''' the enum.
    ''' </summary>
    Shared ReadOnly m_strClassString() As String = _
        {"UNKNOWN", "EMPTY", "SUCCESS", "DEVICE_BUSY", "WARNING", "ERROR"}

#End Region

#Region "public"

    Public Shared ReadOnly Empty As CResponseCode = New CResponseCode
    Public Shared ReadOnly InvalidKey As CResponseCode = New CResponseCode("Unknown response code", eClass.Error)

    ''' <summary>
    ''' Trims the input, then matches it exactly against the names. For example, " SUCCESS " becomes
    ''' "SUCCESS", which is found at index 2 and returned as CType(2, eClass). Text that matches
    ''' nothing yields eClass.Unknown. astrClass must not be Nothing, because Trim is called on it.
    ''' </summary>
    Public Shared Function GetClassFromString(ByVal astrClass As String) As eClass

        astrClass = astrClass.Trim()

        Dim nClass As eClass = eClass.Unknown

        For nIndex As Integer = 0 To m_strClassString.Length - 1

            If astrClass = m_strClassString(nIndex) Then
                nClass = CType(nIndex, eClass)
                Exit For
            End If

        Next nIndex

        Return nClass

    End Function

#End Region

#Region "protected"
    ''' <summary>
    ''' New Byte(0) {} is a one-element array holding 0; the text is the first class name. The
    ''' shared Empty instance uses this constructor.
    ''' </summary>
    Protected Sub New()
        '-- empty constructor

        MyBase.New(New Byte(0) {}, m_strClassString(0))

    End Sub

    Public Sub New(ByVal anRespCodes() As Byte, ByVal astrErrorText As String)

        MyBase.New(anRespCodes, astrErrorText)

    End Sub

    Public Sub New(ByVal anRespCodes() As Byte, ByVal astrErrorText As String, ByVal nClass As eClass)

        MyBase.New(anRespCodes, astrErrorText, nClass)

    End Sub

    Public Sub New(ByVal anError As Integer, ByVal anTier As eTier, ByVal astrErrorText As String)

        MyBase.New(anError, anTier, astrErrorText)

    End Sub

    Public Sub New(ByVal aErrorCode As CProcessTagErrorCode)
        MyBase.New(aErrorCode)
    End Sub

    Private Sub New(ByVal astrErrorText As String, ByVal nClass As eClass)

        MyBase.New(Nothing, astrErrorText, nClass)

    End Sub

#End Region

End Class

''' <summary>
''' Contract for a communication database. CCommunicationModule.Create and Init refuse a base whose
''' IsOpen is False, and Create takes its command table and protocol name from here.
''' </summary>
Public MustInherit Class CCommunicationBase

#Region "public"

    Public Sub New()

    End Sub

#End Region

#Region "public interface"

    Public MustOverride Function Open() As Boolean

    Public MustOverride ReadOnly Property IsOpen() As Boolean

    Public MustOverride ReadOnly Property Name() As String

    Public MustOverride ReadOnly Property Protocol() As String

    Public MustOverride Function CreateCommandTable() As CCommandTable

    Public MustOverride Function CreateCommandDesc() As CCommandDesc

    Public MustOverride Function CreateResponseCodes(ByVal astrName As String) As CCommandRespCodes

    Public MustOverride ReadOnly Property IsSupportReadWrite() As Boolean

    Public MustOverride ReadOnly Property EventLog() As IEventLog

    Public Overridable Sub Close()

    End Sub

#End Region

End Class

''' <summary>
''' Translation table from transaction id to its command list. m_CommandsList is indexed by each
''' id's MirrorId, and m_nMaxCommands records the longest per-id list.
''' </summary>
Public Class CCommandTransTable

#Region "declarations"

    Private m_TransIdList As CProcessTransIdArray = Nothing
    Private m_CommandsList() As CCommandList = Nothing

    Private m_bComplete As Boolean = False
    Private m_nMaxCommands As Integer = 0

#End Region

#Region "private methods"
    ''' <summary>
    ''' An id whose MirrorId lies beyond the table gets an empty list and no warning. An id that is
    ''' inside the table but has no command of the given type gets an empty list and a trace
    ''' warning.
    ''' </summary>
    Private Function GetCommands(ByVal aTransId As IProcessTransId, _
        ByVal aType As CCommand.eType) As CCommandList
        Dim aCommands As CCommandList = _
            New CCommandList(CCommandList.eType.ctUtility)

        Dim aList As CCommandList
        Dim nIndex As Integer = aTransId.MirrorId

        If nIndex >= m_CommandsList.Length Then Return aCommands

        aList = m_CommandsList(nIndex)
        aCommands = aList.GetCommands(aType)

        If aCommands.Count = 0 Then

            CTraceLog.TraceWarning( _
                "No {0} command defined for transaction id {1}", _
                CCommand.ToTypeString(aType), _
                aTransId.ToString)

        End If

        Return aCommands

    End Function

#End Region

#Region "public methods"

    ''' <summary>
    ''' Each MirrorId in aTransIdList must lie between 0 and Count - 1, because it indexes the array
    ''' sized here.
    ''' </summary>
    Public Function Create(ByVal aCommandList As CCommandList, _
        ByVal aTransIdList As CProcessTransIdArray) As Boolean

        m_TransIdList = aTransIdList
        ReDim m_CommandsList(aTransIdList.Count - 1)

        Dim nDefined As Integer = 0

        For nTransId As Integer = 0 To aTransIdList.Count - 1

            Dim transId As IProcessTransId = aTransIdList(nTransId)
            Dim nNextCommand As Integer = 0
            Dim aCommands As New CCommandList(CCommandList.eType.ctPool)

            If transId.IsValid Then

                Do Until nNextCommand = -1

                    ' FindNonPrior is read through its first element, which is taken as the next
                    ' matching index, or -1 when there is none. The search restarts one past the
                    ' last hit, so every match is collected in pool order.
                    nNextCommand = aCommandList.FindNonPrior(transId, nNextCommand)(0)
                    If nNextCommand = -1 Then Exit Do

                    aCommands.Add(aCommandList(nNextCommand))

                    nNextCommand += 1

                Loop

                If aCommands.Count > 0 Then

                    nDefined += 1
                    If aCommands.Count > m_nMaxCommands Then m_nMaxCommands = aCommands.Count

                End If

            Else

                ' Invalid ids count as defined and keep an empty list, so they do not make the
                ' table incomplete.
                nDefined += 1

            End If

            m_CommandsList(transId.MirrorId) = aCommands

        Next nTransId

        ' Complete means each valid id got at least one command. For example, with 5 ids of which
        ' 1 is invalid and 3 have commands, nDefined is 4, so the result is False.
        m_bComplete = (nDefined = m_CommandsList.Length)

        Return m_bComplete

    End Function

    ''' <summary>
    ''' Replaces each undefined id in place with the table's id that has the same ServerKey. It
    ''' returns False if any id could not be found, but still resolves the rest.
    ''' </summary>
    Public Function CompleteTransIdList(ByVal aTransIdList As CProcessTransIdList) As Boolean

        CompleteTransIdList = True

        For nTransId As Integer = 0 To aTransIdList.Count - 1

            Dim aTransId As IProcessTransId = aTransIdList.Item(nTransId)

            If Not aTransId.IsDefined Then

                Dim nPos As Integer = m_TransIdList.FindServerKey(aTransId.ServerKey)
                If nPos = -1 Then
                    CompleteTransIdList = False

                Else
                    aTransIdList.Replace(nTransId, m_TransIdList.Item(nPos))

                End If

            End If

        Next nTransId


    End Function

#End Region

#Region "public interface"

    Public ReadOnly Property IsComplete() As Boolean
        Get
            Return m_bComplete
        End Get
    End Property

    ''' <summary>
    ''' True only if no id has more than one command. An empty table, where the maximum is 0, gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsUnique() As Boolean
        Get
            Return m_nMaxCommands = 1
        End Get
    End Property

    ''' <summary>
    ''' Returns one command list per id that has commands of aType, and Nothing if none do.
    ''' abIsUnique is set only when an array is returned. For example, per-id counts of 1 and 1 give
    ''' True, while 1 and 2 give False.
    ''' </summary>
    Public Function GetCommandsList(ByVal aTransIdList As CProcessTransIdList, _
        ByVal aType As CCommand.eType, ByRef abIsUnique As Boolean) As CCommandList()

        If m_nMaxCommands = 0 Then Return Nothing

        Dim aList As New ArrayList
        Dim aCommands As CCommandList
        Dim aAllCommands() As CCommandList

        For nTrans As Integer = 0 To aTransIdList.Count - 1

            aCommands = GetCommands(aTransIdList.Item(nTrans), aType)
            If aCommands.Count > 0 Then aList.Add(aCommands)

        Next nTrans

        If aList.Count = 0 Then Return Nothing

        ReDim aAllCommands(aList.Count - 1)

        abIsUnique = True
        For nList As Integer = 0 To aList.Count - 1

            aCommands = aList.Item(nList)
            aAllCommands(nList) = aCommands
            abIsUnique = abIsUnique And aCommands.Count = 1

        Next nList

        Return aAllCommands

    End Function

    Public Function GetCommands(ByVal aTransIdList As CProcessTransIdList, _
        ByVal aType As CCommand.eType, ByVal abOnlyOne As Boolean) As CCommandList
        Dim aCommands As New CCommandList(CCommandList.eType.ctUtility)

        For nTransId As Integer = 0 To aTransIdList.Count - 1

            Dim transId As IProcessTransId = aTransIdList(nTransId)
            Dim aList As CCommandList = GetCommands(transId, aType)

            ' With abOnlyOne, only the first matching command per id is kept. Ids without a match
            ' add nothing.
            If abOnlyOne Then aList = aList.GetFirstCommand()
            aCommands.Add(aList)

        Next nTransId

        Return aCommands

    End Function

    ''' <summary>
    ''' Produces one row per table slot as "id&lt;Tab&gt;cmd1,cmd2&lt;CR&gt;", and reports the shape
    ''' through anRows and anCols (always 2 columns).
    ''' </summary>
    Public Function Dump(ByRef anRows As Integer, _
        ByRef anCols As Integer) As String

        anRows = m_CommandsList.Length
        anCols = 2

        Dump = String.Empty

        For nItem As Integer = 0 To m_CommandsList.Length - 1

            Dim strList As String = String.Empty
            Dim aList As CCommandList = m_CommandsList(nItem)
            If Not aList Is Nothing Then

                Dim aCmds(aList.Count - 1) As String

                For nCmd As Integer = 0 To m_CommandsList(nItem).Count - 1

                    aCmds(nCmd) = aList(nCmd).ID
                    strList = String.Join(",", aCmds)

                Next nCmd

            End If

            Dump = _
                String.Concat(Dump, _
                    m_TransIdList(nItem).ToString, _
                    vbTab, strList, vbCr)

        Next nItem

    End Function

#End Region

End Class

''' <summary>
''' Source of command ids. CreateCommandList opens it, reads CommandCount ids by index from 0, and
''' then closes it.
''' </summary>
Public MustInherit Class CCommandTable

#Region "public"

    Public Sub New()

    End Sub
#End Region

#Region "public interface"

    Public MustOverride Function Open() As Boolean

    Public MustOverride ReadOnly Property CommandCount() As Integer

    Public MustOverride Function GetCommandId(ByVal anIndex As Integer) As String

    Public Overridable Sub Close()

    End Sub

#End Region

End Class

Public MustInherit Class CCommandStatus

#Region "public constants"

    ''' <summary>
    ''' Communication error codes. Any nonzero value makes IsCommunicationError True.
    ''' </summary>
    Public Const COMMERR_CONNECT As Integer = 100
    Public Const COMMERR_ABORTED As Integer = 101
    Public Const COMMERR_OTHER As Integer = 102

#End Region

#Region "private declarations"

    Protected m_CommunicationError As Integer = 0
    Protected m_CommunicationErrorText As String = String.Empty
    Protected m_ProtocolError As Byte() = Nothing
    Protected m_RespCodes As Byte() = Nothing

    Protected m_bHasResponseData As Boolean = False

#End Region

#Region "protected methods"

    Protected MustOverride ReadOnly Property DefaultRespCode() As Byte()

#End Region

#Region "public methods"

    Protected Sub New()

    End Sub

    Public Sub New(ByVal aHasResponseData As Boolean)

        m_bHasResponseData = aHasResponseData

    End Sub


#End Region

#Region "public interface"

    ''' <summary>
    ''' True when no response codes were received, even though ResponseCodes still returns the
    ''' default.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return (m_RespCodes Is Nothing)
        End Get
    End Property

    Public ReadOnly Property CommunicationError() As Integer
        Get
            Return m_CommunicationError
        End Get
    End Property


    Public ReadOnly Property CommunicationErrorText() As String
        Get
            Return m_CommunicationErrorText
        End Get
    End Property

    ''' <summary>
    ''' Never falls back silently to Nothing: when no codes were stored, the subclass default is
    ''' returned instead.
    ''' </summary>
    Public ReadOnly Property ResponseCodes() As Byte()
        Get
            If m_RespCodes Is Nothing Then Return DefaultRespCode

            Return m_RespCodes

        End Get
    End Property

    Public ReadOnly Property ProtocolError() As Byte()
        Get

            Return m_ProtocolError

        End Get
    End Property

    Public ReadOnly Property HasResponseData() As Boolean
        Get
            Return m_bHasResponseData
        End Get
    End Property


    Public Overridable ReadOnly Property IsCommunicationError() As Boolean
        Get
            Return (m_CommunicationError <> 0)
        End Get
    End Property

    ''' <summary>
    ''' Special device status to oben needed
    ''' to be replace STX, ETX params by Status
    ''' for rosemount generic protocol
    ''' </summary>
    Public Overridable ReadOnly Property DeviceStatus() As Byte
        Get

            Return 0

        End Get

    End Property

    ''' <summary>
    ''' Additional text for response description 
    ''' for specific protocolls
    ''' </summary>
    Public Overridable ReadOnly Property AdditionalDescription() As String
        Get

            Return String.Empty

        End Get
    End Property

#End Region
End Class

Public Class CSucceededCommandStatus
    Inherits CCommandStatus

#Region "private"

    ''' <summary>
    ''' One shared instance, handed out through Exemplar for reuse.
    ''' </summary>
    Private Shared m_Exemplar As New CSucceededCommandStatus()

#End Region


#Region "public"

    Public Sub New()

    End Sub

    Protected Overrides ReadOnly Property DefaultRespCode() As Byte()
        Get
            Return CProcessTagErrorCode.SuccessCode.CommandResponse
        End Get
    End Property

    Public Shared ReadOnly Property Exemplar() As CSucceededCommandStatus
        Get
            Return m_Exemplar
        End Get
    End Property

#End Region
End Class

Public Class CCommErrorCommandStatus
    Inherits CCommandStatus

#Region "public"

    Public Sub New(ByVal aCommErr As Integer, _
                    ByVal aCommErrText As String)

        m_CommunicationError = aCommErr
        m_CommunicationErrorText = aCommErrText

    End Sub

#End Region

#Region "protected"

    ''' <summary>
    ''' A new single-byte array holding 0 is built on every call.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultRespCode() As Byte()
        Get
            Dim aDefaultRespCode() As Byte

            ReDim aDefaultRespCode(0)
            aDefaultRespCode(0) = 0

            Return aDefaultRespCode
        End Get
    End Property

#End Region
End Class

Public Class CCommandRespCodes

#Region "declarations"
    ''' <summary>
    ''' One response pattern: ranges holds one byte range per position of the response code, matched
    ''' in order.
    ''' </summary>
    Private Structure TItem

        Dim ranges As CProcessRange()
        Dim nClass As CProcessTagErrorCode.eClass
        Dim strText As String

        Public Sub New(ByVal aRanges() As CProcessRange, _
            ByVal anClass As CProcessTagErrorCode.eClass, _
            ByVal astrText As String)

            ranges = aRanges
            nClass = anClass
            strText = astrText

        End Sub
    End Structure

    Private m_strName As String = String.Empty
    Private m_RespNotFoundText As String = "response {0} code not found"

    Private m_Items As TItem() = Nothing

#End Region

#Region "protected methods"
    ''' <summary>
    ''' Returns the index of the first item whose ranges contain every input byte at the same
    ''' position. For example, ranges [0..0] and [0..255] match the input {0, 5}. Each item must
    ''' have at least as many ranges as the input has bytes. Nothing or empty input gives -1.
    ''' </summary>
    Protected Function Find(ByVal anRespCodes() As Byte) As Integer

        If m_Items Is Nothing OrElse anRespCodes Is Nothing _
            OrElse anRespCodes.Length = 0 Then Return -1

        Dim valRespCode As CProcessValue

        For nItem As Integer = 0 To m_Items.Length - 1

            Dim nFound As Integer = 0

            For nRespCode As Integer = 0 To anRespCodes.Length - 1

                '-- range might be part of tag

                valRespCode = New CProcessValue(CLng(anRespCodes(nRespCode)), TypeCode.Byte)

                If Not m_Items(nItem).ranges(nRespCode).IsBetween(valRespCode) Then Exit For

                nFound += 1

            Next nRespCode

            If nFound = anRespCodes.Length Then

                Return nItem

            End If

        Next nItem

        Return -1

    End Function

    ''' <summary>
    ''' Joins the bytes in decimal with commas; for example, {3, 16} becomes "3,16".
    ''' </summary>
    Protected Function RespCodeToString(ByVal anRespCodes() As Byte) As String
        If anRespCodes Is Nothing Then
            Return String.Empty
        End If
        RespCodeToString = String.Empty
        For nCode As Integer = 0 To anRespCodes.Length - 1
            RespCodeToString = String.Concat(RespCodeToString, anRespCodes(nCode).ToString())
            If nCode < anRespCodes.Length - 1 Then
                RespCodeToString = String.Concat(RespCodeToString, ",")
            End If
        Next nCode
    End Function

    Protected Overridable Function GetNotFoundText(ByVal anRespCodes() As Byte) As String
        Return String.Format(m_RespNotFoundText, RespCodeToString(anRespCodes))
    End Function

    ''' <summary>
    ''' An index of -1 or one past the items gives the not-found text; for {3, 16} that is "response
    ''' 3,16 code not found".
    ''' </summary>
    Protected Overridable Function GetText(ByVal anIndex As Integer, _
        ByVal anRespCodes() As Byte) As String

        If anIndex = -1 OrElse anIndex >= Count Then
            Return GetNotFoundText(anRespCodes)
        End If

        Return m_Items(anIndex).strText

    End Function
#End Region

#Region "public methods"

    Public Sub New()

    End Sub

#End Region

#Region "public interface"

    Public ReadOnly Property Name() As String
        Get
            Return m_strName
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            If m_Items Is Nothing Then Return 0
            Return m_Items.Length
        End Get
    End Property

    Public Function GetResponseCode(ByVal anRespCodes() As Byte) As CResponseCode

        Dim nIndex As Integer = Find(anRespCodes)

        If nIndex = -1 Then
            ' A code that is not found keeps only the bytes and the text, and gets no class from
            ' this table.
            Return New CResponseCode(anRespCodes, GetText(nIndex, anRespCodes))
        End If

        Return New CResponseCode(anRespCodes, GetText(nIndex, anRespCodes), m_Items(nIndex).nClass)

    End Function

    Public Function SetItem(ByVal anIndex As Integer, _
                    ByVal anRespCodes() As CProcessRange, _
                    ByVal astrClass As String, _
                    ByVal astrText As String) As Boolean

        ' Only the upper bound is checked. Slots must exist from Create first.
        If (anIndex >= Count) Then Return False

        Dim nClass As CProcessTagErrorCode.eClass = CResponseCode.GetClassFromString(astrClass)

        m_Items(anIndex) = New TItem(anRespCodes, nClass, astrText)

        Return True

    End Function

    ''' <summary>
    ''' Allocates anCount empty slots, which SetItem then fills one by one. With a count of 0 the
    ''' array is empty and Count is 0.
    ''' </summary>
    Public Overridable Function Create(ByVal astrName As String, _
        ByVal anCount As Integer) As Boolean

        m_strName = astrName
        ReDim m_Items(anCount - 1)

        Return True

    End Function

#End Region

End Class
