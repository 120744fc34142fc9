/*
 * Runs a static call, disposes it, and returns its result.
 */
namespace RENLENIX.PrivateFunction.Mirror
{
	public class CStaticControlCaller
	{
		public static bool Execute(IStaticCall staticCall)
		{
			bool result = staticCall.Execute();
			staticCall.Dispose();
			return result;
		}
	}
}
