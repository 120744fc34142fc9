/*
 * A process transaction id that also carries a server key. The key starts empty and is set through
 * ServerKey. IsValid requires both the base id to be valid and a non-empty key. Clone and the
 * protected copy constructor carry the key over, and ToString appends it to the base text.
 */
using LANTAVIA.Libraries.ProcessModel;
using LANTAVIA.Libraries.Core;

namespace RENLENIX.PrivateFunction.Mirror
{
    public class CComItemTransId : CProcessTransId
    {
        #region fields

        /// <summary>
        /// Starts empty, so a new id is invalid until ServerKey is assigned.
        /// </summary>
        private string m_ServerKey = string.Empty;

        #endregion

        public CComItemTransId( int code )
            : base(code)
        {
        }

        /// <summary>
        /// Only the other id's MirrorId is taken, so the server key stays empty here.
        /// </summary>
        public CComItemTransId( IProcessTransId transId )
            : base(transId.MirrorId)
        {
        }

        protected CComItemTransId(CComItemTransId transId)
            : base((CProcessTransId)transId)
        {
            m_ServerKey = transId.m_ServerKey;
        }

        #region override ITransId

        public override string ServerKey
        {
            get
            {
                return m_ServerKey;
            }
            set
            {
                m_ServerKey = value;
            }
        }

        public override bool IsValid
        {
            get
            {
                // For example, a valid base id with ServerKey still "" reports false.
                return base.IsValid && m_ServerKey != string.Empty;
            }
        }

        #endregion

        public override IProcessTransId Clone()
        {
            return new CComItemTransId( this );
        }

        public override string ToString()
        {
            // With an empty key the result ends in a bare dot.
            return base.ToString () + "." + m_ServerKey;
        }
    }
}
