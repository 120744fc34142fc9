using System;
using System.Windows.Forms;

using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.Core
{
    public class CParameterData
    {
        protected IFunctionArgument[] m_ParameterArgs = null;
        protected IAppEnvironment m_Env = null;

        /// <summary>
        /// constructor
        /// </summary>
        protected CParameterData() { }
        /// <summary>
        /// constructor with initialization
        /// </summary>
        public CParameterData(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            InitParameterData(a_args, a_env);
        }

        //---------------------------------------------------------------------
        /// <summary>
        /// Properties
        /// array of parameter arguments
        /// </summary>
        public IFunctionArgument[] ParameterArgs
        {
            get { return m_ParameterArgs; }
        }
        /// <summary>
        /// Application environment
        /// Provides query functions for communication, database and localization
        /// </summary>
        public IAppEnvironment Env
        {
            get { return m_Env; }
        }

        //---------------------------------------------------------------------
        /// <summary>
        /// Procedures
        /// initialization of parameter data
        /// </summary>
        protected bool InitParameterData(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            try
            {
                InitializeParameterArgs(a_args);

                m_Env = a_env;

                return true;
            }
            catch (Exception ex)
            {
                ex.ToString();
                return false;
            }
        }

        //---------------------------------------------------------------------
        /// <summary>
        /// Initialize parameter arguments
        /// </summary>
        virtual protected bool InitializeParameterArgs(IFunctionArgument[] a_args)
        {
            try
            {
                m_ParameterArgs = a_args;

                return true;
            }
            catch (Exception ex)
            {
                ex.ToString();
                return false;
            }
        }
        //---------------------------------------------------------------------
        /// <summary>
        /// Check whether parameter argument changed or not
        /// </summary>
        virtual protected bool IsParameterArgsChanged(IFunctionArgument[] a_args)
        {
            if (m_ParameterArgs.Length != a_args.Length)
            {
                return false;
            }

            for (int i = 0; i < m_ParameterArgs.Length; i++)
            {
                if (m_ParameterArgs[i] != a_args[i])
                {
                    return true;
                }
            }

            return false;
        }
        //---------------------------------------------------------------------
        /// <summary>
        /// Show the specified parameter
        /// </summary>
        virtual protected void EnableParameter(bool editable, ref TTreeItemFlags tTreeItemFlags)
        {
            if (editable)
                tTreeItemFlags &= ~(TTreeItemFlags.TI_GRAY);

            tTreeItemFlags |= TTreeItemFlags.TI_VISIBLE;
        }
        /// <summary>
        /// Hide the specified parameter
        /// </summary>
        virtual protected void DisableParameter(ref TTreeItemFlags tTreeItemFlags)
        {
            tTreeItemFlags &= ~(TTreeItemFlags.TI_VISIBLE);
        }


        //---------------------------------------------------------------------
        /// <summary>
        /// return the specified parameter value
        /// with parameter name
        /// </summary>
        public bool GetParameterValue(string parameterName, ref object parameterValue)
        {
            int idx = 0;
            if (!FindIndex(parameterName, ref idx))
                return false;

            parameterValue = m_ParameterArgs[idx].Value;
            return true;
        }
        /// <summary>
        /// return the specified parameter value
        /// with parameter index
        /// </summary>
        public bool GetParameterValue(int parameterIndex, ref object parameterValue)
        {
            if( ! IsExist(parameterIndex) )
                return false;

            parameterValue = m_ParameterArgs[parameterIndex].Value;
            return true;
        }
        /// <summary>
        /// set the specified parameter value
        /// with parameter name
        /// </summary>
        public bool SetParameterValue(string parameterName, object parameterValue)
        {
            int idx = 0;
            if (!FindIndex(parameterName, ref idx))
                return false;

            m_ParameterArgs[idx].Value = parameterValue.ToString();
            return true;
        }
        /// <summary>
        /// set the specified parameter value
        /// with parameter index
        /// </summary>
        public bool SetParameterValue(int parameterIndex, object parameterValue)
        {
            if (!IsExist(parameterIndex))
                return false;

            m_ParameterArgs[parameterIndex].Value = parameterValue.ToString();
            return true;
        }


        /// <summary>
        /// return the specified parameter default value
        /// with parameter name
        /// </summary>
        public bool GetParameterDefaultValue(string parameterName, ref object parameterDefaultValue)
        {
            int idx = 0;
            if (!FindIndex(parameterName, ref idx))
                return false;

            parameterDefaultValue = m_ParameterArgs[idx].DefaultValue;
            return true;
        }
        /// <summary>
        /// return the specified parameter default value
        /// with parameter index
        /// </summary>
        public bool GetParameterDefaultValue(int parameterIndex, ref object parameterDefaultValue)
        {
            if (!IsExist(parameterIndex))
                return false;

            parameterDefaultValue = m_ParameterArgs[parameterIndex].DefaultValue;
            return true;
        }

        /// <summary>
        /// return the specified parameter unit
        /// with parameter name
        /// </summary>
        public bool GetParameterUnit(string parameterName, ref string parameterUnit)
        {
            int idx = 0;
            if (!FindIndex(parameterName, ref idx))
                return false;

            parameterUnit = m_ParameterArgs[idx].Unit;
            return true;
        }
        /// <summary>
        /// return the specified parameter unit
        /// with parameter index
        /// </summary>
        public bool GetParameterUnit(int parameterIndex, ref string parameterUnit)
        {
            if (!IsExist(parameterIndex))
                return false;

            parameterUnit = m_ParameterArgs[parameterIndex].Unit;
            return true;
        }

        /// <summary>
        /// return the specified parameter label
        /// with parameter name
        /// </summary>
        public string GetParameterLabel(string parameterName)
        {
            int idx = 0;
            if (!FindIndex(parameterName, ref idx))
                return string.Empty;

            return m_ParameterArgs[idx].Name;
        }
        /// <summary>
        /// return the specified parameter label
        /// with parameter index
        /// </summary>
        public string GetParameterLabel(int parameterIndex)
        {
            if (!IsExist(parameterIndex))
                return string.Empty;

            return m_ParameterArgs[parameterIndex].Name;
        }

        /// <summary>
        /// return the specified parameter status
        /// with parameter name
        /// </summary>
        public string GetParameterStatus(string parameterName)
        {
            int idx = 0;
            if (!FindIndex(parameterName, ref idx))
                return string.Empty;

            return string.Empty;
        }
        /// <summary>
        /// return the specified parameter status
        /// with parameter index
        /// </summary>
        public string GetParameterStatus(int parameterIndex)
        {
            if (!IsExist(parameterIndex))
                return string.Empty;

            return string.Empty;
        }

        /// <summary>
        /// return the specified parameter commitem 
        /// with parameter name
        /// </summary>
        public string GetParameterCommunicationItem(string parameterName)
        {
            int idx = 0;
            if (!FindIndex(parameterName, ref idx))
                return string.Empty;

            return m_ParameterArgs[idx].CommunicationItem;
        }
        /// <summary>
        /// return the specified parameter commitem
        /// with parameter index
        /// </summary>
        public string GetParameterCommunicationItem(int parameterIndex)
        {
            if (!IsExist(parameterIndex))
                return string.Empty;

            return m_ParameterArgs[parameterIndex].CommunicationItem;
        }
        //---------------------------------------------------------------------
        /// <summary>
        /// check whether the specified parameter is in the
        /// vector of parameter arguments
        /// - with parameter name
        /// </summary>
        public bool IsExist(string parameterName)
        {
            int idx = 0;
            return FindIndex(parameterName, ref idx);
        }
        /// <summary>
        /// check whether the specified parameter is in the
        /// vector of parameter arguments
        /// - with parameter index
        /// </summary>
        public bool IsExist(int index)
        {
            if (index >= 0 && index < m_ParameterArgs.Length)
                return true;
            else
                return false;
        }
        /// <summary>
        /// find the index of the parameter with the specified communication item
        /// </summary>
        public bool FindIndex(string parameterName, ref int index)
        {
            for (int i = 0; i < m_ParameterArgs.Length; i++)
            {
                if (m_ParameterArgs[i].CommunicationItem == parameterName)
                {
                    index = i;
                    return true;
                }
            }
            index = -1;
            return false;
        }
        //---------------------------------------------------------------------

        /// <summary>
        /// Show message box
        /// </summary>
        public DialogResult ShowMessage(string a_strMessage, string a_strCaption,
                                        MessageBoxButtons a_buttons, MessageBoxIcon a_Icon,
                                        MessageBoxDefaultButton a_defaultButton)
        {
            return m_Env.ShowMessage(a_strMessage, a_strCaption, a_buttons, a_Icon, a_defaultButton);
        }
        //---------------------------------------------------------------------
        /// <summary>
        /// Show the specified parameter
        /// </summary>
        public bool ShowParameter(string parameterName, bool editable, bool cyclicUpdate)
        {
            if (!IsExist(parameterName) )
                return false;

            int idx = 0;
            FindIndex(parameterName, ref idx);

            TTreeItemFlags tTreeItemFlags = m_ParameterArgs[idx].TreeItemFlags;

            EnableParameter(editable, ref tTreeItemFlags);

            m_ParameterArgs[idx].TreeItemFlags = tTreeItemFlags;

            return true;
        }
        /// <summary>
        /// Hide the specified parameter
        /// </summary>
        public bool HideParameter(string parameterName)
        {
            if (!IsExist(parameterName))
                return false;

            int idx = 0;
            FindIndex(parameterName, ref idx);

            TTreeItemFlags tTreeItemFlags = m_ParameterArgs[idx].TreeItemFlags;

            DisableParameter(ref tTreeItemFlags);

            m_ParameterArgs[idx].TreeItemFlags = tTreeItemFlags;

            return true;
        }
        //---------------------------------------------------------------------
        /// <summary>
        /// Copy parameter data to the specified a_args 
        /// </summary>
        virtual public bool CopyDataTo(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            try
            {
                if (!IsParameterArgsChanged(a_args))
                {
                    return true;
                }

                for (int i = 0; i < a_args.Length; i++)
                {
                    a_args[i] = m_ParameterArgs[i];
                }

                a_env = m_Env;

                return true;
            }
            catch (Exception ex)
            {
                ex.ToString();
                return false;
            }
        }
        //---------------------------------------------------------------------
        /// <summary>
        /// Copy data from the specified a_args
        /// </summary>
        virtual public bool CopyDataFrom(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            try
            {
                for (int i = 0; i < m_ParameterArgs.Length; i++)
                {
                    m_ParameterArgs[i] = a_args[i];
                }

                m_Env = a_env;
                return true;
            }
            catch (Exception ex)
            {
                ex.ToString();
                return false;
            }
        }
    }
}
