using System;
using System.Collections;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Base class for all database tables: string items in named columns and indexed rows.
	/// Derived classes implement the storage (the primitives below); this class builds the
	/// item access by column name, conditions, selections, joins and sorting on them.
	/// Tables made by this class (selections, joins) come from the virtual constructor Create,
	/// so they are of the derived class and not attached to a database.
	/// </summary>
	public abstract class CDatabaseTable : ITableQuery
	{
		/// <summary>
		/// The cache of the database this table belongs to.
		/// </summary>
		private IDatabaseCache m_DatabaseCache = null;

		/// <summary>
		/// The primary (key) column.
		/// </summary>
		private string m_strPrimColumn = string.Empty;

		/// <summary>
		/// The column the rows are sorted by.
		/// </summary>
		private string m_strSortColumn = string.Empty;

		/// <summary>
		/// The order of the sort column.
		/// </summary>
		private ISortAndSearch.eSort m_eSortOrder = ISortAndSearch.eSort.ePreserved;

		#region Construction

		/// <summary>
		/// Initializes a new table instance.
		/// </summary>
		public CDatabaseTable()
		{
		}

		/// <summary>
		/// Initializes a copy: the sort state and the database cache of the source are taken
		/// over; the derived class copies the items.
		/// </summary>
		protected CDatabaseTable(
			CDatabaseTable aTable
			)
		{
			if (aTable==null)
				return;

			m_DatabaseCache = aTable.m_DatabaseCache;
			m_strPrimColumn = aTable.m_strPrimColumn;
			m_strSortColumn = aTable.m_strSortColumn;
			m_eSortOrder = aTable.m_eSortOrder;
		}

		#endregion

		#region Primitives (implemented by derived classes)

		/// <summary>
		/// Sorts the rows by a column.
		/// This is implemented by derived classes.
		/// </summary>
		/// <returns>the order applied, 0 when the rows were not sorted</returns>
		protected abstract ISortAndSearch.eSort SortByColumn(
			string astrColumn,
			ISortAndSearch.eSort anSortOrder
			);

		/// <summary>
		/// Gets the sort order that suits the items of a column.
		/// This is implemented by derived classes.
		/// </summary>
		protected abstract ISortAndSearch.eSort GetSortOrderFromType(
			string astrColumn
			);

		/// <summary>
		/// Virtual constructor: creates an open, empty table of the derived class without columns.
		/// This is implemented by derived classes.
		/// </summary>
		protected abstract CDatabaseTable Create(
			string astrTableName
			);

		/// <summary>
		/// Makes this table use the storage given by a descriptor (see Descriptor).
		/// This is implemented by derived classes.
		/// </summary>
		protected abstract bool CreateFromDescriptor(
			object aDescriptor
			);

		/// <summary>
		/// Virtual copy constructor: creates a copy of this table with its own rows.
		/// This is implemented by derived classes.
		/// </summary>
		protected abstract CDatabaseTable Clone();

		/// <summary>
		/// Gets an item as value.
		/// This is implemented by derived classes.
		/// </summary>
		protected abstract bool GetValue(
			int anRow,
			int anCol,
			ref CVariantValue aValue
			);

		/// <summary>
		/// Gets an item as string.
		/// This is implemented by derived classes.
		/// </summary>
		protected abstract bool GetString(
			int anRow,
			int anCol,
			ref string astrItem
			);

		/// <summary>
		/// Sets an item.
		/// This is implemented by derived classes.
		/// </summary>
		protected abstract bool SetString(
			int anRow,
			int anCol,
			string astrItem
			);

		/// <summary>
		/// Renames a column.
		/// This is implemented by derived classes.
		/// </summary>
		protected abstract bool RenameColumn(
			string astrOldName,
			string astrNewName
			);

		/// <summary>
		/// Builds a new table with columns on a closed instance.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool New(
			string astrTableName,
			string[] astrColumns
			);

		/// <summary>
		/// Appends a column.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool AddCol(
			string astrColumn,
			TypeCode aType
			);

		/// <summary>
		/// Appends a row; items are taken by position.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool AddRow(
			string[] astrRow
			);

		/// <summary>
		/// Deletes a column.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool DeleteCol(
			string astrColumn
			);

		/// <summary>
		/// Deletes a row.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool DeleteRow(
			int anRow
			);

		/// <summary>
		/// Swaps two rows.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract void SwapRows(
			int anRow1,
			int anRow2
			);

		/// <summary>
		/// Closes the table.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract void Close();

		/// <summary>
		/// Checks whether a column exists.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool ColExists(
			string astrColumn
			);

		/// <summary>
		/// Gets the data type of a column.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract TypeCode GetColType(
			string astrColumn
			);

		/// <summary>
		/// Gets the items of a row, null for an invalid row.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract string[] GetRow(
			int anRow
			);

		/// <summary>
		/// Gets the indication whether this table is open.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool IsOpen
		{
			get;
		}

		/// <summary>
		/// Gets the storage of this table (see CreateFromDescriptor).
		/// This is implemented by derived classes.
		/// </summary>
		public abstract object Descriptor
		{
			get;
		}

		/// <summary>
		/// Gets the name of this table.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract string TableName
		{
			get;
		}

		/// <summary>
		/// Gets the number of rows.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract int RowCount
		{
			get;
		}

		/// <summary>
		/// Gets the number of columns.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract int ColCount
		{
			get;
		}

		/// <summary>
		/// Gets the column names in order.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract string[] ColumnNames
		{
			get;
		}

		#endregion

		#region Columns

		/// <summary>
		/// Gets the index of a column, -1 when the table has no such column.
		/// </summary>
		public virtual int GetColIndex(
			string astrColumn
			)
		{
			return Array.IndexOf
				(ColumnNames,astrColumn);
		}

		/// <summary>
		/// Gets the name of a column, empty for an invalid index.
		/// </summary>
		public virtual string GetColName(
			int anCol
			)
		{
			string[] astrColumns = ColumnNames;
			if (anCol<0 || anCol>=astrColumns.Length)
				return string.Empty;
			return astrColumns[anCol];
		}

		/// <summary>
		/// Appends a string column.
		/// </summary>
		public bool AddCol(
			string astrColumn
			)
		{
			return AddCol
				(astrColumn,TypeCode.String);
		}

		/// <summary>
		/// Appends the string columns that do not exist yet.
		/// </summary>
		/// <returns>true when every column exists afterwards</returns>
		public bool AddCols(
			string[] astrColumns
			)
		{
			bool bResult = true;
			foreach (string strColumn in astrColumns)
			{
				if (!ColExists(strColumn))
					bResult = AddCol(strColumn) && bResult;
			}
			return bResult;
		}

		/// <summary>
		/// Renames a column; the new name must not name another column. The primary and sort
		/// column follow the new name.
		/// </summary>
		public bool RenameColName(
			string astrOldName,
			string astrNewName
			)
		{
			if (!ColExists(astrOldName) || ColExists(astrNewName))
				return false;

			if (!RenameColumn
				(astrOldName,astrNewName))
				return false;

			if (m_strPrimColumn==astrOldName)
				m_strPrimColumn = astrNewName;
			if (m_strSortColumn==astrOldName)
				m_strSortColumn = astrNewName;
			return true;
		}

		#endregion

		#region Items

		/// <summary>
		/// Checks whether a row index is valid.
		/// </summary>
		public bool IsValidRow(
			int anRow
			)
		{
			return (IsOpen && anRow>=0 && anRow<RowCount);
		}

		/// <summary>
		/// Checks whether a row and a column index are valid.
		/// </summary>
		public bool IsValid(
			int anRow,
			int anCol
			)
		{
			return (IsValidRow(anRow) && anCol>=0 && anCol<ColCount);
		}

		/// <summary>
		/// Gets an item of a named column as string.
		/// </summary>
		protected bool GetString(
			int anRow,
			string astrColumn,
			ref string astrItem
			)
		{
			astrItem = string.Empty;
			int nCol = GetColIndex
				(astrColumn);
			if (nCol==-1)
				return false;
			return GetString
				(anRow,nCol,ref astrItem);
		}

		/// <summary>
		/// Gets an item as string, empty when row or column is invalid.
		/// </summary>
		public string GetItemString(
			int anRow,
			int anCol
			)
		{
			string strItem = string.Empty;
			if (!GetString
				(anRow,anCol,ref strItem) || strItem==null)
				return string.Empty;
			return strItem;
		}

		/// <summary>
		/// Gets an item of a named column as string, empty when row or column is invalid.
		/// </summary>
		public string GetItemString(
			int anRow,
			string astrColumn
			)
		{
			int nCol = GetColIndex
				(astrColumn);
			if (nCol==-1)
				return string.Empty;
			return GetItemString
				(anRow,nCol);
		}

		/// <summary>
		/// Sets an item.
		/// </summary>
		public bool SetItemString(
			int anRow,
			int anCol,
			string astrItem
			)
		{
			return SetString
				(anRow,anCol,astrItem);
		}

		/// <summary>
		/// Sets an item of a named column.
		/// </summary>
		public bool SetItemString(
			int anRow,
			string astrColumn,
			string astrItem
			)
		{
			int nCol = GetColIndex
				(astrColumn);
			if (nCol==-1)
				return false;
			return SetString
				(anRow,nCol,astrItem);
		}

		/// <summary>
		/// Appends a row given by column names and items; columns not named stay empty.
		/// </summary>
		/// <returns>false when the lists differ in length or name a missing column</returns>
		public bool AddRow(
			string[] astrColumns,
			string[] astrItems
			)
		{
			if (!IsOpen || astrColumns==null || astrItems==null
				|| astrColumns.Length!=astrItems.Length)
				return false;

			string[] astrRow = EmptyRow
				(ColCount);
			for (int i=0; i<astrColumns.Length; i++)
			{
				int nCol = GetColIndex
					(astrColumns[i]);
				if (nCol==-1)
					return false;
				astrRow[nCol] = (astrItems[i]!=null) ? astrItems[i] : string.Empty;
			}
			return AddRow
				(astrRow);
		}

		/// <summary>
		/// Appends the rows of another table; items go to the columns of the same name, columns
		/// the other table lacks stay empty and its other columns are left out.
		/// </summary>
		public bool AddTable(
			CDatabaseTable aTable
			)
		{
			return AddTable
				(aTable,false);
		}

		/// <summary>
		/// Appends the rows of another table; items go to the columns of the same name and
		/// columns the other table lacks stay empty. Its other columns are appended to this table
		/// first when abAddColumns is set, otherwise left out.
		/// </summary>
		public bool AddTable(
			CDatabaseTable aTable,
			bool abAddColumns
			)
		{
			if (aTable==null || !IsOpen || !aTable.IsOpen)
				return false;

			if (abAddColumns)
			{
				foreach (string strColumn in aTable.ColumnNames)
				{
					if (!ColExists(strColumn) && !AddCol
						(strColumn,aTable.GetColType(strColumn)))
						return false;
				}
			}

			int[] anColMap = GetColMap
				(aTable);
			int nRowCount = aTable.RowCount;
			for (int nRow=0; nRow<nRowCount; nRow++)
			{
				if (!AddRow
					(GetMappedRow(aTable,nRow,anColMap)))
					return false;
			}
			return true;
		}

		#endregion

		#region Find

		/// <summary>
		/// Finds the first row from anStart on whose item in a column equals astrItem.
		/// </summary>
		/// <returns>the row index, -1 when there is none</returns>
		public virtual int Find(
			string astrColumn,
			string astrItem,
			int anStart
			)
		{
			int nCol = GetColIndex
				(astrColumn);
			if (nCol==-1)
				return -1;

			for (int nRow=Math.Max(anStart,0); nRow<RowCount; nRow++)
			{
				if (GetItemString(nRow,nCol)==astrItem)
					return nRow;
			}
			return -1;
		}

		/// <summary>
		/// Finds the first row that satisfies the condition.
		/// </summary>
		/// <returns>the row index, -1 when there is none</returns>
		public int Find(
			CSelectCondition aCondition
			)
		{
			return Find
				(aCondition,0);
		}

		/// <summary>
		/// Finds the first row from anRow on that satisfies the condition. An empty condition
		/// finds nothing; a row on which the condition cannot be evaluated (NULL) ends the search.
		/// </summary>
		/// <returns>the row index, -1 when there is none</returns>
		public int Find(
			CSelectCondition aCondition,
			int anRow
			)
		{
			if (aCondition==null || aCondition.IsEmpty)
				return -1;

			for (int nRow=Math.Max(anRow,0); nRow<RowCount; nRow++)
			{
				CTriState bResult = aCondition.Execute
					(this,nRow);
				if (bResult.IsTrue)
					return nRow;
				if (bResult.IsNull)
					return -1;
			}
			return -1;
		}

		#endregion

		#region Select, join

		/// <summary>
		/// Creates a table of the rows that satisfy the condition (all rows for an empty
		/// condition), sorted by a column unless astrSortColumn is empty. The scan ends at a row
		/// on which the condition cannot be evaluated (NULL).
		/// </summary>
		public CDatabaseTable Select(
			CSelectCondition aCondition,
			string astrSortColumn
			)
		{
			CDatabaseTable aResult = CreateWithColumns
				(ColumnNames,this);
			bool bAll = (aCondition==null || aCondition.IsEmpty);
			for (int nRow=0; nRow<RowCount; nRow++)
			{
				if (!bAll)
				{
					CTriState bResult = aCondition.Execute
						(this,nRow);
					if (bResult.IsNull)
						break;
					if (!bResult.IsTrue)
						continue;
				}
				aResult.AddRow
					(GetRowCopy(nRow));
			}

			if (astrSortColumn!=null && astrSortColumn.Length!=0)
				aResult.Sort
					(astrSortColumn);
			return aResult;
		}

		/// <summary>
		/// Creates a table of the named columns (in the given order; names of missing columns
		/// are left out), sorted by a column unless astrSortColumn is empty. With abDistinct set,
		/// a row equal to an earlier one is left out.
		/// </summary>
		public CDatabaseTable Select(
			string[] astrColumns,
			string astrSortColumn,
			bool abDistinct
			)
		{
			ArrayList aColumns = new ArrayList();
			foreach (string strColumn in astrColumns)
			{
				if (ColExists(strColumn) && !aColumns.Contains(strColumn))
					aColumns.Add(strColumn);
			}
			string[] astrSelected = (string[])aColumns.ToArray(typeof(string));

			CDatabaseTable aResult = CreateWithColumns
				(astrSelected,this);
			int[] anColMap = aResult.GetColMap
				(this);
			Hashtable aRows = new Hashtable();
			for (int nRow=0; nRow<RowCount; nRow++)
			{
				string[] astrRow = aResult.GetMappedRow
					(this,nRow,anColMap);
				if (abDistinct)
				{
					string strKey = RowKey
						(astrRow);
					if (aRows.ContainsKey(strKey))
						continue;
					aRows.Add
						(strKey,null);
				}
				aResult.AddRow
					(astrRow);
			}

			if (astrSortColumn!=null && astrSortColumn.Length!=0)
				aResult.Sort
					(astrSortColumn);
			return aResult;
		}

		/// <summary>
		/// Joins the columns of another table except its key column astrDstColumn; see
		/// Join(aTable,astrSrcColumn,astrDstColumn,astrColumns).
		/// </summary>
		public CDatabaseTable Join(
			CDatabaseTable aTable,
			string astrSrcColumn,
			string astrDstColumn
			)
		{
			if (aTable==null)
				return null;

			ArrayList aColumns = new ArrayList
				(aTable.ColumnNames);
			aColumns.Remove
				(astrDstColumn);
			return Join
				(aTable,astrSrcColumn,astrDstColumn,(string[])aColumns.ToArray(typeof(string)));
		}

		/// <summary>
		/// Creates a table of all rows and columns of this table, extended by the named columns
		/// of another table. A row of this table takes their items from the first row of the other
		/// table whose item in astrDstColumn equals its own item in astrSrcColumn; without such a
		/// row they stay empty. A named column that this table has already is filled, not
		/// appended; names the other table lacks are left out.
		/// </summary>
		/// <returns>the joined table, null when a table is closed or a key column is missing</returns>
		public CDatabaseTable Join(
			CDatabaseTable aTable,
			string astrSrcColumn,
			string astrDstColumn,
			string[] astrColumns
			)
		{
			if (aTable==null || !IsOpen || !aTable.IsOpen || astrColumns==null)
				return null;

			int nSrcCol = GetColIndex
				(astrSrcColumn);
			if (nSrcCol==-1 || !aTable.ColExists(astrDstColumn))
				return null;

			CDatabaseTable aResult = CreateWithColumns
				(ColumnNames,this);

			// column pairs: column of aTable, column of the result
			ArrayList aJoined = new ArrayList();
			foreach (string strColumn in astrColumns)
			{
				int nCol = aTable.GetColIndex
					(strColumn);
				if (nCol==-1)
					continue;
				if (!aResult.ColExists(strColumn))
					aResult.AddCol
						(strColumn,aTable.GetColType(strColumn));
				aJoined.Add
					(new int[] {nCol,aResult.GetColIndex(strColumn)});
			}

			for (int nRow=0; nRow<RowCount; nRow++)
			{
				string[] astrRow = EmptyRow
					(aResult.ColCount);
				for (int nCol=0; nCol<ColCount; nCol++)
					astrRow[nCol] = GetItemString
						(nRow,nCol);

				int nMatch = aTable.Find
					(astrDstColumn,GetItemString(nRow,nSrcCol),0);
				if (nMatch!=-1)
				{
					foreach (int[] anPair in aJoined)
						astrRow[anPair[1]] = aTable.GetItemString
							(nMatch,anPair[0]);
				}
				aResult.AddRow
					(astrRow);
			}
			return aResult;
		}

		#endregion

		#region Sort

		/// <summary>
		/// Sorts the rows by a column in the order that suits its items.
		/// </summary>
		public bool Sort(
			string astrColumn
			)
		{
			return Sort
				(astrColumn,GetSortOrderFromType(astrColumn));
		}

		/// <summary>
		/// Sorts the rows by a column; ePreserved keeps the stored order.
		/// </summary>
		/// <returns>false when the column is missing or the rows could not be sorted</returns>
		public bool Sort(
			string astrColumn,
			ISortAndSearch.eSort anSortOrder
			)
		{
			if (!ColExists(astrColumn))
				return false;

			if (anSortOrder!=ISortAndSearch.eSort.ePreserved)
			{
				anSortOrder = SortByColumn
					(astrColumn,anSortOrder);
				if (anSortOrder==0)
					return false;
			}

			m_strSortColumn = astrColumn;
			m_eSortOrder = anSortOrder;
			return true;
		}

		/// <summary>
		/// Sets the primary (key) column, by which the rows are sorted in the given order, and
		/// checks its items for uniqueness when abCheckUnique is set.
		/// </summary>
		/// <returns>the first row whose item repeats an earlier row's item, -1 when there is none
		/// (or the column is missing)</returns>
		public int SetPrimColumn(
			string astrColumn,
			ISortAndSearch.eSort anSortOrder,
			bool abCheckUnique
			)
		{
			int nCol = GetColIndex
				(astrColumn);
			if (nCol==-1)
				return -1;

			m_strPrimColumn = astrColumn;
			m_strSortColumn = astrColumn;
			m_eSortOrder = anSortOrder;

			if (!abCheckUnique)
				return -1;

			Hashtable aItems = new Hashtable();
			for (int nRow=0; nRow<RowCount; nRow++)
			{
				string strItem = GetItemString
					(nRow,nCol);
				if (aItems.ContainsKey(strItem))
					return nRow;
				aItems.Add
					(strItem,null);
			}
			return -1;
		}

		/// <summary>
		/// Gets the primary column, empty when none is set.
		/// </summary>
		public string PrimColumn
		{
			get
			{
				return m_strPrimColumn;
			}
		}

		/// <summary>
		/// Gets the column the rows are sorted by, empty when they keep the stored order.
		/// </summary>
		public string SortColumn
		{
			get
			{
				return m_strSortColumn;
			}
		}

		/// <summary>
		/// Gets the order of the sort column.
		/// </summary>
		public ISortAndSearch.eSort SortOrder
		{
			get
			{
				return m_eSortOrder;
			}
		}

		#endregion

		#region Database cache

		/// <summary>
		/// Gets or sets the cache of the database this table belongs to; selections by column and
		/// value (ITableQuery.Select) are kept there.
		/// </summary>
		public IDatabaseCache DatabaseCache
		{
			get
			{
				return m_DatabaseCache;
			}
			set
			{
				m_DatabaseCache = value;
			}
		}

		/// <summary>
		/// Makes this table use the storage and sort state of another (cached) table.
		/// </summary>
		protected virtual bool CreateFrom(
			CDatabaseTable aTable
			)
		{
			if (aTable==null || !aTable.IsOpen)
				return false;

			if (!CreateFromDescriptor
				(aTable.Descriptor))
				return false;

			m_DatabaseCache = aTable.m_DatabaseCache;
			m_strPrimColumn = aTable.m_strPrimColumn;
			m_strSortColumn = aTable.m_strSortColumn;
			m_eSortOrder = aTable.m_eSortOrder;
			return true;
		}

		#endregion

		#region ITableQuery Members

		/// <summary>
		/// Selects the rows whose item in a column equals a value. With a database cache, the
		/// selection is kept there and a later query of the same column and value returns it.
		/// </summary>
		ITableQuery ITableQuery.Select(
			string astrColumn,
			string astrValue
			)
		{
			string strKey = String.Format
				("{0}[{1}={2}]",TableName,astrColumn,astrValue);
			if (m_DatabaseCache!=null)
			{
				ITableQuery aCached = m_DatabaseCache.GetTable
					(strKey);
				if (aCached!=null)
					return aCached;
			}

			CDatabaseTable aSelection = Select
				(new CSelectEqual(astrColumn,astrValue),string.Empty);
			if (m_DatabaseCache!=null)
				m_DatabaseCache.AddTable
					(strKey,aSelection);
			return aSelection;
		}

		#endregion

		#region ITableProcessing Members

		ITableQuery ITableProcessing.Union(
			ITableQuery aTable
			)
		{
			CDatabaseTable aResult = Clone();
			if (aTable==null)
				return aResult;

			int[] anColMap = GetColMap
				(aTable);
			for (int nRow=0; nRow<aTable.RowCount; nRow++)
				aResult.AddRow
					(GetMappedRow(aTable,nRow,anColMap));
			return aResult;
		}

		ITableQuery ITableProcessing.Intersect(
			ITableQuery aTable
			)
		{
			return SelectContained
				(aTable,true);
		}

		ITableQuery ITableProcessing.Complement(
			ITableQuery aTable
			)
		{
			return SelectContained
				(aTable,false);
		}

		/// <summary>
		/// Creates a table of the rows of this table that the other table holds (abContained
		/// set) or does not hold.
		/// </summary>
		private CDatabaseTable SelectContained(
			ITableQuery aTable,
			bool abContained
			)
		{
			Hashtable aRows = new Hashtable();
			if (aTable!=null)
			{
				int[] anColMap = GetColMap
					(aTable);
				for (int nRow=0; nRow<aTable.RowCount; nRow++)
				{
					string strKey = RowKey
						(GetMappedRow(aTable,nRow,anColMap));
					if (!aRows.ContainsKey(strKey))
						aRows.Add
							(strKey,null);
				}
			}

			CDatabaseTable aResult = CreateWithColumns
				(ColumnNames,this);
			for (int nRow=0; nRow<RowCount; nRow++)
			{
				string[] astrRow = GetRowCopy
					(nRow);
				if (aRows.ContainsKey(RowKey(astrRow))==abContained)
					aResult.AddRow
						(astrRow);
			}
			return aResult;
		}

		#endregion

		#region Helpers

		/// <summary>
		/// Creates an empty table of the derived class with the named columns, typed as in
		/// aSource.
		/// </summary>
		private CDatabaseTable CreateWithColumns(
			string[] astrColumns,
			CDatabaseTable aSource
			)
		{
			CDatabaseTable aResult = Create
				(TableName);
			foreach (string strColumn in astrColumns)
				aResult.AddCol
					(strColumn,aSource.GetColType(strColumn));
			return aResult;
		}

		/// <summary>
		/// For each column of this table, the index of the column of the same name in aTable
		/// (-1 when it has none).
		/// </summary>
		private int[] GetColMap(
			ITableQuery aTable
			)
		{
			int[] anColMap = new int[ColCount];
			for (int nCol=0; nCol<anColMap.Length; nCol++)
				anColMap[nCol] = aTable.GetColIndex
					(GetColName(nCol));
			return anColMap;
		}

		/// <summary>
		/// A row of aTable laid out in the columns of this table (see GetColMap).
		/// </summary>
		private string[] GetMappedRow(
			ITableQuery aTable,
			int anRow,
			int[] anColMap
			)
		{
			string[] astrRow = EmptyRow
				(anColMap.Length);
			for (int nCol=0; nCol<anColMap.Length; nCol++)
			{
				if (anColMap[nCol]!=-1)
					astrRow[nCol] = aTable.GetItemString
						(anRow,anColMap[nCol]);
			}
			return astrRow;
		}

		/// <summary>
		/// A copy of the items of a row.
		/// </summary>
		private string[] GetRowCopy(
			int anRow
			)
		{
			string[] astrRow = new string[ColCount];
			for (int nCol=0; nCol<astrRow.Length; nCol++)
				astrRow[nCol] = GetItemString
					(anRow,nCol);
			return astrRow;
		}

		private static string[] EmptyRow(
			int anLength
			)
		{
			string[] astrRow = new string[anLength];
			for (int i=0; i<anLength; i++)
				astrRow[i] = string.Empty;
			return astrRow;
		}

		/// <summary>
		/// A key that is equal for rows with equal items.
		/// </summary>
		private static string RowKey(
			string[] astrRow
			)
		{
			return String.Join
				("\u0001",astrRow);
		}

		#endregion
	}
}
