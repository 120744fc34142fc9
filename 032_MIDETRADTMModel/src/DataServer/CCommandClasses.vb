' Builds command statements that pair server keys with process values, then expands them into one
' leaf statement per key or per row of values. A plain CCommandStatement is a leaf with Count 0.
' CEnumeratedStatement and CMultiEnumeratedStatement have a Count above 0, and their Item builds a
' new leaf from the chosen key or row followed by a nested statement's keys and values, with the
' enumerated statement as Parent. CCommandStatementEnumerator walks Item by index through the
' ICommandStatement interface. CCommandFlowClass keeps a command type and a statement and hands
' out the current leaf, advancing with that enumerator.
#Region "Imports"

Imports LANTAVIA.Libraries.ProcessModel
Imports m = MIDETRA.DTM.Model.CommunicationModel

#End Region

#Region "Namespace"

Namespace DataServer

#End Region

#Region "CCommandStatement Class"

    Public Class CCommandStatement
        Implements ICommandStatement

#Region "Constants & Types"
#End Region

#Region "Member Variables"

        ''' <summary>
        ''' Set only on the protected constructor's last step, so a statement left unfinished by an
        ''' early exit has no parent.
        ''' </summary>
        Private m_Parent As ICommandStatement = Nothing
        ''' <summary>
        ''' Keys and values stay Nothing when a constructor exits early, and IsExecutable reads that
        ''' as not executable.
        ''' </summary>
        Private m_strServerKeys() As String = Nothing
        Private m_Values() As CProcessValue = Nothing

#End Region

#Region "Constructor & Destructor"

        ' /// Default constructor
        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Builds a child statement whose keys are astrServerKeys followed by aStatement's keys,
        ''' and whose values follow the same order. For example, keys {"A"} with inner keys
        ''' {"X","Y"} give {"A","X","Y"}. Both arrays are new, so later changes to the source arrays
        ''' do not reach this statement.
        ''' </summary>
        Protected Sub New(ByVal astrServerKeys() As String, ByVal aValues() As CProcessValue _
            , ByVal aStatement As ICommandStatement, ByVal aParent As ICommandStatement)
            Dim ns As Integer

            If astrServerKeys Is Nothing Then
                Exit Sub
            ElseIf astrServerKeys.Length = 0 Then
                Exit Sub
            End If

            ns = 0 : If Not aStatement Is Nothing Then ns = aStatement.ServerKeys.Length
            ReDim m_strServerKeys(astrServerKeys.Length + ns - 1)
            Array.Copy(astrServerKeys, 0, m_strServerKeys, 0, astrServerKeys.Length)
            If ns > 0 Then
                Array.Copy(aStatement.ServerKeys, 0, m_strServerKeys _
                    , astrServerKeys.Length, aStatement.ServerKeys.Length)
            End If
            ' When the nested statement is not executable, the keys are kept but the values stay
            ' Nothing, so this statement is not executable either.
            If Not aStatement Is Nothing Then If Not aStatement.IsExecutable Then Exit Sub

            ' A key/value count mismatch also leaves the values Nothing.
            If Not aValues Is Nothing Then If astrServerKeys.Length <> aValues.Length Then Exit Sub
            ReDim m_Values(aValues.Length + aStatement.Values.Length - 1)
            Array.Copy(aValues, 0, m_Values, 0, aValues.Length)
            If ns > 0 Then
                Array.Copy(aStatement.Values, 0, m_Values, aValues.Length, aStatement.Values.Length)
            End If

            m_Parent = aParent
        End Sub

        ''' <summary>
        ''' The keys array is stored by reference rather than copied, so it stays shared with the
        ''' caller.
        ''' </summary>
        Public Sub New(ByVal astrServerKeys() As String, ByVal aValues() As CProcessValue)
            If astrServerKeys Is Nothing Then Exit Sub
            If astrServerKeys.Length = 0 Then Exit Sub
            m_strServerKeys = astrServerKeys

            ' Mismatched counts exit with the values still Nothing, which makes the statement not
            ' executable.
            If Not aValues Is Nothing Then If astrServerKeys.Length <> aValues.Length Then Exit Sub

            ' With no values given, an array of key length filled with Nothing is made, so a
            ' key-only statement still counts as executable. CMultiEnumeratedStatement relies on
            ' this when it passes Nothing.
            If aValues Is Nothing Then
                ReDim aValues(astrServerKeys.Length - 1)
            End If
            m_Values = aValues
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property ServerKeys() As String() Implements ICommandStatement.ServerKeys
            Get
                ' Returns empty arrays instead of Nothing, so callers can read Length without a
                ' check.
                If m_strServerKeys Is Nothing Then Return New String() {}
                Return m_strServerKeys
            End Get
        End Property

        Public ReadOnly Property Values() As CProcessValue() Implements ICommandStatement.Values
            Get
                If m_Values Is Nothing Then Return New CProcessValue() {}
                Return m_Values
            End Get
        End Property

        Public Overridable ReadOnly Property Parent() As ICommandStatement Implements ICommandStatement.Parent
            Get
                Return m_Parent
            End Get
        End Property

