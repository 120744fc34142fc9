/*
 * Wraps a single CProcessValue as an IFunctionArgument whose data source is FDT_LOCAL, so a
 * locally held value can be passed wherever function arguments are expected. All descriptive
 * members return fixed empty or NONE values, and their setters discard their input. Only Value,
 * IntValue and DoubleValue read or replace the wrapped value. Each value setter builds a new
 * CProcessValue instead of changing the existing one.
 */
using System;

using MIDETRA.DTM.PrivateFunctions;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Core
{
    public class CLocalValueArgument : IFunctionArgument
    {
        private CProcessValue m_Value = null;

        /// <summary>
        /// Leaves m_Value null for subclasses; Value then gives an empty string, and IntValue and
        /// DoubleValue give 0.
        /// </summary>
        protected CLocalValueArgument()
        { }
        public CLocalValueArgument(CProcessValue prcValue)
        {
            m_Value = prcValue;
        }

        #region IFunctionArgument Members

        public string Comment
        {
            get
            {
                return string.Empty;
            }
        }

        public string CommunicationItem
        {
            get
            {
                return string.Empty;
            }
        }

        public TDataSource DataSource
        {
            get
            {
                return TDataSource.FDT_LOCAL;
            }
        }

        public string DefaultValue
        {
            get
            {
                return string.Empty;
            }
        }

        public TDirectoryFlags DirectoryFlags
        {
            get
            {
                return TDirectoryFlags.FDTDIR_NONE;
            }
            set
            {
            }
        }

        public virtual double DoubleValue
        {
            get
            {
                if (m_Value == null)
                    return 0.0;
                double result = 0.0;
                // CProcessValue does the conversion into a local that is preset to 0.0.
                m_Value.GetConvertValue(ref result);
                return result;
            }
            set
            {
                // Assigning replaces the wrapped object; the old CProcessValue is not modified by
                // this setter.
                m_Value = new CProcessValue(value);
            }
        }

        public string ErrorMessage
        {
            get
            {
                return string.Empty;
            }
            set
            {
            }
        }

        public object GetObjectFromToken(string a_strToken)
        {
            return null;
        }

        public string ID
        {
            get
            {
                return string.Empty;
            }
        }

        public int IconIndex
        {
            get
            {
                return -1;
            }
            set
            {
            }
        }

        /// <summary>
        /// Mirrors DoubleValue: 0 when no value is held, otherwise CProcessValue's conversion into
        /// an int preset to 0.
        /// </summary>
        public int IntValue
        {
            get
            {
                if (m_Value == null)
                    return 0;
                int result = 0;
                m_Value.GetConvertValue(ref result);
                return result;
            }
            set
            {
                m_Value = new CProcessValue(value);
            }
        }

        public string Name
        {
            get
            {
                return string.Empty;
            }
        }

        public virtual TParameterFlags ParameterFlags
        {
            get
            {
                return TParameterFlags.FDTPARAM_NONE;
            }
            set
            {
            }
        }

        public virtual string Range
        {
            get
            {
                return string.Empty;
            }
        }

        public TSeparatorFlags SeparatorFlags
        {
            get
            {
                return TSeparatorFlags.FDTSEP_INVALID;
            }
            set
            {
            }
        }

        public string ShortName
        {
            get
            {
                return string.Empty;
            }
        }

        public TTreeItemFlags TreeItemFlags
        {
            get
            {
                return TTreeItemFlags.TIF_NONE;
            }
            set
            {
            }
        }

        /// <summary>
        /// Always empty, so code that reads an argument's unit, such as the plain mode of
        /// DoUnitConversion, finds no unit here.
        /// </summary>
        public string Unit
        {
            get
            {
                return string.Empty;
            }
        }

        public string Value
        {
            get
            {
                // The cast forces a reference null check, bypassing any == operator that
                // CProcessValue may define.
                if ((object)m_Value == null)
                    return string.Empty;
                return m_Value.ToString();
            }
            set
            {
                m_Value = new CProcessValue(value);
            }
        }

        #endregion
    }
}
