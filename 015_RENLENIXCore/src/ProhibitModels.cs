using MIDETRA.DTM.DeviceDTM.Business;

namespace RENLENIX.Core {
    public enum ProhibitModels {
        eOperation,
        eConfigure,
        /// <summary>Offline work (configuring the data set) needs the licence: eConfigure.</summary>
        Offline = eConfigure
    }
}
