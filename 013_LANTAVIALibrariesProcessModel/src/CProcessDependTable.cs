/*
 * Stores CProcessDepend objects in a two-dimensional array that serves as a label table. The row
 * and column counts come from the array, so the table is empty until Create allocates it. Value
 * lookups scan rows with a comparison delegate taken from the base class and return the depend
 * found in the label column, or the shared invalid exemplar. Deep cloning copies cell by cell
 * through a provider. It registers the source and copy pair with a re-entry point that always
 * records the next cell to copy, so Resume can continue from there. GetItem turns a cell into text
 * by resolving its depend.
 */
using System;

namespace LANTAVIA.Libraries.ProcessModel
{
    public abstract class CProcessDependTable : CProcessLabelTable, LANTAVIA.Libraries.Core.ICloneSource
    {
        #region ICloneSource Members

        /// <summary>
        /// Holds the position of the next cell to clone. Col is stored as the copied column plus
        /// one, so resuming starts after the cell in progress.
        /// </summary>
        protected class CReEntryPoint : LANTAVIA.Libraries.Core.ICloneReEntryPoint
        {
            int m_Row = 0;
            int m_Col = 0;
            public CReEntryPoint()
            {
            }
            public int Row
            {
                get
                {
                    return m_Row;
                }

                set
                {
                    m_Row = value;
                    return;
                }
            }

            public int Col
            {
                get
                {
                    return m_Col;
                }
                set
                {
                    m_Col = value;
                    return;
                }
            }
        }

        bool LANTAVIA.Libraries.Core.ICloneSource.Resume(LANTAVIA.Libraries.Core.ICloneReEntryPoint reEntryPoint,
                                                        LANTAVIA.Libraries.Core.ICloneSource original,  LANTAVIA.Libraries.Core.ICloneProvider provider)
        {
            // Both casts expect the re-entry point and original that were registered by the copy
            // constructor. Other types would throw InvalidCastException.
            return Resume((CReEntryPoint) reEntryPoint, (CProcessDependTable) original, provider);
        }

        public abstract LANTAVIA.Libraries.Core.ICloneSource SelfClone(LANTAVIA.Libraries.Core.ICloneProvider provider);

        #endregion


        /// <summary>
        /// This is null until Create runs. Until then RowCount and ColCount report 0 and every cell
        /// access returns the invalid exemplar.
        /// </summary>
        CProcessDepend[,]  m_DependTable = null;


        public CProcessDependTable()
        {
        }

        protected CProcessDependTable(CProcessDependTable dependTable, LANTAVIA.Libraries.Core.ICloneProvider provider)
        {
            if(dependTable == null)
                return;
            
            // if provider is null, do shallow copy
            if(provider == null)
            {
                // A shallow copy shares the same array, so SetDepend on either table changes both.
                m_DependTable = dependTable.m_DependTable;
                return;
            }
            // else do true cloning
            m_DependTable = new CProcessDepend[dependTable.RowCount, dependTable.ColCount];
            CReEntryPoint reEntryPoint = new CReEntryPoint();

            // The pair is registered before any cell is copied and deregistered afterwards.
            // Because the catch swallows exceptions, deregistration also happens when Resume
            // fails. Cells left null read as CInvalidDepend.Exemplar.
            provider.RegisterInProgress(dependTable, this, reEntryPoint);
            try
            {
                Resume(reEntryPoint, dependTable, provider);
            }
            catch(Exception)
            {
                // what follows is just cleanup
            }
            provider.DeregisterInProgress(dependTable);
        }