#End Region

#Region "Methods & Functions"

        ''' <summary>
        ''' A leaf has Count 0 and Item Nothing, and CCommandFlowClass hands a Count-0 statement out
        ''' as itself.
        ''' </summary>
        Protected Overridable ReadOnly Property Count() As Integer Implements ICommandStatement.Count
            Get
                Return 0
            End Get
        End Property

        Protected Overridable Function Item(ByVal anIndex As Integer) As ICommandStatement Implements ICommandStatement.Item
            Return Nothing
        End Function

        Public Overridable ReadOnly Property IsExecutable() As Boolean Implements ICommandStatement.IsExecutable
            Get
                If m_strServerKeys Is Nothing Then Return False
                If m_Values Is Nothing Then Return False
                Return True
            End Get
        End Property

#End Region

    End Class

#End Region

#Region "CCommandEmptyStatement Class"

    Public Class CCommandEmptyStatement
        Inherits CCommandStatement

#Region "Constants & Types"
#End Region

#Region "Member Variables"

        ''' <summary>
        ''' Created once when the type loads. It has no keys or values, yet IsExecutable below
        ''' reports True.
        ''' </summary>
        Private Shared m_Exemplar As CCommandStatement = New CCommandEmptyStatement

#End Region

#Region "Constructor & Destructor"

        Public Sub New()
        End Sub

#End Region

#Region "Public Properties"

        Public Shared ReadOnly Property Exemplar() As CCommandStatement
            Get
                Return m_Exemplar
            End Get
        End Property

#End Region

#Region "Methods & Functions"

        Public Overrides ReadOnly Property IsExecutable() As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

    End Class

#End Region

#Region "CEnumeratedStatement Class"

    Public Class CEnumeratedStatement
        Inherits CCommandStatement

#Region "Constants & Types"
#End Region

#Region "Member Variables"

        ''' <summary>
        ''' The nested statement whose keys and values are appended after each enumerated key in the
        ''' children Item builds.
        ''' </summary>
        Protected m_Statement As ICommandStatement = Nothing

#End Region

#Region "Constructor & Destructor"

        ' /// Default constructor
        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' m_Statement is set only when values are given and their count equals the key count.
        ''' Otherwise it stays Nothing and IsExecutable returns False.
        ''' </summary>
        Public Sub New(ByVal astrServerKeys() As String, ByVal aValues() As CProcessValue _
            , ByVal aStatement As ICommandStatement)
            MyBase.New(astrServerKeys, aValues)

            If Me.Values Is Nothing Then Exit Sub
            If astrServerKeys Is Nothing Then Exit Sub
            If aValues Is Nothing Then Exit Sub
            If astrServerKeys.Length = 0 Then Exit Sub
            If astrServerKeys.Length <> aValues.Length Then Exit Sub

            m_Statement = aStatement
        End Sub

#End Region

#Region "Public Properties"
#End Region

