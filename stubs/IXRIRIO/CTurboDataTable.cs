// Stand-in for IXRIRIO.TurboDataSet.CTurboDataTable of the vendor library IXRIRIO, written from
// the project's calls (009 CZenvitecTable and its callers): one named table of string cells with
// named columns and positional rows. The XML form of a table is described in CTurboDataSet.cs.
//
// Rows are string arrays with one cell per column. addRow and setRow keep the array they are
// given (getRow returns it again, getRowCopy a copy), so callers that reuse an array pass a
// copy. A row shorter than the column list is stored as a copy padded with empty cells.
// Cells are never null: a missing or null cell reads as an empty string.

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace IXRIRIO.TurboDataSet
{
	/// <summary>
	/// A named table of string cells.
	/// </summary>
	public class CTurboDataTable
	{
		private string m_strName = string.Empty;
		private List<string> m_Columns = new List<string>();
		private List<string[]> m_Rows = new List<string[]>();

		/// <summary>
		/// Creates a table without name, columns or rows.
		/// </summary>
		public CTurboDataTable()
		{
		}

		/// <summary>
		/// Creates a named table without columns or rows.
		/// </summary>
		public CTurboDataTable(string astrName)
		{
			m_strName = astrName ?? string.Empty;
		}

		/// <summary>
		/// Name of the table; a data set names the tables it holds.
		/// </summary>
		public string name
		{
			get { return m_strName; }
			set { m_strName = value ?? string.Empty; }
		}

		#region Columns

		public int getColumnCount()
		{
			return m_Columns.Count;
		}

		public string getColumnName(int anCol)
		{
			return m_Columns[anCol];
		}

		/// <summary>
		/// Renames a column; the name must not name another column.
		/// </summary>
		public void setColumnName(int anCol, string astrName)
		{
			int nCol = indexOfColumn(astrName);
			if (nCol != -1 && nCol != anCol)
				throw new ArgumentException("Column " + astrName + " already exists in table " + m_strName);
			m_Columns[anCol] = astrName;
		}

		/// <summary>
		/// Appends a column; existing rows get an empty cell in it.
		/// </summary>
		public void addColumn(string astrName)
		{
			if (astrName == null)
				throw new ArgumentNullException("astrName");
			if (containsColumn(astrName))
				throw new ArgumentException("Column " + astrName + " already exists in table " + m_strName);
			m_Columns.Add(astrName);
			for (int i = 0; i < m_Rows.Count; i++)
				m_Rows[i] = Fit(m_Rows[i]);
		}

		/// <summary>
		/// Removes a column and its cells.
		/// </summary>
		public void deleteColumn(string astrName)
		{
			int nCol = indexOfColumn(astrName);
			if (nCol == -1)
				throw new ArgumentException("Column " + astrName + " not found in table " + m_strName);
			m_Columns.RemoveAt(nCol);
			for (int i = 0; i < m_Rows.Count; i++)
			{
				List<string> row = new List<string>(m_Rows[i]);
				if (nCol < row.Count)
					row.RemoveAt(nCol);
				m_Rows[i] = Fit(row.ToArray());
			}
		}

		public bool containsColumn(string astrName)
		{
			return indexOfColumn(astrName) != -1;
		}

		/// <summary>
		/// Index of a column (names compare exactly), -1 when there is none.
		/// </summary>
		public int indexOfColumn(string astrName)
		{
			return m_Columns.IndexOf(astrName);
		}

		#endregion

		#region Rows

		public int getRowCount()
		{
			return m_Rows.Count;
		}

		/// <summary>
		/// The row itself: a change to the array changes the table.
		/// </summary>
		public string[] getRow(int anRow)
		{
			return m_Rows[anRow];
		}

		/// <summary>
		/// A copy of the row.
		/// </summary>
		public string[] getRowCopy(int anRow)
		{
			return (string[])m_Rows[anRow].Clone();
		}

		/// <summary>
		/// Appends a row of empty cells.
		/// </summary>
		public void addRow()
		{
			m_Rows.Add(Fit(new string[0]));
		}

		/// <summary>
		/// Appends a row; cells are taken by position.
		/// </summary>
		public void addRow(string[] astrRow)
		{
			m_Rows.Add(Fit(astrRow));
		}

		/// <summary>
		/// Replaces a row; cells are taken by position.
		/// </summary>
		public void setRow(string[] astrRow, int anRow)
		{
			if (anRow < 0 || anRow >= m_Rows.Count)
				throw new ArgumentOutOfRangeException("anRow");
			m_Rows[anRow] = Fit(astrRow);
		}

		public void deleteRow(int anRow)
		{
			m_Rows.RemoveAt(anRow);
		}

		#endregion

		#region Cells

		public string getItem(int anCol, int anRow)
		{
			if (anCol < 0 || anCol >= m_Columns.Count)
				throw new ArgumentOutOfRangeException("anCol");
			return m_Rows[anRow][anCol] ?? string.Empty;
		}

		public void setItem(int anCol, int anRow, string astrItem)
		{
			if (anCol < 0 || anCol >= m_Columns.Count)
				throw new ArgumentOutOfRangeException("anCol");
			m_Rows[anRow][anCol] = astrItem ?? string.Empty;
		}

		#endregion

		#region Search and sort

		/// <summary>
		/// The first row whose cell in the named column equals the item, null when there is none.
		/// </summary>
		public string[] findRow(string astrColumn, string astrItem)
		{
			int nRow = findRowIndex(indexOfColumn(astrColumn), astrItem);
			return nRow == -1 ? null : m_Rows[nRow];
		}

		/// <summary>
		/// Index of the first row whose cell in the column equals the item, -1 when there is none.
		/// </summary>
		public int findRowIndex(int anCol, string astrItem)
		{
			if (anCol < 0 || anCol >= m_Columns.Count)
				return -1;
			string strItem = astrItem ?? string.Empty;
			for (int i = 0; i < m_Rows.Count; i++)
			{
				if ((m_Rows[i][anCol] ?? string.Empty) == strItem)
					return i;
			}
			return -1;
		}

		/// <summary>
		/// Sorts the rows ascending by a column. Cells that are numbers compare by value and come
		/// before other cells, which compare as text; rows with equal cells keep their order.
		/// </summary>
		public void sort(int anCol)
		{
			if (anCol < 0 || anCol >= m_Columns.Count)
				throw new ArgumentOutOfRangeException("anCol");
			m_Rows = m_Rows.OrderBy(row => row[anCol] ?? string.Empty, CItemComparer.Instance).ToList();
		}

		private class CItemComparer : IComparer<string>
		{
			public static readonly CItemComparer Instance = new CItemComparer();

			public int Compare(string x, string y)
			{
				double dX, dY;
				bool bX = double.TryParse(x, NumberStyles.Float, CultureInfo.InvariantCulture, out dX);
				bool bY = double.TryParse(y, NumberStyles.Float, CultureInfo.InvariantCulture, out dY);
				if (bX && bY)
					return dX.CompareTo(dY);
				if (bX != bY)
					return bX ? -1 : 1;
				return string.CompareOrdinal(x, y);
			}
		}

		#endregion

		/// <summary>
		/// Gives a row exactly one cell per column: the array itself when it fits, otherwise a copy
		/// padded with empty cells. A row with more cells than columns is refused.
		/// </summary>
		private string[] Fit(string[] astrRow)
		{
			if (astrRow == null)
				astrRow = new string[0];
			if (astrRow.Length > m_Columns.Count)
				throw new ArgumentException("Row has more cells than table " + m_strName + " has columns");
			if (astrRow.Length == m_Columns.Count)
				return astrRow;
			string[] row = new string[m_Columns.Count];
			for (int i = 0; i < row.Length; i++)
				row[i] = i < astrRow.Length && astrRow[i] != null ? astrRow[i] : string.Empty;
			return row;
		}
	}
}
