/*
 * Wraps one function argument as a tag description: tag name and address are both the argument ID,
 * the start value is its default value, and every tag is reported as a local, read-write double
 * with zero precision.
 */
using System;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;


namespace RENLENIX.PrivateFunction.Mirror
{
	public class CParameterDesc : CProcessTagDesc
	{
		#region private members
		private IFunctionArgument m_Argument = null;
		#endregion
		#region construction and destruction
		protected CParameterDesc()
		{
		}
		public CParameterDesc(IFunctionArgument argument)
		{
			m_Argument = argument;
		}
		#endregion	
		#region CProcessTagDesc
		/// <summary>
		/// Values are read from the argument on each access, not copied at construction.
		/// </summary>
		public override string TagName{get{return m_Argument.ID;}}
		public override string TagModeStr
		{
			get
			{
				return "rw";
			}
		}		
		public override string TagDataTypeStr{get{return TypeCode.Double.ToString();}}
		public override double Precision{get{return 0;}}
		public override string TagAddress {get{return m_Argument.ID;}}
		public override string StartValue {get{return m_Argument.DefaultValue;}}
		public override CProcessTag.eScope Scope{get {return CProcessTag.eScope.Local;}}
		#endregion
		#region public members
		#endregion	
		#region protected members
		#endregion
	}
}
