/*
 * Holds one dialog function call as a process order. UnpackTransArgs takes the function id and
 * argument array from the transaction arguments, and ReleaseTransArgs clears them. ReturnValue and
 * Action carry the outcome back to the caller.
 */
using System;
using System.Windows.Forms;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Mirror
{	
	public class CDialogOrder : CVirtualOrder
	{
		private string m_FunctionId = string.Empty;
		private IOperationArgument[] m_FunctionArgs = null;
		private CVariantValue m_Value = null;
		private eDialogAction m_Action = eDialogAction.Ok;

		public CDialogOrder( int tagCount ) : base( tagCount )
		{
		}

		protected CDialogOrder( CDialogOrder order ) : base( order )
		{
		}

		/// <summary>
		/// Expects transArgs[0] to be a string and transArgs[1] an IOperationArgument array. A
		/// shorter array or other types make the casts throw.
		/// </summary>
		protected override void UnpackTransArgs( object[] transArgs )
		{
			m_FunctionId = (string)transArgs[0];
			m_FunctionArgs = (IOperationArgument[])transArgs[1];
		}
		/// <summary>
		/// Only the function data is reset here; ReturnValue and Action keep whatever was last set.
		/// </summary>
		protected override void ReleaseTransArgs()
		{
			m_FunctionId = string.Empty;
			m_FunctionArgs = null;
		}

		public string FunctionId
		{
			get
			{
				return m_FunctionId;
			}
		}

		public IOperationArgument[] FunctionArgs
		{
			get
			{
				return m_FunctionArgs;
			}
		}

		public CVariantValue ReturnValue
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

		public eDialogAction Action
		{
			get
			{
				return m_Action;
			}
			set
			{
				m_Action = value;
			}
		}

		#region ICloneSource implementation
		/// <summary>
		/// The copy constructor only passes the source to the base, so the clone starts with an
		/// empty id, null arguments, a null value and the Ok action.
		/// </summary>
		public override CProcessOrder CloneEmpty()
		{
			return new CDialogOrder( this );
		}
		#endregion
	}
}
