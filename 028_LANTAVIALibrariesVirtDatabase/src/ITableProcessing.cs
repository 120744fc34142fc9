using System;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Set operations on the rows of two tables. Rows compare by the items of the columns of
	/// this table, found by name in the other table.
	/// </summary>
	public interface ITableProcessing
	{
		/// <summary>
		/// Returns the rows of this table followed by the rows of the other table.
		/// </summary>
		ITableQuery Union(
			ITableQuery aTable
			);

		/// <summary>
		/// Returns the rows of this table that the other table holds too.
		/// </summary>
		ITableQuery Intersect(
			ITableQuery aTable
			);

		/// <summary>
		/// Returns the rows of this table that the other table does not hold.
		/// </summary>
		ITableQuery Complement(
			ITableQuery aTable
			);
	}
}
