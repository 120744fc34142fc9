namespace RENLENIX.PrivateFunction.AsyncWizard
{
	public struct MethodEnvironment
	{
		public IMethodAction MethodAction;
		public IMethodNavigation MethodNavigation;
		public IMethodGUI MethodGUI;
		public IMethodDataModel MethodDataModel;
		public IHCFDDBuiltin HCFDDBuiltin;
	}
	/// <summary>
	/// Interface of method implementation
	/// </summary>
	public interface IUserMethod
	{
		/// <summary>
		/// Gets title name of this method, according to specified language.
		/// </summary>
		/// <returns>Title of this MethodWizard method.</returns>
		string GetFunctionTitle(int aFunctionId, MethodEnvironment aMethodEnv);
	
		/// <summary>
		/// Gets the name of this method.
		/// </summary>
		/// <returns>Name of this MethodWizard method.</returns>
		string GetMethodName(int aFunctionId);
	}
}
