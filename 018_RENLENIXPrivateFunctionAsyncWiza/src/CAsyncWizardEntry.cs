using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// Entry points of the step wizard named in the function table of the device database
	/// </summary>
	public class CAsyncWizardEntry
	{
		/// <summary>
		/// Step wizard running a user method (arguments: see CMethodWizardParameterData)
		/// </summary>
		public static IExternGUIControl InitMethodWizard( IFunctionArgument[] a_args, IAppEnvironment a_env )
		{
			return new ctl_MethodWizard( a_args, a_env, false );
		}

		/// <summary>
		/// Step wizard whose last parameter argument holds the command 48 response
		/// </summary>
		public static IExternGUIControl InitMethodWizardCmd048( IFunctionArgument[] a_args, IAppEnvironment a_env )
		{
			return new ctl_MethodWizard( a_args, a_env, true );
		}
	}
}
