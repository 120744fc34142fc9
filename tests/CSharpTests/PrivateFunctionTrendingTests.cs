/*
 * Tests the trend and XY trend private functions, which are opened by navigation node id on a
 * simulated DTM, and the cyclic-read rule of CCommunication. The first two tests set device
 * values, open a node and show its control in a form. They switch cyclic refresh on, poll the
 * curve data of the TrendViewer until points arrive, then switch refresh off and close the
 * function. The third test drives CCommunication directly through a TestCommunication double. That
 * double counts group reads and aborts and answers only when told to.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

using AxTalneFen;
using MIDETRA.DTM.Model.DataModel;
using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Archive;
using RENLENIX.PrivateFunction.Trending.Core;
using RENLENIX.PrivateFunction.Trending.Trend;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The trend private functions of 024 (trend, XY trend), opened through the navigation nodes
    /// of the shipped device database, reading cyclically through the DTM's data server; and
    /// the rule of their cyclic reading.
    /// </summary>
    public partial class PrivateFunctionTests
    {
        #region 024 trend
        /// <summary>
        /// Curve 0 is expected to follow PV and curve 1 LOOP_CURRENT, since their last values are
        /// checked against 42.5 and 12.0.
        /// </summary>
        [Fact]
        public void TrendOfTheNavigationReadsTheDeviceCyclicallyAndAddsPoints()
        {
            DtmOnTheDataServer dtm = new DtmOnTheDataServer();
            dtm.Device.SetValue("PV", 42.5);
            dtm.Device.SetValue("LOOP_CURRENT", 12.0);

            CExternalControl trend = dtm.Open("21");
            ctl_DtmTrend control = Assert.IsType<ctl_DtmTrend>(trend.FormControl);
            using (Form form = Show(trend.FormControl))
            {
                // The data objects are taken once, before refresh starts, and the waits below poll
                // these same objects.
                TalneFen.TVData pvData = (TalneFen.TVData)((TalneFen.TVCurve)control.TrendViewer.get_Curve(0)).Data;
                TalneFen.TVData currentData = (TalneFen.TVData)((TalneFen.TVCurve)control.TrendViewer.get_Curve(1)).Data;

                // Two points per curve means at least two cycles have run, with up to 10 s allowed
                // for both curves.
                control.SetCyclicRefresh(true);
                Assert.True(WaitFor(() => pvData.GetYDataCount() >= 2 && currentData.GetYDataCount() >= 2, 10000));
                Assert.Equal(42.5, pvData.yValue, 6);
                Assert.Equal(12.0, currentData.yValue, 6);

                // The new PV must reach yValue within 5 s, so each cycle reads the device again
                // instead of keeping the first answer.
                dtm.Device.SetValue("PV", 50.0);
                Assert.True(WaitFor(() => pvData.yValue == 50.0, 5000));
                // Refresh is off from here, which keeps the point count of curve 1 fixed for the
                // line count compared with the CSV below.
                control.SetCyclicRefresh(false);

                // a cycle time beyond 32767 typed into the tool bar's box is refused on leaving it
                ctl_CycleTime cycle = Find<ctl_CycleTime>(control, null);
                ComboBox box = Find<ComboBox>(cycle, null);
                string cycleTime = box.Text;
                int changes = 0;
                cycle.ComboBoxValueChanged += delegate { changes++; };
                box.Text = "40000";
                // The leave handler is private, so it is invoked through reflection with the box
                // as sender, as the Leave event would pass it.
                typeof(ctl_CycleTime).GetMethod("m_CBoxCycle_Leave", BindingFlags.NonPublic | BindingFlags.Instance)
                    .Invoke(cycle, new object[] { box, EventArgs.Empty });
                Assert.Equal(cycleTime, box.Text);
                Assert.Equal(0, changes);

                // "Archive all" writes the buffered points of an archived curve after one not archived
                string csv = Path.Combine(Path.GetTempPath(), "archive-" + Guid.NewGuid().ToString("N") + ".csv");
                // The delegate edits the CSV setting values that ArchiveAppPath writes, pointing
                // the archive path at a temp file whose Guid name keeps test runs apart.
                string appPath = ArchiveAppPath(CArchive.eArchive.eCVS, delegate(string[] values)
                {
                    values[(int)CDBSettingCvs.eSettingCSVData.eArchivePath] = csv;
                });
                // Only curve 1 is marked for archiving, so the exported rows hold the loop current
                // values and none of curve 0.
                control.GetCurveClass(0).Archive = false;
                control.GetCurveClass(1).Archive = true;
                control.InitArchiveCtrl(1, appPath);
                ClickToolBar(Find<ctl_Archive>(control, null), ctl_Archive.eButtonsPosition.eArchiveAllPos);
                string[] lines = File.ReadAllLines(csv);
                // One header line plus one line per buffered point of curve 1, and the first data
                // line carries the value 12 followed by ";0".
                Assert.Equal(1 + currentData.GetYDataCount(), lines.Length);
                Assert.EndsWith(";12;0", lines[1]);
                // Close must succeed before the CSV file and the settings directory are removed.
                Assert.True(trend.Close());
                File.Delete(csv);
                Directory.Delete(appPath, true);
            }
        }

        [Fact]
        public void XYTrendOfTheNavigationPlotsThePrimaryValueOverTheLoopCurrent()
        {
            DtmOnTheDataServer dtm = new DtmOnTheDataServer();
            dtm.Device.SetValue("PV", 4.0);
            dtm.Device.SetValue("LOOP_CURRENT", 3.0);

            CExternalControl trend = dtm.Open("22");
            ctl_DtmTrend control = Assert.IsType<ctl_DtmTrend>(trend.FormControl);
            using (Form form = Show(trend.FormControl))
            {
                TalneFen.TVData data = (TalneFen.TVData)((TalneFen.TVCurve)control.TrendViewer.get_Curve(0)).Data;
                // Curve 1 is hidden (Visible is 0), so only curve 0 carries the XY pairs.
                Assert.Equal(0, ((TalneFen.TVCurve)control.TrendViewer.get_Curve(1)).Visible);

                control.SetCyclicRefresh(true);
                Assert.True(WaitFor(() => data.GetYDataCount() >= 1, 10000));
                // X is the loop current (3.0) and Y the primary value (4.0).
                Assert.Equal(3.0, data.xValue, 6);
                Assert.Equal(4.0, data.yValue, 6);
                control.SetCyclicRefresh(false);
                Assert.True(trend.Close());
            }
        }

        [Fact]
        public void CyclicReadIsNotRepeatedWhileOneIsPendingAndAnErrorAnswerEndsIt()
        {
            TestCommunication device = new TestCommunication();
            // With Answer false the double leaves each group read pending, which lets the test
            // issue a second read while the first is open.
            device.Answer = false;
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            env.Communication = device;
            // QV gets no entry in device.Values, so its read is expected to come back with an
            // error while PV succeeds.
            TestArgument pv = DeviceValue("PV", "PV", "0", "bar");
            TestArgument missing = DeviceValue("QV", "QV", "0", "bar");
            IFunctionArgument[] args = { pv, missing };

            CCommunication comm = new CCommunication(args, env);
            List<IFunctionArgument[]> done = new List<IFunctionArgument[]>();
            // The handler and the wait below both lock done, because the event may be raised on a
            // thread other than the test's.
            comm.ReadAsyncDone += delegate(IFunctionArgument[] a) { lock (done) done.Add(a); };
            Assert.Same(device, comm.Communication);
            Assert.Equal(CCommunication.eState.STATE_RUNNING, comm.State);

            comm.ReadFromDevice(args);
            // This second call comes while the first read is pending, and ReadGroups staying at 1
            // shows it is not sent again.
            comm.ReadFromDevice(args);
            Assert.Equal(1, device.ReadGroups);           // the first read is still pending

            // Stopping aborts the pending read once and drops the communication reference.
            comm.StopComModul(env);
            Assert.Equal(1, device.Aborts);
            Assert.Null(comm.Communication);

            device.Answer = true;
            device.Values["PV"] = "1.5";
            // After a restart with answers on, one read must raise ReadAsyncDone exactly once
            // within 4 s.
            comm.StartComModul(args, env);
            comm.ReadFromDevice(args);
            Assert.True(WaitFor(() => { lock (done) return done.Count == 1; }, 4000));
            Assert.Equal(1.5, pv.DoubleValue);
            // The read ends even though one argument failed: only QV carries ERR, while PV gets
            // 1.5 and no ERR flag.
            Assert.Equal(TParameterFlags.ERR, missing.ParameterFlags & TParameterFlags.ERR);
            Assert.Equal(0, (int)(pv.ParameterFlags & TParameterFlags.ERR));
            comm.Dispose();
        }
        #endregion

    }
}
