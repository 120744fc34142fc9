/*
 * Defines the types an operation uses to talk to the process: result codes, dialog action flags,
 * holders for arguments and tags, the provider interfaces an operation calls to read and write
 * tags, call functions and show dialogs, and an exception that carries a dialog action. An
 * operation builds COperationArgument and CProcessOperationTag objects, passes them to an
 * IProcessOperationProvider or IProcessDialogProvider, and checks the returned eOperationResult or
 * eDialogAction.
 */
using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>The result of an operation's tag access.</summary>
    public enum eOperationResult
    {
        Ok = 0,
        Failed = 1,
        /// <summary>
        /// orFailed and Error share the value 1 with Failed, and Canceled shares 2 with orCanceled,
        /// so ToString on such a value may give any of the aliased names; compare by value, not by
        /// name.
        /// </summary>
        orFailed = Failed,
        Error = Failed,
        orCanceled = 2,
        Canceled = orCanceled
    }

    /// <summary>The actions of an operation dialog (flags).</summary>
    [Flags]
    public enum eDialogAction
    {
        None = 0,
        /// <summary>
        /// NoAction is an alias of None (0); a flag test of the form (x &amp; None) is always zero,
        /// so test None by equality.
        /// </summary>
        NoAction = None,
        Ok = 0x0001,
        Cancel = 0x0002,
        Continue = 0x0004,
        Retry = 0x0008,
        NoWait = 0x0010,
        UpdateTags = 0x0020,
        TimeElapsed = 0x0040,
        Error = 0x0080,
        ActionBreak = 0x0100,
        /// <summary>
        /// daBreak is an alias of ActionBreak with the same bit.
        /// </summary>
        daBreak = ActionBreak,
        /// <summary>
        /// Flags combine by bitwise OR, for example Ok | Retry gives 0x0009; ErrorFlag is a
        /// separate bit from Error (0x0080).
        /// </summary>
        ErrorFlag = 0x8000
    }

    /// <summary>An argument of an operation: an identifier and its value.</summary>
    public interface IOperationArgument
    {
        string Identifier { get; }
        CVariantValue Value { get; }
    }

    public class COperationArgument : IOperationArgument
    {
        private string m_Identifier = string.Empty;
        private CVariantValue m_Value = CVariantValue.Empty;

        /// <summary>
        /// Leaves the identifier empty and the value CVariantValue.Empty, for derived classes that
        /// fill them in.
        /// </summary>
        protected COperationArgument()
        {
        }

        /// <summary>
        /// The public overloads only choose the TypeCode; the value is then converted into a new
        /// CVariantValue of that type by SetConvertValue.
        /// </summary>
        private COperationArgument(string identifier, object value, TypeCode dataType)
        {
            m_Identifier = identifier;
            m_Value = new CVariantValue(dataType);
            m_Value.SetConvertValue(value);
        }

        public COperationArgument(string identifier, string value) : this(identifier, value, TypeCode.String) { }
        public COperationArgument(string identifier, int value) : this(identifier, value, TypeCode.Int32) { }
        public COperationArgument(string identifier, bool value) : this(identifier, value, TypeCode.Boolean) { }
        public COperationArgument(string identifier, byte value) : this(identifier, value, TypeCode.Byte) { }
        /// <summary>
        /// Both int[] and object map to TypeCode.Object; a string, int, bool or byte argument binds
        /// to its typed overload instead.
        /// </summary>
        public COperationArgument(string identifier, int[] value) : this(identifier, value, TypeCode.Object) { }
        public COperationArgument(string identifier, object value) : this(identifier, value, TypeCode.Object) { }

        /// <summary>
        /// The explicit interface members return the same fields as the public properties below.
        /// </summary>
        string IOperationArgument.Identifier
        {
            get { return m_Identifier; }
        }

        CVariantValue IOperationArgument.Value
        {
            get { return m_Value; }
        }

        public string Identifier
        {
            get { return m_Identifier; }
        }

        public CVariantValue Value
        {
            get { return m_Value; }
        }
    }

    /// <summary>A tag an operation reads or writes, named and optionally keyed by block.</summary>
    public interface IProcessOperationTag
    {
        CProcessKey Key { get; }
        string Name { get; }
        CProcessTag Tag { get; set; }
        CProcessValue Value { get; set; }
    }

    public class CProcessOperationTag : IProcessOperationTag
    {
        /// <summary>
        /// Tag stays null until a caller assigns it; key and value start at their empty instances.
        /// </summary>
        private CProcessKey m_Key = CProcessKey.cEmptyKey;
        private string m_Name = string.Empty;
        private CProcessTag m_Tag = null;
        private CProcessValue m_Value = CProcessValue.Empty;

        public CProcessOperationTag(string name)
        {
            m_Name = name;
        }

        public CProcessOperationTag(string name, CProcessValue value)
        {
            m_Name = name;
            // A null value is replaced by CProcessValue.Empty, here and in the Value setter, so
            // Value never returns null.
            m_Value = (value == null) ? CProcessValue.Empty : value;
        }

        public CProcessOperationTag(CProcessKey key, string name)
        {
            // A null key becomes cEmptyKey, so Key never returns null.
            m_Key = (key == null) ? CProcessKey.cEmptyKey : key;
            m_Name = name;
        }

        public CProcessKey Key { get { return m_Key; } }
        public string Name { get { return m_Name; } }
        public CProcessTag Tag { get { return m_Tag; } set { m_Tag = value; } }
        public CProcessValue Value { get { return m_Value; } set { m_Value = (value == null) ? CProcessValue.Empty : value; } }
    }

    /// <summary>What an operation (method) uses to reach the process.</summary>
    public interface IProcessOperationProvider
    {
        eOperationResult ReadTags(IProcessOperationTag[] readTags, object[] transArgs);
        eOperationResult WriteTags(IProcessOperationTag[] writeTags);
        eOperationResult ReadTagDirect(IProcessOperationTag readTag);
        eOperationResult WriteTagDirect(IProcessOperationTag writeTag);
        CVariantValue CallFunction(IOperationArgument functionId, IOperationArgument[] functionArgs,
            IProcessOperationTag[] setTags, IProcessOperationTag[] getTags);
        bool CancelTransaction();
        bool IsConnected { get; }
        CProcessTagErrorCode DeviceStatus { get; }
        CProcessTagErrorCode LastErrorCode { get; }
    }

    /// <summary>A tag shown in an operation dialog.</summary>
    public interface IProcessDialogTag
    {
    }

    /// <summary>Shows the dialogs of an operation.</summary>
    public interface IProcessDialogProvider
    {
        /// <summary>
        /// retValue is passed by ref so the provider can replace the caller's value.
        /// </summary>
        eDialogAction ShowDialog(string caption, string text, IOperationArgument functionId,
            IOperationArgument[] functionArgs, ref CVariantValue retValue,
            IProcessDialogTag[] setTags, IProcessOperationTag[] getTags, int timeOut, eDialogAction actionMask);
    }

    /// <summary>Ends an operation with a dialog action (e.g. a break).</summary>
    public class CProcessOperationException : Exception
    {
        private eDialogAction m_Action = eDialogAction.None;

        /// <summary>
        /// Action stays None when the exception is built from a message.
        /// </summary>
        public CProcessOperationException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// The message is the action's ToString, for example "Ok, Retry" for a combination of
        /// flags.
        /// </summary>
        public CProcessOperationException(eDialogAction action)
            : base(action.ToString())
        {
            m_Action = action;
        }

        public eDialogAction Action
        {
            get { return m_Action; }
        }
    }
}
