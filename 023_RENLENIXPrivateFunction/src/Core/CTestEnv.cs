/*
 * Implements IAppEnvironment with fixed answers: user level 0, the private dialog disabled, null
 * for the remote control, communication, token lookup, config values, system tag and version name,
 * and default values for the action, phase and message result. Only Language holds state, and
 * AppPath is the only member that looks at the running program.
 */
using System;
using System.Windows.Forms;
using System.Reflection;
using System.IO;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.Core
{

    public class CTestEnv : IAppEnvironment
    {
 
        #region Importend Implementations
   
        public int UserLevel
        {
            get
            {
                return 0;
            }
        }



        public bool PrivateDialogEnabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Starts empty rather than null, so Language can be read before anything is assigned.
        /// </summary>
        private String m_Lang="";
        public String Language 
        {    
		    get 
		    {
                return m_Lang;
    		}
		    set
		    {
                m_Lang = value;
		    }
        }


        public object GetObjectFromToken(string a_strToken)
        {
            return null;
        }
  
        public IApplicationRemoteControl ApplicationRemoteControl
        {
            get { return null; }
        }
  
        public ICommunication Communication
        {
            get { return null; }
        }
       
        public DialogResult ShowMessage(string a_strMessage, string a_strCaption, MessageBoxButtons a_buttons
            , MessageBoxIcon a_Icon, MessageBoxDefaultButton a_defaultButton)
        {
            // This is the default DialogResult, which is DialogResult.None, so callers never
            // receive a button choice.
            return new DialogResult();
        }

 
        public string AppropriateGuiLabel
        {
            get { return string.Empty; }
        }

        public TCurrentAction CurrentAction
        {
            get
            {
                return new TCurrentAction();
            }
        }


        public TOperationPhase OperationPhase
        {
            get
            {
                return new TOperationPhase();
            }
        }

  
        public string SystemTag { get { return null; } }

        public string VersionInformationName { get { return null; } }

        public string AppPath
        {
            get
            {
               // GetCallingAssembly names the assembly whose code called this getter, so the
               // returned directory depends on the caller and not necessarily on the assembly that
               // holds CTestEnv.
               return Path.GetDirectoryName(Assembly.GetCallingAssembly().Location);
            }
        }

        public object GetConfigValue(string astrKey, object aDefaultValue)
        {
            return null;
        }



        #endregion
    }
}
