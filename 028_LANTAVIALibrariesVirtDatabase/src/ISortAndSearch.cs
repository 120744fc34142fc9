using System;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Sort and search conventions of the database tables.
	/// </summary>
	public interface ISortAndSearch
	{
		/// <summary>
		/// Sort state of a table: the primary (key) column, the column the rows are sorted by
		/// and the order.
		/// </summary>
		interface ISort
		{
			/// <summary>
			/// Gets the primary column, empty when none is set.
			/// </summary>
			string PrimColumn
			{
				get;
			}

			/// <summary>
			/// Gets the column the rows are sorted by, empty when they are unsorted.
			/// </summary>
			string SortColumn
			{
				get;
			}

			/// <summary>
			/// Gets the order of the sort column.
			/// </summary>
			eSort SortOrder
			{
				get;
			}
		}

		/// <summary>
		/// Sort orders. 0 stands for "not sorted" (for example, when the column is missing).
		/// </summary>
		enum eSort
		{
			/// <summary>
			/// Ascending by the items.
			/// </summary>
			ASCENDING = 1,

			/// <summary>
			/// Ascending by the integer value of the items.
			/// </summary>
			eInteger = 2,

			/// <summary>
			/// The stored order is kept: the rows are not sorted.
			/// </summary>
			ePreserved = 3,

			/// <summary>
			/// Ascending, for a table whose rows were inserted by the program rather than read.
			/// </summary>
			Insert_User = 4
		}
	}
}
