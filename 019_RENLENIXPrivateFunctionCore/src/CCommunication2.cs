using System;
using MIDETRA.DTM.PrivateFunctions;
using LANTAVIA.Libraries.EventLog;

namespace RENLENIX.PrivateFunction.Core
{
    /// <summary>
    /// Communication interface class of a private function: joins the control to the
    /// communication (ICommunication) of its environment.
    /// </summary>
    public class CCommunication2 : IDisposable
    {
        #region -types-

        /// <summary>
        /// Why the communication of a transaction was aborted
        /// </summary>
        public enum AbortReason
        {
            Disconnected,
            CommunicationError
        }

        public delegate void CommResponseDelegate(CTransaction[] a_Transactions);
        public delegate void CommProgressDelegate(CTransaction a_curTransaction, IFunctionArgument a_curArg, int aPercent);
        public delegate void CommAbortDelegate(CTransaction[] a_Transactions, CTransaction a_curTransaction,
            IFunctionArgument a_curArg, AbortReason aAbortReason);

        #endregion

        #region -events-

        public event CommResponseDelegate CommunicationResponse;
        public event CommProgressDelegate CommunicationProgress;
        public event CommAbortDelegate CommunicationAbort;

        #endregion

        #region -members-

        private IAppEnvironment m_Env = null;
        private ICommunication m_Comm = null;
        private bool m_bAutoEvaluate = true;
        private bool m_bDisposed = false;

        #endregion

        #region >> Constructor <<

        /// <summary>
        /// Creates the communication class
        /// </summary>
        /// <param name="a_env">environment of the private function</param>
        /// <param name="aAutoEvaluate">responses set the values and flags of the arguments</param>
        /// <param name="aOpen">connect at once to the communication of the environment</param>
        public CCommunication2(IAppEnvironment a_env, bool aAutoEvaluate, bool aOpen)
        {
            m_Env = a_env;
            m_bAutoEvaluate = aAutoEvaluate;

            if (aOpen && (a_env != null) && (a_env.Communication != null))
                Connect(a_env.Communication);
        }

        #endregion

        #region -properties-

        public bool IsConnected
        {
            get { return m_Comm != null; }
        }

        #endregion

        #region -methods-

        /// <summary>
        /// Joins the communication; a former one is left first
        /// </summary>
        public bool Connect(ICommunication a_comm)
        {
            if (m_bDisposed || (a_comm == null))
                return false;

            if (m_Comm == a_comm)
                return true;

            if (m_Comm != null)
                Disconnect();

            m_Comm = a_comm;
            return true;
        }

        /// <summary>
        /// Leaves the communication; its pending requests are aborted
        /// </summary>
        public bool Disconnect()
        {
            if (m_Comm == null)
                return true;

            try
            {
                m_Comm.abortAllAsync();
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }
            m_Comm = null;
            return true;
        }

        public void Dispose()
        {
            if (m_bDisposed)
                return;
            Disconnect();
            m_Env = null;
            m_bDisposed = true;
        }

        #endregion
    }
}
