Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.VirtDatabase

''' <summary>
''' Descriptor for all table dependancies
''' </summary>
Public Class CZenvitecDependTable
	Inherits CProcessDependTable
	Implements ITableQuery

	Private m_strName As String = String.Empty
	Private m_strColNames() As String = Nothing

	Private m_bIsViewDepend As Boolean = False

	Public Sub New()
		Call MyBase.New()
	End Sub

	Public Sub New(ByVal aDependTable As CZenvitecDependTable, _
				ByVal aProvider As ICloneProvider)

		Call MyBase.New(aDependTable, aProvider)
		If aDependTable Is Nothing Then Return

		m_strName = aDependTable.m_strName
		' Arrays are reference types, so the column name array is shared with the source table
		' rather than copied.
		m_strColNames = aDependTable.m_strColNames
		m_bIsViewDepend = aDependTable.m_bIsViewDepend
	End Sub

	Private Function CreateFrom(ByVal aQuery As ArrayList) As CZenvitecDependTable

		Dim aTable As New CZenvitecDependTable

		' The new table takes this table's column names and gets one row per index in aQuery.
		aTable.Create(aQuery.Count, m_strColNames)

		Dim i As Integer
		Dim nRow As Integer
		Dim nCol As Integer

		For i = 0 To aQuery.Count - 1
			' aQuery holds boxed row indices of this table, in output order.
			nRow = CInt(aQuery(i))
			For nCol = 0 To ColCount - 1
				aTable.SetDepend(i, nCol, GetDepend(nRow, nCol))
			Next
		Next

		Return aTable

	End Function

	Private Function ParseColumn(ByVal aParser As CZenvitecDependParser, _
				ByVal aTable As CDatabaseTable, _
				ByVal astrColumn As String, ByVal anCol As Integer, _
				ByVal abIsViewProperty As Boolean) As Boolean

		Dim j As Integer
		Dim nResolved As Integer = 0

		Dim aDepend As CProcessDepend
		Dim strDepend As String

		For j = 0 To aTable.RowCount - 1
			strDepend = aTable.GetItemString(j, anCol)
			aDepend = aParser.ParseProperty(astrColumn, strDepend, abIsViewProperty)
			Me.SetDepend(j, anCol, aDepend)
			' Invalid results are recognised by identity with the shared exemplar.
			If aDepend IsNot CInvalidDepend.Exemplar Then nResolved += 1
			' Once a view property dependency has been seen, the flag stays set.
			If abIsViewProperty AndAlso Not m_bIsViewDepend Then m_bIsViewDepend = (TypeOf aDepend Is IViewPropertyDepend)
		Next

		' True only when every row parsed to a valid dependency. An empty source table counts
		' as resolved.
		Return nResolved = aTable.RowCount

	End Function

	Private Function FindDepend(ByVal anCol As Integer, _
				ByVal aDepend As CProcessDepend) As Integer

		Dim j As Integer

		For j = 0 To RowCount - 1
			' Compares by reference with Is and returns the first row that holds this exact
			' object.
			If Me.GetDepend(j, anCol) Is aDepend Then Return j
		Next

		Return -1

	End Function

	Private Function ResolveDepends(ByVal anRow As Integer, _
				ByVal astrColumns() As String, _
				ByVal aCondValue As CProcessValue) As Integer

		Dim nFixed As Integer = 0
		Dim i As Integer
		Dim aDepend As CProcessDepend
		Dim nCol As Integer
		Dim aValue As CProcessValue

		Dim aParams() As CProcessValue

		For i = 0 To astrColumns.Length - 1
			nCol = GetColIndex(astrColumns(i))
			' Columns missing from this table are skipped.
			If nCol = -1 Then Continue For
			aDepend = GetDepend(anRow, nCol)
			If aDepend Is CInvalidDepend.Exemplar Then Continue For
			' A conditional dependency is first narrowed, using the condition value, the
			' literal "Value" and the column name as parameters.
			If aCondValue IsNot Nothing AndAlso aDepend.IsConditional Then
				aParams = New CProcessValue() {aCondValue, _
									New CProcessValue("Value"), _
									New CProcessValue(astrColumns(i))}
				aDepend = aDepend.GetCondition(aParams)
			End If
			aDepend = aDepend.Resolve(Nothing)
			aValue = aDepend.Value
			' Counts each listed column that exists and is not invalid. The resolved value
			' does not affect the count.
			nFixed += 1
		Next

		Return nFixed

	End Function

	''' <summary>
	''' Create an table with a column structure
	''' </summary>
	''' <param name="anRows">Initial (maximum) number of rows</param>
	''' <param name="astrColNames">Name os columns</param>
	Public Overloads Function Create(ByVal anRows As Integer, _
									 ByVal astrColNames As String()) As Boolean

		m_strColNames = astrColNames
		MyBase.Create(anRows, astrColNames.Length)
	End Function

	''' <summary>
	''' Find a value in DependencyTable
	''' </summary>
	''' <param name="astrColumn">Column</param>
	''' <param name="aValue">Value</param>
	''' <returns>Index of the row where value is found or -1 if not found</returns>
	Public Overloads Function FindValue(ByVal astrColumn As String, _
							ByVal aValue As CProcessValue, _
							ByVal anRow As Integer) As Integer

		'obrada dependencya
		Dim nCol As Integer = GetColIndex(astrColumn)
		If nCol = -1 Then Return -1

		Return FindValue(nCol, aValue, anRow)


	End Function

	''' <summary>
	''' Find a value in DependencyTable
	''' </summary>
	''' <param name="astrColumn">Column</param>
	''' <param name="astrValue"></param>
	''' <returns>Index of the row where value is found or -1 if not found</returns>
	Public Overloads Function FindValue(ByVal astrColumn As String, _
					ByVal astrValue As String, _
					ByVal anRow As Integer) As Integer

		Dim nCol As Integer = GetColIndex(astrColumn)
		If nCol = -1 Then Return -1

		Return FindLabel(nCol, astrValue, anRow)

	End Function

	''' <summary>
	''' Determine item value as string
	''' </summary>
	''' <param name="anRow">Row index</param>
	''' <param name="anCol">Column index</param>
	''' <returns>String value of the coresponding item</returns>
	Public Overridable Function GetItemString(ByVal anRow As Integer, ByVal anCol As Integer) As String Implements ITableQuery.GetItemString
		Return Me.GetItem(anRow, anCol)
	End Function

	''' <summary>
	''' Determine item value as string
	''' </summary>
	''' <param name="anRow">Row index</param>
	''' <param name="astrColumn">Column name</param>
	''' <returns>String value of the coresponding item</returns>
	Public Overloads Function GetItem(ByVal anRow As Integer, ByVal astrColumn As String) As String
		Dim nCol As Integer = GetColIndex(astrColumn)
		If nCol = -1 Then Return String.Empty
		Return GetItem(anRow, nCol)
	End Function

	''' <summary>
	''' Determine item value as string
	''' </summary>
	''' <param name="astrColumn">Column name</param>
	''' <param name="astrRefColumn">Referent column name</param>
	''' <param name="astrLookup">Lookup string</param>
	''' <returns>String value of the corresponding item, or String.Empty</returns>
	Public Function GetRefItem(ByVal astrColumn As String, _
							  ByVal astrRefColumn As String, _
							  ByVal astrLookup As String) As String

		Dim nColIndex As Integer = GetColIndex(astrColumn)
		Dim nRefColIndex As Integer = GetColIndex(astrRefColumn)

		If nColIndex = -1 OrElse nRefColIndex = -1 Then
			Return String.Empty
		End If

		' Only the first row whose label in astrColumn equals astrLookup is used.
		Dim nRowIndex As Integer = FindLabel(nColIndex, astrLookup, 0)
		If nRowIndex = -1 Then
			Return String.Empty
		End If

		Return GetItem(nRowIndex, nRefColIndex)

	End Function

	''' <summary>
	''' Determine column index
	''' </summary>
	''' <param name="astrName">Column name</param>
	''' <returns>Column index</returns>
	Public Overrides Function GetColIndex(ByVal astrName As String) As Integer Implements ITableQuery.GetColIndex
		Dim i As Integer

		Dim nCol As Integer = -1
		For i = 0 To m_strColNames.Length - 1
			' Returns the index of the first matching name. m_strColNames must already be set
			' by Create or Parse.
			If m_strColNames(i) = astrName Then Return i
		Next
		Return nCol

	End Function

	''' <summary>
	''' Finds a row in the table which satisfies provided conditions
	''' </summary>
	''' <param name="aCondition">Conditions</param>
	''' <returns>Table with the rows that satisfy selected properties</returns>
	Public Overridable Overloads Function [Select](ByVal aCondition As CSelectCondition, _
											ByVal astrSortColumn As String) As CZenvitecDependTable

		If RowCount = 0 Then Return CreateFrom(New ArrayList)

		' An empty condition returns this instance itself, not a copy, so changes made to the
		' result reach this table.
		If aCondition.IsEmpty Then Return Me

		Try
			Dim bResolved As CTriState = CTriState.FALSE
			Dim aQuery As New ArrayList
			Dim i As Integer
			For i = 0 To RowCount - 1
				bResolved = aCondition.Execute(Me, i)
				If bResolved.IsTrue Then
					aQuery.Add(i)
				End If
				' A null condition result stops the scan. Rows matched before it are still
				' returned.
				If bResolved.IsNull Then Exit For
			Next

			Return CreateFrom(aQuery)

		Catch ex As Exception
			CTraceLog.TraceErrorException(ex)
		End Try

		' After an exception the error is logged and an empty table with the same columns is
		' returned.
		Return CreateFrom(New ArrayList)

	End Function

	''' <summary>
	''' Select columns from table
	''' </summary>
	''' <param name="astrColumns">Columns</param>
	''' <returns>Table with the provided columns</returns>
	Public Overridable Overloads Function [Select](ByVal astrColumns() As String, _
								ByVal astrSortColumn As String) As CZenvitecDependTable

		Dim nCol As Integer
		' Sized one larger than needed because VB bounds are inclusive; only nColCount entries
		' are used.
		Dim anColMap(astrColumns.Length) As Integer
		Dim nColCount As Integer = 0
		Dim nIndex As Integer
		For nCol = 0 To astrColumns.Length - 1
			' Unknown names are skipped, and the output order follows astrColumns. For
			' example, columns A, B, C with a request of C, X, A give the map 2, 0 and result
			' columns C, A.
			nIndex = Array.IndexOf(m_strColNames, astrColumns(nCol))
			If nIndex <> -1 Then
				anColMap(nColCount) = nIndex
				nColCount += 1
			End If
		Next

		Dim aTable As New CZenvitecDependTable
		Call aTable.Create(RowCount, nColCount)
		' With no matching names this makes a zero-length array, since New String(-1) {} is
		' empty.
		aTable.m_strColNames = New String(nColCount - 1) {}
		Dim i, j As Integer
		For i = 0 To nColCount - 1
			aTable.m_strColNames(i) = m_strColNames(anColMap(i))
		Next

		For i = 0 To RowCount - 1
			For j = 0 To nColCount - 1
				aTable.SetDepend(i, j, GetDepend(i, anColMap(j)))
			Next
		Next
		Return aTable

	End Function

	''' <summary>
	''' Find row which satisfies provided conditions
	''' </summary>
	''' <param name="aCondition">Conditions for binding</param>
	''' <param name="anRow">Row from which to start search</param>
	''' <returns>Index of fisrt row which satisfies all conditions</returns>
	Public Overridable Function Find(ByVal aCondition As CSelectCondition, _
					ByVal anRow As Integer) As Integer Implements ITableQuery.Find

		' Unlike Select, an empty condition matches nothing here.
		If aCondition.IsEmpty Then Return -1

		Dim i As Integer
		Dim bResolved As CTriState
		Try
			For i = anRow To RowCount - 1
				bResolved = aCondition.Execute(Me, i)
				If bResolved.IsTrue Then
					Return i
				ElseIf bResolved.IsNull Then
					Return -1
				End If
			Next
		Catch ex As Exception
			CTraceLog.TraceErrorException(ex)
		End Try

		Return -1

	End Function

	''' <summary>
	''' Virtual join with other table
	''' </summary>
	''' <param name="aTable">Table to join with</param>
	''' <param name="astrSrcColumn"></param>
	''' <param name="astrDstColumn"></param>
	''' <param name="astrColumns">Columns to return</param>
	''' <returns>Joined table or Nothing on failure</returns>
	''' <remarks>Any column name can appear only once, i.e. 
	''' it can not appear in both tables</remarks> 
	Public Overridable Overloads Function Join(ByVal aTable As CZenvitecDependTable, _
					ByVal astrSrcColumn As String, _
					ByVal astrDstColumn As String, _
					ByVal astrColumns As String()) As CZenvitecDependTable

		' The source and destination key columns must not be among the requested columns;
		' naming either one returns Nothing.
		If Array.IndexOf(astrColumns, astrSrcColumn) <> -1 OrElse _
			Array.IndexOf(astrColumns, astrDstColumn) <> -1 Then _
			Return Nothing

		Dim nPrimeCol As Integer = ColCount
		Dim nCol As Integer
		' VB array bounds are inclusive, so this holds ColCount + Length + 1 slots. Only the
		' first nPrimeCol names are copied into the result.
		Dim strColNames(ColCount + astrColumns.Length) As String
		Array.Copy(m_strColNames, strColNames, ColCount)

		For nCol = 0 To astrColumns.Length - 1
			If Array.IndexOf(m_strColNames, astrColumns(nCol)) = -1 Then
				strColNames(nPrimeCol) = astrColumns(nCol)
				nPrimeCol += 1
			End If
		Next

		Dim aTable2 As New CZenvitecDependTable
		aTable2.Create(RowCount, nPrimeCol)
		aTable2.m_strColNames = New String(nPrimeCol - 1) {}

		For nCol = 0 To aTable2.m_strColNames.Length - 1
			aTable2.m_strColNames(nCol) = strColNames(nCol)
		Next

		Dim i, j As Integer
		' The rows of this table are copied first. The added columns stay unset in rows that
		' find no match in aTable.
		For i = 0 To RowCount - 1
			For j = 0 To ColCount - 1
				aTable2.SetDepend(i, j, GetDepend(i, j))
			Next
		Next

		Dim nSrcColIX As Integer = aTable.GetColIndex(astrSrcColumn)
		Dim nDstColIX As Integer = aTable2.GetColIndex(astrDstColumn)

		Dim nSrc2ColIX, nDst2ColIX As Integer
		Dim aDepend As CProcessDepend
		Dim aFoundIndex As Integer

		For j = 0 To astrColumns.Length - 1
			nSrc2ColIX = aTable.GetColIndex(astrColumns(j))
			' A requested column that this table already has is not appended again. Matched
			' rows overwrite its existing cells with the values from aTable.
			nDst2ColIX = aTable2.GetColIndex(astrColumns(j))
			For i = 0 To aTable.RowCount - 1
				aDepend = aTable.GetDepend(i, nSrcColIX)
				' Rows are matched by the identity of the dependency object, not by value.
				' Only cells holding the very same object pair up, and each row of aTable
				' fills only the first matching row here.
				aFoundIndex = aTable2.FindDepend(nDstColIX, aDepend)
				If aFoundIndex <> -1 Then
					aDepend = aTable.GetDepend(i, nSrc2ColIX)
					aTable2.SetDepend(aFoundIndex, nDst2ColIX, aDepend)
				End If
			Next
		Next
		Return aTable2
	End Function

	''' <summary>
	''' Virtual join with other table
	''' </summary>
	''' <param name="aTable">Table to join with</param>
	''' <param name="astrSrcColumn"></param>
	''' <param name="astrDstColumn"></param>
	''' <returns>Joined table or Nothing on failure</returns>
	''' <remarks>Any column name can appear only once, i.e. 
	''' it can not appear in both tables</remarks> 
	Public Overridable Overloads Function Join(ByVal aTable As CZenvitecDependTable, _
					ByVal astrSrcColumn As String, _
					ByVal astrDstColumn As String) As CZenvitecDependTable

		Dim aColumns As New ArrayList
		For Each strColumn As String In aTable.m_strColNames
			If strColumn <> astrSrcColumn AndAlso strColumn <> astrDstColumn Then aColumns.Add(strColumn)
		Next

		Return Join(aTable, astrSrcColumn, astrDstColumn, CType(aColumns.ToArray(GetType(String)), String()))

	End Function

	''' <summary>
	''' Parse the table
	''' </summary>
	''' <param name="aParser">Dependecies parser</param>
	''' <param name="aTable">Initial table</param>
	''' <returns>True if whole table resolved</returns>
	Public Overloads Function Parse(ByVal aParser As CZenvitecDependParser, _
					ByVal aTable As CDatabaseTable, _
					ByVal abIsViewProperty As Boolean) As Boolean

		If aTable Is Nothing OrElse Not aTable.IsOpen Then Return False

		' Name and column names are set before Create because GetColIndex and later
		' ParseColumn calls rely on them.
		m_strName = aTable.TableName
		m_strColNames = aTable.ColumnNames

		Create(aTable.RowCount, aTable.ColCount)

		Dim bResolved As Boolean = True
		Dim i As Integer
		Dim strColumn As String
		For i = 0 To aTable.ColCount - 1
			strColumn = aTable.GetColName(i)
			' Each column is bracketed by a push and a pop so the parser context sees the
			' current table and column. Every push must be followed by its pop.
			aParser.Context.PushSource(aTable, strColumn, Nothing)

			' And does not short-circuit, so every column is parsed even after an earlier one
			' fails.
			bResolved = bResolved And ParseColumn(aParser, aTable, strColumn, i, abIsViewProperty)

			aParser.Context.PopSource()

		Next

		Return bResolved
	End Function

	''' <summary>
	''' Parse the table
	''' </summary>
	''' <param name="aParser">Dependecies parser</param>
	''' <param name="aTable">Initial table</param>
	''' <returns>True if whole table resolved</returns>
	Public Overloads Function Parse(ByVal aParser As CZenvitecDependParser, _
					ByVal aTable As CDatabaseTable) As Boolean

		Return Parse(aParser, aTable, False)
	End Function

	''' <summary>
	''' Parse a columnn of the table
	''' </summary>
	''' <param name="aParser">Dependecies parser</param>
	''' <param name="aTable">Initial table</param>
	''' <returns>True if column resolved</returns>
	Public Function ParseColumn(ByVal aParser As CZenvitecDependParser, _
					ByVal aTable As CDatabaseTable, _
					ByVal astrColumn As String) As Boolean

		If aTable Is Nothing OrElse Not aTable.ColExists(astrColumn) Then Return False

		' A table that already has a name only accepts columns of the same source table. The
		' first call adopts that table's name, columns and size.
		If m_strName <> String.Empty Then
			If m_strName <> aTable.TableName Then Return False
		Else
			m_strName = aTable.TableName
			m_strColNames = aTable.ColumnNames
			Create(aTable.RowCount, aTable.ColCount)
		End If

		Dim nCol As Integer = GetColIndex(astrColumn)

		Return ParseColumn(aParser, aTable, astrColumn, nCol, False)

	End Function

	''' <summary>
	''' Parse unresolved cells of the table
	''' </summary>
	''' <param name="aParser">Dependency parser</param>
	''' <param name="aTable">Initial table</param>
	''' <returns>True if whole table resolved</returns>
	Public Function ParseUnresolved(ByVal aParser As CZenvitecDependParser, _
							ByVal aTable As CDatabaseTable) As Boolean

		' A table with no name yet gets a full parse instead.
		If m_strName = String.Empty Then
			Return Parse(aParser, aTable)
		ElseIf aTable Is Nothing OrElse m_strName <> aTable.TableName Then
			Return False
		End If

		Dim i, j As Integer
		For i = 0 To aTable.RowCount - 1
			For j = 0 To aTable.ColCount - 1
				' Only cells that are still Nothing are reparsed as constants. Cells holding
				' the invalid exemplar are left as they are.
				If GetDepend(i, j) Is Nothing Then SetDepend(i, j, aParser.ParseConst(aTable.GetItemString(i, j)))
			Next
		Next

		' Returns True once the loop ends, whatever the constants parsed to.
		Return True
	End Function

	''' <summary>
	''' Do table contain view properties?
	''' </summary>
	Public ReadOnly Property IsViewProperty() As Boolean
		Get
			Return m_bIsViewDepend
		End Get
	End Property

	''' <summary>
	''' Resolve vies properties in table
	''' </summary>
	''' <param name="aValue">Value to resolve on</param>
	''' <param name="anValueCol">Index of column with input values</param>
	''' <returns>Number of view properties resolved</returns>
	Public Overloads Function ResolveViewProperties(ByVal aValue As CProcessValue, _
							ByVal anValueCol As Integer) As Integer

		Dim nIndex As Integer = FindValue(anValueCol, aValue)
		' Returns 0 when no row holds aValue in the given column.
		If nIndex = -1 Then Return 0

		Return ResolveDepends(nIndex, CViewProperties.PROPERTIES, Nothing)
	End Function

	''' <summary>
	''' Resolve vies properties in table
	''' </summary>
	''' <param name="anRow">Row to resolve</param>
	''' <param name="aCondValue">Value to resolve on</param>
	''' <returns>Number of view properties resolved</returns>
	Public Overloads Function ResolveViewProperties(ByVal anRow As Integer, _
										ByVal aCondValue As CProcessValue) As Integer

		' A row of -1 means no row, and nothing is resolved.
		If anRow = -1 Then Return 0

		Return ResolveDepends(anRow, CViewProperties.PROPERTIES, aCondValue)
	End Function

	''' <summary>
	''' Resolve this table to a collecton with values from two speccified columns
	''' </summary>
	''' <param name="astrKeyColumn">Name of column with keys</param>
	''' <param name="astrValueColumn">Name of column with values</param>
	''' <returns>Hashtable</returns>
	Public Function ResolveToCollection(ByVal astrKeyColumn As String, _
			ByVal astrValueColumn As String) As Hashtable

		Dim nKeyCol As Integer = GetColIndex(astrKeyColumn)
		Dim nValueCol As Integer = GetColIndex(astrValueColumn)

		' An unknown column yields an empty collection.
		If nKeyCol = -1 OrElse nValueCol = -1 Then Return New Hashtable

		Dim aHash As New Hashtable(RowCount)
		Dim i As Integer
		Dim aKeyDepend, aValueDepend As CProcessDepend
		For i = 0 To RowCount - 1
			aKeyDepend = GetDepend(i, nKeyCol)
			aValueDepend = GetDepend(i, nValueCol)
			' Rows where either cell is unset are skipped.
			If aKeyDepend IsNot Nothing AndAlso aValueDepend IsNot Nothing Then
				aKeyDepend = aKeyDepend.Resolve(Nothing)
				aValueDepend = aValueDepend.Resolve(Nothing)
				' Hashtable.Add throws on a duplicate or Nothing key, so each resolved key
				' must be unique and not Nothing.
				aHash.Add(aKeyDepend.Value, aValueDepend.Value)
			End If
		Next

		Return aHash
	End Function

	Public Overrides Function GetColName(ByVal anCol As Integer) As String
		If anCol >= 0 AndAlso anCol < m_strColNames.Length Then Return m_strColNames(anCol)
		' Out-of-range indices come back as their number in text, e.g. 7 gives "7".
		Return anCol.ToString
	End Function

	Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource

		Return New CZenvitecDependTable(Me, aProvider)

	End Function

	Public Overrides Function Dump(ByRef anRows As Integer, ByRef anCols As Integer) As String

		Dim nColumn As Integer

		Dim strDump As String = String.Empty
		' Header row: names separated by tabs and ended by vbCr. At least one column is
		' required.
		For nColumn = 0 To m_strColNames.Length - 2
			strDump &= m_strColNames(nColumn) & vbTab
		Next
		strDump &= m_strColNames(m_strColNames.Length - 1) & vbCr

		strDump &= MyBase.Dump(anRows, anCols)
		' Counts the header line as an extra row.
		anRows += 1

		Return strDump

	End Function

	Public Overrides ReadOnly Property Name() As String
		Get
			Return m_strName
		End Get
	End Property

	Public ReadOnly Property PrimColumn() As String Implements ISortAndSearch.ISort.PrimColumn
		Get
			Return String.Empty
		End Get
	End Property

	Public ReadOnly Property SortColumn() As String Implements ISortAndSearch.ISort.SortColumn
		Get
			Return String.Empty
		End Get
	End Property

	Public ReadOnly Property SortOrder() As ISortAndSearch.eSort Implements ISortAndSearch.ISort.SortOrder
		Get
			Return ISortAndSearch.eSort.ASCENDING
		End Get
	End Property

	Public Overloads ReadOnly Property RowCount() As Integer Implements ITableQuery.RowCount
		Get
			Return MyBase.RowCount
		End Get
	End Property

	Public Overloads Function [Select](ByVal astrColumn As String, ByVal astrValue As String) As ITableQuery Implements ITableQuery.Select
		Return Nothing
	End Function

	Public Function Union(ByVal aTable As ITableQuery) As ITableQuery Implements ITableProcessing.Union
		Return Nothing
	End Function

	Public Function Intersect(ByVal aTable As ITableQuery) As ITableQuery Implements ITableProcessing.Intersect
		Return Nothing
	End Function

	Public Function Complement(ByVal aTable As ITableQuery) As ITableQuery Implements ITableProcessing.Complement
		Return Nothing
	End Function
