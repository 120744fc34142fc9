/*
 * Ties parsed curve arguments, an XML database, the trend user control and a cyclic communication
 * module into one trend view. The constructor parses the arguments into CRawDatas and opens the
 * database under the app path they give. It then creates the grid, data and language tables and
 * the control, and subscribes to control and communication events. If parsing succeeded it builds
 * the curve list and axis ranges; in every case it initializes the control from stored table data.
 * Afterwards work is event driven: control events push grid edits, saves, argument updates and
 * cycle-time changes. Timer ticks start device reads whose completion is marshalled onto the UI
 * thread to add curve points.
 */
using System;

using System.Windows.Forms;

using LANTAVIA.Libraries.EventLog;
using MIDETRA.DTM.PrivateFunctions;
using LANTAVIA.Libraries.ProcessModel;
using RENLENIX.PrivateFunction.Core;
using System.Xml.Schema;
using System.Collections;
using RENLENIX.PrivateFunction.Trending.Core;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
    public class CDtmTrendClass
    {
        #region private constants
        /// <summary>
        /// File name and version handed to CDatabase when the trend database is opened.
        /// </summary>
        private const string DATABASENAME = "DTMTrendModel.xml";
        private const string DATABASEVERSION = "1.0.0";
        /// <summary>
        /// Prefix passed to CLanguageTable for its language files.
        /// </summary>
        private const string LANGUAGE_TABLE_FILENAME = "DtmTrendModel_";

        /// <summary>
        /// Table holding one row of trend settings per trend Id, matched on the COLUMN_HEADERNAME
        /// column.
        /// </summary>
        private const string TABLENAME = "_TRENDDATA";


        private const string COLUMN_HEADERNAME = "Id";

        #endregion

        #region private members
        private IFunctionArgument[] m_Args;

        private string m_AppPath;

        /// <summary>
        /// Parsed form of the function arguments; re-initialized by m_Control_UpdateToEvent and the
        /// source of ranges, the Id and the readable arguments for device reads.
        /// </summary>
        private CRawDatas m_RawDatas = null;

        private ctl_DtmTrend m_Control = null;
        /// <summary>
        /// Curve list built from m_RawDatas; its Id keys every table lookup and save.
        /// </summary>
        private CTrendClassListTrend m_TrendListTrend = null;

        private CDatabase m_TrendDatabase = null;
        private CLanguageTable m_LanguageTable = null;
        private CGridTable m_GridTable = null;
        private CDataTable m_TrendDataTable = null;

        private CDtmUnitTables m_UnitTables = null;

        private CCommunication m_Communication = null;

        /// <summary>
        /// Fixed at construction and passed to every rebuild, range update and control init.
        /// </summary>
        private bool m_bXYCurve = false;

        #endregion

        #region constructors
        private CDtmTrendClass()
        {

        }

        public CDtmTrendClass(IFunctionArgument[] a_args, IAppEnvironment a_env, bool bXYCurve)
        {
            try
            {
                m_bXYCurve = bXYCurve;


                m_Args = a_args;
                m_AppPath = string.Empty;
                m_RawDatas = new CRawDatas();
                // The result is kept rather than acted on at once, so the database, tables,
                // control and communication are still created when parsing fails.
                bool bInitSuccessful = m_RawDatas.Init(a_args, a_env, bXYCurve);

                // Needs the app path from m_RawDatas, so Init must run before this.
                m_TrendDatabase = new CDatabase(DATABASENAME, DATABASEVERSION, m_RawDatas.EnvAppPath, a_env);

                m_TrendDatabase.OpenDatabase();


                // Both tables work on the database just opened.
                m_GridTable = new CGridTable(m_TrendDatabase);
                m_TrendDataTable = new CDataTable(m_TrendDatabase);

                m_LanguageTable = new CLanguageTable(m_TrendDatabase, LANGUAGE_TABLE_FILENAME);
                m_TrendListTrend = new CTrendClassListTrend();

                // The control is created before any handler is attached, and before the curve list
                // is filled further down.
                m_Control = new ctl_DtmTrend(m_TrendListTrend, m_LanguageTable, a_env);
                m_UnitTables = new CDtmUnitTables();
                m_Control.UpdateGridRow += new ctl_DtmTrend.UpdateGridRowDelegate(m_Control_UpdateGridRow);
                m_Control.CloseEvent += new ctl_DtmTrend.CloseDelegate(m_Control_CloseEvent);
                m_Control.UpdateFromEvent += new ctl_DtmTrend.UpdateFromDelegate(m_Control_UpdateFromEvent);
                m_Control.UpdateToEvent += new ctl_DtmTrend.UpdateToDelegate(m_Control_UpdateToEvent);
                m_Control.ComboBoxesChanged += new ctl_DtmTrend.ComboBoxesDelegate(m_Control_ComboBoxesChanged);
                m_Control.ComboBoxesEnter += new ctl_DtmTrend.ComboBoxesEnterDelegate(m_Control_ComboBoxesEnter);
                m_Control.CyclicRefreshStarted += new System.EventHandler(this.m_Control_CyclicRefreshStarted);
                m_Control.CyclicRefreshStopped += new System.EventHandler(this.m_Control_CyclicRefreshStopped);
                m_Control.UpdateEvent += new ctl_DtmTrend.UpdateDelegate(m_Control_UpdateEvent);
                m_Control.SaveSettingsEvent += new ctl_DtmTrend.SaveSettingsDelegate(this.m_Control_SaveSettingsEvent);

                // The communication module only gets the arguments that are readable from the
                // device.
                m_Communication = new CCommunication(m_RawDatas.GetCurveReadableArgs(), a_env);
                m_Communication.TimerTick += new CCommunication.TimerTickDelegate(this.m_Communication_TimerTick);
                m_Communication.ReadAsyncDone += new CCommunication.ReadAsyncDoneDelegate(this.m_Communication_ReadAsyncDone);

                // On failure only a warning is traced: the Id, curve list and ranges are left
                // unset.
                if (bInitSuccessful == true)
                {
                    m_TrendListTrend.Id = m_RawDatas.GetID();
                    BuildTrendList();
                    SetCurveParameters(bXYCurve);
                }
                else
                {
                    CTraceLog.TraceWarning("Incorrect numbers of initialize parameters !");
                }

                // Runs whatever the init result, so with failed parsing the table lookup uses an
                // Id never set from the raw data.
                InitDtmTrend();
            }
            catch (Exception ex)
            {
                // Exceptions are not rethrown; without an environment nothing is reported at all.
                if (a_env != null)
                {
                    a_env.ShowMessage(ex.ToString(), a_env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                }
            }

        }

        /// <summary>
        /// Removes the handlers added in the constructor. Any exception is discarded, e.g. a null
        /// field when the constructor failed early.
        /// </summary>
        ~CDtmTrendClass()
        {
            try
            {
                m_Control.UpdateGridRow -= new ctl_DtmTrend.UpdateGridRowDelegate(m_Control_UpdateGridRow);
                m_Control.CloseEvent -= new ctl_DtmTrend.CloseDelegate(m_Control_CloseEvent);
                m_Control.UpdateFromEvent -= new ctl_DtmTrend.UpdateFromDelegate(m_Control_UpdateFromEvent);
                m_Control.UpdateToEvent -= new ctl_DtmTrend.UpdateToDelegate(m_Control_UpdateToEvent);
                m_Control.ComboBoxesChanged -= new ctl_DtmTrend.ComboBoxesDelegate(m_Control_ComboBoxesChanged);
                m_Control.ComboBoxesEnter -= new ctl_DtmTrend.ComboBoxesEnterDelegate(m_Control_ComboBoxesEnter);
                m_Control.CyclicRefreshStarted -= new System.EventHandler(this.m_Control_CyclicRefreshStarted);
                m_Control.CyclicRefreshStopped -= new System.EventHandler(this.m_Control_CyclicRefreshStopped);
                m_Control.UpdateEvent -= new ctl_DtmTrend.UpdateDelegate(m_Control_UpdateEvent);
                m_Control.SaveSettingsEvent -= new ctl_DtmTrend.SaveSettingsDelegate(this.m_Control_SaveSettingsEvent);

                m_Communication.TimerTick -= new CCommunication.TimerTickDelegate(this.m_Communication_TimerTick);
                m_Communication.ReadAsyncDone -= new CCommunication.ReadAsyncDoneDelegate(this.m_Communication_ReadAsyncDone);
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
        }
        #endregion

        #region properties
        /// <summary>
        /// The setter swaps only the reference; the handlers attached in the constructor stay on
        /// the control created there.
        /// </summary>
        public ctl_DtmTrend Control
        {
            get
            {
                return m_Control;
            }
            set
            {
                m_Control = value;
            }
        }
        #endregion

        #region public Methods

        /// <summary>
        /// Pushes the language from the parsed arguments to the control and caches the app path.
        /// </summary>
        public void SetEnvParameters()
        {
            //Set Language
            m_Control.SetLanguage(m_RawDatas.EnvLanguage);
            //Set AppPath
            m_AppPath = m_RawDatas.EnvAppPath;
        }

        /// <summary>
        /// Sends each curve's data, actual and auxiliary ranges to the control, plus the X ranges
        /// when in XY mode.
        /// </summary>
        public void SetCurveParameters(bool bXYCurve)
        {
            double a_fMin = 0;
            double a_fMax = 0;
            double a_fActMin = 0;
            double a_fActMax = 0;
            bool bActRange = false;
            bool bDataRange = false;

            //Set X Range only for XY Curve
            if (bXYCurve)
            {
                // Curve index -1 asks the raw data for the X axis range.
                if (m_RawDatas.GetCurveRangeDatas(-1, ref a_fMin, ref a_fMax))
                {
                    m_Control.TrendViewerDataXRange(a_fMin, a_fMax);
                }
                if (m_RawDatas.GetCurveActRange(-1, ref a_fMin, ref a_fMax))
                {
                    m_Control.TrendViewerActXRange(a_fMin, a_fMax);
                }
            }
            // Each getter's bool tells whether that range was supplied; only supplied ranges are
            // passed on.
            for (short i = 0; i < m_RawDatas.CurveCount; i++)
            {
                // get them new important Range Values
                bActRange = m_RawDatas.GetCurveActRange(i, ref a_fActMin, ref a_fActMax);
                // only Set if there are some important Data write into the Grid
                bDataRange = m_RawDatas.GetCurveRangeDatas(i, ref a_fMin, ref a_fMax);
                // The data range is widened to cover the actual range only when both exist, e.g.
                // data -500..500 with actual -600..100 gives data -600..500; the actual range
                // itself is sent unchanged.
                if (bDataRange || bActRange)
                {
                    // for actual values we need data values and act values -> compare ranges of both!
                    if (bDataRange)
                    {
                        if (bActRange == true)
                        {
                            if (a_fActMin < a_fMin)
                                a_fMin = a_fActMin;                      // set smallest as minimum
                            if (a_fActMax > a_fMax)
                                a_fMax = a_fActMax;                      // set largest as maximum
                        }
                    }
                    if (bDataRange)
                        m_Control.TrendViewerDataRange(i, a_fMin, a_fMax);  // set values in grid - data Range
                    if (bActRange)
                        m_Control.TrendViewerActRange(i, a_fActMin, a_fActMax); // set values in grid - actual data Range
                }
                // aux. Values needed here !
                if (m_RawDatas.GetCurveAuxRange(i, ref a_fMin, ref a_fMax))
                {
                    // The auxiliary range is handled separately and is sent even when neither data
                    // nor actual range was supplied.
                    m_Control.TrendViewerAuxRange(i, a_fMin, a_fMax);
                }

            }
        }

        /// <summary>
        /// Builds the curves, loads a unit table for each curve's unit, hands the unit tables to
        /// the list, then applies the stored grid configuration once curves and units exist.
        /// </summary>
        public void BuildTrendList()
        {
            m_TrendListTrend.BuildListTrend(m_RawDatas, m_Control.TrendViewer, m_bXYCurve);
            InitUnitList(m_TrendListTrend.CurveList);
            m_TrendListTrend.UnitTables = m_UnitTables;
            m_TrendListTrend.LoadConfigGridData(m_GridTable);
        }

        /// <summary>
        /// Does nothing unless the control allows range and unit updates; unlike BuildTrendList it
        /// does not reload the stored grid configuration.
        /// </summary>
        public void UpdateTrendList()
        {
            if (m_Control.UpdateRangeAndUnitEnabled)
            {
                m_TrendListTrend.UpdateListTrend(m_RawDatas, m_Control.TrendViewer, m_bXYCurve);
                UpdateUnitList(m_TrendListTrend.CurveList);
                m_TrendListTrend.UnitTables = m_UnitTables;
            }
        }

        /// <summary>
        /// update datagridview and trendviewer Data From 
        /// </summary>
        /// <param name="aGridRow">changed GridData</param>
        public void UpdateFromRow(CGridRow aGridRow)
        {
            // Scale first, then curve, then the control redraws the one curve named by the row's
            // CurveId.
            m_TrendListTrend.UpdateScaleFromRow(aGridRow);
            m_TrendListTrend.UpdateCurveFromRow(aGridRow);
            m_Control.SetTrendCurveParameter(aGridRow.CurveId);
        }

        /// <summary>
        /// Filling the Flexgrid Filter comboboxes, initializing Table and LineLegend
        /// </summary>
        public void InitDtmTrend()
        {
            // The grid has to be filled before the trend control is initialized below.
            m_Control.InitFlexGrid(m_TrendListTrend, m_UnitTables);

            // Table - Data Trend
            m_TrendDataTable.TableOpen(TABLENAME);
            // Reads the stored row whose Id column equals the trend Id, along with the column
            // names, and closes the table before handing both to the control.
            string[] strValues = m_TrendDataTable.GetDataSelectEqual(m_TrendListTrend.Id, COLUMN_HEADERNAME);
            string[] strColumnNames = m_TrendDataTable.ColumnNames;

            m_TrendDataTable.TableClose();

            m_Control.InitTrendCtl(strColumnNames, strValues, m_TrendListTrend.Id, m_bXYCurve);
            m_Control.InitArchiveCtrl(m_TrendListTrend.Id, m_RawDatas.EnvAppPath);
            SetEnvParameters();
            m_Control.InitToolBarButtons();

            // Initialisierung der Zeiteinstellungen für die zyklische Aktualisierung
            m_Communication.SetTimerIntervall(m_Control.GetCycleTime());
            // The cycle time comes from the control. Cyclic refresh is then enabled or disabled
            // from the current communication object.
            m_Control.SetCyclicRefreshEnabled(m_Control.GetCyclicRefreshEnabled(m_Communication.Communication));
        }


        /// <summary>
        /// Filling the  Flexgrid Filter comboboxes, updateting Table and LineLegend
        /// </summary>
        public void UpdateDtmTrend()
        {
            // Passes null column names and values, so a refresh does not re-read the trend data
            // table.
            m_Control.UpdateFlexGrid();
            m_Control.UpdateTrendCtl(null, null, m_TrendListTrend.Id, m_bXYCurve);
            m_Control.UpdateArchiveCtrl(m_TrendListTrend.Id, m_RawDatas.EnvAppPath);
        }

        /// <summary>
        /// For each curve, loads the unit table for the curve's unit string from the app path, then
        /// passes the curve's ProcessUnit by ref to GetProcessUnit with that string.
        /// </summary>
        public void InitUnitList(ArrayList aCurveList)
        {
            CProcessUnit unit;
            foreach (CCurveClass aCurve in aCurveList)
            {
                m_UnitTables.LoadUnitTable(m_RawDatas.EnvAppPath, aCurve.Unit);
                unit = aCurve.ProcessUnit;
                m_UnitTables.GetProcessUnit(ref unit, aCurve.Unit);
            }
        }

        /// <summary>
        /// Same steps as InitUnitList, used after the curve list has been updated.
        /// </summary>
        public void UpdateUnitList(ArrayList aCurveList)
        {
            CProcessUnit unit;
            foreach (CCurveClass aCurve in aCurveList)
            {
                m_UnitTables.LoadUnitTable(m_RawDatas.EnvAppPath, aCurve.Unit);
                unit = aCurve.ProcessUnit;
                m_UnitTables.GetProcessUnit(ref unit, aCurve.Unit);
            }
        }
        #endregion


        #region events
        /// <summary>
        /// receive changed Data from Control
        /// </summary>
        /// <param name="aGridRow">changed GridData</param>
        private void m_Control_UpdateGridRow(CGridRow aGridRow)
        {
            // Grid edits from the control go straight into the scale, the curve and the redraw.
            UpdateFromRow(aGridRow);
        }

        /// <summary>
        /// receive closeevet from Control
        /// </summary>
        private void m_Control_CloseEvent()
        {
            // delete the thread....
            m_Communication.Dispose();
        }

        /// <summary>
        /// receive saveevent from Control for saving configurations
        /// </summary>
        private void m_Control_SaveSettingsEvent()
        {
            // Saves in this order: the grid configuration, the trend data row matched on column 0
            // against the trend Id, then the archive settings.
            m_TrendListTrend.SaveConfigGridData(m_GridTable);
            m_TrendDataTable.TableOpen(TABLENAME);
            m_TrendDataTable.UpdateDataSelectEqual(m_Control.GetStringFromTrendData(m_TrendListTrend.Id, m_TrendDataTable.ColumnNames), 0, COLUMN_HEADERNAME);
            m_TrendDataTable.TableClose();
            m_Control.SaveArchiveSettings(m_TrendListTrend.Id);
            // The database is closed at the end of every save.
            m_TrendDatabase.CloseDatabase();
        }

        /// <summary>
        /// receive UpdateFromXMLEvent from Control
        /// </summary>
        private void m_Control_UpdateFromEvent(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            // Copies the current raw arguments into the caller's array element by element, so the
            // caller sees them through its own reference. If the lengths differ the array is left
            // untouched.
            MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] functionArgument = m_RawDatas.GetArgs();
            if (a_args.Length != functionArgument.Length)
                return;

            for (int i = 0; i < a_args.Length; i++)
                a_args[i] = functionArgument[i];
        }

        /// <summary>
        /// receive UpdateToXMLEvent from Control
        /// </summary>
        private void m_Control_UpdateToEvent(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            // Re-parses from the new arguments. Only on success are points added, ranges
            // recomputed, the list rebuilt and the view refreshed, in that order.
            if (m_RawDatas.Init(a_args, a_env,m_bXYCurve) == true)
            {
                m_Control.AddCurvePointsByUpdateToEvent(m_RawDatas);
                SetCurveParameters(m_bXYCurve); // minima maxima calculated in control
                UpdateTrendList();
                UpdateDtmTrend();
            }

            // Compares the communication objects by reference: a new non-null one restarts the
            // module with the readable arguments, and a null one stops it.
            if (a_env.Communication != m_Communication.Communication)
            {
                if (a_env.Communication != null)
                    m_Communication.StartComModul(m_RawDatas.GetCurveReadableArgs(), a_env);
                else
                    m_Communication.StopComModul(a_env);
            }
        }
        /// <summary>
        /// receive UpdateEvent from Control
        /// </summary>
        private void m_Control_UpdateEvent()
        {
            // Same refresh as after a successful argument update, but without re-parsing.
            SetCurveParameters(m_bXYCurve); // minima maxima calculated in control
            UpdateTrendList();
            UpdateDtmTrend();
        }

        /// <summary>
        /// Empty function. Only for completeness
        /// </summary>
        private void m_Control_ComboBoxesEnter(object sender, EventArgs e)
        {
            // here nothing happens
        }

        /// <summary>
        /// Handles the changement of the CycleTimes (every 10 seconds, every minute ....)
        /// </summary>
        private void m_Control_ComboBoxesChanged(ctl_CycleTime.eComboBoxes nComboBox, int nValue)
        {
            // Only the cycle combobox has an effect; its value becomes the timer interval, and
            // other comboboxes are ignored.
            switch (nComboBox)
            {
                case ctl_CycleTime.eComboBoxes.eCycle:
                    m_Communication.SetTimerIntervall(nValue);
                    break;
            }
        }

        private void m_Control_CyclicRefreshStarted(object sender, EventArgs e)
        {
            // Starting and stopping cyclic refresh in the control only starts or stops the
            // communication timer.
            m_Communication.StartTimer();
        }

        private void m_Control_CyclicRefreshStopped(object sender, EventArgs e)
        {
            m_Communication.StopTimer();
        }

        /// <summary>
        /// This function is a handler for the timertick from the m_Communication
        /// </summary>
        private void m_Communication_TimerTick(object sender, EventArgs e)
        {
            // Once communication has stopped, the next tick stops the timer instead of reading.
            // Otherwise a read is issued, and its result arrives through
            // m_Communication_ReadAsyncDone.
            if (m_Communication.State == CCommunication.eState.STATE_STOPPED)
            {
                m_Communication.StopTimer();
            }
            else
            {
                m_Communication.ReadFromDevice(m_RawDatas.GetCurveReadableArgs());
            }
        }
        /// <summary>
        /// handles the read asynch done for the timer (otherwise it cant call during timer ticks);
        /// update if enabled an stops the timer after READASYNCDONE and uncheck the cyclic refresh property
        /// </summary>
        private delegate void AsyncDoneDelegate(IFunctionArgument[] a_args);
        /// <summary>
        /// handles the read asynch done for the timer (otherwise it cant call during timer ticks);
        /// update if enabled an stops the timer after READASYNCDONE 
        /// and uncheck the cyclic refresh property
        /// </summary>
        private void InvokedReadAsyncDone(IFunctionArgument[] a_args)
        {
            // Points are added only while communication is running and the control still exists,
            // so a late completion after closing does nothing.
            if ((m_Communication.State == CCommunication.eState.STATE_RUNNING) && (!m_Control.IsDisposed))
            {
                m_Control.AddCurvePointsByReadAsyncDone(m_RawDatas);
                m_Control.PerformUpdateDataFromExternalControl(m_Control, new EventArgs());
            }

            // If the timer was stopped meanwhile, the cyclic refresh setting in the control is
            // unchecked to match.
            if (!m_Communication.IsTimerEnabled())
                m_Control.SetCyclicRefresh(false);
        }

        /// <summary>
        /// This function is a handler for the readasyncdone from the m_Communication
        /// Callback from asynch Reading function
        /// called in another thread -> invoke !!!!!
        /// </summary>
        private void m_Communication_ReadAsyncDone(IFunctionArgument[] a_args)
        {
            AsyncDoneDelegate d = new AsyncDoneDelegate(InvokedReadAsyncDone);
            // Invoke runs the handler on the control's UI thread and blocks this thread until it
            // finishes; the arguments travel wrapped in an object array.
            m_Control.Invoke(d, new object[] { a_args });
        }
        #endregion
    }
}