#Region "Methods & Functions"

        ''' <summary>
        ''' One child per key.
        ''' </summary>
        Protected Overrides ReadOnly Property Count() As Integer
            Get
                If ServerKeys Is Nothing Then Return 0
                Return ServerKeys.Length
            End Get
        End Property

        ''' <summary>
        ''' Each call builds a new CCommandStatement from key i and value anIndex, followed by
        ''' m_Statement's keys and values, with Me as parent. For example, keys {"A","B"} and inner
        ''' key "X" make Item(1) give keys {"B","X"}. An index outside 0 to Count-1 returns Nothing.
        ''' </summary>
        Protected Overrides Function Item(ByVal anIndex As Integer) As ICommandStatement
            Dim i As Integer = anIndex

            If ServerKeys.Length = 1 Then i = 0

            If anIndex >= 0 AndAlso anIndex < Count Then
                Return New CCommandStatement(New String() {ServerKeys(i)}, New CProcessValue() {Values(anIndex)} _
                    , m_Statement, Me)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Needs the nested statement to be executable as well, because every child built by Item
        ''' carries its values.
        ''' </summary>
        Public Overrides ReadOnly Property IsExecutable() As Boolean
            Get
                If Not MyBase.IsExecutable Then Return False
                If m_Statement Is Nothing Then Return False
                If Not m_Statement.IsExecutable Then Return False
                Return True
            End Get
        End Property

#End Region

    End Class

#End Region

#Region "CMultiEnumeratedStatement Class"

    Public Class CMultiEnumeratedStatement
        Inherits CEnumeratedStatement

#Region "Constants & Types"
#End Region

#Region "Member Variables"

        ''' <summary>
        ''' m_nCount is the number of complete rows, and m_Current is a one-row buffer reused by
        ''' Item.
        ''' </summary>
        Private m_nCount As Integer = 0
        Private m_Current() As CProcessValue = Nothing
        Private m_Rows() As CProcessValue = Nothing

#End Region

#Region "Constructor & Destructor"

        Public Sub New(ByVal astrServerKeys() As String, ByVal aValues() As CProcessValue _
            , ByVal aStatement As ICommandStatement)
            MyBase.New(astrServerKeys, Nothing, aStatement)

            ' The base takes one value per key, so the rows of values are kept here. m_Statement
            ' is set only when keys and at least one row of values are given. Otherwise Count
            ' stays 0.
            If astrServerKeys Is Nothing OrElse aValues Is Nothing Then Exit Sub
            If astrServerKeys.Length = 0 OrElse aValues.Length < astrServerKeys.Length Then Exit Sub
            m_Statement = aStatement
            m_Rows = aValues
            If m_Statement Is Nothing Then Exit Sub

            ' Integer division drops an incomplete last row: 7 values with 3 keys give 2 rows, and
            ' the seventh value is ignored.
            m_nCount = aValues.Length \ astrServerKeys.Length
            ReDim m_Current(astrServerKeys.Length - 1)
        End Sub

#End Region

#Region "Public Properties"
#End Region

#Region "Methods & Functions"

        Protected Overrides ReadOnly Property Count() As Integer
            Get
                Return m_nCount
            End Get
        End Property

        Protected Overrides Function Item(ByVal anIndex As Integer) As ICommandStatement
            If anIndex < 0 OrElse anIndex >= Count Then Return Nothing

            ' m_Current is overwritten on every Item call. Earlier results keep their own values
            ' because the CCommandStatement constructor copies the row into a new array. Row n
            ' starts at n * key count, so with 3 keys, index 1 copies m_Rows(3) to m_Rows(5).
            Array.Copy(m_Rows, anIndex * ServerKeys.Length, m_Current, 0, ServerKeys.Length)
            ' Each child gets all the keys, not a single one, followed by the nested statement's
            ' keys.
            Return New CCommandStatement(ServerKeys, m_Current, m_Statement, Me)
        End Function

#End Region

    End Class

#End Region

#Region "CCommandStatementEnumerator Class"

    Public Class CCommandStatementEnumerator
        Implements System.Collections.IEnumerator

#Region "Constants & Types"
#End Region