End Class


''' <summary>
''' Base class for all dependecy records
''' </summary>
Public Class CZenvitecDependRecord
	Inherits CProcessDependRecord

	Public Sub New(ByVal aDependTable As CZenvitecDependTable, _
					ByVal anRow As Integer)

		Call MyBase.New(aDependTable, anRow)
	End Sub

	Protected Sub New(ByVal aRecord As CZenvitecDependRecord, _
						ByVal aProvider As ICloneProvider)

		Call MyBase.New(aRecord, aProvider)

	End Sub

	''' <summary>
	''' Clone a collection of records
	''' </summary>
	''' <param name="aRecords">Records to clone</param>
	''' <param name="aProvider">Clone provider</param>
	''' <returns></returns>
	Public Overloads Shared Function Clone(ByVal aRecords As Hashtable, _
						ByVal aProvider As ICloneProvider) As Hashtable

		' Nothing in gives Nothing out.
		If aRecords Is Nothing Then Return Nothing

		Dim aClone As New Hashtable
		Dim aEntry As DictionaryEntry
		Dim aRec As CZenvitecDependRecord
		Dim aNewRec As CProcessDependRecord

		Dim aEnum As IDictionaryEnumerator
		aEnum = aRecords.GetEnumerator
		Do While aEnum.MoveNext
			aEntry = CType(aEnum.Current, DictionaryEntry)
			' Every value must be a CZenvitecDependRecord. Keys are reused as they are; only the
			' records are cloned.
			aRec = CType(aEntry.Value, CZenvitecDependRecord)
			aNewRec = aRec.Clone(aProvider)
			aClone.Add(aEntry.Key, aNewRec)
		Loop

		Return aClone

	End Function

	Public Overrides Function Clone(ByVal aProvider As ICloneProvider) As CProcessDependRecord


		'procesne ovisnosti su previse komplicirane al da im se moze napraviti jednostavna kopija
		Return New CZenvitecDependRecord(Me, aProvider)
	End Function

End Class
