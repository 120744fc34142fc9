/*
 * Serves as an abstract base for tables of text cells addressed by row and column. Subclasses
 * supply the cell text, size, name and column-name mapping. For comparisons, cells are converted
 * to CProcessValue using the search value's type. Searches start at a given row and wrap round to
 * row 0, so each row is visited at most once. Dump helpers render rows as tab-separated text.
 */
using System;

namespace LANTAVIA.Libraries.ProcessModel
{
    public abstract class CProcessLabelTable
    {
        public CProcessLabelTable()
        {
        }

        /// <summary>
        /// These values index m_CompTable, so their order must match that array.
        /// </summary>
        public enum eCompare
        {
            cllEqual = 0
            ,cllGreater = 1
            ,cllLess = 2
        }

        protected abstract string GetItem(int row, int col);
        protected bool IsValidItem(int row, int col)
        {
            return row >= 0 && row < RowCount && col >= 0 && col < ColCount;
        }

        protected bool IsValidCol(int col)
        {
            return col >= 0 && col < ColCount;
        }

        protected virtual bool Sort(int col)
        {
            return true;
        }
        /// <summary>
        /// Returns CProcessValue.Empty for a cell outside the table.
        /// </summary>
        protected virtual CProcessValue GetValue(int row, int col, System.TypeCode type)
        {
            if (!IsValidItem(row, col))
                return CProcessValue.Empty;
            return new CProcessValue(GetItem(row, col), type);
        }
        public abstract string Name {get;}

        public abstract int RowCount {get;}

        public abstract int ColCount {get;}

        public int FindValue(int valueCol, CProcessValue prcValue)
        {
            return FindValue(valueCol, prcValue, 0);
        }

        public int FindLabel(int labelCol, string label)
        {
            return FindLabel(labelCol, label, 0);
        }

        public string GetLabel(CProcessValue prcValue, int valueCol, int labelCol, eCompare compare)
        {
            return GetLabel(prcValue, valueCol, labelCol, compare, 0);
        }

        public string GetLabel(CProcessValue prcValue, int valueCol, int labelCol, int pos)
        {
            return GetLabel(prcValue, valueCol, labelCol, eCompare.cllEqual, pos);
        }

        public string GetLabel(CProcessValue prcValue, int valueCol, int labelCol)
        {
            return GetLabel(prcValue, valueCol, labelCol, eCompare.cllEqual, 0);
        }

        protected delegate bool CompareDelegate(CProcessLabelTable table, CProcessValue prcValue, int row, int col);

        /// <summary>
        /// The order Equal, Greater, Less follows the eCompare values.
        /// </summary>
        protected static CompareDelegate[] m_CompTable = new CompareDelegate[]
        {
            new CompareDelegate(CompareEqual)
            ,new CompareDelegate(CompareGreater)
            ,new CompareDelegate(CompareLess)
        };

        private static bool CompareEqual(CProcessLabelTable table, CProcessValue prcValue, int row, int col)
        {
            CProcessValue cellValue = table.GetValue(row, col, prcValue.DataType);
            return prcValue.RawValue == cellValue.RawValue;
        }
        /// <summary>
        /// Matches the row whose cell is at most the value while the next cell is above it, which
        /// suits an ascending column. The last row matches any value at or above its own cell. For
        /// cells 0, 10, 20 and value 15, row 1 matches: 15&gt;=10 and 15&lt;20.
        /// </summary>
        private static bool CompareGreater(CProcessLabelTable table, CProcessValue prcValue, int row, int col)
        {
            CProcessValue cellValue = table.GetValue(row, col, prcValue.DataType);
            bool valueBelow = prcValue.RawValue >= cellValue.RawValue;
            if(!valueBelow || row >= table.RowCount -1)
                return valueBelow;

            cellValue = table.GetValue(row+1, col, prcValue.DataType);
            bool valueAbove = (prcValue.RawValue < cellValue.RawValue);
            return valueAbove;
        }

