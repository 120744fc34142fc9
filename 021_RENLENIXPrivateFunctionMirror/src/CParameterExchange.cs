/*
 * Adapts one function argument to the parameter exchange interface, reading and writing the
 * argument object directly so that changes land in the host's argument. The mirror and language
 * state come from the shared context, not from the argument. Flag properties test and change bits
 * in the argument's flag fields. For arguments whose ID marks a tree item, readable, writeable,
 * visible and locked use the tree item flags, while invalid, modified and non-persistent always
 * use the parameter flags.
 */
using System;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.Mirror
{
	public class CParameterExchange : IParameterExchange
	{
		#region private members
		private IFunctionArgument m_Argument = null;
		private CModelContext m_Context = null;
		/// <summary>
		/// Decided once in the constructor from the argument ID, so a later ID change does not
		/// switch which flag set is used.
		/// </summary>
		private bool m_IsTreeItem = false;
		#endregion
		#region construction and destruction
		protected CParameterExchange()
		{
		}
		public CParameterExchange(IFunctionArgument argument, CModelContext context)
		{
			m_Argument = argument;
			m_Context = context;
			m_IsTreeItem = CModelContext.IsTreeItem(argument);
		}
		#endregion
		#region private members
		private bool IsParameterFlag(TParameterFlags flag)
		{
			// True only when every bit of flag is set, so a combined mask needs all of its bits.
			return  ((m_Argument.ParameterFlags & flag) == flag);
		}
		private void SetParameterFlag(TParameterFlags flag, bool value)
		{
			bool bIsFlag = IsParameterFlag(flag);
			// Leaves the field untouched when it already has the wanted state, so a no-op writes
			// nothing to the argument.
			if (value == bIsFlag) return;
			// set - reset flag
			if (value)
			{
				m_Argument.ParameterFlags |= flag;
			}
			else
			{
				// Clears just the bits of flag and keeps the rest.
				m_Argument.ParameterFlags &= ~flag;
			}
		}
		private bool IsTreeItemFlag(TTreeItemFlags flag)
		{
			return  ((m_Argument.TreeItemFlags & flag) == flag);
		}
		private void SetTreeItemFlag(TTreeItemFlags flag, bool value)
		{
			bool bIsFlag = IsTreeItemFlag(flag);
			if (value == bIsFlag) return;
			// set - reset flag
			if (value)
			{
				m_Argument.TreeItemFlags |= flag;
			}
			else
			{
				m_Argument.TreeItemFlags &= ~flag;
			}
		}
		#endregion
		#region IParameterExchange
		bool IParameterExchange.ToMirror{get{return m_Context.ToMirror;}}
		bool IParameterExchange.IsSetLanguage{get{return m_Context.IsSetLanguage;}}
		string IParameterExchange.Name{get{return m_Argument.ID;}}
		CProcessValue IParameterExchange.Value 
		{
			get
			{
				// The value is handed out as a string-typed process value, whatever the argument
				// holds.
				return new CProcessValue(m_Argument.Value, TypeCode.String);
			}
			set
			{
				// The incoming value is cast to CVariantValue and stored as its string form; the
				// argument is written only if that string differs.
				string strValue = ((CVariantValue)value).ToString();
				if (m_Argument.Value != strValue) 
					m_Argument.Value = strValue;
			}
		}
		string IParameterExchange.DisplayValue	
		{
			get
			{
				// Display value and value list come from named tokens of the argument and are cast
				// to string.
				return (string)m_Argument.GetObjectFromToken("DISPLAYVALUE");
			}
		}
		CProcessRange IParameterExchange.Range
		{
			get
			{
				// The range text is parsed as a string-typed range.
				return CProcessRange.Parse(m_Argument.Range, TypeCode.String);
			}
			set
			{
			}
		}
		string IParameterExchange.Unit			{get{return m_Argument.Unit;}}
		/// <summary>
		/// Text maps to the argument's Name, while Comment maps to its Comment.
		/// </summary>
		string IParameterExchange.Text			{get{return m_Argument.Name;}}
		string IParameterExchange.ShortName			{get{return m_Argument.ShortName;}}
		string IParameterExchange.Comment		{get{return m_Argument.Comment;}}
		string IParameterExchange.DefaultValue			{get{return m_Argument.DefaultValue;}}
		string IParameterExchange.ValueList			
		{
			get{
				return (string)m_Argument.GetObjectFromToken("VALUELIST");
			}
		}
		int IParameterExchange.IconIndex		
		{
			get{return m_Argument.IconIndex;}
			set
			{
				// Written only on change, like the flag setters.
				if (m_Argument.IconIndex != value)
					m_Argument.IconIndex = value;
			}
		}
		// flags 
		bool IParameterExchange.Invalid
		{
			get
			{
				return IsParameterFlag(TParameterFlags.pfInvalid);
			}
			set
			{
				SetParameterFlag(TParameterFlags.pfInvalid, value);
			}
		}
		bool IParameterExchange.Modified
		{
			get
			{
				return IsParameterFlag(TParameterFlags.pfModified);
			}
			set
			{
				SetParameterFlag(TParameterFlags.pfModified, value);
			}
		}
		bool IParameterExchange.Readable
		{
			get
			{
				// Example: an argument with ID "P;_PARAMETER;x" reads tiReadable from the tree
				// item flags, while one with ID "A" reads pfReadable.
				if (m_IsTreeItem) return IsTreeItemFlag(TTreeItemFlags.tiReadable);
				return IsParameterFlag(TParameterFlags.pfReadable);
			}
			set
			{
				if (m_IsTreeItem) SetTreeItemFlag(TTreeItemFlags.tiReadable, value);
				else SetParameterFlag(TParameterFlags.pfReadable, value);
			}
		}
		bool IParameterExchange.Writeable
		{
			get
			{
				if (m_IsTreeItem) return IsTreeItemFlag(TTreeItemFlags.tiWriteable);
				return IsParameterFlag(TParameterFlags.pfWriteable);
			}
			set
			{
				if (m_IsTreeItem) SetTreeItemFlag(TTreeItemFlags.tiWriteable, value);
				else SetParameterFlag(TParameterFlags.pfWriteable, value);
			}
		}
		bool IParameterExchange.NonPersistent
		{
			get
			{
				return IsParameterFlag(TParameterFlags.pfNonPersistent);
			}
			set
			{
				SetParameterFlag(TParameterFlags.pfNonPersistent, value);
			}
		}
		bool IParameterExchange.Visible
		{
			get
			{
				if (m_IsTreeItem) return IsTreeItemFlag(TTreeItemFlags.tiVisible);
				return IsParameterFlag(TParameterFlags.pfVisible);
			}
			set
			{
				if (m_IsTreeItem) SetTreeItemFlag(TTreeItemFlags.tiVisible, value);
				else SetParameterFlag(TParameterFlags.pfVisible, value);
			}
		}
		bool IParameterExchange.Locked
		{
			get
			{
				if (m_IsTreeItem) return IsTreeItemFlag(TTreeItemFlags.tiLocked);
				return IsParameterFlag(TParameterFlags.pfLocked);
			}
			set
			{
				if (m_IsTreeItem) SetTreeItemFlag(TTreeItemFlags.tiLocked, value);
				else SetParameterFlag(TParameterFlags.pfLocked, value);
			}
		}

		#endregion
		#region public members
		#endregion		
		#region protected members
		#endregion
	}
}
