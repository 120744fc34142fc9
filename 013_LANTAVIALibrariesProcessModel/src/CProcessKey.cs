/*
 * Holds the identifying and result types of tags. CProcessKey has a group, a name and an id,
 * renders them as text and compares them by value. IProcessTransId is a contract for tag
 * transaction ids. CProcessTagErrorCode turns a command response byte array, a transport status or
 * a device status into a class, and the Is* properties read failure or success from that class and
 * status. CProcessTagState reads single state bits of a tag from a bitmask.
 */
using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>
    /// The key of a block: its group, its name and an optional id.
    /// NameId is "name" or "name:id"; Key puts the group in front ("group.name:id").
    /// </summary>
    [Serializable]
    public class CProcessKey
    {
        private const char cIdDelimit = ':';
        private const char cGroupDelimit = '.';

        /// <summary>
        /// Both shared keys have all three fields empty, so they are Equal and differ only by
        /// identity; they serve as neutral initial values, for example in block table searches.
        /// </summary>
        public static readonly CProcessKey cEmptyKey = new CProcessKey();
        public static readonly CProcessKey cDefaultKey = new CProcessKey(string.Empty, string.Empty, string.Empty);

        private string m_Group = string.Empty;
        private string m_Name = string.Empty;
        private string m_Id = string.Empty;

        public CProcessKey()
        {
        }

        /// <summary>Creates the key from a NameId ("name" or "name:id").</summary>
        public CProcessKey(string nameId)
        {
            // A null NameId leaves every field empty, so the key is IsEmpty.
            if (nameId == null)
                return;
            // The split is at the first ':' only: "a:b:c" gives name "a" and id "b:c". The group
            // is never parsed here, so parsing "g.a:b" puts "g.a" into the name.
            int pos = nameId.IndexOf(cIdDelimit);
            if (pos == -1)
            {
                m_Name = nameId;
            }
            else
            {
                m_Name = nameId.Substring(0, pos);
                m_Id = nameId.Substring(pos + 1);
            }
        }

        public CProcessKey(string group, string name, string id)
        {
            // Nulls become empty strings, so NameId, Key and the comparisons never meet a null
            // field.
            m_Group = (group == null) ? string.Empty : group;
            m_Name = (name == null) ? string.Empty : name;
            m_Id = (id == null) ? string.Empty : id;
        }

        public string Group { get { return m_Group; } }
        public string Name { get { return m_Name; } }
        public string Id { get { return m_Id; } }

        public string NameId
        {
            // Name "P1" with id "2" gives "P1:2"; with an empty id it gives "P1".
            get { return (m_Id == string.Empty) ? m_Name : m_Name + cIdDelimit + m_Id; }
        }

        public string Key
        {
            // Group "G" turns "P1:2" into "G.P1:2".
            get { return (m_Group == string.Empty) ? NameId : m_Group + cGroupDelimit + NameId; }
        }

        public bool IsEmpty
        {
            // Only the name counts, so a key that has a group or id but no name is still empty.
            get { return m_Name == string.Empty; }
        }

        public bool IsEmptyId
        {
            get { return m_Id == string.Empty; }
        }

        /// <summary>
        /// The group is ignored here, so keys of the same block name and id in different groups
        /// compare true.
        /// </summary>
        public bool CompareNameId(CProcessKey key)
        {
            return !ReferenceEquals(key, null) && (m_Name == key.m_Name) && (m_Id == key.m_Id);
        }

        public CProcessKey Clone()
        {
            return new CProcessKey(m_Group, m_Name, m_Id);
        }

        public override string ToString()
        {
            return Key;
        }

        public override bool Equals(object obj)
        {
            CProcessKey key = obj as CProcessKey;
            // Ordinal comparison of group, name and id.
            return !ReferenceEquals(key, null) && (m_Group == key.m_Group) && CompareNameId(key);
        }

        public override int GetHashCode()
        {
            // Equal keys always give equal Key strings, so the hash agrees with Equals. Different
            // keys can share a Key string, for example group "" with name "a.b" and group "a" with
            // name "b", which only collide in hashing.
            return Key.GetHashCode();
        }

        public static bool operator ==(CProcessKey key1, CProcessKey key2)
        {
            // ReferenceEquals avoids calling this operator recursively; two nulls compare equal.
            if (ReferenceEquals(key1, key2))
                return true;
            if (ReferenceEquals(key1, null) || ReferenceEquals(key2, null))
                return false;
            return key1.Equals(key2);
        }

        public static bool operator !=(CProcessKey key1, CProcessKey key2)
        {
            return !(key1 == key2);
        }
    }

    /// <summary>The transaction id of a tag: its place in the mirror and its key on the server.</summary>
    public interface IProcessTransId
    {
        int MirrorId { get; }
        int ServerId { get; set; }
        string ServerKey { get; set; }
        bool IsUnique { get; }
        bool IsEqual(IProcessTransId transId);
        bool IsDefined { get; }
        bool IsValid { get; }
        bool IsInternal { get; }
        bool Suspend { get; set; }
        IProcessTransId Clone();
    }

    /// <summary>
    /// The result of a transaction of a tag: the command response, the communication
    /// and device status and a class telling success from failure.
    /// </summary>
    [Serializable]
    public class CProcessTagErrorCode
    {
        /// <summary>
        /// Success and Warning are aliases of cSuccess (2) and cSuccessWithWarning (4). IsFailed
        /// counts neither these nor Empty as failures.
        /// </summary>
        public enum eClass
        {
            Unknown = 0,
            Empty = 1,
            cSuccess = 2,
            Success = cSuccess,
            DeviceBusy = 3,
            cSuccessWithWarning = 4,
            Warning = cSuccessWithWarning,
            Error = 5,
            cInterface = 6,
            cFatalDevice = 7
        }

        public enum eTier
        {
            tDevice = 0,
            tTransport = 1,
            ctCommunication = tTransport,
            tProtocol = 2,
            cteProtocol = tProtocol
        }

        /// <summary>
        /// Every constructor and Clear leave this array non-null, so Length and index checks need
        /// no null test.
        /// </summary>
        private byte[] m_CommandResponse = new byte[0];
        private int m_CommunicationStatus = 0;
        private int m_DeviceStatus = 0;
        private eClass m_Class = eClass.cSuccess;
        private string m_ErrorText = string.Empty;

        public CProcessTagErrorCode(byte[] response, string errorText)
        {
            SetResponse(response);
            m_ErrorText = (errorText == null) ? string.Empty : errorText;
            // The class follows the first response byte: an empty response or a leading 0 is
            // success. {5, 3} gives Error with DeviceStatus 3.
            m_Class = ((m_CommandResponse.Length == 0) || (m_CommandResponse[0] == 0)) ? eClass.cSuccess : eClass.Error;
        }

        public CProcessTagErrorCode(byte[] response, string errorText, eClass errorClass)
        {
            SetResponse(response);
            m_ErrorText = (errorText == null) ? string.Empty : errorText;
            // The class is taken as given, but SetResponse still reads the device status from the
            // second byte.
            m_Class = errorClass;
        }

        /// <summary>An error of one tier: the code is the transport (communication) status,
        /// the device status or the command response.</summary>
        public CProcessTagErrorCode(int code, eTier tier, string errorText)
        {
            m_ErrorText = (errorText == null) ? string.Empty : errorText;
            // tProtocol and any tier not listed take the default branch, which stores the code as
            // a single response byte.
            switch (tier)
            {
                case eTier.tTransport:
                    m_CommunicationStatus = code;
                    m_Class = (code == 0) ? eClass.cSuccess : eClass.cInterface;
                    break;
                case eTier.tDevice:
                    m_DeviceStatus = code;
                    m_Class = (code == 0) ? eClass.cSuccess : eClass.cFatalDevice;
                    break;
                default:
                    m_CommandResponse = new byte[] { (byte)code };
                    m_Class = (code == 0) ? eClass.cSuccess : eClass.Error;
                    break;
            }
        }

        public CProcessTagErrorCode(CProcessTagErrorCode errorCode)
        {
            // The response array is cloned, so the copy and the source never share it.
            m_CommandResponse = (byte[])errorCode.m_CommandResponse.Clone();
            m_CommunicationStatus = errorCode.m_CommunicationStatus;
            m_DeviceStatus = errorCode.m_DeviceStatus;
            m_Class = errorCode.m_Class;
            m_ErrorText = errorCode.m_ErrorText;
        }

        private void SetResponse(byte[] response)
        {
            // The caller's array is cloned so that its later changes do not alter this code. The
            // second byte, when present, becomes the device status.
            m_CommandResponse = (response == null) ? new byte[0] : (byte[])response.Clone();
            if (m_CommandResponse.Length > 1)
                m_DeviceStatus = m_CommandResponse[1];
        }

        /// <summary>
        /// Each access builds a new instance, so callers may Clear it or set ErrorText without
        /// affecting others.
        /// </summary>
        public static CProcessTagErrorCode SuccessCode
        {
            get { return new CProcessTagErrorCode(new byte[] { 0 }, string.Empty, eClass.cSuccess); }
        }

        public static CProcessTagErrorCode UnknownError
        {
            get { return new CProcessTagErrorCode(null, "Unknown error", eClass.Unknown); }
        }

        public void Clear()
        {
            m_CommandResponse = new byte[] { 0 };
            m_CommunicationStatus = 0;
            m_DeviceStatus = 0;
            m_Class = eClass.cSuccess;
            m_ErrorText = string.Empty;
        }

        public string ErrorText
        {
            get { return m_ErrorText; }
            set { m_ErrorText = (value == null) ? string.Empty : value; }
        }

        public eClass Class
        {
            get { return m_Class; }
        }

        public byte[] CommandResponse
        {
            get { return m_CommandResponse; }
        }

        public int CommunicationStatus
        {
            get { return m_CommunicationStatus; }
        }

        public int DeviceStatus
        {
            get { return m_DeviceStatus; }
        }

        public bool IsCommunicationError
        {
            // A communication error comes either from a non-zero transport status or from the
            // cInterface class.
            get { return (m_CommunicationStatus != 0) || (m_Class == eClass.cInterface); }
        }

        public bool IsCommandError
        {
            // DeviceBusy counts as a command error alongside Error.
            get { return (m_Class == eClass.Error) || (m_Class == eClass.DeviceBusy); }
        }

        public bool IsDeviceError
        {
            get { return m_Class == eClass.cFatalDevice; }
        }

        public bool IsFailed
        {
            // The device status alone decides nothing here: response {0, 4} through the first
            // constructor has DeviceStatus 4 but class cSuccess, so IsSucceeded is true.
            get { return IsCommunicationError || IsCommandError || IsDeviceError || (m_Class == eClass.Unknown); }
        }

        public bool IsSucceeded
        {
            get { return !IsFailed; }
        }

        public override string ToString()
        {
            return m_ErrorText;
        }
    }

    /// <summary>The state of a tag as the tag reports it.</summary>
    [Serializable]
    public class CProcessTagState : CBitmask
    {
        public CProcessTagState(CBitmask state)
            : base(state)
        {
        }

        /// <summary>
        /// Each property tests one bit whose index is the integer value of a CProcessTag.eState
        /// member.
        /// </summary>
        public bool IsChanged
        {
            get { return IsSet((int)CProcessTag.eState.ptCnsChanged); }
        }

        public bool IsOutOfRange
        {
            get { return IsSet((int)CProcessTag.eState.ptOutOfRange); }
        }

        public bool IsViolated
        {
            get { return IsSet((int)CProcessTag.eState.ptTypeViolated); }
        }

        public bool IsEmpty
        {
            get { return IsSet((int)CProcessTag.eState.ptEmpty); }
        }
    }
}
