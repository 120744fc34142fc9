/*
 * Exposes tag data for one argument at a time: Select looks the tag address up as an argument ID
 * in the shared context and remembers the match, and the Text, Unit, StartValue and Range getters
 * then read that argument's comment, unit, default value and range.
 */
using System;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;


namespace RENLENIX.PrivateFunction.Mirror
{
	public class CParameterData : CProcessTagData
	{
		#region private members
		private CModelContext m_Context = null;
		private IFunctionArgument m_Selected = null;
		#endregion
		#region construction and destruction
		protected CParameterData()
		{
		}
		public CParameterData(CModelContext context)
		{
			m_Context = context;
		}
		#endregion		
		#region public members
		public override bool Select(string tagAddress, string blockRef)
		{
			
			m_Selected = m_Context.GetArgument(tagAddress);
			// A failed Select clears the earlier choice, so each getter then returns an empty
			// string.
			return (m_Selected != null);
		}
		public override string Text{get{return m_Selected != null ? m_Selected.Comment : String.Empty;}}
		public override string Unit{get{return m_Selected != null ? m_Selected.Unit : String.Empty;}}
		public override string StartValue{get{return m_Selected != null ? m_Selected.DefaultValue : String.Empty;}}
		public override string Range{get{return m_Selected != null ? m_Selected.Range : String.Empty;}}
		#endregion
		#region protected members
		#endregion
	}
}
