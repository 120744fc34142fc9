using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Trending.BarCharts;

/// <summary>
/// Entry point of the bar charts private function.
/// </summary>
public class CBarCharts
{
	static CBarChartsClass m_BarChartsClass = null;

	public static IExternGUIControl SetBarCharts(IFunctionArgument[] a_args, IAppEnvironment a_env)
	{
		m_BarChartsClass = new CBarChartsClass(a_args, a_env);
		return m_BarChartsClass.Control;
	}
}