        /// <summary>
        /// The depend is resolved with a null argument and its Value is converted to text. Any
        /// exception is logged and produces an empty string, as does a null depend.
        /// </summary>
        protected override string GetItem(int row, int col)
        {
            CProcessDepend depend = GetDepend(row, col);
            if (depend != null)
            {
                try
                {
                    depend = depend.Resolve(null);
                    return depend.Value.ToString();
                }
                catch(Exception ex)
                {
                    EventLog.CTraceLog.TraceErrorException(ex);
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// Only the first row starts at the saved column; later rows start at column 0. For
        /// example, a saved point of Row=1, Col=2 on a 3x4 table copies (1,2), (1,3), then all of
        /// row 2.
        /// </summary>
        protected bool Resume(CReEntryPoint reEntryPoint, CProcessDependTable dependTable, LANTAVIA.Libraries.Core.ICloneProvider provider)
        {
            int startRow = reEntryPoint.Row;
            int startCol = reEntryPoint.Col;
            for(int row = startRow; row < dependTable.RowCount; row++)
            {
                for(int col = startCol; col < dependTable.ColCount; col++)
                {
                    reEntryPoint.Row = row;
                    reEntryPoint.Col = col + 1;
                    CProcessDepend depend = dependTable.m_DependTable[row, col];
                    m_DependTable[row, col] = CCloneDependProvider.SelfCloneOf(provider, depend);
                }
                startCol =0;
            }
            return true;
        }
        /// <summary>
        /// Returns false without storing anything when the cell lies outside the array created by
        /// Create.
        /// </summary>
        public virtual bool SetDepend(int row, int col, CProcessDepend depend)
        {
            if(!base.IsValidItem(row, col))
                return false;
            m_DependTable[row, col] = depend;
            return true;
        }

        /// <summary>
        /// GetDepend maps null cells to the invalid exemplar, so an unset cell also makes the table
        /// invalid. An empty table counts as valid.
        /// </summary>
        public bool IsValid
        {
            get
            {
                for(int row = 0; row < RowCount; row++)
                {
                    for(int col = 0; col < ColCount; col++)
                    {
                        if(GetDepend(row, col) == CInvalidDepend.Exemplar)
                            return false;
                    }
                }
                return true;
            }
        }
        /// <summary>
        /// Applies the same test as IsValid.
        /// </summary>
        public bool IsComplete
        {
            get
            {
                for(int row = 0; row < RowCount; row++)
                {
                    for(int col = 0; col < ColCount; col++)
                    {
                        if(GetDepend(row, col) == CInvalidDepend.Exemplar)
                            return false;
                    }
                }
                return true;
            }
        }
        /// <summary>
        /// Returns the label-column depend of the first row, counting from row 0, that the chosen
        /// comparison accepts. The eCompare value is used directly as an index into m_CompTable. A
        /// failed search logs the value and both column names and returns the invalid exemplar.
        /// </summary>
        public CProcessDepend GetDepend(CProcessValue prcValue, int valueCol, int labelCol, eCompare compare)
        {
            if ( !IsValidCol(valueCol) || !IsValidCol(labelCol))
                return CInvalidDepend.Exemplar;

            CompareDelegate compMethod = m_CompTable[(int) compare];

            for(int row = 0; row < RowCount; row++)
            {
                if(compMethod(this, prcValue, row, valueCol))
                    return GetDepend(row, labelCol);
            }
            string msg;
            msg = String.Format("Table {2}: value {0} in column {1} not found for column {3}"
                                , prcValue.ToString()
                                , GetColName(valueCol)
                                , Name
                                , GetColName(labelCol));
            EventLog.CTraceLog.TraceError(msg);
            return CInvalidDepend.Exemplar;
        }

        /// <summary>
        /// Column names are resolved by GetColIndex. An index outside the table makes the main
        /// overload return the invalid exemplar.
        /// </summary>
        public CProcessDepend GetDepend(CProcessValue prcValue, string valueCol, string labelCol, eCompare compare)
        {
            return GetDepend(prcValue, GetColIndex(valueCol), GetColIndex(labelCol), compare);
        }

        public CProcessDepend GetDepend(CProcessValue prcValue, int valueCol, int labelCol)
        {
            return GetDepend(prcValue, valueCol, labelCol, eCompare.cllEqual);
        }

        public CProcessDepend GetDepend(CProcessValue prcValue, string valueCol, string labelCol)
        {
            return GetDepend(prcValue, GetColIndex(valueCol), GetColIndex(labelCol), eCompare.cllEqual);
        }

        public CProcessDepend GetDepend(int row, string labelCol)
        {
            return GetDepend(row, GetColIndex(labelCol));
        }

        /// <summary>
        /// Replaces any existing array, which drops all cells. New cells are null and read as
        /// invalid until SetDepend fills them.
        /// </summary>
        public virtual bool Create(int rows, int cols)
        {
            m_DependTable = new CProcessDepend[rows, cols];
            return true;
        }

        public virtual CProcessDepend GetDepend(int row, int col)
        {
            if (!IsValidItem(row, col))
                return CInvalidDepend.Exemplar;
            CProcessDepend depend = m_DependTable[row, col];
            if(depend != null)
                return depend;
            return CInvalidDepend.Exemplar;
        }

        /// <summary>
        /// Calls AddControledDepend on every cell's depend as returned by GetDepend. For unset
        /// cells that depend is the shared invalid exemplar.
        /// </summary>
        public virtual void AddControlDepend(CProcessDepend depend)
        {
            for(int row = 0; row < RowCount; row++)
            {
                for(int col = 0; col < ColCount; col++)
                {
                    CProcessDepend curDepend = GetDepend(row, col);
                    curDepend.AddControledDepend(depend);
                }
            }
        }
        /// <summary>
        /// Reports 0 before Create has allocated the array.
        /// </summary>
        public override int RowCount
        {
            get
            {
                if(m_DependTable == null)
                    return 0;
                return m_DependTable.GetLength(0);
            }
        }

        public override int ColCount
        {
            get
            {
                if(m_DependTable == null)
                    return 0;
                return m_DependTable.GetLength(1);
            }
        }
    }
}
