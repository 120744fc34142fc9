using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Base class for the conditions that select rows of a table.
	/// </summary>
	public abstract class CSelectCondition
	{
		/// <summary>
		/// Initializes a new condition.
		/// </summary>
		public CSelectCondition()
		{
		}

		/// <summary>
		/// Evaluates the condition on a row.
		/// This is implemented by derived classes.
		/// </summary>
		/// <returns>TRUE or FALSE; NULL when the condition cannot be evaluated on the
		/// table (for example, the column is missing), which ends a search</returns>
		public abstract CTriState Execute(
			ITableQuery aTable,
			int anRow
			);

		/// <summary>
		/// Gets the indication whether the condition is empty, that is, selects nothing by itself.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool IsEmpty
		{
			get;
		}

		/// <summary>
		/// Checks whether a condition is missing or empty.
		/// </summary>
		protected static bool IsEmptyCondition(
			CSelectCondition aCondition
			)
		{
			return (aCondition==null || aCondition.IsEmpty);
		}
	}
}
