using System;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// A cache of tables by key, kept by a database.
	/// </summary>
	public interface IDatabaseCache
	{
		/// <summary>
		/// Adds a table to the cache.
		/// </summary>
		/// <returns>false when the key is already used or the table cannot be cached</returns>
		bool AddTable(
			string astrKey,
			ITableQuery aTable
			);

		/// <summary>
		/// Gets a table from the cache.
		/// </summary>
		/// <returns>null when the cache holds no table of the key</returns>
		ITableQuery GetTable(
			string astrKey
			);

		/// <summary>
		/// Closes the database and all data associated with it.
		/// </summary>
		void Close();
	}
}
