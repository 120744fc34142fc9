using System;
using System.Diagnostics;
using System.Reflection;
using System.Resources;
using System.Security.Cryptography;
using System.Timers;
using System.Windows.Forms;
using System.Xml;
using Jigfdt.Fdt100;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.Signature;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.Global.Tracing;
using MIDETRA.DTM.Model.DataServer;
using MIDETRA.DTM.Remoting;
using System.Runtime.Remoting.Services;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.Core
{
    /// <summary>
    /// DTM DeviceDTM library core for the device DTM development.
    /// Base class for all device DTM technology
    /// </summary>
    public abstract class CDtmCoreDevice : CDeviceDtm, IRemotePanicHandler
    {
        private CAssemblyResolveHandler m_ResolveHandler;
        private CAssemblyTypeResolveHandler m_TypeResolveHandler;
        private CDtmRemoteService m_RemoteService;

        private ProhibitModels m_ProhibitModel;
        private RequiredRights m_RequiredRight;
        internal static readonly string[] cRequiredRights = new string[] { "Standard", "Professional", "Site" };

        /// <summary>
        /// The device DTM of the installation path. Types and assemblies that remoting asks for
        /// by name are resolved among the DTM's own assemblies and those already loaded.
        /// </summary>
        public CDtmCoreDevice(CRTContext aRtContext, string aInstallationPath)
            : base(aRtContext, aInstallationPath)
        {
            m_ResolveHandler = new CAssemblyResolveHandler();
            m_ResolveHandler.Add(new CCurrentDomainAssemblyResolver());
            m_TypeResolveHandler = new CAssemblyTypeResolveHandler();
            m_TypeResolveHandler.Add(new CKnownAssemblyTypeResolver(new Assembly[] { GetType().Assembly, typeof(CDtmCoreDevice).Assembly }));
        }
        /// <summary>
        /// On elapsed invoked when the timer is trigger.
        /// </summary>
        /// <param name="sender">Sender Timer.</param>
        /// <param name="e">Event Argument.</param>
        private void OnElapsedInvoked(object source, System.Timers.ElapsedEventArgs e)
        {
            RTContext.DtmInterface.InQueue.QueueCall(this, "OnTrialElapsed", new object[] { source, e });
        }
       
        protected CLicenseModule GetLicenseModule()
        {
            try
            {
                CDtmDataModel dbase = (CDtmDataModel)RTContext.DataModel;
                CTransServer tServer = (CTransServer)dbase.GetDataServer(CProcessTransServer.MainServerId);
                return tServer.GetLicenseModule("General");
            }
            catch (Exception)
            {

            }
            return null;
        }
          
        protected LANTAVIA.Libraries.Signature.CLicenseProvider Licensor
        {
            get
            {
                ILicenseProvider pro = (ILicenseProvider)DataServer;
                return pro.Licensor;
            }
        }

        public ProhibitModels ProhibitModel
        {
            get { return this.m_ProhibitModel; }
            set { this.m_ProhibitModel = value; }
        }
        public RequiredRights RequiredRight
        {
            get { return this.m_RequiredRight; }
            set { this.m_RequiredRight = value; }
        }

        /// <summary>
        /// Trial sessions are turned off by default.
        /// They can only be switched before a trial session has been created.
        /// </summary>
        private static bool m_TrialSessionEnabled = false;
        private static CTrialSession m_TrialSession = null;
        public bool TrialSessionEnabled
        {
            get
            {
                return m_TrialSessionEnabled;
            }
            set
            {
                if (m_TrialSession != null)
                    return;
                else
                    m_TrialSessionEnabled = value;
            }
        }

        /// <summary>
        /// Returns the company name of  Assembly.
        /// </summary>
        /// <returns></returns>
        static protected string Company(Assembly aAssembly)
        {
            AssemblyCompanyAttribute companyNameAttribute = (AssemblyCompanyAttribute)Attribute.GetCustomAttribute(aAssembly, typeof(AssemblyCompanyAttribute));            
            return (companyNameAttribute.Company);            
        }

        /// <summary>
        /// Returns the title name of  Assembly.
        /// </summary>
        /// <returns></returns>
        static protected string Title(Assembly aAssembly)
        {
            AssemblyTitleAttribute titleAttribute = (AssemblyTitleAttribute)Attribute.GetCustomAttribute(aAssembly, typeof(AssemblyTitleAttribute));            
            return (titleAttribute.Title);            
        }

        protected override CDtmDataModel CreateDataModel(CRTContext rtContext)
        {
            return new CPreDataModel(rtContext);
        }
        /// <summary>
        ///This function allows to create a specific instance of the server for overriding.
        /// </summary>
        /// <param name="rtContext">IN, Represent the runtime context, an instance of RTContext</param>
        /// <returns>CDtmServer, the server for managing the device information</returns>
        protected override CDtmServer CreateServer(CRTContext rtContext)
        {
            return new CTransServer(rtContext);
        }
       

        ///<summary>
        ///list of Handling DTM events.
        ///</summary>
        public override void DtmEvent(RTDtmEventType aEvent, object aEventParameter)
        {
            base.DtmEvent(aEvent, aEventParameter);

            if (aEvent == RTDtmEventType.RTCoreEvent)
            {

                switch (FdtState)
                {
                    case RTDtmFdtState.ApplicationLoaded:
                        if (IsTrialLicense() && m_TrialSessionEnabled)
                        {
                            //create the trial session 
                            if (m_TrialSession == null)
                            {
                                m_TrialSession = new CTrialSession();
                                m_TrialSession.Initialize(RTContext);
                                m_TrialSession.Start();
                                m_TrialSession.DisplayMessage(RTContext);
                            }
                        

                            if (m_TrialSession != null)
                            {
                                try
                                {
                                    RTContext.FunctionMan.DtmFunctions.EnumeratedFunctionFilter =
                                        new CRTDtmFunctions.DEnumeratedFunctionFilter(EnumeratedFunctionFilter);
                                    if (!(m_TrialSession.ContainsElapsedDelegate(RTContext.SystemTag)))
                                    {
                                        m_TrialSession.AddElapsedDelegate(RTContext.SystemTag, OnElapsedInvoked);
                                    }
                                    RTContext.Tracer.ReportMessage(MethodBase.GetCurrentMethod() + " Trial Session: delegate added:" + 
                                        RTContext.SystemTag + ";current count = " + m_TrialSession.CountElapsedDelegate.ToString(), ITracer.RTSeverity.Info);

                                }
                                catch (Exception err)
                                {
                                    RTContext.LogErrorMessage(err.Message + Environment.NewLine + err.StackTrace);
                                }
                            }
                        }
                        break;

                   

                    case RTDtmFdtState.Aborting:
                    case RTDtmFdtState.Terminated:

                        //if trial session is turned on, it get all the elapsed delegate removed
                        if (IsTrialLicense() && m_TrialSessionEnabled && m_TrialSession != null)
                        {
                            m_TrialSession.RemoveElapsedDelegate(RTContext.SystemTag);
                            RTContext.Tracer.ReportMessage(MethodBase.GetCurrentMethod() + " Trial Session: delegate removed:" +
                                    RTContext.SystemTag + ";current count = " + m_TrialSession.CountElapsedDelegate.ToString(),
                                    ITracer.RTSeverity.Info);
                            if(m_TrialSession.CountElapsedDelegate == 0)
                            {
                                m_TrialSession.Dispose();
                                m_TrialSession = null;

                                RTContext.Tracer.ReportMessage(MethodBase.GetCurrentMethod() + " Trial Session: all disposed", ITracer.RTSeverity.Info);
                            }
                        }
                        break;
                }
            }
            else if (aEvent == RTDtmEventType.RTLCIDChanged)
            {
                if (IsTrialLicense() && m_TrialSessionEnabled && m_TrialSession != null)
                {  
                    m_TrialSession.SetLanguage(RTContext);
                }
            }
            
        }
    
 
        /// <summary>
        /// Connect an FDT Communication object to the DeviceDTM
        /// </summary>
        /// <param name="communication"> a reference to an FDT Communication object</param>
        /// <returns> true is connection worked</returns>
        protected override bool IDtm_SetCommunication(IFdtCommunication communication)
        {
            Tracer.EnterMethod(MethodInfo.GetCurrentMethod(), communication);
            bool bResult = false;
            try
            {
                //TrialSessionExpired: can't set communication, can't download, can't upload,can't go online  
                if (IsTrialLicense() && m_TrialSessionEnabled && IsTrialSessionExpired())
                {
                    m_TrialSession.DisplayMessage(RTContext, "LicenseTrialSessionNoMoreCommunication");
                    bResult = false;
                }  
                else
                {
                    bResult = base.IDtm_SetCommunication(communication);
                }

                return (bResult);
            }
            catch (Exception Err)
            {
                Tracer.ReportException(Err);

                return (bResult);
            }
            finally
            {
                Tracer.LeaveMethod(bResult);
            }
        }
        protected override string IDtm_GetFunctions(string OperationState)
        {
            Tracer.EnterMethod(MethodInfo.GetCurrentMethod(), OperationState);
            string functions = string.Empty;
            try
            {
                functions = base.IDtm_GetFunctions(OperationState);
                if (IsTrialLicense() && m_TrialSessionEnabled && IsTrialSessionExpired())
                {
                   functions = TrialSessionRemoveDefaultFunction(functions);
                }
                return functions;
            }
            catch (Exception Err)
            {
                Tracer.ReportException(Err);
                return functions;
            }
            finally
            {
                Tracer.LeaveMethod(functions);
            }
        }

        /// <summary>
        /// CRT_PROHIBIT_CONFIGURE when no License or License not Expired
        /// CRT_PROHIBIT_LINEAR_SELECT
        /// CRT_PROHIBIT_DEVICEDTM
        /// CRT_PROHIBIT_DOWNLOAD
        /// CRT_PROHIBIT_ONLINE
        /// CRT_PROHIBIT_PLANT_LOAD
        /// CRT_PROHIBIT_PLANT_OPEN
        /// CRT_PROHIBIT_PLANT_NEW
        /// CRT_PROHIBIT_PLANT_SAVE
        /// CRT_PROHIBIT_IMPORT_EXPORT_PLANT
        /// </summary>
        /// <param name="aOperationKey">CRT, Represents the operation that can be prohibited, it can be CRT_PROHIBIT_CONFIGURE or CRT_PROHIBIT_LINEAR_SELECT</param>
        /// <returns>bool, Return true to prohibit the operation or false to allow the operation to be done</returns>
        virtual protected bool ProhibitConfigure(RTKeyOperation aOperationKey)
        { 
            if (IsTrialSessionExpired() && TrialSessionExpiredProhibitOperation(aOperationKey))
            {
                return true;
            }
            if (aOperationKey != RTKeyOperation.RTConfigure)
                return (false);
           
            //License verification
            CLicenseModule module = GetLicenseModule();
                if (module != null)
                {
                    if (module.IsAtLeastGranted(cRequiredRights[(Int32)m_RequiredRight]))
                        return (false);
                }
            string key = string.Empty;
            if (module == null || module.Right == CDeviceTypeModule.cUnlicensed || module.IsExpired)
                key = "LicenseInvalidModule";

            //trial days elapsed.
            if (key == string.Empty)
            {
                try
                {
                    int elapsed = CTrialDays.GetElapsedTrialDays(Licensor.Company, Licensor.Product);
                    TrialLicenseErrors errType = CTrialDays.ElapsedTrialDaysToTrialLicenseErrors(elapsed);
                    key = CTrialDays.TrialLicenseErrorsToMessageKey(errType);
                }
                catch (Exception Err)
                {
                    RTContext.LogErrorMessage(Err.Message + Environment.NewLine + Err.StackTrace);
                    return true;
                }
            }

           
            if (key != string.Empty)
            {
                CDtmDataModel dataModel = (CDtmDataModel)RTContext.DataModel;
                CTransServer server = (CTransServer)dataModel.GetDataServer(CProcessTransServer.MainServerId);
                RTContext.LogErrorMessage(server.GetAllDictonaryText(key));

                return true;
            }
            return false;
        }

        virtual protected bool IsTrialLicense()
        {
            CLicenseModule module = GetLicenseModule();
            if (module != null && module.Right.CompareTo(CDeviceTypeModule.cTrial) == 0)
                return true;

            return false;
        }
        virtual protected bool IsTrialSessionExpired()
        {
            if (m_TrialSession != null && m_TrialSession.ElapsedTimes >= 2)
                return true;
            return false;
        }
        virtual protected bool TrialSessionExpiredProhibitOperation(RTKeyOperation aOperationKey)
        {
            switch (aOperationKey)
            {
                case RTKeyOperation.RTConfigure:
                    m_TrialSession.DisplayMessage(RTContext, "LicenseTrialSessionNoMoreDTM");
                    return true;
                case RTKeyOperation.RTDownload:
                case RTKeyOperation.RTOnline:
                    m_TrialSession.DisplayMessage(RTContext, "LicenseTrialSessionNoMoreCommunication");
                    return true;
                

            }
            return false;
        }
        virtual protected CRTDtmFunctions.CRTFunctionFilter TrialSessionFunctionFilterDisabled(CRTOperationPhase.RTDtmOperationPhase aOpPhase,
                                                string aFunctionName,
                                                XmlElement aFunctionNode)
        {
            CRTDtmFunctions.CRTFunctionFilter filter = null;
            string xpathAllowedplantNode = ".//@separator";
            XmlNode separatorNode = aFunctionNode.SelectSingleNode(xpathAllowedplantNode);
            if (separatorNode != null && separatorNode.Value != "1")
            {
                filter = new CRTDtmFunctions.CRTFunctionFilter();
                filter.nStatusFlags = CRTDtmFunctions.RTFunctionStatusFlags.RTInHibitedByApplication;
            }

           

            return filter;
        }
        virtual protected string TrialSessionRemoveDefaultFunction(string functions)
        {
           CRTXmlHelpers xmlHelpers = new CRTXmlHelpers();
           XmlDocument functionsDoc = xmlHelpers.CreateDocFromXML(functions, true);
           string key = "//@defaultFunctionId";
           XmlNodeList defaultFunctionIdlist = xmlHelpers.SelectNodes(functionsDoc.DocumentElement, key, true, null);
           if (defaultFunctionIdlist.Count == 1 && defaultFunctionIdlist[0].NodeType == XmlNodeType.Attribute)
           {
                XmlNode templatesNode = defaultFunctionIdlist[0];
                CRTXmlHelpers.RemoveAnyXmlNode(templatesNode);
                functions = functionsDoc.OuterXml;
           }
           return functions;
        }


        /// <summary>
        /// CRT_PROHIBIT_INCLUDE_DTM_SUBDIRECTORY: When no License or License Not Expired
        /// When CRT_PROHIBIT_INCLUDE_DTM_SUBDIRECTORY, return true to prohibit OPEN in tree, include in plant ,open in device page
        /// </summary>
        /// <param name="aOperationKey"></param>
        /// <returns></returns>
        virtual protected bool ProhibitOperation(RTKeyOperation aOperationKey)
        {
            CLicenseModule module = GetLicenseModule();
            switch (aOperationKey)
            {

                case RTKeyOperation.RTInclude:
                    if (module == null || !module.IsAtLeastGranted(CDeviceTypeModule.cProfessional))
                        return true;
                    break;
                case RTKeyOperation.RTCommission:
                    if (module == null || !module.IsAtLeastGranted(CDeviceTypeModule.cTrial) || module.IsExpired)
                        return true;
                    break;
            }
            return false;
        }
        /// <summary>
        /// Make sure all undisposed objects are released when DTM exits
        /// </summary>
        protected override void ReleaseEnvironment()
        {
            base.ReleaseEnvironment();

            if (m_ResolveHandler != null)
            {
                IDisposable resolveHandler = m_ResolveHandler;
                m_ResolveHandler = null;
                resolveHandler.Dispose();
            }

            if (m_TypeResolveHandler != null)
            {
                IDisposable resolveHandler = m_TypeResolveHandler;
                m_TypeResolveHandler = null;
                resolveHandler.Dispose();
            }
        }
        /// <summary>
        /// Filter for the enumerated functions; when the trial session has expired,
        /// the functions are disabled.
        /// </summary>
        /// <param name="aOpPhase"></param>
        /// <param name="aFunctionName"></param>
        /// <param name="aFunctionNode"></param>
        /// <returns></returns>
        virtual public CRTDtmFunctions.CRTFunctionFilter EnumeratedFunctionFilter(CRTOperationPhase.RTDtmOperationPhase aOpPhase,
                                                                          string aFunctionName,
                                                                          XmlElement aFunctionNode)
        {

            CRTDtmFunctions.CRTFunctionFilter filter = null;

            if ( IsTrialLicense()  && m_TrialSessionEnabled && IsTrialSessionExpired())
            {
                filter = TrialSessionFunctionFilterDisabled(aOpPhase, aFunctionName, aFunctionNode);
            }
           
            return (filter);
        }
        /// <summary>
            /// virtual method to be overriden by developer ExecuteFunction upon elapsed delegate added
            /// This method is public since the new thread needs to access it
            /// </summary>
            /// <param name="sender"></param>
            /// <param name="e"></param>
        virtual public void OnTrialElapsed(Object source, System.Timers.ElapsedEventArgs e)
        {
            string sMessage = MethodBase.GetCurrentMethod() + " Trial Session: ElapsedTimes = " + m_TrialSession.ElapsedTimes +
                "; SystemTag = " + RTContext.SystemTag;
            RTContext.Tracer.ReportMessage(sMessage, ITracer.RTSeverity.Info);

            long elapsedtimes = m_TrialSession.ElapsedTimes;
            if (elapsedtimes <= 2 && elapsedtimes >= 1)
            {

                switch (elapsedtimes)
                {
                    case 1:
                        {
                            m_TrialSession.Interval = 120000;
                            if (DialogResult.Yes == m_TrialSession.DisplayMessage(RTContext, "LicenseTrialSessionContinue"))
                            {
                                m_TrialSession.Start();
                            }
                        }
                        break;
                    case 2:
                        {
                           
                            m_TrialSession.DisplayMessage(RTContext);
                            for (int nIndex = 0; nIndex < m_GuiObserver.RegisteredGuiCount; nIndex++)
                            {
                                RTContext.FDTContainer.CloseActiveXControlRequest(m_GuiObserver.RegisteredGuis[nIndex].InvokeId);
                            }
                            RTContext.FDTContainer.OnFunctionChanged(RTContext.SystemTag);
                        }
                        break;
                }
            }
        }


        /// <summary>
        ///Sets if the operation is prohibited or not.
        ///-if user/Licensor want to password protect the start of an operation: no license: bad password: etc…
        ///-if Factory has specified a permission label to start an operation
        ///-display simple error window
        /// </summary>
        /// <param name="aOperationKey">CRT, Represents the operation that can be prohibited, it can be CRT_PROHIBIT_CONFIGURE or CRT_PROHIBIT_LINEAR_SELECT</param>
        /// <returns>bool, Return true to prohibit the operation or false to allow the operation to be done</returns>
        public override bool ProhibitKeyOperation(RTKeyOperation aOperationKey)
        {
            ProhibitModels model = this.ProhibitModel;

            switch (model)
            {
                case ProhibitModels.eConfigure:
                    return ProhibitConfigure(aOperationKey);
                default:
                    return ProhibitOperation(aOperationKey);
            }
        }

        /// <summary>
        /// Starts server remoting.
        /// </summary>
        public override void StartServerRemoting()
        {
            if (m_RemoteService == null)
            {
                m_RemoteService = new CDtmRemoteService(this);
                CRemoteService.startServerRemoting();
            }
        }

        /// <summary>
        ///IRemotePanicHandler
        /// </summary>  
        public void ObjectDisconnected(CRemoteError aError)
        {
        }

       
    }
}
