/*
 * Implements IFunctionArgument as a simple in-memory argument: the name is fixed at construction,
 * while Value, Unit, DoubleValue and IntValue keep whatever is assigned. Every other member
 * returns a constant or a freshly created default value. Their setters discard input, so flags,
 * data source and icon index always read back as defaults. Such objects can fill the argument
 * arrays read by CRawDatas, which takes DoubleValue, IntValue, Name, Unit and Value from them.
 */
using System;
using System.Windows.Forms;
using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Core;

namespace RENLENIX.PrivateFunction.Core
{
	public class CTestParameter: IFunctionArgument
	{
		/// <summary>
		/// Only set through the constructor, because Name has no setter.
		/// </summary>
		private string  m_Name="";
		private string  m_Value="";
		private string	m_Unit="";
		/// <summary>
		/// DoubleValue and IntValue are stored separately, so setting one does not update the other
		/// or Value.
		/// </summary>
		private double	m_DoubleValue=0.0;
		private int		m_IntValue=0;


		public CTestParameter(string aName)
		{
			m_Name = aName;
		}


		public virtual object GetObjectFromToken(string a_strToken)
		{
			return null;
		}

        public virtual object IFunctionArgument_GetObjectFromToken(string a_strToken)
		{
			return null;
		}
        
        #region Properties

        public string Comment
        {
            get
            {
                return "Property Comment";
            }
        }

        public string CommunicationItem
        {
            get
            {
                // Always non-empty, so the CommunicationItem test in
                // CRawDatas.GetCurveReadableArgs passes and selection depends only on
                // ParameterFlags, which always reads as that type's default.
                return "Property CommunicationItem";
            }
        }

        public TDataSource DataSource
        {
            get
            {
                return new TDataSource();
            }
            // The setter discards the value, so the getter keeps returning a new default
            // TDataSource.
            set
            {
            }
        }


        public string DefaultValue
        {
            get
            {
                return "";
            }
        }

        public TDirectoryFlags DirectoryFlags
        {
            get
            {
                return new TDirectoryFlags();
            }
            set
            {
            }
        }


        public double DoubleValue
        {
            get
            {
                return m_DoubleValue;
            }
            set
            {
                m_DoubleValue = value;
            }
        }
        
        
        public string ErrorMessage
        {
            get
            {
                // Reads null after any assignment, because the setter stores nothing.
                return null;
            }
            set
            {
            }
        }

        public string ID
        {
            get
            {
                return "";
            }
        }

        public int IconIndex
        {
            get
            {
                return 0;
            }
            set
            {
            }
        }

        public int IntValue
        {
            get
            {
                return m_IntValue;
            }

            set
            {
                m_IntValue = value;
            }
        }

        public string IFunctionArgument_Name
        {
            get
            {
                // Unlike Name, this interface-named property returns an empty string and not the
                // name given to the constructor.
                return "";
            }
        }

		public string Name 
		{
			get
			{
				return m_Name;
			}
		}

        public TParameterFlags ParameterFlags
        {
            get
            {
                return new TParameterFlags();
            }
            set
            {
            }
        }

        public string Range
        {
            get
            {
                return "";
            }
        }


        public TSeparatorFlags SeparatorFlags
        {
            get
            {
                return new TSeparatorFlags();
            }
            set
            {
            }
        }

        public string ShortName
        {
            get
            {
                return "";
            }
        }

        public TTreeItemFlags TreeItemFlags
        {
            get
            {
                return new TTreeItemFlags();
            }
            set
            {
            }
        }

        public string Unit
        {
            get
            {
                return m_Unit;
            }
            set
            {
                m_Unit = value;
            }
        }

        public string Value
        {
            get
            {
                return m_Value;
            }
            set
            {
                m_Value = value;
            }
        }

        
        #endregion
	}
}
