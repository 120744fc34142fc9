/*
 * Builds a bar chart control for a trend, one bar per Y scale, and ties it to the trend database.
 * The constructor parses the arguments, opens the database, builds the trend list and the control,
 * and subscribes to its four events. When the arguments parsed, it then sets the scale ranges,
 * loads the saved settings row and shows the current values. The events write the settings back,
 * close the database and exchange arguments with the host.
 */
namespace RENLENIX.PrivateFunction.Trending.BarCharts
{
	using System;
	using System.Windows.Forms;

	using LANTAVIA.Libraries.EventLog;
	using MIDETRA.DTM.PrivateFunctions;
	using RENLENIX.PrivateFunction.Core;
	using RENLENIX.PrivateFunction.Trending.Core;

	/// <summary>
	/// Creates the bar charts of a trend (one bar per curve) from the function arguments,
	/// loads their settings from the trend database and keeps them up to date.
	/// </summary>
	public class CBarChartsClass
	{
		#region private constants
		private const string DATABASENAME = "DTMTrendModel.xml";
		private const string DATABASEVERSION = "1.0.0";
		private const string LANGUAGE_TABLE_FILENAME = "DtmTrendModel_";

		private const string TABLENAME = "_BARCHARTDATA";

		/// <summary>
		/// Key column of the settings table; rows are selected by the trend Id stored in it.
		/// </summary>
		private const string COLUMN_HEADERNAME = "Id";
		#endregion

		#region private members
		private CRawDatas m_RawDatas = null;
		private CTrendClassList m_TrendClassList = null;

		private CDatabase m_Database = null;
		private CLanguageTable m_LanguageTable = null;
		private CDataTable m_DataTable = null;

		private ctl_BarCharts m_Control = null;
		#endregion

		#region constructors
		public CBarChartsClass(IFunctionArgument[] a_args, IAppEnvironment a_env)
		{
			m_RawDatas = new CRawDatas();
			// On failure the control is still created with an empty trend list, but no ranges,
			// settings or values are loaded.
			bool bInitSuccessful = m_RawDatas.Init(a_args, a_env, false);

			m_Database = new CDatabase(DATABASENAME, DATABASEVERSION, a_env.AppPath, a_env);
			m_Database.OpenDatabase();
			m_DataTable = new CDataTable(m_Database);
			m_LanguageTable = new CLanguageTable(m_Database, LANGUAGE_TABLE_FILENAME);

			m_TrendClassList = new CTrendClassList();
			if (bInitSuccessful)
			{
				m_TrendClassList.Id = m_RawDatas.GetID();
				m_TrendClassList.BuildList(m_RawDatas);
			}
			else
			{
				CTraceLog.TraceWarning("Incorrect numbers of initialize parameters !");
			}

			// The number of bars is the count of Y scales in the trend list.
			m_Control = new ctl_BarCharts(m_TrendClassList.YScaleList.Count, m_TrendClassList, m_LanguageTable, a_env);
			m_Control.CloseEvent += new ctl_BarCharts.CloseDelegate(m_Control_CloseEvent);
			m_Control.SaveSettingsEvent += new ctl_BarCharts.SaveSettingsDelegate(m_Control_SaveSettingsEvent);
			m_Control.UpdateFromEvent += new ctl_BarCharts.UpdateFromDelegate(m_Control_UpdateFromEvent);
			m_Control.UpdateToEvent += new ctl_BarCharts.UpdateToDelegate(m_Control_UpdateToEvent);

			m_Control.SetLanguage(a_env.Language);
			if (bInitSuccessful)
			{
				SetScaleRanges();
				InitBarCharts();
				m_Control.ActualBarCharts(m_RawDatas);
			}
		}
		#endregion

		#region properties
		public ctl_BarCharts Control
		{
			get { return m_Control; }
		}
		#endregion

		#region private methods
		/// <summary>
		/// Hands the data and actual ranges of each curve to its scale
		/// </summary>
		private void SetScaleRanges()
		{
			double fMin = 0;
			double fMax = 0;

			// A range is passed only when its getter returns true, so values left in fMin and fMax
			// from an earlier curve are never sent.
			for (short i = 0; i < m_RawDatas.CurveCount; i++)
			{
				if (m_RawDatas.GetCurveRangeDatas(i, ref fMin, ref fMax))
					m_Control.TrendViewerDataRange(i, fMin, fMax);
				if (m_RawDatas.GetCurveActRange(i, ref fMin, ref fMax))
					m_Control.TrendViewerActRange(i, fMin, fMax);
			}
		}

		/// <summary>
		/// Loads the settings row of this bar chart's Id
		/// </summary>
		private void InitBarCharts()
		{
			m_DataTable.TableOpen(TABLENAME);
			// The table is closed before the values reach the control, which gets the column names
			// along with them.
			string[] strValues = m_DataTable.GetDataSelectEqual(m_TrendClassList.Id, COLUMN_HEADERNAME);
			string[] strColumnNames = m_DataTable.ColumnNames;
			m_DataTable.TableClose();

			m_Control.InitBarCharts(strColumnNames, strValues);
		}
		#endregion

		#region events
		private void m_Control_CloseEvent()
		{
			m_Database.CloseDatabase();
		}

		private void m_Control_SaveSettingsEvent()
		{
			m_DataTable.TableOpen(TABLENAME);
			string[] strValues = m_Control.GetStringFromParameterData(m_TrendClassList.Id, m_DataTable.ColumnNames);
			// Nothing is written when the control returns null; the database is closed in either
			// case.
			if (strValues != null)
				m_DataTable.UpdateDataSelectEqual(strValues, 0, COLUMN_HEADERNAME);
			m_DataTable.TableClose();
			m_Database.CloseDatabase();
		}

		private void m_Control_UpdateFromEvent(IFunctionArgument[] a_args, IAppEnvironment a_env)
		{
			IFunctionArgument[] functionArgument = m_RawDatas.GetArgs();
			// Arguments are copied only when both arrays have the same length; otherwise a_args
			// stays unchanged.
			if ((functionArgument == null) || (a_args.Length != functionArgument.Length))
				return;

			for (int i = 0; i < a_args.Length; i++)
				a_args[i] = functionArgument[i];
		}

		private void m_Control_UpdateToEvent(IFunctionArgument[] a_args, IAppEnvironment a_env)
		{
			// A failed parse leaves the chart as it was; unlike the constructor, this path does
			// not reload the settings row.
			if (!m_RawDatas.Init(a_args, a_env, false))
				return;

			SetScaleRanges();
			m_Control.UpdateBarCharts();
			m_Control.ActualBarCharts(m_RawDatas);
		}
		#endregion
	}
}
