/*
 * Works out a device count from the license information stored under an environment token and
 * writes it, as a string, into argument 0. A non-empty Devices entry is used when the CodeDevices
 * entry is not "True"; otherwise the license type picks argument 1, 2 or 3. Any exception,
 * including a missing token entry or too few arguments, is shown in an error message box.
 */
using System;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.Core
{
    public class CLicenseConsumer
    {
        public static bool GetLicense(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            //
            //Arg Bezeichnung
            //0   (Out)Wert
            //1   Param1 Anz-Geräte>=(Standard)
            //2   Param2 Anz-Geräte>=(Professional)
            //3   Param3 Anz-Geräte>(Site)
            //
            try
            {
                //Array für die Infos
                string[] arr_licenseInformation = (string[])a_env.GetObjectFromToken("PrivateFunction.Core.LicenseInformation");
                //verwendete Einträge der Lizenzinformation:
                // Index   Beschreibung
                //  2        Type           [Standard|Professional|Site]
                //  9        CodeDevices    [True|False]
                // 10        Devices
                //
                string licenseType = arr_licenseInformation[2];
                // The comparison is case-sensitive, so only the exact text "True" sets isGetypt;
                // "true" leaves it false.
                bool isGetypt = (string.Compare(arr_licenseInformation[9], bool.TrueString, false)==0);
                string _devices = arr_licenseInformation[10];
                // Stays "0" when the license type is none of the three names, for example an empty
                // or misspelled type.
                string newValue = "0";
                // Example: CodeDevices "False" and Devices "25" give "25" whatever the type;
                // CodeDevices "True", type "Site" give the value of argument 3.
                if (!isGetypt && _devices != string.Empty)
                {
                    newValue = _devices;
                }
                else if (licenseType == "Standard")
                {
                    newValue = a_args[1].Value;
                }
                else if (licenseType == "Professional")
                {
                    newValue = a_args[2].Value;
                }
                else if (licenseType == "Site")
                {
                    newValue = a_args[3].Value;
                }
                a_args[0].Value = newValue;
                return true;
            }
            catch (Exception ex)
            {
                string msg = "Exception: " + ex.Message + Environment.NewLine + Environment.NewLine + ex.StackTrace;
                a_env.ShowMessage(msg, a_env.AppropriateGuiLabel, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error, System.Windows.Forms.MessageBoxDefaultButton.Button1);
                // True is returned on this path too, so callers cannot detect failure from the
                // result.
                return true;
            }
        }
    }
}
