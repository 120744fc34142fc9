/*
 * Builds and hands out the trend control for a DTM private function, keeping one shared
 * CDtmTrendClass in a static field. GetTrendControl fills a synthetic argument set through
 * TestData and builds the class in plain-curve mode. SetCurves and SetXYCurves build it from the
 * caller's arguments instead, with the XY flag false or true. Every static entry point replaces
 * the shared instance and returns its Control, while the three instance methods return false
 * without doing anything.
 */
using System;
using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Core;
using RENLENIX.PrivateFunction.Trending.Trend;

public class CDtmTrend
{
	/// <summary>
	/// Shared by all static entry points: each of them overwrites it, so only the most recently
	/// built trend stays reachable here.
	/// </summary>
	static RENLENIX.PrivateFunction.Trending.Trend.CDtmTrendClass m_DtmTrendClass = null;

	private static void TestData()
	{
		int nCurveCount = 4;
		int nCurveParamCount = System.Enum.GetValues(typeof(RENLENIX.PrivateFunction.Trending.Core.CRawDatas.eCurveParams)).Length;
		int nCurveStartCount = System.Enum.GetValues(typeof(RENLENIX.PrivateFunction.Trending.Core.CRawDatas.eDTMParams)).Length;
		// Layout is eDTMParams-count header slots, then one eCurveParams-sized block per curve;
		// with H header slots and P per-curve slots, curve i's block starts at H + i*P.
		CTestParameter[] param = new CTestParameter[nCurveParamCount * nCurveCount + nCurveStartCount];

		CTestEnv env = new CTestEnv();
		
		param[0] = new CTestParameter("ID");
		param[0].IntValue = 4711;

		int offs = 0;
		for (int i = 0; i < nCurveCount; i++) 
		{
			// Field position inside a curve's block is the added constant, e.g. for curve 1 the
			// min data range lands at H + P + 0 and the value name at H + P + 8.
			offs = (nCurveStartCount + i * nCurveParamCount) + 0;
			param[offs] = new CTestParameter("min data range");
			param[offs].DoubleValue = -500;

			offs = (nCurveStartCount + i * nCurveParamCount) + 1;
			param[offs] = new CTestParameter("max data range");
			param[offs].DoubleValue = 500;

			offs = (nCurveStartCount + i * nCurveParamCount) + 2;
			param[offs] = new CTestParameter("min act range");
			param[offs].DoubleValue = -100;

			offs = (nCurveStartCount + i * nCurveParamCount) + 3;
			param[offs] = new CTestParameter("max act range");
			param[offs].DoubleValue = 100;

			offs = (nCurveStartCount + i * nCurveParamCount) + 4;
			param[offs] = new CTestParameter("min aux range");
			param[offs].DoubleValue = 0;

			offs = (nCurveStartCount + i * nCurveParamCount) + 5;
			param[offs] = new CTestParameter("max aux range");
			param[offs].DoubleValue = 50;

			offs = (nCurveStartCount + i * nCurveParamCount) + 8;
			param[offs] = new CTestParameter("Value" + i);
			// Curve 2 gets unit "L", all other curves "mA".
			if(i == 2)
				param[offs].Unit = "L";
			else
				param[offs].Unit = "mA";
		}

		CTestEnv Env = new CTestEnv();
		Env.Language = "deu";

		// false selects plain-curve mode, as in SetCurves.
		m_DtmTrendClass = new CDtmTrendClass(param, Env, false);

	}

	public static IExternGUIControl GetTrendControl()
    { 
		// Each call rebuilds the test data and the trend class, discarding any instance made
		// earlier.
		TestData();
		// Return control
		return m_DtmTrendClass.Control;
	}

	public bool UpdateTrend(IFunctionArgument[] a_args, IAppEnvironment a_env)
	{
		return false;
	}

	public bool InitTrendControl(IFunctionArgument[] a_args, IAppEnvironment a_env)
	{
		return false;
	}

	public bool StartMeasurement(IFunctionArgument[] a_args, IAppEnvironment a_env)
	{
		return false;
	}

	public static IExternGUIControl SetCurves(IFunctionArgument[] a_args, IAppEnvironment a_env)
	{
		// Replaces the shared instance, so a later GetTrendControl or SetXYCurves call discards
		// this one.
		m_DtmTrendClass = new CDtmTrendClass(a_args, a_env, false);
		return m_DtmTrendClass.Control;
	}

	public static IExternGUIControl SetXYCurves(IFunctionArgument[] a_args, IAppEnvironment a_env)
	{
		m_DtmTrendClass = new CDtmTrendClass(a_args, a_env, true);
		return m_DtmTrendClass.Control;
	}
}
