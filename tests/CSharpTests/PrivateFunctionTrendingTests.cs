using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;

using AxTalneFen;
using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Trending.Trend;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The trend private functions of 024 (trend, XY trend) and their cyclic reading.
    /// </summary>
    public partial class PrivateFunctionTests
    {
        #region 024 trend
        [Fact]
        public void TrendReadsCyclicallyAndAddsPointsToItsCurves()
        {
            TestCommunication device = new TestCommunication();
            device.Values["PV"] = "42.5";
            device.Values["SV"] = "7.25";
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            env.Communication = device;
            TestArgument pv = DeviceValue("PV", "PV", "0", "bar");
            TestArgument sv = DeviceValue("SV", "SV", "0", "°C");

            IExternGUIControl trend = CDtmTrend.SetCurves(TrendArguments(1, pv, sv), env);
            Assert.IsType<ctl_DtmTrend>(trend);
            using (Form form = Show(trend))
            {
                AxDtmTrendViewer31 viewer = ((ctl_DtmTrend)trend).TrendViewer;
                TalneFen.TVData pvData = (TalneFen.TVData)((TalneFen.TVCurve)viewer.get_Curve(0)).Data;
                TalneFen.TVData svData = (TalneFen.TVData)((TalneFen.TVCurve)viewer.get_Curve(1)).Data;

                ((ctl_DtmTrend)trend).SetCyclicRefresh(true);
                Assert.True(WaitFor(() => pvData.GetYDataCount() >= 2 && svData.GetYDataCount() >= 2, 8000));
                Assert.Equal(42.5, pv.DoubleValue);
                Assert.Equal(42.5, pvData.yValue, 6);
                Assert.Equal(7.25, svData.yValue, 6);

                device.Values["PV"] = "50";
                Assert.True(WaitFor(() => pvData.yValue == 50.0, 4000));

                ((ctl_DtmTrend)trend).SetCyclicRefresh(false);
                Application.DoEvents();
                int reads = device.ReadGroups;
                Thread.Sleep(1500);
                Application.DoEvents();
                Assert.InRange(device.ReadGroups, reads, reads + 1);
                trend.Close();
            }
            Assert.Empty(env.Messages);
        }

        [Fact]
        public void XYTrendPlotsItsCurvesOverTheFirstValue()
        {
            TestCommunication device = new TestCommunication();
            device.Values["X"] = "3";
            device.Values["Y"] = "4";
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            env.Communication = device;
            TestArgument x = DeviceValue("X", "X", "0", "mA");
            TestArgument y = DeviceValue("Y", "Y", "0", "bar");

            IExternGUIControl trend = CDtmTrend.SetXYCurves(TrendArguments(2, x, y), env);
            Assert.IsType<ctl_DtmTrend>(trend);
            using (Form form = Show(trend))
            {
                AxDtmTrendViewer31 viewer = ((ctl_DtmTrend)trend).TrendViewer;
                TalneFen.TVData data = (TalneFen.TVData)((TalneFen.TVCurve)viewer.get_Curve(0)).Data;
                Assert.Equal(0, ((TalneFen.TVCurve)viewer.get_Curve(1)).Visible);

                ((ctl_DtmTrend)trend).SetCyclicRefresh(true);
                Assert.True(WaitFor(() => data.GetYDataCount() >= 1, 8000));
                Assert.Equal(3.0, data.xValue, 6);
                Assert.Equal(4.0, data.yValue, 6);
                ((ctl_DtmTrend)trend).SetCyclicRefresh(false);
                trend.Close();
            }
            Assert.Empty(env.Messages);
        }

        [Fact]
        public void CyclicReadIsNotRepeatedWhileOneIsPendingAndAnErrorAnswerEndsIt()
        {
            TestCommunication device = new TestCommunication();
            device.Answer = false;
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            env.Communication = device;
            TestArgument pv = DeviceValue("PV", "PV", "0", "bar");
            TestArgument missing = DeviceValue("QV", "QV", "0", "bar");
            IFunctionArgument[] args = { pv, missing };

            CCommunication comm = new CCommunication(args, env);
            List<IFunctionArgument[]> done = new List<IFunctionArgument[]>();
            comm.ReadAsyncDone += delegate(IFunctionArgument[] a) { lock (done) done.Add(a); };
            Assert.Same(device, comm.Communication);
            Assert.Equal(CCommunication.eState.STATE_RUNNING, comm.State);

            comm.ReadFromDevice(args);
            comm.ReadFromDevice(args);
            Assert.Equal(1, device.ReadGroups);           // the first read is still pending

            comm.StopComModul(env);
            Assert.Equal(1, device.Aborts);
            Assert.Null(comm.Communication);

            device.Answer = true;
            device.Values["PV"] = "1.5";
            comm.StartComModul(args, env);
            comm.ReadFromDevice(args);
            Assert.True(WaitFor(() => { lock (done) return done.Count == 1; }, 4000));
            Assert.Equal(1.5, pv.DoubleValue);
            Assert.Equal(TParameterFlags.ERR, missing.ParameterFlags & TParameterFlags.ERR);
            Assert.Equal(0, (int)(pv.ParameterFlags & TParameterFlags.ERR));
            comm.Dispose();
        }
        #endregion

    }
}
