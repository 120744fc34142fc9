/*
 * Process group type that CMirror.CreateGroup returns. SelfClone copies through the protected
 * constructor, which hands the source to the base class.
 */
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Mirror
{
	public class CGroup : CProcessGroup
	{
		public CGroup() : base()
		{
		}

		protected CGroup( CGroup group ) : base( group )
		{
		}

		#region ICloneSource implementation
		public override ICloneSource SelfClone( ICloneProvider provider )
		{
			return new CGroup( this );
		}
		#endregion
	}
}
