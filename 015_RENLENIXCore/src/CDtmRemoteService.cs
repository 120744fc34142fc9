/*
 * Acts as a remoting tracking handler that passes disconnections of panic-unmarshaled remote
 * objects to the IRemotePanicHandler given at construction. It ignores marshal and unmarshal
 * notifications.
 */
using System.Runtime.Remoting;
using System.Runtime.Remoting.Activation;
using System.Runtime.Remoting.Services;
using MIDETRA.DTM.Remoting;
using MIDETRA.DTM.DeviceDTM.Business.Remoting;

namespace RENLENIX.Core
{
    internal sealed class CDtmRemoteService : CRemoteService, ITrackingHandler
    {
        private IRemotePanicHandler m_PanicHandler = null;    
        public  CDtmRemoteService(IRemotePanicHandler panicHandler)
            : base()
        {
            m_PanicHandler = panicHandler;
        }

        #region ITrackingHandler members
        public void DisconnectedObject(object obj)
        {
            // The cast throws InvalidCastException if the disconnected object is not a
            // CRemoteObject.
            CRemoteObject remoteObject = (CRemoteObject)obj;
            if (m_PanicHandler != null)
                if (remoteObject.IsPanicUnMarshaled)
                    m_PanicHandler.ObjectDisconnected(remoteObject.Error);
        }
        public void UnmarshaledObject(object obj, ObjRef objRef)
        {
           
        }
        public void MarshaledObject(object obj, ObjRef objRef)
        {

        }
        #endregion
    }
}
