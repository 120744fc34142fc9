/*
 * Wraps a license module read through an IModuleReader and exposes its three named limits
 * (parameter, function and version) as checks and limit properties. Each check or property passes
 * the matching key string to the base IsExceeded or GetLimit. The cRights and cLimits arrays are
 * the key sets that CLicenseProvider hands out for the general module.
 */
using System.Runtime.InteropServices;
using LANTAVIA.Libraries.Signature;

namespace RENLENIX.Core
{
    /// <summary>
    /// License module for Device type
    /// </summary>
    [ComVisible(false)]
    public sealed class CDeviceTypeModule : CLicenseModule
    {
        internal const string cParameter = "parameter";
        internal const string cFunction = "function";
        internal const string cVersion = "version";
        public const string cUnlicensed = "Unlicensed";
        public const string cTrial = "Trial";
        public const string cStandard = "Standard";
        public const string cProfessional = "Professional";
        public const string cSite = "Site";
        public const string cLicenseInvalidModuleKey = "LicenseInvalidModule";
        /// <summary>
        /// Right names listed from Unlicensed to Site; CLicenseProvider.GetRights returns this
        /// array when the reader is the general module.
        /// </summary>
        internal static readonly string[] cRights = new string[] { cUnlicensed, cTrial, cStandard, cProfessional, cSite };
        /// <summary>
        /// Limit keys that CLicenseProvider.GetLimits returns only for the general module of a
        /// provider built as licensor; in every other case it declares no limits.
        /// </summary>
        internal static readonly string[] cLimits = new string[] { cParameter, cFunction, cVersion };
     
        public CDeviceTypeModule(IModuleReader reader) : base(reader)
        {        
        }
        /// <summary>
        /// CLicenseProvider.Verify calls these three checks with the counts it is given, and when
        /// one reports true it logs a message holding that count and the matching limit.
        /// </summary>
        public bool IsParamExceeded(int count)
        {
            return IsExceeded(cParameter, count);
        }
        public bool IsFuncExceeded(int count)
        {
            return IsExceeded(cFunction, count);
        }
        public bool IsVersionExceeded(int count)
        {
            return IsExceeded(cVersion, count);
        }
        public int GetParamLimit
        {
            get
            {
                return (GetLimit(cParameter));
            }
        }
        public int GetFuncLimit
        {
            get
            {
                return (GetLimit(cFunction));
            }
        }
        public int GetVersionLimit
        {
            get
            {
                return (GetLimit(cVersion));
            }
        }

    }
}
