/*
 * A virtual order that tracks per-tag response codes, a device status and which server keys are
 * still awaited. StartTransaction fills the pending list from each transaction id's ServerKey.
 * IsCompletelyDone then strikes off one key per reply and reports when none remain. CloneEmpty
 * gives an order of the same size with no codes or pending keys. Transaction arguments set whether
 * the order is indexed, which decides whether a read order exposes its values as strings.
 */
using System.Collections;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Mirror
{
	public class CCommunicationOrder : CVirtualOrder
	{
		/// <summary>
		/// One slot per tag, sized by the constructor's tagCount; slots never set stay null.
		/// </summary>
		private CProcessTagErrorCode[] m_ResponseCodes = null;
        /// <summary>
        /// Pending server keys, one entry per transaction id, so a key shared by two ids is listed
        /// twice.
        /// </summary>
        private ArrayList              m_ResponsedKeys = null;
        private CProcessTagErrorCode   m_DeviceStatus = null;
        private bool                   m_IsIndexed = false;

		public CCommunicationOrder(int tagCount)
            : base(tagCount)
		{
            m_ResponseCodes = new CProcessTagErrorCode[tagCount];
            m_ResponsedKeys = new ArrayList();
		}

        /// <summary>
        /// Copies only the array size, not the codes, keys, status or indexed flag.
        /// </summary>
        protected CCommunicationOrder( CCommunicationOrder order )
            : base( order )
        {
            m_ResponseCodes = new CProcessTagErrorCode[ order.m_ResponseCodes.Length ];
            m_ResponsedKeys = new ArrayList();
        }

        protected override void UnpackTransArgs(object[] transArgs)
        {
            // The first transaction argument must be a boxed bool, otherwise the unboxing cast
            // throws.
            m_IsIndexed = (bool)transArgs[0];
        }

        protected override void ReleaseTransArgs()
        {
            m_IsIndexed = false;
        }

        public static CCommunicationOrder TryCast( CProcessOrder order )
        {
            return order as CCommunicationOrder;
        }

        /// <summary>
        /// Adds to the existing list, so calling it again without Clear puts every key in twice.
        /// </summary>
        public void StartTransaction() {
            for( int i = 0; i < Count; i ++ )
                m_ResponsedKeys.Add( TransId( i ).ServerKey );
        }

        /// <summary>
        /// Remove drops a single occurrence and ignores unknown keys. For pending keys A and B, "A"
        /// returns false and then "B" returns true.
        /// </summary>
        public bool IsCompletelyDone( string serverKey ) {
            m_ResponsedKeys.Remove( serverKey );
            return ( m_ResponsedKeys.Count == 0 );
        }

        public string[] ServerKeys
        {
            get
            {
                string[] serverKeys = new string[Count];
                for (int i = 0; i < Count; i++)
                {
                    serverKeys[i] = TransId(i).ServerKey;
                }
                return serverKeys;
            }
        }

        public string[] ValuesToString {
            get {
                // Read orders that are not indexed yield null rather than an array.
                if( IsRead && ! m_IsIndexed ) return null;
                string[] values = new string[Count];
                for (int i = 0; i < Count; i++)
                {
                    values[i] = Value(i).ToString();
                }
                return values;
            }
        }

        public virtual CProcessTagErrorCode DeviceStatus {
            get {
                // An unset status is reported as UnknownError.
                if( m_DeviceStatus == null ) return CProcessTagErrorCode.UnknownError;
                else                         return m_DeviceStatus;
            }
            set {
                m_DeviceStatus = value;
            }
        }

        #region CProcessOrder Member

		public override void Clear()
		{
            base.Clear();
            // Empties the pending keys so the next StartTransaction starts fresh. Response codes
            // are left as they were.
            m_ResponsedKeys.Clear();
		}

		public override CProcessOrder CloneEmpty()
		{
            return new CCommunicationOrder( this );
		}

		public override CProcessTagErrorCode GetErrorCode(int index)
		{
			// Indexes at or beyond Count get UnknownError.
			if ( index < Count ) {
				return m_ResponseCodes[index];
			}
            return CProcessTagErrorCode.UnknownError;
		}

		public override void SetErrorCode( int index, CProcessTagErrorCode error)
		{
			// Indexes past the array are silently ignored.
			if ( index < m_ResponseCodes.Length ) {
				m_ResponseCodes[index] = error;
			}
        }

        #endregion
	}
}