        /// <summary>
        /// Matches the row whose cell is above the value while the previous cell is at most the
        /// value. Row 0 matches any value below its own cell. For cells 0, 10, 20 and value 15, row
        /// 2 matches: 15&lt;20 and 15&gt;=10.
        /// </summary>
        private static bool CompareLess(CProcessLabelTable table, CProcessValue prcValue, int row, int col)
        {
            CProcessValue cellValue = table.GetValue(row, col, prcValue.DataType);
            bool valueAbove = prcValue.RawValue < cellValue.RawValue;
            if(!valueAbove || row == 0)
                return valueAbove;

            cellValue = table.GetValue(row-1, col, prcValue.DataType);
            bool valueBelow = (prcValue.RawValue >= cellValue.RawValue);
            return valueBelow;
        }

        /// <summary>
        /// The first pass scans rows pos to the end and the second scans rows 0 to pos-1. With
        /// pos=3 on five rows, the order is 3, 4, 0, 1, 2. The method returns -1 when nothing
        /// matches.
        /// </summary>
        public virtual int FindValue(int valueCol, CProcessValue prcValue, int pos)
        {
            if (!IsValidCol(valueCol))
                return -1;

            int firstRow = pos;
            int lastRow = RowCount;

            for (int i = 0; i < 1 + 1; i++)
            {
                for(int row = firstRow; row < lastRow; row++)
                {
                    CProcessValue cellValue = GetValue(row, valueCol, prcValue.DataType);

                    if(prcValue.RawValue == cellValue.RawValue)
                        return row;
                }

                firstRow = 0;
                lastRow = pos;
            }

            return -1;
        }

        /// <summary>
        /// Compares the cell text exactly, using the same wrapping order as FindValue.
        /// </summary>
        public virtual int FindLabel(int labelCol, string label, int pos)
        {
            if (!IsValidCol(labelCol))
                return -1;

            int firstRow = pos;
            int lastRow = RowCount;

            for (int i = 0; i < 1 + 1; i++)
            {
                for(int row = firstRow; row < lastRow; row++)
                {
                    if(label == GetItem(row, labelCol))
                        return row;
                }

                firstRow = 0;
                lastRow = pos;
            }

            return -1;
        }

        /// <summary>
        /// Returns an empty string both for an invalid column and for a failed search, and only the
        /// failed search is logged. A real empty label therefore looks the same as failure.
        /// </summary>
        public virtual string GetLabel(CProcessValue prcValue, int valueCol, int labelCol, eCompare compare, int pos)
        {
            if ( !IsValidCol(valueCol) || !IsValidCol(labelCol))
                return String.Empty;

            CompareDelegate compMethod = m_CompTable[(int) compare];
            int firstRow = pos;
            int lastRow = RowCount;

            for (int i = 0; i < 1 + 1; i++)
            {
                for(int row = firstRow; row < lastRow; row++)
                {
                    if(compMethod(this, prcValue, row, valueCol))
                        return GetItem(row, labelCol);
                }

                firstRow = 0;
                lastRow = pos;
            }
            string msg;
            msg = String.Format("Table {2}: value {0} in column {1} not found for column {3}"
                      , prcValue.ToString()
                      , GetColName(valueCol)
                      , Name
                      , GetColName(labelCol));
            EventLog.CTraceLog.TraceError(msg);
            return String.Empty;
        }

        public abstract int GetColIndex(string name);
        public abstract string GetColName(int col);

        /// <summary>
        /// Joins the cells with tabs and adds no trailing tab. Cols is set to the table's column
        /// count.
        /// </summary>
        public string DumpRow(int row, ref int cols)
        {
            cols = ColCount;
            string dump = string.Empty;
            for(int i = 0; i < ColCount; i++)
            {
                dump += GetItem(row, i);
                if(i < ColCount -1)
                    dump += '\t';
            }
            return dump;
        }
        /// <summary>
        /// Each row is followed by a carriage return, and rows and cols are set to the table size.
        /// </summary>
        public virtual string Dump(ref int rows, ref  int cols)
        {
            rows = RowCount;
            cols = ColCount;
            string dump = string.Empty;
            for(int row = 0; row < RowCount; row++)
            {
                dump += DumpRow(row, ref cols);
                dump += '\r';
            }
            return dump;
        }
    }
}
