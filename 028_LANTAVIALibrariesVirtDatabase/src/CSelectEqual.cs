using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Selects the rows whose item in a column equals a value (exact comparison).
	/// </summary>
	public class CSelectEqual : CSelectCondition
	{
		private string m_strColumn = string.Empty;
		private string m_strValue = string.Empty;

		/// <summary>
		/// Initializes a condition on a column and a value.
		/// </summary>
		public CSelectEqual(
			string astrColumn,
			string astrValue
			)
		{
			m_strColumn = (astrColumn!=null) ? astrColumn : string.Empty;
			m_strValue = (astrValue!=null) ? astrValue : string.Empty;
		}

		/// <summary>
		/// A condition without column is empty.
		/// </summary>
		public override bool IsEmpty
		{
			get
			{
				return (m_strColumn.Length==0);
			}
		}

		/// <summary>
		/// Compares the item of the row with the value; NULL when the table lacks the column
		/// or the row.
		/// </summary>
		public override CTriState Execute(
			ITableQuery aTable,
			int anRow
			)
		{
			if (aTable==null || anRow<0 || anRow>=aTable.RowCount)
				return CTriState.NULL;

			int nCol = aTable.GetColIndex
				(m_strColumn);
			if (nCol==-1)
				return CTriState.NULL;

			string strItem = aTable.GetItemString
				(anRow,nCol);
			return (string.Equals(strItem,m_strValue,StringComparison.Ordinal))
				? CTriState.TRUE : CTriState.FALSE;
		}
	}
}
