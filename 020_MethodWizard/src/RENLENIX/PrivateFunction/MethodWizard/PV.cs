/*
 * Holds string constants that name process variable fields: the analog value, the digital value
 * and the digital units.
 */
namespace RENLENIX.PrivateFunction.MethodWizard
{
    class PV
    {
        // Analog Variables
        public const string ANALOG_VALUE = "PV.ANALOG_VALUE";
        // Digital Outputs
        public const string DIGITAL_VALUE = "PV.DIGITAL_VALUE";
        public const string DIGITAL_UNITS = "PV.DIGITAL_UNITS";
 
    }
}
