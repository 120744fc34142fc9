/*
 * Declares one callback, ObjectDisconnected, that receives a CRemoteError.
 */
using MIDETRA.DTM.Remoting;

namespace RENLENIX.Core {
    internal interface IRemotePanicHandler {
        void ObjectDisconnected(CRemoteError aError);
    }
}
