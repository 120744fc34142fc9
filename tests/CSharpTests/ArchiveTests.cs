/*
 * Drives the trend archive's tool bar control in xUnit tests, recording curve points to a CSV file
 * or a MySQL table and then reading back what arrived there. Each test builds its own copy of the
 * shipped archive model and rewrites its settings of Id 1 through CSettings (ArchiveAppPath). It
 * then starts a ctl_Archive on that copy (StartArchive), switches auto archiving with the tool bar
 * button raised through reflection, and records points with SaveCurvePointsSet. Errors the control
 * reports through SendErrorMessage are collected in a list that the tests check. Folders, CSV
 * files and tables are named from fresh Guids, so runs never see each other's data.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

using MySql.Data.MySqlClient;
using RENLENIX.PrivateFunction.Archive;
using RENLENIX.PrivateFunction.Core;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The archive of the trend (017): its tool bar control records the curve values to a CSV file
    /// or to a MySQL table (here MariaDB, started by .ci/run, reached through ARCHIVE_MYSQL_*),
    /// with the settings of the shipped DTMArchiveModel.xml, as the trend (024) embeds it.
    /// </summary>
    public partial class PrivateFunctionTests
    {
        #region archive helpers
        // timestamp, then value and state of one curve: name, unit and field type each
        private static readonly string[] ArchiveColumns = {
            ctl_Archive.strLangTimeStampKey, "", "VARCHAR(20)",
            "PV", "bar", "FLOAT",
            ctl_Archive.strLangStatusKey + " PV", "", "INT" };

        /// <summary>
        /// A copy of the shipped archive model in a folder of its own, its settings of Id 1 set as
        /// the settings dialog sets them: the archive type and that type's values.
        /// </summary>
        private static string ArchiveAppPath(CArchive.eArchive aArchive, Action<string[]> aSetValues, bool aWithoutCsvRows = false)
        {
            // A fresh Guid names the folder, so every call gets its own model; only this copy is
            // handed to CDatabase below, and the shipped model stays as it is.
            string appPath = Path.Combine(Path.GetTempPath(), "archive-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(appPath, "XMLData"));
            File.Copy(Path.Combine(ShippedAppPath(), "XMLData", "DTMArchiveModel.xml"), Path.Combine(appPath, "XMLData", "DTMArchiveModel.xml"));
            if (aWithoutCsvRows)    // the rows of the CSV settings are the ones with an ArchivePath
            {
                // The pattern runs without Singleline, so '.' stops at line ends: it removes only
                // Row elements that start and end on one line and mention "ArchivePath". Being
                // greedy, it removes everything from the first to the last Row on such a line.
                string model = Path.Combine(appPath, "XMLData", "DTMArchiveModel.xml");
                File.WriteAllText(model, System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(model), "<Row>.*\"ArchivePath\".*</Row>", string.Empty));
            }

            // The settings are loaded, changed and saved between OpenDatabase and CloseDatabase on
            // this one database object.
            CDatabase database = new CDatabase("DTMArchiveModel.xml", "1.0.0", appPath, null);
            database.OpenDatabase();
            CSettings settings = new CSettings(new CDataTable(database));
            // The test fails right here unless the model holds settings of Id 1.
            Assert.True(settings.LoadSettings(1));
            // The archive type is stored as the text of the enum's integer value, e.g.
            // ((int)CArchive.eArchive.eMySQL).ToString().
            settings.SetSettingParameter((int)CSettings.eSettingData.eDatabase, ((int)aArchive).ToString());
            // values are the stored settings of that type, indexed by that type's own enum
            // (CDBSettingCvs.eSettingCSVData or CDBSettingMySQL.eSettingMySQLData). The caller's
            // delegate edits them in place before they are written back.
            string[] values = settings.LoadDatabaseSettings((int)aArchive, 1);
            aSetValues(values);
            settings.SetArchiveCtrlDBParameters(values);
            // Saved under the same Id 1 that StartArchive later passes to InitializeSettings.
            settings.SaveSettings(1);
            database.CloseDatabase();
            return appPath;
        }

        private static ctl_Archive StartArchive(string aAppPath, TestEnvironment aEnv, List<string> aErrors)
        {
            // Uses the single-curve layout: a timestamp, then PV and its state, with three entries
            // each.
            return StartArchive(aAppPath, aEnv, aErrors, ArchiveColumns);
        }

        private static ctl_Archive StartArchive(string aAppPath, TestEnvironment aEnv, List<string> aErrors, string[] aColumns)
        {
            ctl_Archive archive = new ctl_Archive();
            // Each error message of the control is appended to aErrors; the caption is dropped.
            archive.SendErrorMessage += delegate(string aMessage, string aCaption) { aErrors.Add(aMessage); };
            archive.AutoArchiveButtonClick += delegate { };
            archive.Initialize(aAppPath, false, aEnv);
            // The columns are passed as a clone, so nothing the control does to its array can
            // change the static ArchiveColumns that every test shares.
            archive.InitializeSettingGrid((string[])aColumns.Clone());
            archive.InitializeSettings(1);
            return archive;
        }

        /// <summary>
        /// A click on the auto archive toggle button of the archive's tool bar.
        /// </summary>
        private static void ClickAutoArchive(ctl_Archive aArchive)
        {
            // Pushed is flipped by hand before the click is raised, because invoking OnButtonClick
            // only raises the event and does not toggle the button the way a real mouse click
            // does.
            ToolBarButton button = Find<ToolBar>(aArchive, "toolBar1").Buttons[(int)ctl_Archive.eButtonsPosition.eAutoArchivePos];
            button.Pushed = !button.Pushed;
            ClickToolBar(aArchive, ctl_Archive.eButtonsPosition.eAutoArchivePos);
        }

        private static void ClickToolBar(ctl_Archive aArchive, ctl_Archive.eButtonsPosition aPosition)
        {
            ToolBar toolBar = Find<ToolBar>(aArchive, "toolBar1");
            // OnButtonClick is protected, so reflection raises ButtonClick on toolBar1 for the
            // button at that index of Buttons, as a user's click would.
            typeof(ToolBar).GetMethod("OnButtonClick", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(toolBar, new object[] { new ToolBarButtonClickEventArgs(toolBar.Buttons[(int)aPosition]) });
        }

        /// <summary>
        /// A user who may not open private dialogs: the archive cannot offer its settings dialog.
        /// </summary>
        private class NoDialogEnvironment : TestEnvironment, MIDETRA.DTM.PrivateFunctions.IAppEnvironment
        {
            public NoDialogEnvironment(string aAppPath) : base(aAppPath) { }
            /// <summary>
            /// Because the class lists IAppEnvironment again, the interface's PrivateDialogEnabled
            /// maps to this member, which answers false. Code that reads the property through
            /// TestEnvironment still sees the base member.
            /// </summary>
            public new bool PrivateDialogEnabled { get { return false; } }
        }

        /// <summary>
        /// Settings of Id 1 for a new table on the MariaDB server that .ci/run starts.
        /// </summary>
        private static string MySqlArchiveAppPath(string aTable)
        {
            // A missing server variable fails the test with this message rather than skipping it.
            Assert.False(string.IsNullOrEmpty(Environment.GetEnvironmentVariable("ARCHIVE_MYSQL_SERVER")),
                "ARCHIVE_MYSQL_SERVER is not set: .ci/run starts the MariaDB server");
            // Every connection value comes from the environment; only the table name differs from
            // test to test.
            return ArchiveAppPath(CArchive.eArchive.eMySQL, delegate(string[] values)
            {
                values[(int)CDBSettingMySQL.eSettingMySQLData.eServer] = Environment.GetEnvironmentVariable("ARCHIVE_MYSQL_SERVER");
                values[(int)CDBSettingMySQL.eSettingMySQLData.eDatabase] = Environment.GetEnvironmentVariable("ARCHIVE_MYSQL_DATABASE");
                values[(int)CDBSettingMySQL.eSettingMySQLData.eTableName] = aTable;
                values[(int)CDBSettingMySQL.eSettingMySQLData.eUserId] = Environment.GetEnvironmentVariable("ARCHIVE_MYSQL_USER");
                values[(int)CDBSettingMySQL.eSettingMySQLData.ePassword] = Environment.GetEnvironmentVariable("ARCHIVE_MYSQL_PASSWORD");
            });
        }

        /// <summary>
        /// The rows of a table, their fields joined by |, after the names of its columns.
        /// </summary>
        private static List<string> ReadTable(string aTable)
        {
            List<string> lines = new List<string>();
            using (MySqlConnection connection = new MySqlConnection(string.Format("Server={0}; Database={1}; User ID={2}; Password={3}",
                Environment.GetEnvironmentVariable("ARCHIVE_MYSQL_SERVER"), Environment.GetEnvironmentVariable("ARCHIVE_MYSQL_DATABASE"),
                Environment.GetEnvironmentVariable("ARCHIVE_MYSQL_USER"), Environment.GetEnvironmentVariable("ARCHIVE_MYSQL_PASSWORD"))))
            {
                connection.Open();
                // The first line holds the column names joined by |, and each later line holds one
                // row.
                using (MySqlDataReader reader = new MySqlCommand("SELECT * FROM " + aTable, connection).ExecuteReader())
                {
                    string[] names = new string[reader.FieldCount];
                    for (int i = 0; i < names.Length; i++) names[i] = reader.GetName(i);
                    lines.Add(string.Join("|", names));
                    while (reader.Read())
                    {
                        object[] values = new object[reader.FieldCount];
                        reader.GetValues(values);
                        // Invariant culture makes a float read back as "42.5", never "42,5"; a
                        // DBNull field becomes an empty string.
                        lines.Add(string.Join("|", Array.ConvertAll(values, v => Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture))));
                    }
                }
            }
            return lines;
        }

        private static bool Record(ctl_Archive aArchive, string aTime, string aValue, string aState)
        {
            // The three cells follow the ArchiveColumns order: time, PV, state of PV. The false
            // flag is the per-point call, as opposed to the archive-all call with true. The result
            // tells whether the point was recorded.
            return aArchive.SaveCurvePointsSet(new string[] { aTime, aValue, aState }, false);
        }
        #endregion

        #region 017 archive
        [Fact]
        public void ArchiveRecordsValuesToACsvFileUnderItsHeader()
        {
            string csv = Path.Combine(Path.GetTempPath(), "archive-" + Guid.NewGuid().ToString("N") + ".csv");
            // User-defined formats make the stored CSV settings decide the output: day.month.year
            // dates and a decimal comma, so the input 42.5 is written as 42,5.
            string appPath = ArchiveAppPath(CArchive.eArchive.eCVS, delegate(string[] values)
            {
                values[(int)CDBSettingCvs.eSettingCSVData.eArchivePath] = csv;
                values[(int)CDBSettingCvs.eSettingCSVData.eUserDefinedFormats] = bool.TrueString;
            });
            TestEnvironment env = new TestEnvironment(appPath);
            List<string> errors = new List<string>();
            using (ctl_Archive archive = StartArchive(appPath, env, errors))
            {
                // Auto archiving is still off, so this point is refused: three calls leave only
                // two data rows under the header.
                Assert.False(Record(archive, "2026-03-01 08:15:30", "42.5", "0"));
                ClickAutoArchive(archive);
                Assert.True(Record(archive, "2026-03-01 08:15:30", "42.5", "0"));
                Assert.True(Record(archive, "2026-03-01 08:15:31", "43", "1"));
            }
            // The header is the column names separated by ';', in column order.
            Assert.Equal(new string[] { "TimeStamp;PV;State PV", "01.03.2026 08:15:30;42,5;0", "01.03.2026 08:15:31;43;1" },
                File.ReadAllLines(csv));
            // Neither the control's error event nor the environment's message list may have
            // received anything.
            Assert.Empty(errors);
            Assert.Empty(env.Messages);
            File.Delete(csv);
            Directory.Delete(appPath, true);

            // no CSV settings stored yet: the archive's own formats keep an afternoon hour
            appPath = ArchiveAppPath(CArchive.eArchive.eCVS, delegate(string[] values)
            {
                // Only the path is set, and the CSV rows are stripped from the model, so the
                // archive falls back to its own formats.
                values[(int)CDBSettingCvs.eSettingCSVData.eArchivePath] = csv;
            }, true);
            using (ctl_Archive archive = StartArchive(appPath, new TestEnvironment(appPath), errors))
            {
                ClickAutoArchive(archive);
                Assert.True(Record(archive, "2026-03-01 14:15:30", "42.5", "0"));
            }
            // Only the data row is checked: ':' separates day, month and year, and the hour stays
            // 14.
            Assert.Equal("01:03:2026 14:15:30;42,5;0", File.ReadAllLines(csv)[1]);
            Assert.Empty(errors);
            File.Delete(csv);
            Directory.Delete(appPath, true);
        }

        [Fact]
        public void ArchiveRecordingStoppedAndResumedAppendsToItsFile()
        {
            string csv = Path.Combine(Path.GetTempPath(), "archive-" + Guid.NewGuid().ToString("N") + ".csv");
            string appPath = ArchiveAppPath(CArchive.eArchive.eCVS, delegate(string[] values)
            {
                values[(int)CDBSettingCvs.eSettingCSVData.eArchivePath] = csv;
                values[(int)CDBSettingCvs.eSettingCSVData.eAppend] = bool.TrueString;
            });
            TestEnvironment env = new TestEnvironment(appPath);
            List<string> errors = new List<string>();
            using (ctl_Archive archive = StartArchive(appPath, env, errors))
            {
                // Recording is switched on, off and on again. The middle point is refused, and
                // with eAppend set the resumed recording writes into the same file: one header and
                // two rows.
                ClickAutoArchive(archive);
                // DateTime.Now.ToString() depends on the current culture, so only the line endings
                // are checked.
                Assert.True(Record(archive, DateTime.Now.ToString(), "1", "0"));
                ClickAutoArchive(archive);
                Assert.False(Record(archive, DateTime.Now.ToString(), "2", "0"));
                ClickAutoArchive(archive);
                Assert.True(Record(archive, DateTime.Now.ToString(), "3", "0"));
            }
            string[] lines = File.ReadAllLines(csv);
            Assert.Equal(3, lines.Length);
            Assert.Equal("TimeStamp;PV;State PV", lines[0]);
            Assert.EndsWith(";1;0", lines[1]);
            Assert.EndsWith(";3;0", lines[2]);
            Assert.Empty(errors);
            File.Delete(csv);
            Directory.Delete(appPath, true);
        }

        [Fact]
        public void ArchiveWithoutAutoArchivingSavesTheCompleteBufferOnArchiveAll()
        {
            string csv = Path.Combine(Path.GetTempPath(), "archive-" + Guid.NewGuid().ToString("N") + ".csv");
            string appPath = ArchiveAppPath(CArchive.eArchive.eCVS, delegate(string[] values)
            {
                values[(int)CDBSettingCvs.eSettingCSVData.eArchivePath] = csv;
                values[(int)CDBSettingCvs.eSettingCSVData.eUserDefinedFormats] = bool.TrueString;
            });
            List<string> errors = new List<string>();
            using (ctl_Archive archive = StartArchive(appPath, new TestEnvironment(appPath), errors))
            {
                // Auto archiving is switched off through the property this time, not through the
                // button.
                archive.AutoArchiving = false;
                Assert.False(Record(archive, "2026-03-01 08:15:30", "1", "0"));
                // A true second argument archives the buffer in one go. The file then holds only
                // this point and no header line, so the point refused above was not kept.
                Assert.True(archive.SaveCurvePointsSet(new string[] { "2026-03-01 08:15:31", "2", "0" }, true));
            }
            Assert.Equal(new string[] { "01.03.2026 08:15:31;2;0" }, File.ReadAllLines(csv));
            Assert.Empty(errors);
            File.Delete(csv);
            Directory.Delete(appPath, true);
        }

        [Fact]
        public void ArchiveSettingsDialogCancelledAfterChoosingAnotherTypeKeepsTheStoredArchive()
        {
            string csv = Path.Combine(Path.GetTempPath(), "archive-" + Guid.NewGuid().ToString("N") + ".csv");
            string appPath = ArchiveAppPath(CArchive.eArchive.eCVS, delegate(string[] values)
            {
                values[(int)CDBSettingCvs.eSettingCSVData.eArchivePath] = csv;
            });
            List<string> errors = new List<string>();
            using (ctl_Archive archive = StartArchive(appPath, new TestEnvironment(appPath), errors))
            using (Timer cancel = new Timer())
            {
                ClickAutoArchive(archive);
                // The private settings form is fetched before the click, so the timer can reach it
                // while it is shown.
                Form settings = (Form)typeof(ctl_Archive).GetField("m_FrmSettings", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(archive);
                // The settings click is expected to show the form modally, so ClickToolBar blocks
                // in its message loop. This WinForms timer ticks on the same UI thread inside that
                // loop: it picks the eAccess type and then cancels, which closes a modal form. The
                // Visible check skips ticks before the form appears.
                cancel.Interval = 200;
                cancel.Tick += delegate
                {
                    if (!settings.Visible) return;
                    Find<ComboBox>(settings, "cb_Archive").SelectedIndex = (int)CArchive.eArchive.eAccess;
                    settings.DialogResult = DialogResult.Cancel;
                };
                cancel.Start();
                ClickToolBar(archive, ctl_Archive.eButtonsPosition.eSettingsPos);
                cancel.Stop();
                // After the cancel, the CSV archive stored before is still in use, so the point
                // lands in csv under its header.
                Assert.True(Record(archive, "2026-03-01 08:15:30", "42", "0"));
            }
            string[] lines = File.ReadAllLines(csv);
            Assert.Equal(2, lines.Length);
            Assert.EndsWith(";42;0", lines[1]);
            Assert.Empty(errors);
            File.Delete(csv);
            Directory.Delete(appPath, true);
        }

        [Fact]
        public void ArchiveCreatesItsMySqlTableAndAppendsToItOnASecondStart()
        {
            // The table name is trend_ followed by 8 hex digits of a Guid.
            string table = "trend_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string appPath = MySqlArchiveAppPath(table);
            TestEnvironment env = new TestEnvironment(appPath);
            List<string> errors = new List<string>();
            using (ctl_Archive archive = StartArchive(appPath, env, errors))
            {
                ClickAutoArchive(archive);
                Assert.True(Record(archive, "2026-03-01 08:15:30", "42.5", "0"));
            }
            // The second start on the same settings finds the existing table and appends to it, so
            // both rows come back below one header.
            using (ctl_Archive archive = StartArchive(appPath, env, errors))
            {
                ClickAutoArchive(archive);
                Assert.True(Record(archive, "2026-03-01 08:15:31", "43", "1"));
            }
            Assert.Empty(errors);
            // The time column is VARCHAR(20), so the text comes back exactly as recorded; the
            // float reads back through invariant culture.
            Assert.Equal(new string[] { "TimeStamp|PV|State PV", "2026-03-01 08:15:30|42.5|0", "2026-03-01 08:15:31|43|1" },
                ReadTable(table).ToArray());
            Directory.Delete(appPath, true);
        }

        [Fact]
        public void ArchiveRefusesAMySqlTableWithOtherColumns()
        {
            string table = "trend_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string appPath = MySqlArchiveAppPath(table);
            // With private dialogs refused, the archive has to report the mismatch instead of
            // offering its settings dialog.
            TestEnvironment env = new NoDialogEnvironment(appPath);
            List<string> errors = new List<string>();
            using (ctl_Archive archive = StartArchive(appPath, env, errors))
            {
                ClickAutoArchive(archive);
                Assert.True(Record(archive, "2026-03-01 08:15:30", "42.5", "0"));
            }
            // That makes 9 + 6 = 15 entries: the PV layout followed by SV's value and state, three
            // entries each.
            string[] twoCurves = new string[ArchiveColumns.Length + 6];
            ArchiveColumns.CopyTo(twoCurves, 0);
            new string[] { "SV", "°C", "FLOAT", ctl_Archive.strLangStatusKey + " SV", "", "INT" }.CopyTo(twoCurves, ArchiveColumns.Length);
            using (ctl_Archive archive = StartArchive(appPath, env, errors, twoCurves))
            {
                ClickAutoArchive(archive);
                // The existing table has only the PV columns, so the two-curve archive refuses to
                // record.
                Assert.False(Record(archive, "2026-03-01 08:15:31", "43", "1"));
            }
            // Exactly one error and one environment message come from the refusal, and the table
            // still holds only its header line and the first row.
            Assert.Single(errors);
            Assert.Single(env.Messages);
            Assert.Equal(2, ReadTable(table).Count);
            Directory.Delete(appPath, true);
        }

        [Fact]
        public void ArchiveSettingsDialogTakesItsLabelsFromTheShippedDictionaryOfTheLanguage()
        {
            List<string> errors = new List<string>();
            // This test runs on the shipped folder itself, without a copy, since it only reads
            // labels.
            using (ctl_Archive archive = StartArchive(ShippedAppPath(), new TestEnvironment(ShippedAppPath()), errors))
            {
                // After the language change, the labels of the settings form are read through the
                // private field without showing the form.
                archive.SetLanguage("deu");
                Form settings = (Form)typeof(ctl_Archive).GetField("m_FrmSettings", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(archive);
                Assert.Equal("Trennzeichen", Find<Label>(settings, "lb_Separator").Text);
                Assert.Equal("Abbrechen", Find<Button>(settings, "bt_Cancel").Text);
                Assert.Equal("MS Access", Find<GroupBox>(settings, "gbArchiveAccess").Text);
                Assert.Equal("Pfad der Datenbank", Find<Label>(settings, "lb_DatabasePath").Text);
                Assert.Equal("Verbindungszeichenfolge", Find<Label>(settings, "lb_ConString").Text);
            }
            Assert.Empty(errors);
        }
        #endregion
    }
}
