using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows.Forms;

using AxTalneFen;
using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Core;
using RENLENIX.PrivateFunction.Trending.BarCharts;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The private functions of 019 (about, display image, intro document, unit conversion)
    /// and 022 (bar charts), opened through their entry points on the shipped XMLData; the
    /// trend (024) follows in PrivateFunctionTrendingTests.cs.
    /// </summary>
    public partial class PrivateFunctionTests
    {
        #region environment, arguments and communication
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
                get { double d; return double.TryParse(m_Value, NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? d : 0.0; }
                set { m_Value = value.ToString("R", CultureInfo.InvariantCulture); }
            }
            public string ErrorMessage { get; set; }
            public object GetObjectFromToken(string a_strToken) { return null; }
            public int IconIndex { get; set; }
            public string ID { get { return Name; } }
            public int IntValue { get { return (int)DoubleValue; } set { m_Value = value.ToString(CultureInfo.InvariantCulture); } }
            public string Name { get; private set; }
            public TParameterFlags ParameterFlags { get; set; }
            public string Range { get { return string.Empty; } }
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
            public int[] ResponseCode { get { return new int[0]; } }
            public TResponseCodeClass ResponseCodeClass { get { return TResponseCodeClass.Neutral; } }
            public string ResponseCodeText { get { return string.Empty; } }
            public int CommunicationStatus { get; private set; }
            public int DeviceStatus { get { return 0; } }
            public string Value { get; private set; }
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
            public int ReadGroups;
            public int Aborts;
            public bool Answer = true;
            public event CommunicationResultEventHandler ErrorAsyncEvent;
            public event ReadResultEventHandler ReadAsyncEvent;
            public event CommunicationResultEventHandler WriteAsyncEvent { add { } remove { } }
            public void abortAllAsync() { Interlocked.Increment(ref Aborts); }
            public Control invokeControl { get; set; }
            public bool openConnection(TValidateType anValidate) { return true; }
            public void closeConnection() { }
            public void readAsync(string a_strItem) { readAsyncGroup(new string[] { a_strItem }); }
            public void readAsync(string[] p, string[] v, string a_strItem) { readAsync(a_strItem); }
            public void readAsyncGroup(string[] p, string[] v, string[] a_strItems) { readAsyncGroup(a_strItems); }
            public void readAsyncGroup(string[] a_strItems)
            {
                Interlocked.Increment(ref ReadGroups);
                if (!Answer)
                    return;
                ThreadPool.QueueUserWorkItem(delegate
                {
                    Thread.Sleep(20);
                    foreach (string item in a_strItems)
                    {
                        string value;
                        lock (Values)
                        {
                            if (!Values.TryGetValue(item, out value))
                                value = null;
                        }
                        if (value == null)
                        {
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
            public readonly List<string> Messages = new List<string>();
            public string[] LicenseInformation;
            public TestEnvironment(string aAppPath) { AppPath = aAppPath; Language = "eng"; }
            public string AppPath { get; set; }
            public string AppropriateGuiLabel { get { return "Generic HART"; } }
            public IApplicationRemoteControl ApplicationRemoteControl { get { return null; } }
            public ICommunication Communication { get; set; }
            public TCurrentAction CurrentAction { get; set; }
            public object GetObjectFromToken(string a_strToken)
            {
                return a_strToken == "PrivateFunction.Core.LicenseInformation" ? LicenseInformation : null;
            }
            public object GetConfigValue(string astrKey, object aDefaultValue) { return aDefaultValue; }
            public string Language { get; set; }
            public TOperationPhase OperationPhase { get { return TOperationPhase.opNone; } }
            public bool PrivateDialogEnabled { get { return true; } }
            public DialogResult ShowMessage(string a_strMessage, string a_strCaption, MessageBoxButtons a_buttons,
                MessageBoxIcon a_Icon, MessageBoxDefaultButton a_defaultButton)
            {
                lock (Messages) Messages.Add(a_strMessage);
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
            DirectoryInfo dir = new DirectoryInfo(Path.GetDirectoryName(typeof(PrivateFunctionTests).Assembly.Location));
            for (; dir != null; dir = dir.Parent)
            {
                string candidate = Path.Combine(dir.FullName, "016_PrinovelGenericHART");
                if (Directory.Exists(Path.Combine(candidate, "XMLData")))
                    return candidate;
            }
            throw new DirectoryNotFoundException("016_PrinovelGenericHART/XMLData");
        }

        /// <summary>
        /// Trend arguments: the Id, then per curve its ten arguments (ranges, factor, format,
        /// the device value read through the item, its unit).
        /// </summary>
        private static IFunctionArgument[] TrendArguments(int aId, params TestArgument[] aCurveValues)
        {
            List<IFunctionArgument> args = new List<IFunctionArgument>();
            TestArgument id = new TestArgument("ID", string.Empty);
            id.IntValue = aId;
            args.Add(id);
            foreach (TestArgument value in aCurveValues)
            {
                args.Add(new TestArgument("min data range", "0"));
                args.Add(new TestArgument("max data range", "100"));
                args.Add(new TestArgument("min act range", "10"));
                args.Add(new TestArgument("max act range", "90"));
                args.Add(new TestArgument("min aux range", "0"));
                args.Add(new TestArgument("max aux range", "50"));
                args.Add(new TestArgument("conversion factor", "1"));
                args.Add(new TestArgument("display format", "%.2f"));
                args.Add(value);
                args.Add(new TestArgument("unit", value.Unit));
            }
            return args.ToArray();
        }

        private static TestArgument DeviceValue(string aName, string aItem, string aValue, string aUnit)
        {
            TestArgument arg = new TestArgument(aName, aValue);
            arg.CommunicationItem = aItem;
            arg.ParameterFlags = TParameterFlags.pfReadable;
            arg.DataSource = TDataSource.parDevice;
            arg.Unit = aUnit;
            return arg;
        }

        private static Form Show(IExternGUIControl aControl)
        {
            Form form = new Form();
            form.Size = new Size(800, 600);
            aControl.ExternControl.Dock = DockStyle.Fill;
            form.Controls.Add(aControl.ExternControl);
            form.Show();
            Application.DoEvents();
            return form;
        }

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
        #endregion

        #region 019 core
        [Fact]
        public void AboutShowsTheLicenceInformationOfAnUnlicensedDtm()
        {
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            env.LicenseInformation = new string[] { "Generic HART DTM", "1.0.0", "Trial", "", "(c) RENLENIX",
                "RENLENIX", "Berlin", "Germany", "www.renlenix.example", bool.FalseString, "30" };

            IExternGUIControl about = CCoreEntry.InitAbout(new IFunctionArgument[0], env);
            about.SetLanguage("eng");

            Control control = about.ExternControl;
            Assert.Equal("Unregistered", Find<Label>(control, "lblRegisteredValue").Text);
            Assert.Equal("Trial, 30 days left", Find<Label>(control, "lblLicenseValue").Text);
            Assert.Equal("Generic HART DTM", Find<Label>(control, "lblProductValue").Text);
            Assert.Equal("License:", Find<Label>(control, "lblRegistered").Text);

            about.SetLanguage("deu");
            Assert.Equal("Nicht registriert", Find<Label>(control, "lblRegisteredValue").Text);
            Assert.Empty(env.Messages);
            about.Close();
        }

        [Fact]
        public void DisplayImageAndIntroDocumentShowTheirShippedFile()
        {
            TestEnvironment env = new TestEnvironment(ShippedAppPath());

            IExternGUIControl image = CCoreEntry.DisplayImage(new IFunctionArgument[] { new TestArgument("image", "XMLData/DeviceImage.png") }, env);
            PictureBox picture = Find<PictureBox>(image.ExternControl, null);
            Assert.Equal(new Size(64, 64), picture.Image.Size);
            Assert.Equal(PictureBoxSizeMode.AutoSize, picture.SizeMode);

            image.UpdateDataToExternalControl(new IFunctionArgument[] { new TestArgument("image", "XMLData/DeviceImage.png"), new TestArgument("mode", "zoom") }, env);
            Assert.Equal(PictureBoxSizeMode.Zoom, picture.SizeMode);
            Assert.Equal(DockStyle.Fill, picture.Dock);
            image.Close();

            IExternGUIControl intro = CCoreEntry.InitIntroDoc(new IFunctionArgument[] { new TestArgument("document", "XMLData/IntroDoc.rtf") }, env);
            RichTextBox text = Find<RichTextBox>(intro.ExternControl, null);
            Assert.StartsWith("Generic HART device", text.Text);
            Assert.True(text.ReadOnly);
            Assert.Empty(env.Messages);
            intro.Close();
        }

        [Fact]
        public void UnitConversionConvertsThroughTheShippedUnitTable()
        {
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            TestArgument temperature = new TestArgument("temperature", "100");
            temperature.Unit = "°C";
            TestArgument pressure = new TestArgument("pressure", "2");
            pressure.Unit = "bar";
            TestArgument unitText = new TestArgument("unit", "°C");
            IFunctionArgument[] args = {
                new TestArgument("table", Path.Combine("XMLData", "XMLUnitTables.xml")),
                new TestArgument("unit", "°F"), new TestArgument("unit text", "°F"),
                temperature, pressure, new TestArgument("copy", "copy"), unitText };

            Assert.True(CUnitConversion.DoUnitConversion(args, env));
            Assert.Equal(212.0, temperature.DoubleValue, 6);
            Assert.Equal(2.0, pressure.DoubleValue, 6);         // another quantity stays
            Assert.Equal("°F", unitText.Value);                 // after "copy": the unit text

            temperature.Unit = "K";
            temperature.DoubleValue = 273.15;
            args[1].Value = "°C";
            Assert.True(CUnitConversion.DoUnitConversion(args, env));
            Assert.Equal(0.0, temperature.DoubleValue, 6);
            Assert.Empty(env.Messages);
        }
        #endregion

        #region 022 bar charts
        [Fact]
        public void BarChartShowsTheCurrentValueAgainstItsRange()
        {
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            env.Communication = new TestCommunication();
            env.CurrentAction = TCurrentAction.eMachineAction;
            TestArgument pv = DeviceValue("PV", "PV", "42.5", "bar");

            IExternGUIControl bars = CBarCharts.SetBarCharts(TrendArguments(3, pv), env);
            using (Form form = Show(bars))
            {
                ctl_BarChart bar = Find<ctl_BarChart>(bars.ExternControl, null);
                Assert.Equal("42.50", bar.DisplayValue.Trim());
                Assert.Equal("PV", bar.Label);
                Assert.Equal("bar", bar.Unit);
                Assert.Equal(0.0, bar.DataMinRange);
                Assert.Equal(100.0, bar.DataMaxRange);
                Assert.Equal(10.0, bar.ActualMinRange);
                Assert.Equal(90.0, bar.ActualMaxRange);

                AxDtmTrendViewer31 viewer = Find<AxDtmTrendViewer31>(bar, null);
                TalneFen.TVData data = (TalneFen.TVData)((TalneFen.TVCurve)viewer.get_Curve(0)).Data;
                object xValues = null;
                Assert.Equal(2, data.GetXData(0, ref xValues, 2));
                Assert.Equal(new double[] { 0.0, 42.5 }, (double[])xValues);

                pv.Value = "60";
                bars.UpdateDataToExternalControl(TrendArguments(3, pv), env);
                Assert.Equal("60.00", bar.DisplayValue.Trim());

                pv.DataSource = TDataSource.parInit;
                bars.UpdateDataToExternalControl(TrendArguments(3, pv), env);
                Assert.Equal("NaN", bar.DisplayValue.Trim());
                bars.Close();
            }
            Assert.Empty(env.Messages);
        }
        #endregion
    }
}
