using System;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Read access to a table for conditions and queries.
	/// </summary>
	public interface ITableQuery : ISortAndSearch.ISort, ITableProcessing
	{
		/// <summary>
		/// Gets the number of rows.
		/// </summary>
		int RowCount
		{
			get;
		}

		/// <summary>
		/// Gets the index of a column, -1 when the table has no such column.
		/// </summary>
		int GetColIndex(
			string astrColumn
			);

		/// <summary>
		/// Gets an item as string, empty when row or column is invalid.
		/// </summary>
		string GetItemString(
			int anRow,
			int anCol
			);

		/// <summary>
		/// Finds the first row from anRow on that satisfies the condition.
		/// </summary>
		/// <returns>the row index, -1 when no row satisfies the condition</returns>
		int Find(
			CSelectCondition aCondition,
			int anRow
			);

		/// <summary>
		/// Selects the rows whose item in a column equals a value.
		/// </summary>
		ITableQuery Select(
			string astrColumn,
			string astrValue
			);
	}
}
