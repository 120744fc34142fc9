' Wraps a string-only CTurboDataTable behind the CDatabaseTable interface, so the base class's
' searching, selecting and sorting work on the rows and columns of a model database table. Open
' tries the database's table cache first. On a cache miss it loads the table descriptor, lets
' derived classes add their default columns through AddDefaults, sorts the rows on ID and traces
' any duplicate ID. The single field m_Table is the shared state: Nothing means closed, and nearly
' every member first checks it and then returns False, -1, 0 or an empty value. Three derived
' tables open fixed or named tables: separators, semantic item definitions with optional domain
' columns, and protocol tables searched by their Type column.
Imports IXRIRIO.TurboDataSet
Imports LANTAVIA.Libraries
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.VirtDatabase

''' <summary>
''' Each cell is kept as a string. Typed access only wraps those strings, and column type
''' information comes from the DataTypeTable that derived classes override.
''' </summary>
Public Class CZenvitecTable
    Inherits CDatabaseTable

    '-------------------------------------------------------------------------------
    '- Special tables
    '-------------------------------------------------------------------------------
    Public Const VERSION As String = "_VERSION"
    Public Const DIRECTORY As String = "_DIRECTORY"
    ''' <summary>
    ''' SEPARATOR is the table name that CZenvitecSeparatorTable opens, and SEMANTIC is the one
    ''' CZenvitecSemanticTable passes to OpenTypeOf.
    ''' </summary>
    Public Const SEPARATOR As String = "_SEPARATOR"
    Public Const [STATIC] As String = "_STATIC"
    Public Const TREE As String = "_TREE"
    Public Const [PARAMETER] As String = "_PARAMETER"
    Public Const [FUNCTION] As String = "_FUNCTION"
    Public Const MAIN As String = "_MAIN"
    Public Const LEVEL As String = "_LEVEL"
    Public Const SEMANTIC As String = "_SEMANTIC"
    Public Const LANGUAGE As String = "_LANGUAGE"
    Public Const [STRING] As String = "_STRING"

    '-------------------------------------------------------------------------------
    '- Special columns
    '-------------------------------------------------------------------------------
    Public Const ID As String = "ID"
    ''' <summary>
    ''' NAME is the column read back by GetNameOfID and by the SDC lookups that search on TYPE.
    ''' </summary>
    Public Const NAME As String = "Name"
    Public Const NAMED As String = "NameD"
    Public Const SORTID As String = "SortID"
    Public Const RANGE As String = "Range"
    ''' <summary>
    ''' TYPE is one of the mandatory semantic columns and the search column of CZenvitecSDCTable's
    ''' lookups.
    ''' </summary>
    Public Const TYPE As String = "Type"
    Public Const ICON As String = "ICON"
    Public Const VALUE As String = "Value"

    '-------------------------------------------------------------------------------
    ' Private data
    '-------------------------------------------------------------------------------
    Protected m_Table As CTurboDataTable = Nothing
    ''' <summary>
    ''' Assigned in Open only when the table comes from the database rather than the cache. Tables
    ''' built by constructors, Create or Select keep Nothing here and pass it to every trace call.
    ''' </summary>
    Protected m_EventLog As IEventLog = Nothing
    ''' <summary>
    ''' IsOn and IsOff look values up in these arrays with Array.IndexOf, so matching is exact and
    ''' case-sensitive: "TRUE" is on, while "True" or "on" is neither on nor off.
    ''' </summary>
    Private Shared [ON] As String() = New String() {"ON", "TRUE"}
    Private Shared [OFF] As String() = New String() {"OFF", "FALSE"}

    '-------------------------------------------------------------------------------
    '- Construction / destruction
    '-------------------------------------------------------------------------------
    Public Sub New()
        ' m_Table stays Nothing, so IsOpen is False and accessors return their empty results until
        ' Open or [New] attaches a table.
        MyBase.New()
    End Sub
    ' - A table created by constructor is not attached 
    ' - to a database unless successfully opened

    Public Sub New(ByVal astrTableName As String)
        ' Attaches an empty named table with no columns. IsOpen is therefore already True, and a
        ' later call to [New] on this instance returns False.
        m_Table = New CTurboDataTable(astrTableName)
    End Sub
    ' - A table created by constructor is not attached 
    ' - to a database unless successfully opened

    Protected Sub New(ByVal aTable As CTurboDataTable)
        ' Adopts the given CTurboDataTable reference without copying it, so the caller and this
        ' table work on the same storage. Select relies on this to wrap the table it builds.
        m_Table = aTable
    End Sub
    ' - A table created by constructor is not attached 
    ' - to a database unless successfully opened

    Protected Sub New(ByVal aTable As CZenvitecTable)
        ' aTable must be open, because its m_Table is read directly. Column names are copied one
        ' by one and rows are copied through getRowCopy, so the two tables are independent
        ' afterwards; m_EventLog is not carried over.
        MyBase.New(aTable)
        Dim tbl As CTurboDataTable = aTable.m_Table
        m_Table = New CTurboDataTable(tbl.name)
        For x As Integer = 0 To tbl.getColumnCount() - 1
            m_Table.addColumn(tbl.getColumnName(x))
        Next x
        For i As Integer = 0 To tbl.getRowCount() - 1
            m_Table.addRow(tbl.getRowCopy(i))
        Next i
    End Sub
    ' - A table created by copy constructor is not attached 
    ' - to a database unless successfully opened

    '-------------------------------------------------------------------------------
    '- Private functions
    '-------------------------------------------------------------------------------
    '- Try to cast a ModelDatabase to a ZenvitecDatabase
    Protected Shared Function TryCastDatabase(ByVal aModelDatabase As CModelDatabase) As CZenvitecDatabase
        If TypeOf aModelDatabase Is CZenvitecModelDatabase Then
            ' Only CZenvitecModelDatabase is unwrapped. Every other model database yields Nothing.
            Dim db As CZenvitecModelDatabase = DirectCast(aModelDatabase, CZenvitecModelDatabase)
            Return db.Database
        End If
        Return Nothing
    End Function

    '- Open table from cache
    Protected Function OpenCached(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableName As String) As Boolean
        ' A cache hit returns whatever CreateFrom reports. In that case Open skips AddDefaults,
        ' the ID sort, the duplicate check and the event log assignment.
        Dim cached As CDatabaseTable = aDatabase.GetTableFromCache(astrTableName)
        If cached Is Nothing Then
            Return False
        End If
        Return CreateFrom(cached)
    End Function

    '+ Open table from database
    Protected Function Open(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableName As String, ByVal bSilent As Boolean) As Boolean
        ' The Boolean result is the only success signal. bSilent suppresses only the "Error
        ' opening" trace, and exceptions are still traced by the Catch.
        Try
            '+ Open from cache, if possible
            If OpenCached(aDatabase, astrTableName) Then Return True
            '+ Open from database
            m_Table = CType(aDatabase.GetTableDescriptor(astrTableName), CTurboDataTable)
            ' Set before the Nothing check so the failure trace below can use it. A descriptor
            ' that is not a CTurboDataTable makes the CType above throw, and the Catch then
            ' returns False.
            m_EventLog = aDatabase.EventLog
            If m_Table IsNot Nothing Then
                '- Define default columns
                AddDefaults()
                '+ Associate to the database cache to make search faster
                DatabaseCache = aDatabase
                '- Sort <ID> column of new table
                Dim eSort As ISortAndSearch_eSort = GetSortOrderFromType(ID)
                ' SortByColumn returns 0 when the table has no ID column, which skips the
                ' duplicate check below. Otherwise it hands back the eInteger order chosen by
                ' GetSortOrderFromType.
                eSort = SortByColumn(ID, eSort)
                '- Check for double defined items (VOR-STM-14-029)
                If eSort <> 0 Then 'Skip Dir, Sep, Lang, Str
                    ' A result other than -1 is treated as the row of a duplicated ID, and that ID
                    ' is traced. The open still counts as successful.
                    Dim nRow As Integer = SetPrimColumn(ID, eSort, True)
                    If nRow <> -1 Then
                        CTraceLog.TraceErrorCC(m_EventLog, _
                                              "Double defined ID {0} in table {1} of database {2}", _
                                              GetID(nRow), _
                                              astrTableName, _
                                              aDatabase.Name _
                                              )
                    End If
                End If
                '- Opened successfully
                Return True
            Else
                ' Reached when the database returns no descriptor. m_Table is then Nothing, so
                ' IsOpen is False.
                If Not bSilent Then
                    CTraceLog.TraceErrorCC(m_EventLog, _
                                           "Error opening table {0} of database {1}", _
                                           astrTableName, _
                                           aDatabase.Name _
                                           )
                End If
            End If
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return False
    End Function

    '+ Create a table from given rows
    Protected Function CreateFromRows(ByVal nRowList As Integer()) As CTurboDataTable
        ' Builds an unnamed table with the same column names and appends the listed rows in list
        ' order. Indexes outside 0 to RowCount-1 are skipped, and repeated indexes are added
        ' repeatedly: on a 5-row table, {2, -1, 2, 9} yields rows 2 and 2.
        Dim table As New CTurboDataTable()
        For x As Integer = 0 To m_Table.getColumnCount() - 1
            table.addColumn(m_Table.getColumnName(x))
        Next x
        For i As Integer = 0 To nRowList.Length - 1
            Dim nRow As Integer = nRowList(i)
            If nRow >= 0 AndAlso nRow < m_Table.getRowCount() Then
                table.addRow(m_Table.getRow(nRow))
            End If
        Next i
        Return table
    End Function

    '-+ Return item of referenced table and referenced column
    Protected Function GetRefString(ByVal astrColumn As String, _
                                    ByVal astrRefColumn As String, _
                                    ByVal astrLookup As String, _
                                    ByRef astrItem As String _
                                    ) As Boolean
        ' Looks up a row whose astrColumn cell equals astrLookup via findRow, then reads
        ' astrRefColumn from that row. If the reference column does not exist, index -1 throws
        ' before astrItem is assigned, so the result is False with an empty string.
        astrItem = String.Empty
        If m_Table Is Nothing Then Return False
        Try
            Dim astrRow As String() = m_Table.findRow(astrColumn, astrLookup)
            If astrRow Is Nothing Then
                Return False
            End If
            Dim nCol As Integer = GetColIndex(astrRefColumn)
            astrItem = astrRow(nCol)
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return False
    End Function

    '-------------------------------------------------------------------------------
    '- Protected functions
    '-------------------------------------------------------------------------------
    Protected Overridable ReadOnly Property DataTypeTable() As TItem()
        Get
            ' Base tables declare no column types, so GetColType returns 0 (TypeCode.Empty) for
            ' every column unless a derived class supplies TItem entries.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Called only when Open loads a descriptor from the database, and before the ID sort. Columns
    ''' added here are therefore present when sorting and duplicate checking run.
    ''' </summary>
    Protected Overridable Sub AddDefaults()
        ' Base: Do nothing
        ' Derivations like verison dependent tables (which are not versioned), 
        ' relations, directories, parameters, string tables etc use this method to 
        ' add their default columns
    End Sub

    ''' <summary>
    ''' m_Table.sort receives only the column index. anSortOrder is returned unchanged so the caller
    ''' knows the order in effect, and 0 signals a missing column with no sort done.
    ''' </summary>
    Protected Overrides Function SortByColumn(ByVal astrColumn As String, ByVal anSortOrder As ISortAndSearch_eSort) As ISortAndSearch_eSort
        Dim nCol As Integer = GetColIndex(astrColumn)
        If nCol = -1 Then
            Return 0
        Else
            m_Table.sort(nCol)
            Return anSortOrder
        End If
    End Function

    ''' <summary>
    ''' For SortID, "Item ID" and "Parent ID", the first row decides: a row 0 value of "10" gives
    ''' eInteger, while an empty value in row 0 gives ePreserved. Every other column except ID is
    ''' preserved.
    ''' </summary>
    Protected Overrides Function GetSortOrderFromType(ByVal astrColumn As String) As ISortAndSearch_eSort
        Select Case astrColumn
            Case ID
                Return ISortAndSearch_eSort.eInteger
            Case SORTID, "Item ID", "Parent ID"
                If GetItemString(0, astrColumn) = String.Empty Then
                    Return ISortAndSearch_eSort.ePreserved ' directories, trees and parameters
                End If
                Return ISortAndSearch_eSort.eInteger
            Case Else
                Return ISortAndSearch_eSort.ePreserved
        End Select
    End Function

    '+ Virtual constructor
    Protected Overrides Function Create(ByVal astrTableName As String) As CDatabaseTable
        Dim table As New CZenvitecTable()
        ' The table is set directly, so the result is a plain CZenvitecTable with no columns.
        table.m_Table = New CTurboDataTable(astrTableName)
        Return table
    End Function

    ''' <summary>
    ''' Accepts only a CTurboDataTable and adopts that reference as is. Any other descriptor returns
    ''' False and leaves m_Table unchanged.
    ''' </summary>
    Protected Overrides Function CreateFromDescriptor(ByVal aDescriptor As Object) As Boolean
        Dim tbl As CTurboDataTable = TryCast(aDescriptor, CTurboDataTable)
        If tbl Is Nothing Then Return False
        m_Table = tbl
        Return True
    End Function

    '+ Virtual copy constructor
    Protected Overrides Function Clone() As CDatabaseTable
        ' Uses the copy constructor, so the clone owns copied rows. It is a plain CZenvitecTable
        ' even when called on a derived table.
        Return New CZenvitecTable(Me)
    End Function

    ''' <summary>
    ''' Every value comes back as a String-typed variant, whatever GetColType reports for the
    ''' column. On failure aValue is CVariantValue.Empty.
    ''' </summary>
    Protected Overrides Function GetValue(ByVal anRow As Integer, ByVal anCol As Integer, ByRef aValue As CVariantValue) As Boolean
        aValue = CVariantValue.Empty
        Dim oItem As String = String.Empty
        If Not GetString(anRow, anCol, oItem) Then Return False
        aValue = New CVariantValue(oItem, TypeCode.String)
        Return True
    End Function

    ''' <summary>
    ''' Note that CTurboDataTable.getItem takes the column before the row, the reverse of this
    ''' method's parameters.
    ''' </summary>
    Protected Overrides Function GetString(ByVal anRow As Integer, ByVal anCol As Integer, ByRef astrItem As String) As Boolean
        Try
            astrItem = String.Empty
            If Not IsValid(anRow, anCol) Then Return False
            astrItem = m_Table.getItem(anCol, anRow)
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same validity check and column-first argument order as GetString. An invalid cell returns
    ''' False without tracing.
    ''' </summary>
    Protected Overrides Function SetString(ByVal anRow As Integer, ByVal anCol As Integer, ByVal astrItem As String) As Boolean
        Try
            If Not IsValid(anRow, anCol) Then Return False
            m_Table.setItem(anCol, anRow, astrItem)
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns False when the table is closed or astrOldName is not a column. Otherwise the column
    ''' keeps its index and only its name changes.
    ''' </summary>
    Protected Overrides Function RenameColumn(ByVal astrOldName As String, ByVal astrMewName As String) As Boolean
        If m_Table Is Nothing Then Return False
        Dim nCol As Integer = GetColIndex(astrOldName)
        If nCol = -1 Then Return False
        m_Table.setColumnName(nCol, astrMewName)
        Return True
    End Function

    ''' <summary>
    ''' Sorts the table itself on ID, so the row order changes as a side effect, then returns the
    ''' last row's ID plus one. For example, if the last ID after sorting is "41" the result is
    ''' "42"; a non-numeric last ID gives String.Empty.
    ''' </summary>
    Public Shared Function GetUniqueID(ByVal aTable As CZenvitecTable) As String
        If Not aTable.ColExists(ID) Then Return String.Empty
        aTable.Sort(ID)
        Dim strID As String = aTable.GetID(aTable.RowCount - 1)
        Try
            Return (Integer.Parse(aTable.GetID(aTable.RowCount - 1)) + 1).ToString()
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Exact, case-sensitive membership test against ON; a Nothing value matches nothing and
    ''' returns False.
    ''' </summary>
    Public Shared Function IsOn(ByVal astrValue As String) As Boolean
        Return Array.IndexOf([ON], astrValue) <> -1
    End Function

    ''' <summary>
    ''' Mirror of IsOn against OFF. Values found in neither array, such as "1", are neither on nor
    ''' off.
    ''' </summary>
    Public Shared Function IsOff(ByVal astrValue As String) As Boolean
        Return Array.IndexOf([OFF], astrValue) <> -1
    End Function

#Region "Methods"

    ''' <summary>
    ''' Exposes the backing store to the assembly. CZenvitecSemanticTable.Select uses it to rewrap
    ''' selected rows in its own type.
    ''' </summary>
    Friend ReadOnly Property TurboDataTable() As CTurboDataTable
        Get
            Return m_Table
        End Get
    End Property

    '+ Create a new table by selecting rows
    Public Overloads Function [Select](ByVal nRowList As Integer()) As CZenvitecTable
        ' A closed source, or any exception while copying, yields a new closed table rather than
        ' Nothing, so callers can test IsOpen instead of checking for Nothing. The result has no
        ' name and no event log.
        If m_Table Is Nothing Then Return New CZenvitecTable()
        Try
            Dim table As CTurboDataTable = CreateFromRows(nRowList)
            Return New CZenvitecTable(table)
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return New CZenvitecTable()
    End Function

    '+ Create a new table by selecting rows under specified condition
    Public Overloads Function [Select](ByVal aCondition As CSelectCondition, _
                                       ByVal astrSortColumn As String _
                                       ) As CZenvitecTable
        ' DirectCast throws if the base Select returns anything other than a CZenvitecTable.
        Return DirectCast(MyBase.Select(aCondition, astrSortColumn), CZenvitecTable)
    End Function

    '+ Create a default collection
    Public Function ToCollection(ByVal astrKeyColumn As String, ByVal astrValueColumn As String) As Hashtable
        ' An unknown key or value column gives an empty Hashtable. Hashtable keys are compared
        ' case-sensitively, so "a" and "A" become two entries.
        Dim nKey As Integer = GetColIndex(astrKeyColumn)
        Dim nValue As Integer = GetColIndex(astrValueColumn)
        If nKey = -1 OrElse nValue = -1 Then Return New Hashtable()
        Dim collection As New Hashtable(RowCount)
        For i As Integer = 0 To RowCount - 1
            Dim strKey As String = String.Empty
            Dim strValue As String = String.Empty
            GetString(i, nKey, strKey)
            GetString(i, nValue, strValue)
            ' A key that occurs in several rows keeps the value of its first row. Rows whose key
            ' cannot be read share the empty-string key.
            If Not collection.ContainsKey(strKey) Then collection.Add(strKey, strValue)
        Next i
        Return collection
    End Function

    '-------------------------------------------------------------------------------
    '- Standard item getters
    '-------------------------------------------------------------------------------
    '-+ Return item as integer. 0 is returned if item empty or not an integer
    Public Function GetItemInteger(ByVal anRow As Integer, _
                                   ByVal astrColumn As String _
                                   ) As Integer
        ' Besides returning 0, a non-empty value that is not an integer, such as "abc", has its
        ' parse exception traced to the event log.
        Dim strItem As String = GetItemString(anRow, astrColumn)
        If strItem = String.Empty Then Return 0
        Try
            Return Integer.Parse(strItem)
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return 0
    End Function

    '-+ Special item getters
    Public Function GetID(ByVal anRow As Integer) As String
        Return GetItemString(anRow, ID)
    End Function

    Public Function GetName(ByVal anRow As Integer) As String
        Return GetItemString(anRow, NAME)
    End Function

    '+ Get the item in column NAMED
    Public Function GetNameD(ByVal anRow As Integer) As String
        Dim astrItem As String = String.Empty
        GetString(anRow, NAMED, astrItem)
        Return astrItem
    End Function

    '+ Get name of item specified by ID
    Public Function GetNameOfID(ByVal astrID As String) As String
        ' Returns the Name of the row whose ID equals astrID, or an empty string when no row
        ' matches or the table is closed.
        Dim astrName As String = String.Empty
        GetRefString(ID, NAME, astrID, astrName)
        Return astrName
    End Function

    Public Function GetSortID(ByVal anRow As Integer) As String
        Return GetItemString(anRow, SORTID)
    End Function

    Public Function GetRange(ByVal anRow As Integer) As String
        Return GetItemString(anRow, RANGE)
    End Function
#End Region ' Methods

    '-------------------------------------------------------------------------------
    '- Public functions
    '-------------------------------------------------------------------------------

#Region "Overridables"

    ''' <summary>
    ''' Same as TryOpen except that a missing table is traced as an error.
    ''' </summary>
    Public Overridable Function Open(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableName As String) As Boolean
        Return Open(aDatabase, astrTableName, False)
    End Function

    Public Overridable Function Open(ByVal aModelDatabase As CModelDatabase, ByVal astrTableName As String) As Boolean
        ' A model database that is not a CZenvitecModelDatabase makes TryCastDatabase return
        ' Nothing, and this overload then returns False without any trace.
        Dim db As CZenvitecDatabase = CZenvitecTable.TryCastDatabase(aModelDatabase)
        If db Is Nothing Then Return False
        Return Open(db, astrTableName, False)
    End Function

    ''' <summary>
    ''' Silent variant for tables that may legitimately be missing. Only the "Error opening" trace
    ''' is suppressed.
    ''' </summary>
    Public Overridable Function TryOpen(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableName As String) As Boolean
        Return Open(aDatabase, astrTableName, True)
    End Function

    Public Overridable Function TryOpen(ByVal aModelDatabase As CModelDatabase, ByVal astrTableName As String) As Boolean
        Dim db As CZenvitecDatabase = CZenvitecTable.TryCastDatabase(aModelDatabase)
        If db Is Nothing Then Return False
        Return Open(db, astrTableName, True)
    End Function

