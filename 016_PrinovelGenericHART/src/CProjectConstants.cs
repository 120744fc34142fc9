// Class for publishing project constants, in particular the GUIDs used
//
public class CProjectConstants
{
    /// <summary>
    /// Name and BrandLabelRevision are plain string constants; nothing in these files reads them.
    /// </summary>
    public const string Name = "RENLENIXPrinovelGenHART";
    public const string BrandLabelRevision = "1";

    // Register services
    public
        const MIDETRA.DTM.FDT.Runtime.CRTRegisterServices.RTCommProtocolId RegisterServices =
        MIDETRA.DTM.FDT.Runtime.CRTRegisterServices.RTCommProtocolId.Hart;

    public const string TypeLibId = "07317EEB-37F9-42de-83C8-4916D6D1D34F";

    public class CBusiness
    {
        /// <summary>
        /// CDtmMain's Guid and ProgId attributes take these two values, so changing them changes
        /// the COM identity under which the DTM is registered.
        /// </summary>
        public const string ClassId = "3E0C8292-6CCB-4cef-A2FF-C74DE339D39C";
        public const string InterfaceId = "B8458BCE-8634-44a7-A2A6-5F5B6D8D65B0";
        public const string ProgId = "RENLENIXPrinovelGenHART.CDtmMain";
    }

    /// <summary>
    /// Presentation-side COM identifiers, with the same ClassId and ProgId pairing as CBusiness.
    /// </summary>
    public class CPresentation
    {
        public const string ClassId = "7618A687-1EED-4374-86DD-651A0FD1EB3C";
        public const string ProgId = "RENLENIXPrinovelGenHART.CDtmGUIControl";
    }
}
