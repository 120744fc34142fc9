using MIDETRA.DTM.DeviceDTM.Business;

namespace RENLENIX.Core {
    public enum ProhibitModels {
        eOperation,
        eConfigure
    }
}
