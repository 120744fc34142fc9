' Builds one flat table, cached under the name "GroupTable:Joined", that combines tree rows with
' the data of their separator, directory and parameter blocks. Create first tries to reuse an
' existing table of that name. Otherwise it merges the main tree into the tree table. It then
' selects tree rows by their FROMTABLE value and joins each selection with the matching block
' table on ITEMID = ID. Each join is appended to the result, which is then sorted by ID and
' registered in the database's table cache. Open only opens the table by name and never builds it.
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.VirtDatabase


Public Class CZenvitecJoinedTreeTable
    Inherits CZenvitecTreeTable

    ''' <summary>
    ''' Property columns added to the tree table and taken over from the directory joins; separator
    ''' and parameter joins take only NAME.
    ''' </summary>
    Private Shared ReadOnly m_strProperties As String() = {NAME, "View", "ViewIdentAreaSpecific", "State", "PreEdit", "PostEdit", "PreRead", "PostRead", "PreWrite", "PostWrite"}
    Private Shared m_strTableName As String = "GroupTable:Joined"

    ''' <summary>
    ''' Column type declarations reported through DataTypeTable, matched to columns by name.
    ''' </summary>
    Private Shared m_gColumnTypes As TItem() = { _
        New TItem(NAME, TypeCode.String), _
        New TItem("View", TypeCode.Object), _
        New TItem("ViewIdentAreaSpecific", TypeCode.Object), _
        New TItem("PreEdit", TypeCode.Boolean), _
        New TItem("PostEdit", TypeCode.Boolean), _
        New TItem("PreRead", TypeCode.Boolean), _
        New TItem("PostRead", TypeCode.Boolean), _
        New TItem("PreWrite", TypeCode.Boolean), _
        New TItem("PostWrite", TypeCode.Boolean)}

    Public Sub New()
    End Sub

    Protected Overrides ReadOnly Property DataTypeTable() As CZenvitecTable.TItem()
        Get
            Return m_gColumnTypes
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing if any table fails to open or an exception is thrown; in the exception case
    ''' the error is first logged to aDatabase's event log.
    ''' </summary>
    Public Overloads Shared Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal astrBlocks As String()) As CZenvitecJoinedTreeTable
        Try
            Dim aJoinedTreeTable As New CZenvitecJoinedTreeTable
            ' An already existing joined table is returned as is, so astrBlocks is ignored on that
            ' path.
            If aJoinedTreeTable.TryOpen(aDatabase, m_strTableName) Then
                Return aJoinedTreeTable
            End If
            Dim aTreeTable As New CZenvitecTreeTable : If Not aTreeTable.Open(aDatabase) Then Return Nothing
            Dim aMainTreeTable As New CMainTreeTable : If Not aMainTreeTable.Open(aDatabase) Then Return Nothing
            ' The main tree rows are merged in before any selection, so every later FROMTABLE
            ' filter also sees main-tree entries.
            aTreeTable.AddTable(aMainTreeTable, False)
            Dim astrColumns As String() = m_strProperties
            aTreeTable.AddCols(astrColumns)

            Dim aSelCondition As CSelectCondition
            Dim astrColumnList1() As String = {NAME} : astrColumns = astrColumnList1

            Dim aSeparatorTable As New CZenvitecSeparatorTable : If Not aSeparatorTable.Open(aDatabase) Then Return Nothing
            aSelCondition = New CSelectEqual(FROMTABLE, SEPARATOR)
            Dim aSelection2 As CZenvitecTable = aTreeTable.Select(aSelCondition, String.Empty)
            Dim aCommonPropView As CDatabaseTable = aSelection2.Join(aSeparatorTable, ITEMID, ID, astrColumns)
            ' The joined table takes its column names from this first, separator-based view; the
            ' views added later are appended to that schema.
            aJoinedTreeTable.[New](m_strTableName, aCommonPropView.ColumnNames)
            aJoinedTreeTable.AddTable(aCommonPropView)

            astrColumns = m_strProperties
            ' Both the ordinary and the main directory blocks are joined with the full property
            ' column list.
            Dim astrParamBlocks As String() = {DIRECTORY, "_MAINDIRECTORY"}
            For i As Integer = 0 To astrParamBlocks.Length - 1
                Dim aFolderTable As New CZenvitecDirectoryTable
                If Not aFolderTable.Open(aDatabase, astrParamBlocks(i)) Then Return Nothing
                aSelCondition = New CSelectEqual(FROMTABLE, astrParamBlocks(i))
                Dim aSelection As CZenvitecTable = aTreeTable.Select(aSelCondition, String.Empty)
                aCommonPropView = aSelection.Join(aFolderTable, ITEMID, ID, astrColumns)
                aJoinedTreeTable.AddTable(aCommonPropView)
            Next

            Dim astrColumnList2() As String = {NAME} : astrColumns = astrColumnList2
            ' A block named "_MAINPARAMETER" is looked up in the tree by that same name, and every
            ' other block by PARAMETER. For example, {"P1", "_MAINPARAMETER"} gives {PARAMETER,
            ' "_MAINPARAMETER"}. An empty astrBlocks gives an empty array, and both loops are
            ' skipped.
            Dim astrTabNames(astrBlocks.Length - 1) As String
            For iBlock As Integer = 0 To astrBlocks.Length - 1
                If astrBlocks(iBlock) = "_MAINPARAMETER" Then
                    astrTabNames(iBlock) = "_MAINPARAMETER"
                Else
                    astrTabNames(iBlock) = PARAMETER
                End If
            Next
            For iBlock As Integer = 0 To astrBlocks.Length - 1
                Dim aParamTable As New CZenvitecParameterTable
                If Not aParamTable.Open(aDatabase, astrBlocks(iBlock)) Then Return Nothing
                aSelCondition = New CSelectEqual(FROMTABLE, astrTabNames(iBlock))
                Dim aSelection As CZenvitecTable = aTreeTable.Select(aSelCondition, String.Empty)
                Dim aParamView As CDatabaseTable = aSelection.Join(aParamTable, ITEMID, ID, astrColumns)
                aJoinedTreeTable.AddTable(aParamView)
            Next
            ' Rows from all views are ordered by ID in one final sort after every view has been
            ' added.
            aJoinedTreeTable.Sort(ID, ISortAndSearch.eSort.Insert_User)
            ' Binding the database and adding the table to its cache happen only on full success,
            ' after which a later Create's TryOpen on the same name is attempted first.
            aJoinedTreeTable.DatabaseCache = aDatabase
            aDatabase.AddTableToCache(aJoinedTreeTable)
            Return aJoinedTreeTable
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(aDatabase.EventLog, ex)
        End Try
        Return Nothing
    End Function

    Public Shadows Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return MyBase.Open(aDatabase, m_strTableName)
    End Function

End Class
