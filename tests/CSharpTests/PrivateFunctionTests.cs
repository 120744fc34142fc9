/*
 * Opens private functions the way the DTM and its GUI do and checks what their screens show and
 * what they return. TestArgument, ReadItem, TestCommunication and TestEnvironment stand in for the
 * frame's arguments, read answers, device communication and application environment.
 * DtmOnTheDataServer builds a whole DTM on a simulated HART device, reads groups from it and opens
 * navigation screens. Functions are loaded by their ID from the shipped function table, which
 * ShippedAppPath finds on disk, and shown controls are driven with Show, Find and WaitFor.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Xml;

using AxTalneFen;
using Jigfdt.Fdt100;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.Model.DataModel;
using MIDETRA.DTM.GUI.Interface.Remoting;
using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Core;
using RENLENIX.PrivateFunction.Trending.BarCharts;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The private functions of 019 (about, display image, intro document, unit conversion)
    /// and 022 (bar charts), opened from their rows of the shipped function table (016
    /// XMLData/DTMDataModel.xml), the screens through the navigation nodes that name them, on the
    /// DTM's data server and its HART device; the trend (024) follows in
    /// PrivateFunctionTrendingTests.cs.
    /// </summary>
    public partial class PrivateFunctionTests
    {
        #region environment, arguments and communication
        /// <summary>
        /// Keeps its value as text; the number properties parse and write that text with the
        /// invariant culture.
        /// </summary>
        private class TestArgument : IFunctionArgument
        {
            private string m_Value = string.Empty;
            public TestArgument(string aName, string aValue) { Name = aName; m_Value = aValue; }
            public string Comment { get { return string.Empty; } }
            public string CommunicationItem { get; set; }
            public TDataSource DataSource { get; set; }
            public string DefaultValue { get { return string.Empty; } }
            public TDirectoryFlags DirectoryFlags { get; set; }
            public double DoubleValue
            {
                // Text that is not a number reads as 0.0, so "abc" gives 0.0 while "1e3" gives
                // 1000.
                get { double d; return double.TryParse(m_Value, NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? d : 0.0; }
                // The "R" format round-trips, so 273.15 is stored as "273.15" and reads back
                // unchanged.
                set { m_Value = value.ToString("R", CultureInfo.InvariantCulture); }
            }
            public string ErrorMessage { get; set; }
            public object GetObjectFromToken(string a_strToken) { return null; }
            public int IconIndex { get; set; }
            public string ID { get { return Name; } }
            /// <summary>
            /// Truncates toward zero through DoubleValue: "2.7" gives 2, "-2.7" gives -2,
            /// non-numeric text 0.
            /// </summary>
            public int IntValue { get { return (int)DoubleValue; } set { m_Value = value.ToString(CultureInfo.InvariantCulture); } }
            public string Name { get; private set; }
            public TParameterFlags ParameterFlags { get; set; }
            /// <summary>
            /// Empty unless a test sets a range such as "0..9".
            /// </summary>
            public string Range { get; set; } = string.Empty;
            public TSeparatorFlags SeparatorFlags { get; set; }
            public string ShortName { get { return Name; } }
            public TTreeItemFlags TreeItemFlags { get; set; }
            public string Unit { get; set; }
            public string Value { get { return m_Value; } set { m_Value = value; } }
        }

        private class ReadItem : IReadItemEventArgs
        {
            public ReadItem(string aItem, string aValue, int aStatus) { Item = aItem; Value = aValue; CommunicationStatus = aStatus; }
            public string Item { get; private set; }
            /// <summary>
            /// Empty for read answers; WriteCommunication sets a one-element array holding its
            /// WriteResponseCode.
            /// </summary>
            public int[] ResponseCode { get; set; } = new int[0];
            public TResponseCodeClass ResponseCodeClass { get { return TResponseCodeClass.Neutral; } }
            public string ResponseCodeText { get { return string.Empty; } }
            public int CommunicationStatus { get; private set; }
            public int DeviceStatus { get { return 0; } }
            public string Value { get; private set; }
            /// <summary>
            /// Parsed on each call; error answers carry "0", so they parse too, while other
            /// non-numeric text would throw.
            /// </summary>
            public double DoubleValue { get { return double.Parse(Value, CultureInfo.InvariantCulture); } }
            public int IntValue { get { return (int)DoubleValue; } }
        }

        /// <summary>
        /// A device behind the communication: reads are answered later, on another thread, from
        /// the values it keeps; an item it does not know is answered with a communication error.
        /// </summary>
        private class TestCommunication : ICommunication
        {
            public readonly Dictionary<string, string> Values = new Dictionary<string, string>();
            /// <summary>
            /// Incremented for every group request, including single reads forwarded here, even
            /// when Answer is false.
            /// </summary>
            public int ReadGroups;
            public int Aborts;
            /// <summary>
            /// When false, requests are counted but never answered, so a reader is left waiting.
            /// </summary>
            public bool Answer = true;
            public event CommunicationResultEventHandler ErrorAsyncEvent;
            public event ReadResultEventHandler ReadAsyncEvent;
            /// <summary>
            /// Subscriptions are dropped, so this device never answers a write.
            /// </summary>
            public event CommunicationResultEventHandler WriteAsyncEvent { add { } remove { } }
            public void abortAllAsync() { Interlocked.Increment(ref Aborts); }
            public Control invokeControl { get; set; }
            public bool openConnection(TValidateType anValidate) { return true; }
            public void closeConnection() { }
            /// <summary>
            /// Single reads and the overloads taking p and v all end in readAsyncGroup; p and v are
            /// ignored.
            /// </summary>
            public void readAsync(string a_strItem) { readAsyncGroup(new string[] { a_strItem }); }
            public void readAsync(string[] p, string[] v, string a_strItem) { readAsync(a_strItem); }
            public void readAsyncGroup(string[] p, string[] v, string[] a_strItems) { readAsyncGroup(a_strItems); }
            public void readAsyncGroup(string[] a_strItems)
            {
                Interlocked.Increment(ref ReadGroups);
                if (!Answer)
                    return;
                // Answers on a thread-pool thread after about 20 ms, so callers see them after the
                // call returns and off the GUI thread, unlike WriteCommunication.
                ThreadPool.QueueUserWorkItem(delegate
                {
                    Thread.Sleep(20);
                    foreach (string item in a_strItems)
                    {
                        string value;
                        // Read under a lock on Values, as one answer may run while another worker
                        // or the test thread uses the dictionary.
                        lock (Values)
                        {
                            if (!Values.TryGetValue(item, out value))
                                value = null;
                        }
                        // An unknown item is answered through ErrorAsyncEvent with value "0" and
                        // status 1, each item of a group on its own.
                        if (value == null)
                        {
                            // Handlers are copied before the null check, so an unsubscribe on
                            // another thread between check and call does not fail.
                            CommunicationResultEventHandler error = ErrorAsyncEvent;
                            if (error != null) error(new ReadItem(item, "0", 1));
                        }
                        else
                        {
                            ReadResultEventHandler read = ReadAsyncEvent;
                            if (read != null) read(new ReadItem(item, value, 0));
                        }
                    }
                });
            }
            public void writeAsync(string a_strItem, string a_strValue) { }
            public void writeAsyncGroup(string[] a_strItems, string[] a_strValues) { }
            public void readCompleteDeviceAsync(ProgressDelegate a_ProgressDelegate) { }
            public void writeCompleteDeviceAsync(ProgressDelegate a_ProgressDelegate) { }
        }

        private class TestEnvironment : IAppEnvironment
        {
            /// <summary>
            /// Each ShowMessage text in call order, added under a lock since messages may come from
            /// worker threads.
            /// </summary>
            public readonly List<string> Messages = new List<string>();
            public TestEnvironment(string aAppPath) { AppPath = aAppPath; Language = "eng"; }
            public string AppPath { get; set; }
            public string AppropriateGuiLabel { get { return "Generic HART"; } }
            public IApplicationRemoteControl ApplicationRemoteControl { get { return null; } }
            public ICommunication Communication { get; set; }
            public TCurrentAction CurrentAction { get; set; }
            public object GetObjectFromToken(string a_strToken) { return null; }
            /// <summary>
            /// Every configuration lookup gets the caller's default back.
            /// </summary>
            public object GetConfigValue(string astrKey, object aDefaultValue) { return aDefaultValue; }
            public string Language { get; set; }
            public TOperationPhase OperationPhase { get { return TOperationPhase.opNone; } }
            public bool PrivateDialogEnabled { get { return true; } }
            public DialogResult ShowMessage(string a_strMessage, string a_strCaption, MessageBoxButtons a_buttons,
                MessageBoxIcon a_Icon, MessageBoxDefaultButton a_defaultButton)
            {
                lock (Messages) Messages.Add(a_strMessage);
                // Answers OK without showing anything, so a test never blocks on a message box.
                return DialogResult.OK;
            }
            public string SystemTag { get { return string.Empty; } }
            public int UserLevel { get { return 0; } }
            public string VersionInformationName { get { return "Generic HART"; } }
        }

        /// <summary>
        /// The folder that holds the shipped XMLData (016), found upwards from the test assembly.
        /// </summary>
        private static string ShippedAppPath()
        {
            // Starts at the test assembly's folder and walks up to the root, returning the named
            // folder of the first ancestor where it contains XMLData; none at any level throws
            // DirectoryNotFoundException.
            DirectoryInfo dir = new DirectoryInfo(Path.GetDirectoryName(typeof(PrivateFunctionTests).Assembly.Location));
            for (; dir != null; dir = dir.Parent)
            {
                string candidate = Path.Combine(dir.FullName, "016_PrinovelGenericHART");
                if (Directory.Exists(Path.Combine(candidate, "XMLData")))
                    return candidate;
            }
            throw new DirectoryNotFoundException("016_PrinovelGenericHART/XMLData");
        }

        private static TestArgument DeviceValue(string aName, string aItem, string aValue, string aUnit)
        {
            TestArgument arg = new TestArgument(aName, aValue);
            arg.CommunicationItem = aItem;
            // Readable and sourced from the device, with the given unit; unlike MethodArguments,
            // name and communication item may differ.
            arg.ParameterFlags = TParameterFlags.pfReadable;
            arg.DataSource = TDataSource.parDevice;
            arg.Unit = aUnit;
            return arg;
        }

        /// <summary>The control of a private function in a shown window.</summary>
        private static Form Show(Control aControl)
        {
            // 800 by 600 with the control docked to fill it; DoEvents lets handles be created and
            // layout run before the test looks. The caller closes the form.
            Form form = new Form();
            form.Size = new Size(800, 600);
            aControl.Dock = DockStyle.Fill;
            form.Controls.Add(aControl);
            form.Show();
            Application.DoEvents();
            return form;
        }

        /// <summary>
        /// Polls every 10 ms and pumps messages between polls, so BeginInvoke answers and GUI
        /// updates run while waiting; a condition already true returns at once. With 5000 ms that
        /// is at most about 500 polls before it gives up with false.
        /// </summary>
        private static bool WaitFor(Func<bool> aCondition, int aMilliseconds)
        {
            DateTime end = DateTime.Now.AddMilliseconds(aMilliseconds);
            while (!aCondition())
            {
                if (DateTime.Now > end)
                    return false;
                Application.DoEvents();
                Thread.Sleep(10);
            }
            return true;
        }

        /// <summary>
        /// Depth-first in Controls order: a child is tested before its own descendants and the
        /// first match wins. A null name matches any control of type T; no match gives null.
        /// </summary>
        private static T Find<T>(Control aParent, string aName) where T : Control
        {
            foreach (Control child in aParent.Controls)
            {
                if ((child is T) && ((aName == null) || (child.Name == aName)))
                    return (T)child;
                T found = Find<T>(child, aName);
                if (found != null)
                    return found;
            }
            return null;
        }

        /// <summary>
        /// The DTM (016) on the framework's data server, below the licence gate, connected through
        /// the HART channel to a device that answers the shipped command database.
        /// </summary>
        private sealed class DtmOnTheDataServer : RENLENIX.PrinovelGenericHART.CDtmMain
        {
            /// <summary>
            /// The simulated device, loaded from the shipped command database, whose values tests
            /// set before reading them through the DTM.
            /// </summary>
            public readonly HartChannel.CHartDevice Device;

            public DtmOnTheDataServer()
            {
                // Created first so SetCommunication below can give the channel this device.
                Device = new HartChannel.CHartDevice(Path.Combine(ShippedAppPath(), "XMLData", "DTMCommands.xml"));
                // The FDT calls in the order a frame makes them: environment, configuration with a
                // user level, language, then InitNew and communication; each must succeed.
                IDtm dtm = this;
                Assert.True(dtm.Environment("DTM_1", new DtmTests.TestContainer()));
                Assert.True(dtm.Config("<FDT><UserInformation userLevel=\"planningEngineer\" name=\"Tester\"/></FDT>"));
                Assert.True(dtm.SetLanguage(1033));
                XmlDocument information = new XmlDocument();
                // InitNew is given the fdt:DtmDeviceType element from the DTM's own
                // GetInformation, wrapped in an FDT root that declares the fdt namespace.
                information.LoadXml(dtm.GetInformation(string.Empty));
                XmlNamespaceManager fdt = new XmlNamespaceManager(information.NameTable);
                fdt.AddNamespace("fdt", "x-schema:FDTDataTypesSchema.xml");
                Assert.True(dtm.InitNew("<FDT xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">" + information.SelectSingleNode("//fdt:DtmDeviceType", fdt).OuterXml + "</FDT>"));
                Assert.True(dtm.SetCommunication(new HartChannel.CHartChannel(Device)));
            }

            protected override CDtmServer CreateServer(CRTContext rtContext)
            {
                return new CDtmServer(rtContext);
            }

            /// <summary>The environment of the data server, whose communication it is.</summary>
            public IAppEnvironment DataServerEnvironment
            {
                // Taken from navigation group "1" of the data server's mirror.
                get { return (IAppEnvironment)((IGUIDataServer)DataServer).Mirror.GetGroup("1").Environment; }
            }

            /// <summary>A row of the shipped function table, loaded as the data model loads it.</summary>
            public static CPrivateFunction Function(string aId, TypeCode aReturnType)
            {
                // Loads the function table from disk on each call and picks the _FUNCTION row
                // whose ID column equals aId.
                XmlDocument database = new XmlDocument();
                database.Load(Path.Combine(Path.Combine(ShippedAppPath(), "XMLData"), "DTMDataModel.xml"));
                XmlNode row = database.SelectSingleNode("//Table[@name='_FUNCTION']/Row[Col[@name='ID']='" + aId + "']");
                CPrivateFunction function = new CPrivateFunction();
                // Create is expected to return 1 for the row's file name and name under the
                // shipped folder, with the caller's return type.
                Assert.Equal(1, function.Create(row.SelectSingleNode("Col[@name='Filename']").InnerText,
                    row.SelectSingleNode("Col[@name='Name']").InnerText, ShippedAppPath(), aReturnType));
                return function;
            }

            /// <summary>Reads a group from the device, until the parameter holds the value.</summary>
            public void Read(string aGroup, string aParameter, string aValue)
            {
                // The request is named after the group, {READ-3} for group 3; the answer comes
                // asynchronously, so the parameter is polled for up to 20 s.
                Assert.True(DataServer.DtmMirror.ReadGroup("{READ-" + aGroup + "}", aGroup, false, null));
                // Compared as invariant text: 12.0 shows as "12" and 42.5 as "42.5", which is why
                // callers pass those strings.
                Assert.True(WaitFor(() => Convert.ToString(GetInstanceParameter(aParameter).Value, CultureInfo.InvariantCulture) == aValue, 20000));
            }

            /// <summary>
            /// The screen of a navigation node: the private function its View names in the
            /// function table, built as the GUI builds it from the node's external control.
            /// </summary>
            public CExternalControl Open(string aTreeId)
            {
                // The node must name a View control; its external control is then built under the
                // GUI id {GUI-1}.
                IGUINavigationNode node = ((IGUIDataServer)DataServer).Mirror.GetGroup(aTreeId);
                Assert.True(node.get_IsControl("View"));
                CExternalControl control = (CExternalControl)MIDETRA.DTM.DeviceDTM.Presentation.CDtmExternalControl.CreateFromInterface(node.GetExternalControl("View"), "{GUI-1}");
                Assert.NotNull(control);
                return control;
            }
        }
        #endregion

        #region 019 core
        [Fact]
        public void AboutShowsTheLicenceInformationOfAnUnlicensedDtm()
        {
            // the DTM as the frame creates it: no licence, the start ends at the gate
            RENLENIX.PrinovelGenericHART.CDtmMain dtm = new RENLENIX.PrinovelGenericHART.CDtmMain();
            IDtm fdt = dtm;
            DtmTests.TestContainer container = new DtmTests.TestContainer();
            Assert.True(fdt.Environment("DTM_1", container));
            Assert.True(fdt.SetLanguage(1033));
            // Without a licence InitNew fails, yet the data server and its environment can still
            // be read.
            Assert.False(fdt.InitNew(DtmTests.ShippedDeviceType(fdt)));
            // the DTM's own environment (015) gives the licence information; all of it, or the
            // screen would stop at a message box
            IAppEnvironment env = (IAppEnvironment)((RENLENIX.Core.CTransServer)dtm.DataServer).Environment;
            Assert.Equal(11, ((string[])env.GetObjectFromToken("PrivateFunction.Core.LicenseInformation")).Length);

            object result = null;
            // Row 10 is run with no arguments and returns an object, the screen control, through
            // GetValue.
            Assert.True(DtmOnTheDataServer.Function("10", TypeCode.Object).Execute(new IFunctionArgument[0], env).GetValue(ref result));
            IExternGUIControl about = (IExternGUIControl)result;
            // Labels are filled in the language set; switching to "deu" below relabels the same
            // controls.
            about.SetLanguage("eng");

            Control control = about.ExternControl;
            Assert.Equal("Unregistered", Find<Label>(control, "lblRegisteredValue").Text);
            // no licence module: unlicensed, and no trial registered on this machine
            Assert.Equal("Unlicensed, 0 days left", Find<Label>(control, "lblLicenseValue").Text);
            Assert.Equal(typeof(RENLENIX.PrinovelGenericHART.CDtmMain).Assembly.GetName().Version.ToString(), Find<Label>(control, "lblVersionValue").Text);
            Assert.Equal("License:", Find<Label>(control, "lblRegistered").Text);

            about.SetLanguage("deu");
            Assert.Equal("Nicht registriert", Find<Label>(control, "lblRegisteredValue").Text);
            about.Close();
        }

        [Fact]
        public void DisplayImageAndIntroDocumentOfTheNavigationShowTheirShippedFile()
        {
            DtmOnTheDataServer dtm = new DtmOnTheDataServer();

            // Node 24 shows one picture box; the shipped image is 64 by 64 and zoomed to fit.
            CExternalControl image = dtm.Open("24");
            PictureBox picture = Find<PictureBox>(image.FormControl, null);
            Assert.Equal(new Size(64, 64), picture.Image.Size);
            Assert.Equal(PictureBoxSizeMode.Zoom, picture.SizeMode);
            Assert.True(image.Close());

            CExternalControl intro = dtm.Open("25");
            RichTextBox text = Find<RichTextBox>(intro.FormControl, null);
            // A read-only rich text box holding the shipped document's text.
            Assert.StartsWith("Generic HART device", text.Text);
            Assert.True(text.ReadOnly);
            Assert.True(intro.Close());
        }

        [Fact]
        public void UnitConversionConvertsThroughTheShippedUnitTable()
        {
            DtmOnTheDataServer dtm = new DtmOnTheDataServer();
            // Row 13 returns a Boolean, which the result shows as "True".
            CPrivateFunction conversion = DtmOnTheDataServer.Function("13", TypeCode.Boolean);
            TestArgument temperature = new TestArgument("temperature", "100");
            temperature.Unit = "°C";
            // online: the loop current read from the device, in the unit of its parameter
            dtm.Device.SetValue("LOOP_CURRENT", 12.0);
            // The device's 12 mA loop current is read into the DTM so the parameter argument below
            // holds it.
            dtm.Read("3", "LOOP_CURRENT", "12");
            CParamArgument current = new CParamArgument(dtm.GetInstanceParameter("LOOP_CURRENT"));
            TestArgument unitText = new TestArgument("unit", "°C");
            // Argument order: the table file as a path under the app folder, the unit of the
            // table, the unit to convert into, the values, then "copy" and the arguments that take
            // the unit text.
            IFunctionArgument[] args = {
                new TestArgument("table", Path.Combine("XMLData", "XMLUnitTables.xml")),
                new TestArgument("unit of the table", "°F"), new TestArgument("into", "°F"),
                temperature, current, new TestArgument("copy", "copy"), unitText };

            // 100 °C into °F gives 100 × 9/5 + 32 = 212; the current in mA is a different quantity
            // and keeps its value.
            Assert.Equal("True", conversion.Execute(args, dtm.DataServerEnvironment).ToString());
            Assert.Equal(212.0, temperature.DoubleValue, 6);
            Assert.Equal(12.0, current.DoubleValue, 6);         // another quantity stays
            Assert.Equal("°F", unitText.Value);                 // after "copy": the unit text

            temperature.Unit = "K";
            // 273.15 K into °C gives 273.15 − 273.15 = 0.
            temperature.DoubleValue = 273.15;
            args[2].Value = "°C";                               // the unit converted into
            Assert.Equal("True", conversion.Execute(args, dtm.DataServerEnvironment).ToString());
            Assert.Equal(0.0, temperature.DoubleValue, 6);

            // the loop current of the shipped database, in its unit mA
            args[1].Value = "A";
            args[2].Value = "A";
            Assert.Equal("True", conversion.Execute(args, dtm.DataServerEnvironment).ToString());
            // 12 mA into A gives 12 / 1000 = 0.012.
            Assert.Equal(0.012, current.DoubleValue, 9);
        }
        #endregion

        #region 022 bar charts
        [Fact]
        public void BarChartOfTheNavigationShowsTheDeviceValueAgainstItsRange()
        {
            DtmOnTheDataServer dtm = new DtmOnTheDataServer();
            // PV 42.5 with a range from 10 to 90, read through groups 3 and 4 before the screen is
            // opened.
            dtm.Device.SetValue("PV", 42.5);
            dtm.Device.SetValue("PV_LRV", 10.0);
            dtm.Device.SetValue("PV_URV", 90.0);
            dtm.Read("3", "PV", "42.5");
            dtm.Read("4", "PV_URV", "90");

            CExternalControl bars = dtm.Open("23");
            // using disposes the form even when an assertion fails; the chart control itself is
            // closed inside it.
            using (Form form = Show(bars.FormControl))
            {
                // the data of the device reach the bar as the GUI updates its screen online
                Assert.True(bars.UpdateData(CCallContext.eAction.acWriteToOnline));
                ctl_BarChart bar = Find<ctl_BarChart>(bars.FormControl, null);
                // Shown with three decimals; Trim drops the padding.
                Assert.Equal("42.500", bar.DisplayValue.Trim());
                Assert.Equal("Primary variable", bar.Label);
                Assert.Equal(10.0, bar.DataMinRange);
                Assert.Equal(90.0, bar.DataMaxRange);

                AxDtmTrendViewer31 viewer = Find<AxDtmTrendViewer31>(bar, null);
                // The first curve's data hold the bar as two x values, from 10 to the value 42.5.
                TalneFen.TVData data = (TalneFen.TVData)((TalneFen.TVCurve)viewer.get_Curve(0)).Data;
                object xValues = null;
                Assert.Equal(2, data.GetXData(0, ref xValues, 2));
                Assert.Equal(new double[] { 10.0, 42.5 }, (double[])xValues);    // from the range's start
                Assert.True(bars.Close());
            }
        }
        #endregion
    }
}