#End Region ' Overridables

    ''' <summary>
    ''' Base tables need no preparation, so this reports success.
    ''' </summary>
    Public Overridable Function PrepareParse() As Boolean
        Return True
    End Function

    Public Overrides Sub Close()
        ' Drops the reference to the backing table. IsOpen becomes False, and [New] may then build
        ' a new table on this instance.
        m_Table = Nothing
    End Sub
    ' - Close table after processing 

    Public Overrides Function ColExists(ByVal astrColumn As String) As Boolean
        If m_Table Is Nothing Then Return False
        Return m_Table.containsColumn(astrColumn)
    End Function

#Region "Find, Select"

    ''' <summary>
    ''' An empty search item or unknown column gives -1. A start of 0 uses the table's own
    ''' findRowIndex, and any other start is handled by the base class.
    ''' </summary>
    Public Overrides Function Find(ByVal astrColumn As String, ByVal astrItem As String, ByVal anStart As Integer) As Integer
        If m_Table Is Nothing OrElse astrItem = String.Empty Then Return -1
        Dim nCol As Integer = GetColIndex(astrColumn)
        If nCol = -1 Then Return -1
        If anStart = 0 Then
            Return m_Table.findRowIndex(nCol, astrItem)
        Else
            Return MyBase.Find(astrColumn, astrItem, anStart)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Works only on a closed table and needs at least one column name. On an already open table,
    ''' such as one from the named constructor, it returns False and changes nothing.
    ''' </summary>
    Public Overrides Function [New](ByVal astrTableName As String, ByVal astrColumns As String()) As Boolean
        If m_Table IsNot Nothing OrElse astrColumns.Length = 0 Then Return False
        Try
            m_Table = New CTurboDataTable(astrTableName)
            For i As Integer = 0 To astrColumns.Length - 1
                m_Table.addColumn(astrColumns(i))
            Next i
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return False
    End Function

    '-------------------------------------------------------------------------------
    '- Public properties
    '-------------------------------------------------------------------------------

#Region "Properties"

    Public Overrides ReadOnly Property IsOpen() As Boolean
        Get
            Return m_Table IsNot Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Descriptor() As Object
        Get
            Return m_Table
        End Get
    End Property

    Public Overrides ReadOnly Property TableName() As String
        Get
            If m_Table Is Nothing Then Return String.Empty
            Return m_Table.name
        End Get
    End Property

    Public Overrides ReadOnly Property RowCount() As Integer
        Get
            If m_Table Is Nothing Then Return 0
            Return m_Table.getRowCount()
        End Get
    End Property

    Public Overrides ReadOnly Property ColCount() As Integer
        Get
            If m_Table Is Nothing Then Return 0
            Return m_Table.getColumnCount()
        End Get
    End Property

    Public Overrides ReadOnly Property ColumnNames() As String()
        Get
            If m_Table Is Nothing Then Return New String() {}
            ' With zero columns the upper bound is -1, which declares an empty array, so the loop
            ' below does not run.
            Dim astrColumns(m_Table.getColumnCount() - 1) As String
            For i As Integer = 0 To m_Table.getColumnCount() - 1
                astrColumns(i) = m_Table.getColumnName(i)
            Next i
            Return astrColumns
        End Get
    End Property

    ''' <summary>
    ''' containsColumn is checked first so a missing column yields -1, the value every caller tests
    ''' for.
    ''' </summary>
    Public Overrides Function GetColIndex(ByVal astrColumn As String) As Integer
        Try
            'Overridden to simplify the
            'code by using turbodatatable 
            'column management
            If m_Table Is Nothing OrElse Not m_Table.containsColumn(astrColumn) Then
                Return -1
            End If
            Return m_Table.indexOfColumn(astrColumn)
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' A closed table gives an empty string, and any exception from getColumnName is traced and
    ''' also gives an empty string.
    ''' </summary>
    Public Overrides Function GetColName(ByVal anCol As Integer) As String
        Try
            'Overidden to simplify the
            'code by using turbodatatable
            'coulumn management
            If m_Table Is Nothing Then Return String.Empty
            Return m_Table.getColumnName(anCol)
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return String.Empty
    End Function
    ' - Get column name by column index

    Protected Structure TItem
        ''' <summary>
        ''' One entry of DataTypeTable, pairing a column name with its TypeCode for GetColType's
        ''' lookup.
        ''' </summary>
        Public strColumn As String
        Public dataType As TypeCode
        Public Sub New(ByVal astrColumn As String, ByVal dataType As TypeCode)
            strColumn = astrColumn
            Me.dataType = dataType
        End Sub
    End Structure

    ''' <summary>
    ''' Returns 0 (TypeCode.Empty) for a missing column, a table without DataTypeTable, or a column
    ''' with no entry. Otherwise the first entry whose name matches exactly, case included, wins.
    ''' </summary>
    Public Overrides Function GetColType(ByVal astrColumn As String) As TypeCode
        If Not ColExists(astrColumn) Then Return 0
        Dim oDataTypes As TItem() = DataTypeTable
        If oDataTypes Is Nothing Then Return 0
        For i As Integer = 0 To oDataTypes.Length - 1
            If (oDataTypes(i).strColumn = astrColumn) Then
                Return oDataTypes(i).dataType
            End If
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' An invalid row index gives Nothing rather than an empty array.
    ''' </summary>
    Public Overrides Function GetRow(ByVal anRow As Integer) As String()
        If Not IsValidRow(anRow) Then Return Nothing
        Return m_Table.getRow(anRow)
    End Function