#Region "Member Variables"

        Private m_Statement As ICommandStatement = Nothing
        ''' <summary>
        ''' -1 means before the first item. The constructor sets 0 instead, so the first item can be
        ''' read before any MoveNext.
        ''' </summary>
        Private m_LoopIndex As Integer = -1

#End Region

#Region "Constructor & Destructor"

        ' /// Default constructor
        Protected Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal aStatement As ICommandStatement)
            m_Statement = aStatement
            If aStatement Is Nothing Then Exit Sub

            m_LoopIndex = 0
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Calls Item on every read, so each read builds a new statement object. For the shown
        ''' classes, an index outside the range yields Nothing.
        ''' </summary>
        Public ReadOnly Property Current() As ICommandStatement
            Get
                If m_LoopIndex = -1 OrElse m_Statement Is Nothing Then Return Nothing
                Return m_Statement.Item(m_LoopIndex)
            End Get
        End Property

        Private ReadOnly Property System_Collections_IEnumerator_Current() As Object _
            Implements System.Collections.IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

#End Region

#Region "Methods & Functions"

        Public Function MoveNext() As Boolean _
            Implements System.Collections.IEnumerator.MoveNext

            ' Count is reached through the interface because the implementations declare it
            ' Protected. The index starts at 0, so with Count = 2 MoveNext returns True once
            ' (index 1) and False from then on.
            If m_Statement Is Nothing OrElse m_LoopIndex >= m_Statement.Count - 1 Then Return False
            m_LoopIndex += 1
            Return True
        End Function

        ''' <summary>
        ''' After Reset, Current returns Nothing until MoveNext moves the index to 0.
        ''' </summary>
        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            m_LoopIndex = -1
        End Sub

#End Region

    End Class

#End Region

#Region "CCommandFlowClass Class"

    Public Class CCommandFlowClass

        ' /// Member Variables
        Private m_CmdType As m.CCommand.eType = 0
        ''' <summary>
        ''' Created lazily by CurrentStatement, not by Create.
        ''' </summary>
        Private m_Enumerator As CCommandStatementEnumerator = Nothing
        Private m_Statement As ICommandStatement = Nothing

        ' /// Constructor and Destructor
        Public Sub New()
            MyBase.New()
        End Sub

        ' /// Methods
        Public Function Create(ByVal aCmdType As m.CCommand.eType, ByVal aStatement As ICommandStatement) As Boolean
            ' Type 0 means no command. On any rejection the previous type and statement are kept.
            If aCmdType = 0 Then Return False
            If aStatement Is Nothing Then Return False
            If Not aStatement.IsExecutable Then Return False

            m_CmdType = aCmdType
            m_Statement = aStatement
            Return True
        End Function

        Public ReadOnly Property IsExecutable() As Boolean
            Get
                If m_CmdType = 0 Then Return False
                If m_Statement Is Nothing OrElse Not m_Statement.IsExecutable Then Return False
                Return True
            End Get
        End Property

        Public ReadOnly Property IsRead() As Boolean
            Get
                Return (m_CmdType = m.CCommand.eType.ReadData)
            End Get
        End Property

        ''' <summary>
        ''' A Count-0 statement is returned as itself. Otherwise the enumerator is created on the
        ''' first read at index 0, so the first call returns item 0 without MoveNextStatement.
        ''' </summary>
        Public ReadOnly Property CurrentStatement() As ICommandStatement
            Get
                If m_Statement Is Nothing Then Return Nothing
                If m_Statement.Count = 0 Then Return m_Statement
                If m_Enumerator Is Nothing Then
                    m_Enumerator = New CCommandStatementEnumerator(m_Statement)
                End If
                Return m_Enumerator.Current
            End Get
        End Property

        ''' <summary>
        ''' Returns False until CurrentStatement has been read once, since only that read creates
        ''' the enumerator. Callers therefore read CurrentStatement first, then alternate
        ''' MoveNextStatement and CurrentStatement.
        ''' </summary>
        Public Function MoveNextStatement() As Boolean
            If m_Enumerator Is Nothing Then Return False
            Return m_Enumerator.MoveNext()
        End Function

    End Class

#End Region


End Namespace
