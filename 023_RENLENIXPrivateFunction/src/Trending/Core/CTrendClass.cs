/*
 * Holds the model for trend and bar-graph displays and decodes the flat argument array that
 * carries it. CRawDatas.Init splits an IFunctionArgument array into a one-entry header followed by
 * equal blocks, one per curve, and its getters compute indices into those blocks.
 * CTrendClassList.BuildList then reads names and units through CRawDatas to create one CCurveClass
 * and one CYScaleClass per curve with matching ids, and UpdateList later refreshes only the units.
 * CCurveClass and the scale classes also keep references to chart objects of type TVCurve,
 * TVYScale and TVXScale, which are assigned from outside.
 */
using System;
using System.Collections;
using TalneFen;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.Trending.Core
{
    /// <summary>
    /// Base Class for all Trend Classes
    /// </summary>
    public abstract class CTrendClass
    {
        /// <summary>
        /// A value of -1 marks an object not yet tied to a scale; CTrendClassList assigns ids from
        /// 0 upward.
        /// </summary>
        private int     m_ScaleId = -1;
        private string  m_Name = string.Empty;
        private string  m_Model = string.Empty;
        /// <summary>
        /// The colour is kept as a raw uint, which the classes here store and return without
        /// interpreting it.
        /// </summary>
        private uint    m_Color = 0;
        
        /// <summary>
        /// Members carry the implicit values 0 to 11 in declaration order. eTrendData repeats them
        /// in the same order and adds eCurveButtons as 12, so a name shared by both enums has the
        /// same number in each.
        /// </summary>
        public enum     eBarChartsData
        {
            eId,                    
            eToolTip,               
            eScaleWithFactor,       
            eFontScaleFactor,       
            eBarColor,              
            eRuler,                 
            eDockingScale,          
            eXYScale,               
            eYScalePos,             
            eCycleTime,             
            eActualScaleRanges,     
            eCycleTimeRange,        
        };
        public enum eTrendData
        {
            eId,                    
            eToolTip,               
            eScaleWithFactor,       
            eFontScaleFactor,       
            eBarColor,              
            eRuler,                 
            eDockingScale,          
            eXYScale,               
            eYScalePos,             
            eCycleTime,             
            eActualScaleRanges,     
            eCycleTimeRange,        
            eCurveButtons,          
        };

        public CTrendClass()
        {
        }
      
        public int ScaleId
        {
            get
            {
                return m_ScaleId;
            }
            set
            {
                m_ScaleId = value;
            }
        }

        public string Name
        {
            get
            {
                return m_Name;
            }
            set
            {
                m_Name = value;
            }
        }

        public string Model
        {
            get
            {
                return m_Model;
            }
            set
            {
                m_Model = value;
            }
        }

        /// <summary>
        /// The concrete classes in this file implement these accessors as thin wrappers around the
        /// Name and Color properties.
        /// </summary>
        public abstract string  GetName();
        public abstract void    SetName(string aStrName);

        public uint Color
        {
            get
            {
                return m_Color;
            }
            set
            {
                m_Color = value;
            }
        }

        public abstract uint GetColor();
        public abstract void SetColor(uint aValue);

    }

    /// <summary>
    /// Class containing curve data
    /// </summary>
    public class  CCurveClass: CTrendClass
    {

        private string    m_Unit;
        private bool       m_Thick;
        private bool       m_Binary;
        private int       m_CurveId;
        private bool       m_AuxLines;
        private double     m_MinAuxRange;
        private double     m_MaxAuxRange;
        private bool       m_Archive;
        private string    m_DisplayFormat;
        private TVCurve m_TrendCurve = null;
        private LANTAVIA.Libraries.ProcessModel.CProcessUnit m_processUnit = null;

        public CCurveClass()
        {
            // Each curve gets its own CProcessUnit at construction, so ProcessUnit is non-null
            // until a caller assigns null.
            m_processUnit = new LANTAVIA.Libraries.ProcessModel.CProcessUnit();
            m_Unit = string.Empty;
            m_Thick = false;
            m_Binary = false;
            // -1 marks a curve with no id yet; BuildList sets it to the curve's index.
            m_CurveId = -1;
            m_AuxLines = false;
            m_MinAuxRange = 0.0;
            m_MaxAuxRange = 0.0;
            m_Archive = false;
            m_DisplayFormat = string.Empty;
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

        public LANTAVIA.Libraries.ProcessModel.CProcessUnit ProcessUnit
        {
            get
            {
                return m_processUnit;
            }
            set
            {
                m_processUnit = value;
            }
        }

        public int CurveId
        {
            get
            {
                return m_CurveId;
            }
            set
            {
                m_CurveId = value;
            }
        }

        public bool AuxLines
        {
            get
            {
                return m_AuxLines;
            }
            set
            {
                m_AuxLines = value;
            }
        }

        public double MinAuxRange
        {
            get
            {
                return m_MinAuxRange;
            }
            set
            {
                m_MinAuxRange = value;
            }
        }

        public double MaxAuxRange
        {
            get
            {
                return m_MaxAuxRange;
            }
            set
            {
                m_MaxAuxRange = value;
            }
        }

        public bool Thick
        {
            get
            {
                return m_Thick;
            }
            set
            {
                m_Thick = value;
            }
        }

        public bool Binary
        {
            get
            {
                return m_Binary;
            }
            set
            {
                m_Binary = value;
            }
        }

        public bool Archive
        {
            get
            {
                return m_Archive;
            }
            set
            {
                m_Archive = value;
            }
        }

        public string DisplayFormat
        {
            get
            {
                return m_DisplayFormat;
            }
            set
            {
                m_DisplayFormat = value;
            }
        }

        public override string  GetName()
        {
            return Name;
        }
        public override void SetName(string aStrName)
        {
            Name = aStrName;
        }

        public override uint GetColor()
	    {
            return Color;
	    }

        public override void SetColor(uint aValue)
        {
            Color = aValue;
        }

        public TVCurve TrendCurve
        {
            get
            {
                return m_TrendCurve;
            }
            set
            {
                m_TrendCurve = value;
            }
        }

        /// <summary>
        /// Both accessors go through TrendCurve, so TrendCurve must be assigned first; the getter
        /// casts the curve's YScale to TVYScale.
        /// </summary>
        public TVYScale TrendYScale
        {
            get
            {
                TVYScale TYScale = (TVYScale)m_TrendCurve.YScale;
                return TYScale;
            }
            set
            {
                m_TrendCurve.YScale = value;
            }
        }

    }
    /// <summary>
    /// Class for raw data decoding
    /// </summary>
    public class CRawDatas
    {
        /// <summary>
        /// The header holds one argument per member, so with the single eId member the header is
        /// one argument long and eId sits at index 0.
        /// </summary>
        public enum eDTMParams : byte
        {
            eId,
        }

        /// <summary>
        /// Each curve block holds one argument per member, ten in all, and a member's value is its
        /// offset within the block; for example eCurveData is 8 and eCurveUnitData is 9.
        /// </summary>
        public enum eCurveParams : byte
        {
            eMinDataRange,
            eMaxDataRange,
            eMinActRange,
            eMaxActRange,
            eMinAuxRange,
            eMaxAuxRange,
            eConvFactor,
            eDisplayFormat,
            eCurveData,
            eCurveUnitData,
        }
        private IFunctionArgument[] m_Args=null;
        private IAppEnvironment     m_Env=null;
        
        /// <summary>
        /// Set to 1 when the first block belongs to the X axis of an XY chart. It then shifts every
        /// curve index by one block and is subtracted from the curve count.
        /// </summary>
        private int   m_XYCurve = 0;
        /// <summary>
        /// Header start, header length, first block start and block length are all filled by Init
        /// from the enum sizes. The getters combine them as header start + header length + (curve +
        /// m_XYCurve) * block length + parameter offset.
        /// </summary>
        private int   m_idxHeader=0;
        private int   m_HeaderLen=0;
        private int   m_idxCurveData=0;
        private int   m_CurveDataLen=0;
        /// <summary>
        /// Number of Y curves found by Init, not counting the X block.
        /// </summary>
        private int   m_CurveCount=0;


        public CRawDatas()
        {
        }

        public int  CurveCount
        {
            get
            {
                return m_CurveCount;
            }
        }

        /// <summary>
        /// Both environment properties read the IAppEnvironment passed to Init, so Init must have
        /// run with a non-null environment before they are used.
        /// </summary>
        public string EnvLanguage
        {
            get
            {
                return m_Env.Language;
            }
        }

        public string EnvAppPath
        {
            get
            {
                return m_Env.AppPath;
            }
        }

        /// <summary>
        /// Reads DoubleValue of one parameter in a curve's block. Example without XY, for curve 1
        /// and eMaxDataRange: 0 + 1 + 1*10 + 1 = 12. When the index falls past the end of the
        /// array, aValue keeps its incoming value and true is still returned; false comes only from
        /// the curve-count check.
        /// </summary>
        public bool GetCurveParamValue(int aCurve, int aParamIdx, ref double aValue)
        {
            if (m_CurveCount < aCurve)
            {
                return false;
            }
            int Idx = m_idxHeader + m_HeaderLen + (aCurve + m_XYCurve) * m_CurveDataLen + aParamIdx;
            if (Idx < m_Args.Length)
            {
                aValue = m_Args[Idx].DoubleValue;
            }
            return true;
        }

        /// <summary>
        /// Checks the array layout and derives the curve count. Example: 21 arguments leave 20
        /// after the header, and 20 % 10 = 0, so there are 2 curves, or 1 curve plus the X block
        /// when bXYCurve is true; 25 arguments fail the divisibility check.
        /// </summary>
        public bool Init(IFunctionArgument[] a_args, IAppEnvironment a_env, bool bXYCurve)
        {
            if (a_args == null)
            {
                return false;
            }

            // Passing the same array instance again returns true at once, so the environment and
            // XY setting from the earlier call are kept.
            if (m_Args == a_args)
            {
                return true;
            }
		
            m_Args = a_args;
            m_Env = a_env;
            
            if (bXYCurve)
            {
                m_XYCurve = 1;
            }

            m_idxHeader = 0;
            // Enum.GetValues counts the members, so adding a member to eDTMParams or eCurveParams
            // changes the expected layout and every computed index.
            m_HeaderLen = System.Enum.GetValues(typeof(eDTMParams)).Length;
            
            m_idxCurveData = m_HeaderLen;
            m_CurveDataLen = System.Enum.GetValues(typeof(eCurveParams)).Length;
            
            // Rejects arrays too short to hold the header, including an empty array.
            if (m_Args.Length < m_HeaderLen)
            {
                return false;
            }
            int Len = m_Args.Length - m_HeaderLen;
            if ((Len % m_CurveDataLen) != 0)
            {
                return false;
            }
            m_CurveCount = (Len / m_CurveDataLen) - m_XYCurve;
            // An array that holds only the header, or only the X block when bXYCurve is true,
            // yields zero curves and fails here.
            if (m_CurveCount <= 0)
            {
                return false;
            }
            return true;
	    }

	    public IFunctionArgument[] GetArgs()
        {
		    return m_Args;
	    }

	    /// <summary>
	    /// Returns IntValue of the header's eId argument, or -1 when the array has no header entry.
	    /// </summary>
	    public int  GetID()
        {
		    int Idx = m_idxHeader;
		    if(Idx<m_Args.Length)
            {
			    return m_Args[Idx].IntValue;
		    }
            return -1;
	    }

	
	    /// <summary>
	    /// Unlike the other getters, this scans the whole array, header included. It keeps, in
	    /// their original order, only arguments with a non-empty CommunicationItem and the eRead
	    /// flag set, and returns null rather than an empty array when none qualify.
	    /// </summary>
	    public IFunctionArgument[] GetCurveReadableArgs()
        {			
            if(m_Args.Length < 1)
            {
                return null;
            }
            ArrayList CurveArgs = new ArrayList();

            //Alle Argumnte absuchen 
            for(int i=0; i < m_Args.Length ; i++)
            {
                //Check CommunicationItem
                IFunctionArgument argument = m_Args[i];
                if((argument.CommunicationItem != null) && (argument.CommunicationItem != string.Empty) && ((argument.ParameterFlags & TParameterFlags.eRead) == TParameterFlags.eRead))
                {
                    CurveArgs.Add(m_Args[i]);
                }
            }

            if(CurveArgs.Count < 1)
            {
                return null;
            }
            else
            {
                IFunctionArgument[] CArgs = new IFunctionArgument[CurveArgs.Count];

                for(int i=0; i < CArgs.Length ; i++)
                {
                    CArgs[i] = (IFunctionArgument)CurveArgs[i];
                }
                return CArgs;
            }
	    }

	    /// <summary>
	    /// Collects the eCurveUnitData argument of each block, the X block first when present, by
	    /// starting at header length + 9 and stepping one block at a time. Example without XY and
	    /// with two curves: indices 10 and 20. Slots whose index lies past the end of the array
	    /// stay null.
	    /// </summary>
	    public IFunctionArgument[] GetCurveArgs()
        {
		    if (m_CurveCount < 1)
		    {
			    return null;
		    }
		    IFunctionArgument[] CArgs = new IFunctionArgument[m_CurveCount+ m_XYCurve];
		
		    int Idx = m_idxHeader + m_HeaderLen + ((int)CRawDatas.eCurveParams.eCurveUnitData);
		    int offset=0;
		    for (int i=0; i < m_CurveCount + m_XYCurve ; i++)
		    {
			    if(Idx+offset < m_Args.Length)
                {
				    CArgs[i] = m_Args[Idx + offset];
			    }
			    offset += System.Enum.GetValues(typeof(eCurveParams)).Length;
		    }

		    return CArgs;
	    }
	    /// <summary>
	    /// Copies the whole ten-argument block of a curve. The copy loop has no per-index bound
	    /// check and relies on Init's divisibility check to keep the blocks of curves 0 to
	    /// CurveCount-1 inside the array.
	    /// </summary>
	    public IFunctionArgument[] GetCurveDatas(int aCurve)
        {
		    if (m_CurveCount < aCurve)
            {
                return null;
            }

		    IFunctionArgument[] CArgs = new IFunctionArgument[m_CurveDataLen];		    
		    int idx = m_idxHeader + m_HeaderLen + (aCurve + m_XYCurve) * m_CurveDataLen;
		    for (int i=0; i< m_CurveDataLen; i++)
            {
			    CArgs[i] = m_Args[idx + i];
		    }
		    return CArgs;
	    }

	    /// <summary>
	    /// Copies the header arguments in order, or returns null when the array is shorter than the
	    /// header.
	    /// </summary>
	    public IFunctionArgument[] GetHeaderDatas()
        {
		    if (m_HeaderLen > m_Args.Length)
            {
			    return null;
		    }
		    IFunctionArgument[]Hdr = new IFunctionArgument[m_HeaderLen];
		    for (int i=0; i< m_HeaderLen; i++)
            {
			    Hdr[i] = m_Args[m_idxHeader+ i];
		    }
		    return Hdr;
	    }

	    /// <summary>
	    /// GetCurveValue, GetCurveDataSource, GetCurveName and GetCurveUnit all read the eCurveData
	    /// argument of the block, so a curve's name and unit come from that argument's Name and
	    /// Unit and not from its eCurveUnitData entry.
	    /// </summary>
	    public double GetCurveValue(int aCurve)
        {
		    if (m_CurveCount < aCurve)
            {
			    return 0.0;
		    }
		    int Idx = m_idxHeader + m_HeaderLen + (aCurve + m_XYCurve)*m_CurveDataLen + (int)(CRawDatas.eCurveParams.eCurveData);
		    if (Idx < m_Args.Length)
            {
			    return m_Args[Idx].DoubleValue;
		    }
		    return 0;
	    }

	    public TDataSource GetCurveDataSource(int aCurve)
        {
		    if (m_CurveCount < aCurve)
            {
			    // Manuell is returned both for an out-of-range curve and for an index past the end
			    // of the array.
			    return TDataSource.Manuell;
		    }
		    int Idx = m_idxHeader + m_HeaderLen + (aCurve + m_XYCurve)*m_CurveDataLen + (int)(CRawDatas.eCurveParams.eCurveData);
		    if (Idx < m_Args.Length)
            {
			    return m_Args[Idx].DataSource;
		    }
		    return TDataSource.Manuell;
	    }

	    public string GetCurveName(int aCurve)
        {
		    if (m_CurveCount < aCurve)
            {
			    return "";
		    }
		    int Idx = m_idxHeader + m_HeaderLen + (aCurve + m_XYCurve)*m_CurveDataLen + (int)(CRawDatas.eCurveParams.eCurveData);
		    if (Idx < m_Args.Length)
            {
			    return m_Args[Idx].Name;
		    }
		    return "";
	    }

	    public string GetCurveUnit(int aCurve)
        {
		    if (m_CurveCount < aCurve)
            {
			    return "";
		    }
		    int Idx = m_idxHeader + m_HeaderLen + (aCurve + m_XYCurve)*m_CurveDataLen + (int)(CRawDatas.eCurveParams.eCurveData);
		    if (Idx < m_Args.Length)
            {
			    return m_Args[Idx].Unit;
		    }
		    return "";
	    }

	    /// <summary>
	    /// Both calls share the same curve-count check, so the second cannot fail once the first
	    /// has succeeded, and a false result leaves both outputs untouched. The same holds for the
	    /// aux and actual range methods below.
	    /// </summary>
	    public bool GetCurveRangeDatas(int aCurve, ref double aMin, ref double aMax)
        {
		    if (false == GetCurveParamValue(aCurve, (int)CRawDatas.eCurveParams.eMinDataRange, ref aMin))
            {
			    return false;
		    }
		    if (false == GetCurveParamValue(aCurve, (int)CRawDatas.eCurveParams.eMaxDataRange, ref aMax))
            {
			    return false;
		    }

		    return true;
	    }

	    public bool GetCurveAuxRange(int aCurve, ref double aMin, ref double aMax)
        {
		    if (GetCurveParamValue(aCurve, (int)CRawDatas.eCurveParams.eMinAuxRange, ref aMin) == false)
            {
			    return false;
		    }

		    if (GetCurveParamValue(aCurve, (int)CRawDatas.eCurveParams.eMaxAuxRange, ref aMax) == false)
            {
			    return false;
		    }

		    return true;
	    }

	    public bool GetCurveActRange(int aCurve, ref double aMin, ref double aMax)
        {
		    if (false == GetCurveParamValue(aCurve, (int)CRawDatas.eCurveParams.eMinActRange, ref aMin))
            {
			    return false;
		    }

		    if (false == GetCurveParamValue(aCurve, (int)CRawDatas.eCurveParams.eMaxActRange, ref aMax))
            {
			    return false;
		    }

		    return true;
	    }
    		
	    /// <summary>
	    /// Returns 1.0, a neutral factor, when the curve is out of range or its slot lies past the
	    /// end of the array.
	    /// </summary>
	    public double GetCurveConvFactor(int aCurve)
        {
		    double convfaktor=1.0;
		    if (m_CurveCount < aCurve)
            {
			      return 1.0;
		    }
		    int Idx = m_idxHeader + m_HeaderLen + (aCurve + m_XYCurve)*m_CurveDataLen + (int)(CRawDatas.eCurveParams.eConvFactor);
		    if (Idx < m_Args.Length)
            {
			    convfaktor = m_Args[Idx].DoubleValue;
		    }

            return convfaktor;
      }

      public string GetCurveDisplayFormat(int aCurve)
      {
        // This format string is returned when the curve is out of range or its eDisplayFormat slot
        // lies past the end of the array; otherwise the argument's Value is returned, even if
        // empty.
        string ret = "%1.2lf";
        if (m_CurveCount < aCurve)
        {
          return ret;
        }
        int Idx = m_idxHeader + m_HeaderLen + (aCurve + m_XYCurve) * m_CurveDataLen + (int)(CRawDatas.eCurveParams.eDisplayFormat);
        if (Idx < m_Args.Length)
        {
          ret = m_Args[Idx].Value;
        }

        return ret;
      }
    }
    /// <summary>
    /// Class containing YScale data
    /// </summary>
    public class CYScaleClass: CTrendClass
    {
        private bool   m_Binary;
        private bool   m_Visible;
        private uint  m_ScaleColor;
        private double m_MinDataRange;
        private double m_MaxDataRange;
        private double m_MinActRange;
        private double m_MaxActRange;
        private string m_Unit;
        private TVYScale m_TrendYScale = null;

        /// <summary>
        /// All ranges start at 0.0, the scale is hidden and Unit is empty until BuildList or a
        /// caller sets them.
        /// </summary>
        public CYScaleClass()
        {
            m_MinDataRange = 0.0;
            m_MaxDataRange = 0.0;
            m_MinActRange = 0.0;
            m_MaxActRange = 0.0;
            m_Visible = false;
            m_Binary = false;
            m_ScaleColor = 0;
            m_Unit = string.Empty;
        }


        public bool Binary
        {
            get
            {
                return m_Binary;
            }
            set
            {
                m_Binary = value;
            }
        }

        public bool Visible
        {
            get
            {
                return m_Visible;
            }
            set
            {
                m_Visible = value;
            }
        }

        public uint ScaleColor
        {
            get
            {
                return m_ScaleColor;
            }
            set
            {
                m_ScaleColor = value;
            }
        }

        public double MinDataRange
        {
            get
            {
                return m_MinDataRange;
            }
            set
            {
                m_MinDataRange = value;
            }
        }

        public double MaxDataRange
        {
            get
            {
                return m_MaxDataRange;
            }
            set
            {
                m_MaxDataRange = value;
            }
        }

        public double MinActRange
        {
            get
            {
                return m_MinActRange;
            }
            set
            {
                m_MinActRange = value;
            }
        }

        public double MaxActRange
        {
            get
            {
                return m_MaxActRange;
            }
            set
            {
                m_MaxActRange = value;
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

        public TVYScale TrendScale
        {
            get
            {
                return m_TrendYScale;
            }
            set
            {
                m_TrendYScale = value;
            }
        }

        public override string  GetName()
        {
            return Name;
        }
        public override void SetName(string strName)
        {
            Name = strName;
        }

        public override uint GetColor()
	    {
            return Color;
	    }

        public override void SetColor(uint aValue)
        {
            Color = aValue;
        }

    }

    public class CXScaleClass: CTrendClass
    {
        private bool          m_Visible;
        private uint         m_ScaleColor;
        private double        m_MinDataRange;
        private double        m_MaxDataRange;
        private double        m_MinActRange;
        private double        m_MaxActRange;
        private string        m_Unit;
        private TVXScale m_TrendXScale = null;


        /// <summary>
        /// Unlike in CYScaleClass, m_Unit is not set here, so Unit reads null until it is assigned.
        /// </summary>
        public CXScaleClass()
        {
            m_MinDataRange = 0.0;
            m_MaxDataRange = 0.0;
            m_MinActRange = 0.0;
            m_MaxActRange = 0.0;
            m_Visible = false;
            m_ScaleColor = 0;
        }


        public bool Visible
        {
            get
            {
                return m_Visible;
            }
            set
            {
                m_Visible = value;
            }
        }

        public uint ScaleColor
        {
            get
            {
                return m_ScaleColor;
            }
            set
            {
                m_ScaleColor = value;
            }
        }

        public double MinDataRange
        {
            get
            {
                return m_MinDataRange;
            }
            set
            {
                m_MinDataRange = value;
            }
        }

        public double MaxDataRange
        {
            get
            {
                return m_MaxDataRange;
            }
            set
            {
                m_MaxDataRange = value;
            }
        }

        public double MinActRange
        {
            get
            {
                return m_MinActRange;
            }
            set
            {
                m_MinActRange = value;
            }
        }

        public double MaxActRange
        {
            get
            {
                return m_MaxActRange;
            }
            set
            {
                m_MaxActRange = value;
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

        public TVXScale TrendScale
        {
            get
            {
                return m_TrendXScale;
            }
            set
            {
                m_TrendXScale = value;
            }
        }

        public override string  GetName()
        {
            return Name;
        }
        public override void SetName(string strName)
        {
            Name = strName;
        }

        public override uint GetColor()
	    {
            return Color;
	    }

	    public override void SetColor(uint aValue)
        {
            Color = aValue;
        }
    }

    /// <summary>
    /// Class Base for Bargraph  and Trending Data
    /// </summary>
    public class CTrendClassList
    {
        /// <summary>
        /// These ArrayLists hold CCurveClass, CYScaleClass and CXScaleClass objects. The typed
        /// foreach loops below cast each element, so adding any other type makes those lookups
        /// throw InvalidCastException.
        /// </summary>
        protected ArrayList m_Curves;
        protected ArrayList m_YScales;
        protected ArrayList m_XScales;

        /// <summary>
        /// Defaults to -1 and is only stored; nothing in this class derives it from the raw data's
        /// eId.
        /// </summary>
        protected int   m_Id = -1;

        public CTrendClassList()
        {
            m_Curves = new ArrayList();
            m_YScales = new ArrayList();
            m_XScales = new ArrayList();
        }

        public int Id
        {
            get
            {
                return m_Id;
            }
            set
            {
                m_Id = value;
            }
        }

        public ArrayList CurveList
        {
            get
            {
                return m_Curves;
            }
        }

        public ArrayList YScaleList
        {
            get
            {
                return m_YScales;
            }
        }

        public ArrayList XScaleList
        {
            get
            {
                return m_XScales;
            }
        }

        /// <summary>
        /// Appends one curve and one Y scale per curve in the raw data, both using the loop index
        /// as id, so curve i is drawn on scale i. Calling it again appends duplicates, and the
        /// lookups return the first match. An exception is logged and ends the loop, keeping the
        /// entries added so far.
        /// </summary>
        private void BuildCurveAndScaleList(CRawDatas a_RawDatas)
        {
            try
            {
                CCurveClass Curve;
                CYScaleClass Scale;
                for(short i=0; i< a_RawDatas.CurveCount; i++)
                {
                    Curve = new CCurveClass();
                    Curve.ScaleId = i;
                    Curve.CurveId = i;
                    Curve.Name = a_RawDatas.GetCurveName(i);
                    Curve.Unit = a_RawDatas.GetCurveUnit(i);

                    m_Curves.Add(Curve);

                    Scale = new CYScaleClass();
                    Scale.ScaleId = i;
                    // Copies the new curve's Binary flag, which is still false at this point.
                    Scale.Binary = Curve.Binary;
                    Scale.Unit = a_RawDatas.GetCurveUnit(i);
                    Scale.SetName(a_RawDatas.GetCurveName(i));
                    Scale.Visible = true;

                    m_YScales.Add(Scale);
                }
            }
            catch (Exception exception)
            {
                LANTAVIA.Libraries.EventLog.CTraceLog.TraceErrorException(exception);
            }
        }

        /// <summary>
        /// Refreshes only the units of existing entries. If no curve or scale has a given index,
        /// the lookup returns null, the assignment throws, and the catch logs it and skips the
        /// remaining curves. BuildList must therefore have run with at least as many curves.
        /// </summary>
        private void UpdateCurveAndScaleList(CRawDatas a_RawDatas)
        {
            try
            {
                CCurveClass Curve;
                CYScaleClass Scale;
                for(short i=0; i< a_RawDatas.CurveCount; i++)
                {
                    Curve = GetCurve(i);
                    Curve.Unit = a_RawDatas.GetCurveUnit(i);

                    Scale = GetYScale(i);
                    Scale.Unit = a_RawDatas.GetCurveUnit(i);
                }
            }
            catch (Exception exception)
            {
                LANTAVIA.Libraries.EventLog.CTraceLog.TraceErrorException(exception);
            }
        }

        /// <summary>
        /// Linear search that returns the first scale with the id, or null; GetTrendYScale does the
        /// same search as a public method.
        /// </summary>
        protected CYScaleClass GetYScale(int aId)
        {
            foreach(CYScaleClass Scale in YScaleList)
            {
                if (Scale.ScaleId == aId)
                {
                    return Scale;
                }
            }
            return null;
        }

        public void BuildList(CRawDatas a_RawDatas)
        {
            BuildCurveAndScaleList(a_RawDatas);
        }

        public void UpdateList(CRawDatas a_RawDatas)
        {
            UpdateCurveAndScaleList(a_RawDatas);
        }

        public CYScaleClass GetTrendYScale(int aId)
        {
            foreach(CYScaleClass Scale in m_YScales)
            {
                if (Scale.ScaleId == aId)
                {
                    return Scale;
                }
            }
            return null;
        }
        
        /// <summary>
        /// Makes a scale visible exactly when at least one curve uses its ScaleId, and hides it
        /// otherwise.
        /// </summary>
        public void CheckEmptyScale(CYScaleClass aScaleClass)
        {
            foreach (CCurveClass Curve in CurveList)
            {
                if (Curve.ScaleId == aScaleClass.ScaleId)
                {
                    aScaleClass.Visible = true;
                    return;
                }
            }
            aScaleClass.Visible = false;
        }

        /// <summary>
        /// Matches on CurveId, not on list position, and returns the first match or null.
        /// </summary>
        public CCurveClass GetCurve(int Id)
        {
            foreach(CCurveClass Curve in CurveList)
            {
                if (Curve.CurveId == Id)
                {
                    return Curve;
                }
            }
            return null;
        }

        /// <summary>
        /// BuildList adds no X scales, so this returns null unless a caller has filled XScaleList
        /// through the property.
        /// </summary>
        public CXScaleClass GetXScale(int Id)
        {
            foreach(CXScaleClass Scale in XScaleList)
            {
                if (Scale.ScaleId == Id)
                {
                    return Scale;
                }
            }
            return null;
        }
    }

}