#End Region ' Properties

#Region "Order columns"

    ''' <summary>
    ''' aType is ignored because the storage holds only strings. On a closed table the call on
    ''' Nothing throws, is traced, and gives False.
    ''' </summary>
    Public Overrides Function AddCol(ByVal astrColumn As String, ByVal aType As TypeCode) As Boolean
        Try
            m_Table.addColumn(astrColumn)
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return False
    End Function
    ' - Add one column

    Public Overrides Function AddRow(ByVal astrRow As String()) As Boolean
        ' A Nothing row appends an empty row. A row longer than ColCount is refused, while a
        ' shorter row is passed to addRow unchanged.
        If m_Table Is Nothing OrElse _
           (astrRow IsNot Nothing AndAlso astrRow.Length > ColCount) Then Return False
        If astrRow Is Nothing Then
            m_Table.addRow()
        Else
            m_Table.addRow(astrRow)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the table is closed or the column does not exist.
    ''' </summary>
    Public Overrides Function DeleteCol(ByVal astrColumn As String) As Boolean
        If Not ColExists(astrColumn) Then Return False
        m_Table.deleteColumn(astrColumn)
        Return True
    End Function
    ' - Delete one column

    Public Overrides Function DeleteRow(ByVal anRow As Integer) As Boolean
        ' IsValidRow guards the delete, so an out-of-range index returns False instead of
        ' throwing.
        If Not IsValidRow(anRow) Then Return False
        m_Table.deleteRow(anRow)
        Return True
    End Function

    ''' <summary>
    ''' Row 1 is saved before being overwritten; reversing the steps would copy row 2 into both
    ''' positions.
    ''' </summary>
    Public Overrides Sub SwapRows(ByVal anRow1 As Integer, ByVal anRow2 As Integer)
        Dim oRow As String() = m_Table.getRow(anRow1)
        m_Table.setRow(GetRow(anRow2), anRow1)
        m_Table.setRow(oRow, anRow2)
    End Sub
    ' - Swap two non-empty rows 
    ' - Row indexes must be valid

#End Region ' Order columns

End Class


''' <summary>
''' Opens the fixed SEPARATOR table through the tracing Open overload, so a missing separator table
''' is logged as an error.
''' </summary>
Public Class CZenvitecSeparatorTable
    Inherits CZenvitecTable

    '-------------------------------------------------------------------------------
    '- Construction / destruction
    '-------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
    End Sub

    '-------------------------------------------------------------------------------
    '- Public functions
    '-------------------------------------------------------------------------------
    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return MyBase.Open(aDatabase, CZenvitecTable.SEPARATOR)
    End Function

End Class


''' <summary>
''' Semantic rows must carry the Item ID, Type and Kind columns. Every other column is a domain
''' whose non-empty cells mark which items belong to it.
''' </summary>
Public Class CZenvitecSemanticTable
    Inherits CZenvitecVerDependTable

    '-------------------------------------------------------------------------------
    '- Special columns
    '-------------------------------------------------------------------------------
    Private Const STATE As String = "State"
    Private Const KIND As String = "Kind"
    Private Const ITEMID As String = "Item ID"

    '-------------------------------------------------------------------------------
    '- Private data
    '-------------------------------------------------------------------------------
    Private m_strDomains As String() = Nothing
    ' Mandatory columns
    Private Shared m_gMandatory As String() = New String() _
        { _
            ITEMID, _
            TYPE, _
            KIND _
        }

    '-------------------------------------------------------------------------------
    '- Construction / destruction
    '-------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
    End Sub
    ' - A default constructor is needed to create a table
    ' - in the sense of a virtual constructor

    Protected Sub New(ByVal aTable As CTurboDataTable)
        MyBase.New(aTable)
    End Sub
    ' - It is also necessary to supply a constructor
    ' - that clones a table from specified source 
    ' - TurboDataTable

    '-------------------------------------------------------------------------------
    '- Private functions
    '-------------------------------------------------------------------------------
    Protected Function ReadDomains() As Boolean
        ' The array is sized ColCount - 3, one slot per column left after the three mandatory
        ' ones. Item ID, Type, Kind, DomA and DomB give {DomA, DomB} and True. If a mandatory
        ' column is missing, for example Item ID, Type, DomA and DomB, the second domain finds no
        ' slot, the array is discarded and the result is empty and False.
        Dim i As Integer = 0
        If ColCount > m_gMandatory.Length Then
            m_strDomains = New String(ColCount - (m_gMandatory.Length + 1)) {}
            For x As Integer = 0 To ColCount - 1
                Dim strColumn As String = GetColName(x)
                If Array.IndexOf(m_gMandatory, strColumn) = -1 Then
                    If i < m_strDomains.Length Then
                        m_strDomains(i) = strColumn
                        i += 1
                    Else
                        m_strDomains = Nothing
                        Exit For
                    End If
                End If
            Next x
        End If
        If m_strDomains Is Nothing OrElse i < m_strDomains.Length Then
            m_strDomains = New String() {}
        End If
        Return m_strDomains.Length > 0
    End Function

    '-------------------------------------------------------------------------------
    '- Public functions
    '-------------------------------------------------------------------------------
    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        ' Fails when OpenTypeOf fails, and also when the opened table has no domain columns.
        If Not OpenTypeOf(aDatabase, SEMANTIC) Then Return False
        Return ReadDomains()
    End Function

    Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
        If Not OpenTypeOf(aModelDatabase, SEMANTIC) Then Return False
        Return ReadDomains()
    End Function

    ''' <summary>
    ''' The rows come from the base Select. The domain array is shared by reference with this table,
    ''' not copied.
    ''' </summary>
    Public Overloads Function [Select](ByVal anRowList As Integer()) As CZenvitecSemanticTable
        Dim table As New CZenvitecSemanticTable(MyBase.Select(anRowList).TurboDataTable)
        table.m_strDomains = m_strDomains
        Return table
    End Function

    ''' <summary>
    ''' Finds the row whose Item ID equals astrItem; an empty item returns -1.
    ''' </summary>
    Public Function FindItem(ByVal astrItem As String) As Integer
        Return Find(ITEMID, astrItem, 0)
    End Function

    '-------------------------------------------------------------------------------
    '- Public properties
    '-------------------------------------------------------------------------------
    Public ReadOnly Property Domains() As String()
        Get
            ' Nothing before any Open, and an empty array after ReadDomains found no usable
            ' domains.
            Return m_strDomains
        End Get
    End Property
    ' - Domain names of optional fields

    Public Function GetItemID(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, ITEMID)
    End Function

    Public Function GetDataType(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, TYPE)
    End Function

    Public Function GetKind(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, KIND)
    End Function

    ''' <summary>
    ''' Values come back in the same order as Domains; an invalid row or no domains gives an empty
    ''' array.
    ''' </summary>
    Public Function GetDomainValues(ByVal anRow As Integer) As String()
        If m_strDomains Is Nothing OrElse m_strDomains.Length = 0 Then
            Return New String() {}
        End If
        If anRow < 0 OrElse anRow >= RowCount Then Return New String() {}
        Dim astrItems(m_strDomains.Length - 1) As String
        For i As Integer = 0 To m_strDomains.Length - 1
            Dim astrDomain As String = m_strDomains(i)
            astrItems(i) = GetItemString(anRow, m_strDomains(i))
        Next i
        Return astrItems
    End Function

    ''' <summary>
    ''' Once a State column exists, only rows marked "R" are considered. For example, with State
    ''' present, an unmarked row having DomA "x" is left out; without State, every row with a
    ''' non-empty DomA cell contributes its Item ID.
    ''' </summary>
    Public Function GetItemIDsOfDomain(ByVal astrDomain As String) As String()
        If Not ColExists(astrDomain) Then
            Return New String() {}
        End If
        Dim lstItems As New ArrayList()
        Dim bStateOK As Boolean = ColExists(STATE)
        For i As Integer = 0 To RowCount - 1
            Dim bOK As Boolean = True
            If bStateOK Then
                bOK = GetItemString(i, STATE) = "R"
            End If
            If bOK Then
                Dim strValue As String = GetItemString(i, astrDomain)
                If strValue <> String.Empty Then
                    lstItems.Add(GetItemID(i))
                End If
            End If
        Next i
        Return DirectCast(lstItems.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Adds the State column on first use. Adding it also changes GetItemIDsOfDomain, which from
    ''' then on excludes every row not marked "R".
    ''' </summary>
    Public Sub SetReferenced(ByVal anRow As Integer)
        If Not ColExists(STATE) Then AddCol(STATE)
        SetItemString(anRow, STATE, "R")
    End Sub

    ''' <summary>
    ''' Every column, including one that does not exist, is reported as String, unlike the base
    ''' which returns 0 for unknown columns.
    ''' </summary>
    Public Overrides Function GetColType(ByVal astrColumn As String) As TypeCode
        Return TypeCode.String
    End Function

End Class


Public Class CZenvitecSDCTable
    Inherits CZenvitecTable

    '-------------------------------------------------------------------------------
    '- Special items
    '-------------------------------------------------------------------------------
    Public Const SDC As String = "_SDC_"
    ''' <summary>
    ''' DEVICE_DATA and DPV0_SETTINGS_FILE are the Type values searched by GetDeviceBase and
    ''' GetChannelBase.
    ''' </summary>
    Public Const DEVICE_DATA As String = "DEVICE_DATA"
    Public Const DEVICE_BUSY_RETRIES As String = "DEVICE_BUSY_RETRIES"
    Public Const DEVICE_BUSY_RETRIES_DELAY As String = "DEVICE_BUSY_RETRIES_DELAY"
    Public Const COMM_ERR_RETRIES As String = "COMM_ERR_RETRIES"
    Public Const DPV0_SETTINGS_FILE As String = "DPV0_SETTINGS_FILE"

    '-------------------------------------------------------------------------------
    '- Construction / destruction
    '-------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Case-sensitive prefix test: "_SDC_X" is a protocol, "_sdc_X" is not.
    ''' </summary>
    Public Shared Function IsProtocol(ByVal astrItem As String) As Boolean
        Return astrItem.StartsWith(CZenvitecSDCTable.SDC)
    End Function

    '-------------------------------------------------------------------------------
    '- Public functions
    '-------------------------------------------------------------------------------
    Public Overloads Overrides Function Open(ByVal aModelDatabase As CModelDatabase, _
                                             ByVal astrProtocol As String) As Boolean
        ' The protocol string is used directly as the name of the table to open.
        Open = MyBase.Open(aModelDatabase, astrProtocol)
    End Function


    ''' <summary>
    ''' Name of the row whose Type is DEVICE_DATA, or an empty string if there is none.
    ''' </summary>
    Public Function GetDeviceBase() As String
        Dim strName As String = String.Empty
        GetRefString(TYPE, NAME, DEVICE_DATA, strName)
        Return strName
    End Function

    ''' <summary>
    ''' Name of the row whose Type is DPV0_SETTINGS_FILE, or an empty string if there is none.
    ''' </summary>
    Public Function GetChannelBase() As String
        Dim strName As String = String.Empty
        GetRefString(TYPE, NAME, DPV0_SETTINGS_FILE, strName)
        Return strName
    End Function

    '-------------------------------------------------------------------------------
    '- Public Functions
    '-------------------------------------------------------------------------------
    Public Function GetNameOfType(ByVal astrID As String) As String
        Dim strName As String = String.Empty
        GetRefString(TYPE, NAME, astrID, strName)
        Return strName
    End Function
End Class
