/*
 * Tracks one batch read or write of function arguments as a communication transaction. Arguments
 * are registered by their communication item. Responses that arrive later are matched to them by
 * EvaluateCommResponse, and the transaction counts as finished once every registered item has one
 * response. Optionally each response updates its argument's error flag, error message and, for
 * reads, its value. ReInit discards the responses and the failure state so the same argument set
 * can be run again.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.Core
{
    public class CTransaction
    {
        private bool m_bWrite = false;
        /// <summary>
        /// Registered arguments keyed by communication item; because the list is sorted, Args,
        /// CommItems and Values come back in key order, not in the order the arguments were added.
        /// </summary>
        private SortedList m_Args = new SortedList();
        /// <summary>
        /// Accepted responses keyed by item, at most one per registered item, so this count never
        /// exceeds that of m_Args.
        /// </summary>
        private SortedList m_CommArgs = new SortedList();
        /// <summary>
        /// Responses can only set this failure flag, and only ReInit clears it.
        /// </summary>
        private bool m_bFailed = false;
        private int m_Timeout = 0;

        public CTransaction(IFunctionArgument a_arg, bool aWrite)
        {
            m_bWrite = aWrite;
            AddArgument(a_arg);
        }


        public CTransaction(IFunctionArgument[] a_args, bool aWrite)
        {
            m_bWrite = aWrite;
            AddArguments(a_args);
        }

        public CTransaction(bool aWrite)
        {
            m_bWrite = aWrite;
        }

        #region properties
        public bool IsWrite
        {
            get
            {
                return m_bWrite;
            }
        }
        public bool IsStarted
        {
            get
            {
                // A transaction has only been started if a response has been recognized
                return (m_CommArgs.Count > 0);
            }
        }
        /// <summary>
        /// Compares counts only, so it is already true when no arguments are registered; with 3
        /// arguments it becomes true after the third accepted response.
        /// </summary>
        public bool IsFinished
        {
            get
            {
                return (m_CommArgs.Count == m_Args.Count);
            }
        }
        public bool IsFailed
        {
            get
            {
                return m_bFailed;
            }
        }
        public int ProcessedCount
        {
            get
            {
                return m_CommArgs.Count;
            }
        }
        /// <summary>
        /// Stored for callers; nothing in this class reads it.
        /// </summary>
        public int Timeout
        {
            get
            {
                return m_Timeout;
            }
            set
            {
                m_Timeout = value;
            }
        }
        public IFunctionArgument[] Args
        {
            get
            {
                IFunctionArgument[] args = new IFunctionArgument[m_Args.Count];
                this.m_Args.Values.CopyTo(args, 0);
                return args;
            }
        }
        public string[] CommItems
        {
            get
            {
                string[] strs = new string[this.m_Args.Count];
                for (int cnt = 0; cnt < this.m_Args.Count; cnt++)
                {
                    strs[cnt] = ((IFunctionArgument)m_Args.GetByIndex(cnt)).CommunicationItem;
                }
                return strs;
            }
        }

        public string[] Values
        {
            get
            {
                string[] strs = new string[this.m_Args.Count];
                for (int cnt = 0; cnt < this.m_Args.Count; cnt++)
                {
                    strs[cnt] = ((IFunctionArgument)m_Args.GetByIndex(cnt)).Value;
                }
                return strs;
            }

        }
        #endregion
        #region methods
        public IFunctionArgument GetArg(ICommunicationItemEventArgs a_commarg)
        {
            if (!this.m_Args.ContainsKey(a_commarg.Item))
            {
                return null;
            }
            return (IFunctionArgument)m_Args[a_commarg.Item];
        }
        public ICommunicationItemEventArgs GetCommArg(IFunctionArgument a_arg)
        {
            if (!this.m_CommArgs.ContainsKey(a_arg.CommunicationItem))
            {
                return null;
            }
            return (ICommunicationItemEventArgs)m_CommArgs[a_arg.CommunicationItem];
        }
        /// <summary>
        /// A duplicate item keeps the first argument and returns false.
        /// </summary>
        public bool AddArgument(IFunctionArgument a_arg)
        {
            if (m_Args.ContainsKey(a_arg.CommunicationItem))
            {
                return false;
            }
            m_Args.Add(a_arg.CommunicationItem, a_arg);
            return true;
        }
        public bool AddArguments(IFunctionArgument[] a_args)
        {
            bool result = true;
            foreach (IFunctionArgument arg in a_args)
            {
                // The non-short-circuit & keeps adding the remaining arguments after a duplicate;
                // the result is false if any one was rejected.
                result = AddArgument(arg) & result;
            }
            return result;
        }

        /// <summary>
        /// Registered arguments and Timeout are kept.
        /// </summary>
        public void ReInit()
        {
            // Reset value
            this.m_bFailed = false;
            this.m_CommArgs = new SortedList();
        }

        public bool EvaluateCommResponse(ICommunicationItemEventArgs a_commarg, bool aFailed, bool aAutoEvaluate)
        {
            // Responses for unregistered items, or repeats for an item already answered, are
            // ignored and leave the failure flag unchanged.
            if (!m_Args.ContainsKey(a_commarg.Item) || m_CommArgs.ContainsKey(a_commarg.Item))
            {
                return false;
            }
            this.m_CommArgs.Add(a_commarg.Item, a_commarg);

            if (aAutoEvaluate)
            {
                // Parameter flags indicating something wrong with the parameter need to be set here
                IFunctionArgument arg = this.GetArg(a_commarg);
                // A non-neutral response code takes precedence over the communication status, and
                // only when both are clean is an earlier ERR flag cleared.
                if (a_commarg.ResponseCodeClass != TResponseCodeClass.Neutral)
                {
                    // Negative response received
                    arg.ParameterFlags |= TParameterFlags.ERR;
                    arg.ErrorMessage = a_commarg.ResponseCodeText;
                }
                else if (a_commarg.CommunicationStatus != (int)CommunicationStatus.NoError)
                {
                    arg.ParameterFlags |= TParameterFlags.ERR;
                    arg.ErrorMessage = string.Format("Communication Error [{0}]", a_commarg.CommunicationStatus.ToString());
                }
                else
                {
                    arg.ParameterFlags &= ~TParameterFlags.ERR;
                    arg.ErrorMessage = string.Empty;
                }
                // Update value
                if (a_commarg is IReadItemEventArgs)
                {
                    // Only read responses carry a value; write responses leave the argument's
                    // value as it was.
                    arg.Value = ((IReadItemEventArgs)a_commarg).Value;
                }
            }
            this.m_bFailed |= aFailed;
            return true;
        }
        #endregion
    }
}
