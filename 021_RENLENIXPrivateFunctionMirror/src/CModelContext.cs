/*
 * Holds the function arguments the mirror works with, filtered from the full array the host passes
 * in. ParseArguments keeps only arguments whose ID is a parameter reference and drops later
 * duplicates of an ID. For each kept argument it records its index in the original array, and it
 * also records the original length. AttachArguments later uses that record to swap in fresh
 * argument objects from a new array of the same length. A bitmask holds two flags: one set by
 * AttachArguments, and one set by the SetLanguage setter until Release clears it.
 */
using System;
using System.Collections;
using LANTAVIA.Libraries.Core;
using MIDETRA.DTM.PrivateFunctions;


namespace RENLENIX.PrivateFunction.Mirror
{
	public class CModelContext
	{
		#region enum eState
		private enum eState
		{
			exToMirror = 0,
			exSetLanguage = 1
		}
		#endregion
		#region const
		private const string cParameter = "_PARAMETER"; 
		#endregion
		#region private members
		private int m_OriginCount = 0;
		private IFunctionArgument[] m_Arguments = null;
		/// <summary>
		/// Maps kept arguments back to the parsed array: m_Arguments[i] came from original position
		/// m_References[i].
		/// </summary>
		private int[] m_References = null;
		private CBitmask m_State = new CBitmask();
		#endregion	
		#region construction and destruction
		public CModelContext()
		{
		}
		public CModelContext(IFunctionArgument[] arguments)
		{
			ParseArguments(arguments);
		}
		#endregion
		#region private members
		/// <summary>
		/// Linear search by ID over the kept arguments; since parsing dropped duplicate IDs, at
		/// most one index matches, and -1 means not found.
		/// </summary>
		protected int GetArgIndex(string identifier)
		{
			int cnt = ArgCount;
			for (int i=0; i < cnt; i++)
			{
				if (m_Arguments[i].ID == identifier) return i;
			}
			return -1;
		}

		/// <summary>
		/// Picks the counterpart of a kept argument out of another array, which must have the same
		/// length as the parsed one or null is returned.
		/// </summary>
		protected IFunctionArgument GetArgument(int index, IFunctionArgument[] arguments)
		{
			// different counts
			if (arguments.Length != m_OriginCount) return null;
			if (index < 0 || index >= ArgCount) return null;
			return arguments[m_References[index]];
		}
		protected IFunctionArgument GetArgument(string identifier, IFunctionArgument[] arguments)
		{
			// different counts
			if (arguments.Length != m_OriginCount) return null;
			int index = GetArgIndex(identifier);
			if (index == -1) return null;
			return arguments[m_References[index]];
		}
		#endregion		
		#region public members
		public static string ParseArgument(IFunctionArgument arg)
		{
			// An ID without ';' is returned whole, as is one whose second ';' part is cParameter;
			// any other ID gives an empty string, e.g. "P;_PARAMETER;x" is returned but "B;C" is
			// not.
			if (arg.ID == String.Empty) return String.Empty;
			string[] parts = arg.ID.Split(new char[] {';'});
			if (parts.Length == 1)  return arg.ID;
			if (parts[1] == cParameter) return arg.ID;
			return String.Empty;
		}
		public static bool IsParamRef(IFunctionArgument arg)
		{
			if (arg.ID == String.Empty) return false;
			string[] parts = arg.ID.Split(new char[] {';'});
			// True for a plain ID with no ';', or for exactly three parts with cParameter in the
			// middle; "B;C" and "P;_PARAMETER" both give false.
			return parts.Length == 1 || (parts.Length == 3 && parts[1] == cParameter);
		}
		public static bool IsTreeItem(IFunctionArgument arg)
		{
			if (arg.ID == String.Empty) return false;
			string[] parts = arg.ID.Split(new char[] {';'});
			return parts.Length == 3 && parts[1] == cParameter;
		}
		public static bool IsConstant(IFunctionArgument arg)
		{
			// An argument with an empty Name counts as a constant.
			return arg.Name == String.Empty;
		}
		public static bool IsNumeric(IFunctionArgument arg)
		{
			if (!IsConstant(arg)) return false;
			// A constant is numeric when parsing its Value as a double gives a non-empty result.
			CVariantValue v = CVariantValue.TryParse(arg.Value, TypeCode.Double);
			return (!v.IsEmpty);
		}

		public bool ToMirror{get{return m_State.IsSet((uint)eState.exToMirror);}}
		public string SetLanguage
		{
			// The assigned string is not stored; any assignment only sets the language flag, which
			// stays set until Release.
			set{m_State.Set((uint)eState.exSetLanguage);}
		}
		public bool IsSetLanguage
		{
			get{return m_State.IsSet((uint)eState.exSetLanguage);}
		}
		public void Release()
		{
			m_State.Reset((uint)eState.exSetLanguage);			
		}
		public int ArgCount
		{
			get
			{
				if (m_Arguments != null) return m_Arguments.Length;
				return 0;
			}
		}
		public string GetIdentifier(int index)
		{
			if (index < 0 || index >= ArgCount) return String.Empty;
			return m_Arguments[index].ID;
		}
		public IFunctionArgument GetArgument(int index)
		{
			if (index < 0 || index >= ArgCount) return null;
			return m_Arguments[index];	
		}
		public IFunctionArgument GetArgument(string identifier)
		{
			int index = GetArgIndex(identifier);
			if (index == -1) return null;
			return m_Arguments[index];
		}

		// block has been executed
		public bool AttachArguments(IFunctionArgument[] arguments, bool toMirror)
		{
			// different counts
			if (arguments.Length != m_OriginCount) return false;
			// Each kept slot is refilled from the new array at its recorded original index, so
			// count and order match the first parse; IDs are not checked again.
			for (int i=0; i < m_Arguments.Length; i++)
			{
				m_Arguments[i] = arguments[m_References[i]];
			}
			// The mirror flag takes the passed value, replacing any earlier setting.
			m_State.Set((uint)eState.exToMirror, toMirror);
			return true;
		}
		public virtual bool ParseArguments(IFunctionArgument[] arguments)
		{
			int cnt = 0;
			// Sized for the worst case, where every argument is kept, and filled only up to cnt;
			// the loop below copies the used part into exact-size arrays.
			int[] references = m_References = new int[arguments.Length];
			//select only arguments
			ArrayList parent = new ArrayList();
			for (int i=0; i<arguments.Length; i++)
			{
				IFunctionArgument arg = arguments[i];
				// Example: IDs "B;C", "A", "A", "P;_PARAMETER;x" keep indexes 1 and 3, so
				// m_References becomes [1, 3] and m_OriginCount 4.
				if (IsParamRef(arg) && !parent.Contains(arg.ID))
				{
					parent.Add(arg.ID);
					references[cnt++] = i;
				}
			}
			m_OriginCount = arguments.Length;
			m_Arguments = new IFunctionArgument[cnt];
			m_References = new int[cnt];
			for (int i=0; i < cnt; i++)
			{
				m_Arguments[i] = arguments[references[i]];
				m_References[i] = references[i];
			}
			return true;
		}
		#endregion	
	}
}
