/*
 * Exposes one row of a depend table as a record, so callers can look up that row's depends by
 * column name or dump the row as text. The record holds only a table reference and a row index.
 * Cloning copies the index and passes the table through the clone provider.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
    public class CProcessDependRecord
    {
        private CProcessDependRecord()
        {
        }

        public CProcessDependRecord(CProcessDependTable dependTable, int row)
        {
            // An out-of-range row leaves the table null and the row at -1. GetDepend then returns
            // the invalid exemplar, and Dump returns an empty string.
            if(row < 0 || row >= dependTable.RowCount)
                return;

            m_DependTable = dependTable;
            m_Row = row;
        }

        protected CProcessDependRecord(CProcessDependRecord dependRecord, LANTAVIA.Libraries.Core.ICloneProvider provider)
        {
            m_DependTable = CCloneDependTableProvider.SelfCloneOf(provider, dependRecord.m_DependTable);           
            m_Row = dependRecord.m_Row;
        }

        private CProcessDependTable m_DependTable = null;
        private int m_Row = -1;
        #region Depend dependency
        /// <summary>
        /// An unbound record yields CInvalidDepend, while an unknown column name yields
        /// CNullDepend. This lets callers tell a broken record from a missing column.
        /// </summary>
        public CProcessDepend GetDepend(string strColumn)
        {
            if(m_DependTable == null || m_Row== -1)
                return CInvalidDepend.Exemplar;
            int col = m_DependTable.GetColIndex(strColumn);
            if(col == -1)
                return CNullDepend.Exemplar;
            return m_DependTable.GetDepend(m_Row, col);
        }
        #endregion

        public virtual CProcessDependRecord Clone(LANTAVIA.Libraries.Core.ICloneProvider provider)
        {
            return new CProcessDependRecord(this, provider);
        }

        public string Dump(ref int cols)
        {
            // Cols is reset first, so an unbound record reports zero columns.
            cols = 0;
            if(m_DependTable == null || m_Row == -1)
                return string.Empty;
            return m_DependTable.DumpRow(m_Row, ref cols);
        }

    }
}
