/*
 * Hosts the DTM's GUI side over remoting. It creates a CDtmRemoteService with itself as the panic
 * handler and keeps a type resolver over the calling assembly alive until TerminateGUI disposes
 * it.
 */
using System;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.Reflection;
using Jigfdt.Fdt100;
using LANTAVIA.Libraries.Core;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.DeviceDTM.Presentation;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.Remoting;
using MIDETRA.DTM.DeviceDTM;
using MIDETRA.DTM.DeviceDTM.Business.Remoting;
namespace RENLENIX.Core
{
    public class CDtmCoreGUIControl : CDtmActiveXInterface, IRemotePanicHandler
    {
        private CAssemblyTypeResolveHandler m_TypeResolveHandler = null;
        public CDtmCoreGUIControl()
        {
            //initialize the Assembly Type resolver
            Assembly[] knowAssemblies = new Assembly[] { Assembly.GetCallingAssembly() };
            m_TypeResolveHandler = new CAssemblyTypeResolveHandler();
            m_TypeResolveHandler.Add(new CKnownAssemblyTypeResolver(knowAssemblies));
        }

        protected override CRemoteService CreateRemoteService()
        {
            // The service passes disconnected panic-unmarshaled objects back to ObjectDisconnected
            // below, which ignores them.
            return new CDtmRemoteService(this);
        }

        protected override CRemoteService.rsState StartRemoteService(CRemoteService remoteService, CDtmRemotingRoot remoteRoot)
        {
            CRemoteService.rsState ret = base.StartRemoteService(remoteService, remoteRoot);
            return ret;
        }

        protected override void TerminateGUI()
        {
            base.TerminateGUI();
            // The field is cleared before Dispose, so a second TerminateGUI call finds null and
            // does not dispose the resolver twice.
            if (m_TypeResolveHandler != null)
            {
                IDisposable typeResolveHandler = m_TypeResolveHandler;
                m_TypeResolveHandler = null;
                typeResolveHandler.Dispose();
            }
        }

        #region  IRemotePanicHandler
        public void ObjectDisconnected(CRemoteError aError)
        {
        }
        #endregion
    }
}
