/*
 * Converts numeric function arguments between units listed in an XML unit table and reports
 * problems to the user through the application environment. Both public entry points call
 * DoUnitConversionInt. It loads the table file, picks the unit list for the named quantity, and
 * rewrites each value argument in place, going from its source unit through the list's base unit
 * to the target unit. Both entry points catch any exception, show its message and stack trace, and
 * return false.
 */
using System;
using System.Windows.Forms;

using IXRIRIO.TurboDataSet;

using MIDETRA.DTM.PrivateFunctions;
using MIDETRA.DTM.Model.DataModel;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.EventLog;

using LANTAVIA.Libraries.VirtDatabase;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Core
{
    /// <summary>
    /// Summary description for CUnitConversion.
    /// </summary>
    public class CUnitConversion
    {
        private static CDtmUnitTables LoadUnitTable
            (
            String aUnitTablePath,
            String aUnit,
            IAppEnvironment a_env
            )
        {
            // if the file does not exist, check local directory
            if (!System.IO.File.Exists(aUnitTablePath))
            {
                // A path that does not exist as given is resolved against the application folder;
                // Path.Combine returns an absolute second argument unchanged, so only relative
                // paths really change.
                aUnitTablePath = System.IO.Path.GetFullPath(
                    System.IO.Path.Combine(a_env.AppPath, aUnitTablePath));
            }

            // A new CDtmUnitTables is built on every call, so its already-loaded check never hits
            // and the file is read each time.
            CDtmUnitTables dtmUnitTables = new CDtmUnitTables();
            
            try
            {
                if (!dtmUnitTables.LoadUnitTable2(aUnitTablePath, aUnit))
                {
                    String strMsg;
                    // The localized text is used as a format string, with the unit as argument 0
                    // and the table path as argument 1.
                    strMsg = CLanguageTable.GetDictText ( "MSG_UnitConversionErr",
                                                          a_env.AppPath,
                                                          a_env.Language );
                    strMsg = String.Format ( strMsg, aUnit, aUnitTablePath );

                    a_env.ShowMessage(strMsg,
                        a_env.AppropriateGuiLabel,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning,
                        MessageBoxDefaultButton.Button1);

                    return null;
                }
            }
            catch (System.Exception ex)
            {
                String OutputMessage = "Exception: " + ex.Message +
                    Environment.NewLine + Environment.NewLine + ex.StackTrace;

                a_env.ShowMessage(OutputMessage,
                    a_env.AppropriateGuiLabel,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error,
                    MessageBoxDefaultButton.Button1);

                // Load exceptions are shown with their stack trace and turned into null, which the
                // caller treats as failure without showing a second message.
                return null;
            }

            return dtmUnitTables;
        }

        private static CXMLUnitTable LoadUnitList
            (
            CDtmUnitTables aUnitTable,
            String aUnitTablePath,
            String aUnit,
            IAppEnvironment a_env
            )
        {
            // A null table means LoadUnitTable has already reported the problem, so nothing more
            // is shown.
            if (aUnitTable == null)
                return null;

            // Null here means no loaded table contains the unit key.
            CXMLUnitTable unitList = aUnitTable.GetXMLUnitTable(aUnit);

            if (unitList == null)
            {
                String strMsg;
                strMsg = CLanguageTable.GetDictText ( "MSG_NoUnitlistErr",
                                                      a_env.AppPath,
                                                      a_env.Language );
                strMsg = String.Format ( strMsg, aUnit, aUnitTablePath );

                a_env.ShowMessage(strMsg,
                    a_env.AppropriateGuiLabel,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning,
                    MessageBoxDefaultButton.Button1);

                return null;
            }

            return unitList;
        }

        private static bool DoUnitConversionInt
            (
            bool bIncludePreviousUnit,
            IFunctionArgument[] a_args,
            IAppEnvironment a_env
            )
        {
            //  Argument table arrangement:
            //  unit table path filename | unit table name | unit to convert into |
            //  number to convert | 
            //  i.e. "Units.xml" | "Mass_Flow" | "mg|mi"

            String strUnitTablePath = a_args[0].Value;
            String strUnit = a_args[1].Value;
            String strConvertToUnit = a_args[2].Value;
            String strPrevConvertedUnit;

            // Values start at index 3 in plain mode. With a previous unit, index 3 holds the
            // source unit for all values and index 4 receives the target unit, so values start at
            // 5 and at least five arguments are needed.
            int iArgNum = (bIncludePreviousUnit) ? 5 : 3;
            bool bCopyMode = false;

            CDtmUnitTables dtmUnitTables;

            dtmUnitTables = LoadUnitTable(strUnitTablePath, strUnit, a_env);
            if (dtmUnitTables == null)
                return false;

            CXMLUnitTable unitList = LoadUnitList(dtmUnitTables, strUnitTablePath, strUnit, a_env);
            if (unitList == null)
                return false;

            // here we grab the base unit
            String strBaseUnit = unitList.BaseUnit;

            int iArgIndex = 0;
            // An argument whose text is "copy" is never converted itself, and every argument after
            // it gets the target unit name written as its Value instead of a converted number.
            for (int i = iArgNum; i <= a_args.Length - 1; i++)
            {
                // if "copy" is present, arguments after do not get converted 
                if (a_args[i].Value == "copy")
                    bCopyMode = true;
                else
                {
                    // if this is a converting-into function, get the settings from the precious parameters
                    if (bIncludePreviousUnit)
                    {
                        strPrevConvertedUnit = a_args[3].Value;
                    }
                    else
                    {
                        // In plain mode each value carries its own source unit; values whose unit
                        // is not in the same table as the unit key are left unchanged.
                        strPrevConvertedUnit = a_args[i].Unit;
                    }

                    // are we in copy mode?
                    if (!bCopyMode)
                    {
                        // only convert if this is the proper unit for this table
                        if (dtmUnitTables.IsSameBaseUnit(strUnit, strPrevConvertedUnit))
                        {
                            // get the value
                            double val = a_args[i].DoubleValue;

                            // change the to base:

                            // table to convert to base
                            int iFindArgBaseConv = unitList.Find(strPrevConvertedUnit, true);
                            // conversion from prev unit
                            double gainArgBaseConv = unitList.GetGain(iFindArgBaseConv);
                            double offsetArgBaseConv = unitList.GetOffset(iFindArgBaseConv);

                            // table to use the base conversion
                            int iFindBase = unitList.Find(strBaseUnit, true);
                            // conversion to base
                            double gainBase = unitList.GetGain(iFindBase);
                            double offsetBase = unitList.GetOffset(iFindBase);

                            // Converts to the base unit: with base gain 1, source gain 2 and all
                            // offsets 0, a value of 10 becomes (10 + 0) * 2 / 1 = 20.
                            val = ((val + (offsetArgBaseConv - offsetBase)) * gainArgBaseConv) / gainBase;

                            // change base to new one:

                            // tnew base table
                            int iFindNewConv = unitList.Find(strConvertToUnit, true);
                            // conversion to new base
                            double gainNewConv = unitList.GetGain(iFindNewConv);
                            double offsetNewConv = unitList.GetOffset(iFindNewConv);

                            // Converts from the base unit to the target: with target gain 4 and
                            // offsets 0, the 20 above becomes 20 * 1 / 4 + 0 = 5.
                            val = val * gainBase / gainNewConv + (offsetBase - offsetNewConv);

                            // insert the value back into the argument
                            a_args[i].DoubleValue = val;
                        }
                    }
                    else // if we are in copy mode
                    {
                        // copy the unit
                        a_args[i].Value = strConvertToUnit;
                    }
                }
            }

            // if to to converts to that and Previous Unit
            if (bIncludePreviousUnit)
            {
                // insert the current unit into the last arg of strUnits
                a_args[4].Value = strConvertToUnit;
            }

            // True means the table loaded and the loop finished, not that any value was actually
            // converted.
            return true;
        }

        public static bool DoUnitConversion
            (
            IFunctionArgument[] a_args,
            IAppEnvironment a_env
            )
        {
            try
            {
                return DoUnitConversionInt(false, a_args, a_env);
            }
            catch (System.Exception ex)
            {
                // Any exception, including an index error from too few arguments, ends here as a
                // message box and a false result.
                String OutputMessage = "Exception: " + ex.Message +
                    Environment.NewLine + Environment.NewLine + ex.StackTrace;

                a_env.ShowMessage(OutputMessage,
                              a_env.AppropriateGuiLabel,
                              MessageBoxButtons.OK,
                              MessageBoxIcon.Error,
                              MessageBoxDefaultButton.Button1);

                return false;
            }
        }
        public static bool DoUnitConversion2
            (
            IFunctionArgument[] a_args,
            IAppEnvironment a_env
            )
        {
            try
            {
                // Converts from the unit in argument 3 and writes the target unit into argument 4;
                // with fewer than five arguments the index error is caught below.
                return DoUnitConversionInt(true, a_args, a_env);
            }
            catch (System.Exception ex)
            {
                String OutputMessage = "Exception: " + ex.Message +
                    Environment.NewLine + Environment.NewLine + ex.StackTrace;

                a_env.ShowMessage(OutputMessage,
                              a_env.AppropriateGuiLabel,
                              MessageBoxButtons.OK,
                              MessageBoxIcon.Error,
                              MessageBoxDefaultButton.Button1);

                return false;
            }
        }

    }
}
