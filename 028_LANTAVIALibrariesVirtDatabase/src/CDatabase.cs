using System;

namespace LANTAVIA.Libraries.VirtDatabase
{
	/// <summary>
	/// Base class for all databases.
	/// </summary>
	public abstract class CDatabase : IDatabaseCache
	{
		/// <summary>
		/// Gets the indication whether this database object is open.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool IsOpen
		{
			get;
		}

		/// <summary>
		/// Gets the name of this database.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract string Name
		{
			get;
		}

		/// <summary>
		/// Gets the version of this database.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract string Version
		{
			get;
		}

		/// <summary>
		/// Checks whether this database contains a table.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool ContainsTable(
			string astrTableName
			);

		/// <summary>
		/// This is the cache used by the cache functions.
		/// </summary>
		private System.Collections.Hashtable m_TableCache = new System.Collections.Hashtable();

		/// <summary>
		/// Initializes a new database instance.
		/// </summary>
		public CDatabase()
		{
		}

		/// <summary>
		/// Retrieves a table schema from this database.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract object GetTableDescriptor(
			string astrTableName
			);

		/// <summary>
		/// Opens the database.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool Open();

		/// <summary>
		/// Adds a table to the database.
		/// This is implemented by derived classes.
		/// </summary>
		public abstract bool AddTable(
			CDatabaseTable aTable,
			bool abIsCached
			);

		/// <summary>
		/// Adds a table to the database.
		/// </summary>
		public bool AddTable(
			CDatabaseTable aTable
			)
		{
			return AddTable
				(aTable,false);
		}

		/// <summary>
		/// Checks whether this instance contains a table in the cache.
		/// </summary>
		public bool IsCached (
			CDatabaseTable aTable
			)
		{
			return (m_TableCache!=null && m_TableCache.Contains(aTable.TableName));
		}

		/// <summary>
		/// Checks whether this instance contains a table in the cache.
		/// </summary>
		public bool IsCached (
			string astrTableName
			)
		{
			return (m_TableCache!=null && m_TableCache.Contains(astrTableName));
		}

		/// <summary>
		/// Adds a table to the cache.
		/// </summary>
		public bool AddTableToCache(
			string astrKey,
			CDatabaseTable aTable
			)
		{
			// check whether table already exists
			if (m_TableCache.ContainsKey(astrKey))
				return false;

			// add table to database
			if (!AddTable
				(aTable,true))
				return false;

			// add table to cache
			m_TableCache.Add
				(astrKey,aTable);

			// return success
			return true;
		}

		/// <summary>
		/// Adds a table to the cache.
		/// </summary>
		public bool AddTableToCache (
			CDatabaseTable aTable
			)
		{
			return AddTableToCache
				(aTable.TableName,aTable);
		}

		/// <summary>
		/// Gets a table from the cache.
		/// </summary>
		/// <returns>null when the table was not found, the table otherwise</returns>
		public CDatabaseTable GetTableFromCache (
			string astrKey
			)
		{
			// get the table from the cache
			CDatabaseTable oTable =(CDatabaseTable)
				m_TableCache[astrKey];

			// if the table was found and if the database contains the table
			if (oTable!=null && ContainsTable(oTable.TableName))
			{
				// return the table
				return oTable;
			}

			// return null
			return null;
		}
		#region IDatabaseCache Members

		/// <summary>
		/// Closes the database and all data associated with it
		/// </summary>
		public virtual void Close()
		{
		}

		bool IDatabaseCache.AddTable(string astrKey, ITableQuery aTable)
		{
			if (!(aTable is CDatabaseTable))
				return false;

			return AddTableToCache (astrKey,(CDatabaseTable)aTable);
		}

		ITableQuery IDatabaseCache.GetTable(string astrKey)
		{
			return GetTableFromCache (astrKey);
		}

		#endregion
	}
}
