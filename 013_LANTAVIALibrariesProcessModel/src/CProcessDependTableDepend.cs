/*
 * Wraps a depend table under a name as a single depend, and selects one cell of that table from
 * condition arguments.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
    public class CProcessDependTableDepend : CProcessDepend
    {
        protected CProcessDependTableDepend()
        {
        }

        public CProcessDependTableDepend(string name, CProcessDependTable dependTable)
        {
            m_Name = name;
            m_DependTable = dependTable;
        }

        /// <summary>
        /// The stored name is prefixed with "[TD]", so "Speed" is reported as "[TD]Speed".
        /// </summary>
        public override string Name
        {
            get
            {
                return string.Format("[TD]{0}",m_Name);
            }
        }

        /// <summary>
        /// With null arguments the wrapper returns itself. Two arguments are read as an integer row
        /// and column. Three arguments mean a value followed by the names of the value column and
        /// label column, matched by equality. Any other count, or a failed conversion, gives the
        /// invalid exemplar.
        /// </summary>
        public override CProcessDepend GetCondition(CProcessValue[] condArgs)
        {
            if(condArgs == null)
                return this;
            if(condArgs.Length == 2)
            {
                int row = -1;
                int col = -1;
                if(condArgs[0].GetValue(ref row) && condArgs[1].GetValue(ref col))
                    return m_DependTable.GetDepend(row, col);
            }
            else if(condArgs.Length == 3)
            {
                string valCol = string.Empty;
                string labelCol = string.Empty;
                if(condArgs[1].GetValue(ref valCol) && condArgs[2].GetValue(ref labelCol))
                    return m_DependTable.GetDepend(condArgs[0], valCol, labelCol);
            }
            return CInvalidDepend.Exemplar;
        }
        private CProcessDependTable m_DependTable = null;
        private string m_Name = string.Empty;
    }
}
