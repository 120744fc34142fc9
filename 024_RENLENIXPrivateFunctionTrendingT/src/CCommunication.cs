/*
 * Drives cyclic reads of trend values. A repeating timer raises TimerTick, the owner answers with
 * ReadFromDevice, and the read goes out as one group to the environment's communication. Answers
 * and errors come back through the communication's events and are checked against the single open
 * transaction; once that transaction is finished, ReadAsyncDone gets its arguments. m_Lock guards
 * the communication, the state and the open transaction, because the timer and the communication
 * call in on other threads.
 */
using System;

using LANTAVIA.Libraries.EventLog;
using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Core;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
    /// <summary>
    /// Cyclic reading of the trend's curve values: a timer gives the cycle, each read goes
    /// through the communication (ICommunication) of the environment, and when all items of
    /// a read have answered, ReadAsyncDone hands the arguments (with their new values) back.
    /// TimerTick and ReadAsyncDone are raised on worker threads.
    /// </summary>
    public class CCommunication : IDisposable
    {
        #region types
        public enum eState
        {
            STATE_STOPPED,
            STATE_RUNNING
        }

        public delegate void TimerTickDelegate(object sender, EventArgs e);
        public delegate void ReadAsyncDoneDelegate(IFunctionArgument[] a_args);
        #endregion

        #region events
        public event TimerTickDelegate TimerTick;
        public event ReadAsyncDoneDelegate ReadAsyncDone;
        #endregion

        #region private members
        private const int MILLISECONDS_PER_SECOND = 1000;

        /// <summary>
        /// Guards m_Communication, m_State and m_ReadTransaction; ReadAsyncDone and TimerTick are
        /// raised while it is not held.
        /// </summary>
        private readonly object m_Lock = new object();

        private ICommunication m_Communication = null;
        private eState m_State = eState.STATE_STOPPED;

        private System.Timers.Timer m_Timer = null;

        /// <summary>
        /// At most one read transaction is open. Further ReadFromDevice calls are dropped until it
        /// finishes, fails to start or the communication is stopped.
        /// </summary>
        private CTransaction m_ReadTransaction = null;      // read in progress, null when none
        private bool m_bDisposed = false;
        #endregion

        #region constructors
        public CCommunication(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            m_Timer = new System.Timers.Timer();
            // AutoReset repeats Elapsed every interval until StopTimer is called; the constructor
            // does not start the timer, StartTimer does.
            m_Timer.AutoReset = true;
            m_Timer.Elapsed += new System.Timers.ElapsedEventHandler(m_Timer_Elapsed);

            if ((a_env != null) && (a_env.Communication != null))
            {
                StartComModul(a_args, a_env);
            }
        }
        #endregion

        #region properties
        /// <summary>
        /// The communication in use, null when stopped
        /// </summary>
        public ICommunication Communication
        {
            get { return m_Communication; }
        }

        public eState State
        {
            get { return m_State; }
        }
        #endregion

        #region timer
        public bool IsTimerEnabled()
        {
            return (m_Timer != null) && m_Timer.Enabled;
        }

        /// <summary>
        /// Sets the cycle time in seconds
        /// </summary>
        public void SetTimerIntervall(int aSeconds)
        {
            if (aSeconds <= 0)
                return;
            // Seconds become milliseconds, so 5 gives 5000. Zero or negative input is ignored and
            // the interval already set is kept.
            m_Timer.Interval = (double)aSeconds * MILLISECONDS_PER_SECOND;
        }

        public void StartTimer()
        {
            if (m_bDisposed)
                return;
            m_Timer.Start();
        }

        public void StopTimer()
        {
            m_Timer.Stop();
        }

        private void m_Timer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Exceptions from subscribers are logged here instead of escaping on the timer's
            // thread.
            try
            {
                if (TimerTick != null)
                    TimerTick(this, EventArgs.Empty);
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }
        }
        #endregion

        #region communication
        /// <summary>
        /// Joins the communication of the environment
        /// </summary>
        public void StartComModul(IFunctionArgument[] a_args, IAppEnvironment a_env)
        {
            if (m_bDisposed || (a_env == null) || (a_env.Communication == null))
                return;

            lock (m_Lock)
            {
                // Already joined to this communication, so only the state is set again and the
                // handlers are not subscribed twice.
                if (m_Communication == a_env.Communication)
                {
                    m_State = eState.STATE_RUNNING;
                    return;
                }
            }

            // Leaving the old communication also stops the timer, so after a switch StartTimer has
            // to be called again.
            StopComModul(a_env);

            lock (m_Lock)
            {
                m_Communication = a_env.Communication;
                m_Communication.ReadAsyncEvent += new ReadResultEventHandler(m_Communication_ReadAsyncEvent);
                m_Communication.ErrorAsyncEvent += new CommunicationResultEventHandler(m_Communication_ErrorAsyncEvent);
                m_State = eState.STATE_RUNNING;
            }
        }

        /// <summary>
        /// Leaves the communication; a pending read is aborted and the cycle stops
        /// </summary>
        public void StopComModul(IAppEnvironment a_env)
        {
            ICommunication comm;

            lock (m_Lock)
            {
                // Clearing the transaction makes late answers of the aborted read fall through in
                // EvaluateResponse and frees the way for the next read.
                m_State = eState.STATE_STOPPED;
                comm = m_Communication;
                m_Communication = null;
                m_ReadTransaction = null;
            }
            StopTimer();

            if (comm == null)
                return;

            comm.ReadAsyncEvent -= new ReadResultEventHandler(m_Communication_ReadAsyncEvent);
            comm.ErrorAsyncEvent -= new CommunicationResultEventHandler(m_Communication_ErrorAsyncEvent);
            try
            {
                comm.abortAllAsync();
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }
        }

        /// <summary>
        /// Reads the communication items of the arguments; a read still in progress is not
        /// repeated
        /// </summary>
        public void ReadFromDevice(IFunctionArgument[] a_args)
        {
            ICommunication comm;
            CTransaction transaction;

            if ((a_args == null) || (a_args.Length == 0))
                return;

            lock (m_Lock)
            {
                // A stopped state, a missing communication or a read still in progress ends this
                // call. With a slow device, ticks that come before the answers start no read.
                if ((m_State != eState.STATE_RUNNING) || (m_Communication == null) || (m_ReadTransaction != null))
                    return;

                transaction = new CTransaction(a_args, false);
                // Stored before the read is sent, so that answers arriving on another thread find
                // the transaction.
                m_ReadTransaction = transaction;
                comm = m_Communication;
            }

            try
            {
                comm.readAsyncGroup(transaction.CommItems);
            }
            catch (Exception ex)
            {
                lock (m_Lock)
                {
                    // Cleared only if it is still this transaction, because a stop in the meantime
                    // may already have set it to null.
                    if (m_ReadTransaction == transaction)
                        m_ReadTransaction = null;
                }
                CTraceLog.TraceErrorException(ex);
            }
        }

        private void m_Communication_ReadAsyncEvent(IReadItemEventArgs a_arg)
        {
            EvaluateResponse(a_arg, false);
        }

        private void m_Communication_ErrorAsyncEvent(ICommunicationItemEventArgs a_arg)
        {
            EvaluateResponse(a_arg, true);
        }

        private void EvaluateResponse(ICommunicationItemEventArgs a_arg, bool aFailed)
        {
            CTransaction finished = null;

            lock (m_Lock)
            {
                // An answer the open transaction does not accept is ignored, as is any answer
                // while no transaction is open. Errors go through the same evaluation with aFailed
                // set.
                if ((m_ReadTransaction == null) || !m_ReadTransaction.EvaluateCommResponse(a_arg, aFailed, true))
                    return;

                if (m_ReadTransaction.IsFinished)
                {
                    finished = m_ReadTransaction;
                    // Cleared under the lock so that the next tick can start a new read;
                    // ReadAsyncDone is raised after the lock is released.
                    m_ReadTransaction = null;
                }
            }

            if ((finished != null) && (ReadAsyncDone != null))
            {
                try
                {
                    ReadAsyncDone(finished.Args);
                }
                catch (Exception ex)
                {
                    CTraceLog.TraceErrorException(ex);
                }
            }
        }
        #endregion

        #region IDisposable
        public void Dispose()
        {
            if (m_bDisposed)
                return;
            // Leaves the communication and stops the timer before disposing it. Afterwards
            // StartTimer and StartComModul return at once, and a second Dispose call does nothing.
            StopComModul(null);
            m_Timer.Dispose();
            m_bDisposed = true;
        }
        #endregion
    }
}
