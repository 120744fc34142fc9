/*
 * Models a mirrored device parameter and the arguments that name such parameters. CParameter keeps
 * value, range and unit in its CProcessTag base, and holds its label, display strings and eight
 * boolean flags itself, with the flags packed into one bitmask. Exchange moves this state through
 * an IParameterExchange: when ToMirror is set the exchange overwrites the parameter, otherwise the
 * parameter's value and flags are written back to it. CParameterArgument turns a flat list of host
 * function arguments into groups, each with an identifier, an optional property name and the
 * parameter identifiers that follow it.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Mirror
{
	#region CParameter
	/// <summary>
	/// class defining a process mirror parameter
	/// </summary>
	public class CParameter : LANTAVIA.Libraries.ProcessModel.CProcessTag
	{ 
		private string m_Label = string.Empty;
        /// <summary>
        /// Holds the eParamState flags; each enum member, cast to int, is used as its bit position.
        /// </summary>
        private CBitmask m_ParamState = new CBitmask();

        private string m_ShortName = string.Empty;
        private string m_DefaultValue = string.Empty;
        private string m_DisplayValue = string.Empty;
        private string m_ValueList = string.Empty;

        private int m_IconIndex = -1;

        /// <summary>
        /// Bit positions in m_ParamState. RegisterExchange sets psExchange and Trigger clears it;
        /// the other seven back the boolean properties of the same meaning.
        /// </summary>
        private enum eParamState
        {
            psExchange,
            psVisible,
            psInvalid,
            psRead,
            psWrite,
            psLocked,
            psModified,
            psNonPersistent
        }

		// constructors
		public CParameter(String name, TypeCode type) : base(name, type) { }
		/// <summary>
		/// Used by SelfClone; it passes the source only to the base copy constructor, so this
		/// class's own fields in the clone start at their initial values.
		/// </summary>
		protected CParameter(CParameter param) : base(param) {}
		//

		// statics
        #region Property Table
        private delegate CProcessValue GetPropertyValueDelegate(CProcessTag tag);
        private static Hashtable m_PropertyTable = null;

        /// <summary>
        /// Registers the only two names GetPropertyValue resolves, "Value" and "Unit"; lookups
        /// compare the names case-sensitively.
        /// </summary>
        static CParameter()
        {
            m_PropertyTable = new Hashtable();
            m_PropertyTable.Add("Value", new GetPropertyValueDelegate(ValueValue));
            m_PropertyTable.Add("Unit", new GetPropertyValueDelegate(UnitValue));
        }
        private static CProcessValue ValueValue(CProcessTag tag)
        {
            return tag.Value;
        }

        private static CProcessValue UnitValue(CProcessTag tag)
        {
            return new CProcessValue(tag.Unit, TypeCode.String);
        }
        #endregion
        //

		// exchange methods
		private bool Update(IParameterExchange exchange)
		{
            // Copies the exchange into this parameter. The label is taken only when the exchange
            // carries language text, so an exchange without language keeps the current label.
            if (exchange.IsSetLanguage)
            {
                m_Label = exchange.Text;
            }
            base.SetValue(exchange.Value, false);
            base.Range = exchange.Range;
            base.Unit = exchange.Unit;

            m_DisplayValue = exchange.DisplayValue;
            m_ShortName = exchange.ShortName;
            m_IconIndex = exchange.IconIndex;
            m_ValueList = exchange.ValueList;

            m_ParamState.Set((int) eParamState.psVisible, exchange.Visible);
            m_ParamState.Set((int) eParamState.psInvalid, exchange.Invalid);

            m_ParamState.Set((int) eParamState.psRead, exchange.Readable);
            m_ParamState.Set((int) eParamState.psWrite, exchange.Writeable);

            m_ParamState.Set((int)eParamState.psLocked, exchange.Locked);
            m_ParamState.Set((int)eParamState.psModified, exchange.Modified);

            m_ParamState.Set((int)eParamState.psNonPersistent, exchange.NonPersistent);
            return true;
		}
		/// <summary>
		/// Writes this parameter's value and its seven flags out to the exchange; label, unit,
		/// range and display strings are not sent back.
		/// </summary>
		private bool Trigger(IParameterExchange exchange)
		{
            exchange.Value = base.Value.Clone(); // we need a copy

            exchange.Visible = m_ParamState.IsSet((int)eParamState.psVisible);
            exchange.Invalid = m_ParamState.IsSet((int)eParamState.psInvalid);

            exchange.Readable = m_ParamState.IsSet((int)eParamState.psRead);
            exchange.Writeable = m_ParamState.IsSet((int)eParamState.psWrite);

            exchange.Locked = m_ParamState.IsSet((int)eParamState.psLocked);
            exchange.Modified = m_ParamState.IsSet((int)eParamState.psModified);

            exchange.NonPersistent = m_ParamState.IsSet((int)eParamState.psNonPersistent);

            // Clears the mark set by RegisterExchange once the state has been handed out.
            m_ParamState.Reset((int)eParamState.psExchange);
			return true;
		}
		//

        // public methods
        public CProcessValue GetPropertyValue(string property)
        {
            // An empty name gives the tag's own value, the same result as "Value". A name not in
            // the table, such as "unit" in lower case, gives CProcessValue.Empty rather than an
            // error.
            if (property == string.Empty)
            {
                return base.Value;
            }

            GetPropertyValueDelegate func = (GetPropertyValueDelegate)m_PropertyTable[property];
            if (func == null)
            {
                return CProcessValue.Empty;
            }
            return func(this);
        }
        public CProcessTagErrorCode ResponseCode
        {
            get { return m_ErrorCode; }
            set { m_ErrorCode = value; }
        }

        /// <summary>
        /// ToMirror chooses the direction: true runs Update (exchange into parameter), false runs
        /// Trigger (parameter into exchange).
        /// </summary>
        public bool Exchange(IParameterExchange exchange)
        {
            if (!exchange.ToMirror)
            {
                return Trigger(exchange);
            }
            return Update(exchange);
        }
        /// <summary>
        /// Marks the parameter as taking part in an exchange; the mark stays set until the next
        /// Trigger clears it.
        /// </summary>
        public void RegisterExchange()
        {
            m_ParamState.Set((int) eParamState.psExchange);
        }

        public string Label { get { return m_Label;}}
        public string ShortName { get { return m_ShortName; }}
        public string Comment { get { return base.Text; } }
        public string DefaultValue { get { return m_DefaultValue; }}
        public string DisplayValue { get { return m_DisplayValue; } }   
        public string ValueList { get { return m_ValueList;}}

        public int IconIndex 
        {
            get { return m_IconIndex; }
            set { m_IconIndex = value; }
        }


        /// <summary>
        /// Each flag property reads or writes one bit of m_ParamState, so a change made here is
        /// what the next Trigger sends out and what the next Update overwrites.
        /// </summary>
        public bool Visible
        {
            get { return m_ParamState.IsSet((int) eParamState.psVisible); }
            set { m_ParamState.Set((int) eParamState.psVisible, value); }
        }
        public bool Invalid
        {
            get { return m_ParamState.IsSet((int) eParamState.psInvalid); }
            set { m_ParamState.Set((int) eParamState.psInvalid, value); }
        }

        public bool Readeable
        {
            get { return m_ParamState.IsSet((int) eParamState.psRead); }
            set { m_ParamState.Set((int) eParamState.psRead, value); }
        }
        public bool Writeable
        {
            get { return m_ParamState.IsSet((int) eParamState.psWrite); }
            set { m_ParamState.Set((int) eParamState.psWrite, value); }
        }

        public bool Locked
        {
            get { return m_ParamState.IsSet((int) eParamState.psLocked); }
            set { m_ParamState.Set((int) eParamState.psLocked, value); }
        }
        public bool Modified
        {
            get { return m_ParamState.IsSet((int) eParamState.psModified); }
            set { m_ParamState.Set((int) eParamState.psModified, value); }
        }

        public bool NonPersistent
        {
            get { return m_ParamState.IsSet((int) eParamState.psNonPersistent); }
            set { m_ParamState.Set((int) eParamState.psNonPersistent, value); }
        }
        //

        // overridables
        public override void OrderCompleted(CProcessOrder order, int pos)
        {
            // Takes the error code that the order recorded at this tag's position; ResponseCode
            // then returns it.
            m_ErrorCode = order.GetErrorCode(pos);
        }
        //

		public override ICloneSource SelfClone(ICloneProvider provider)
		{
			 return new CParameter(this);
		}
	}
	#endregion
	
	#region CParameterArgument
	/// <summary>
	/// Operation argument whose base value is the array of parameter identifiers; the property name
	/// for them is kept separately.
	/// </summary>
	public class CParameterArgument : LANTAVIA.Libraries.ProcessModel.COperationArgument
	{
        private string m_Property = string.Empty;
        // constructors
        protected CParameterArgument() { }
        public CParameterArgument(string identifier, string property, string parameter) : this(identifier, property, new string[] {parameter})
        {
        }
        public CParameterArgument(string identifier, string property, string[] parameters) : base(identifier, (object)parameters)
        {
            m_Property = property;
        }
        //

        // accessors
        protected string[] ParamIdentifier
        {
            get
            {
                // Reads the stored value back out of the base CVariantValue and casts it to the
                // string array the constructors stored.
                CVariantValue vval = ((IOperationArgument)this).Value;
                object obj = null;
                vval.GetValue(ref obj);
                return (string[]) obj;
            }
        }
        //
        public static CParameterArgument Empty
        {
            get {return new CParameterArgument();}
        }

        /// <summary>
        /// From offset on, each argument for which CModelContext.IsConstant is true opens a group,
        /// and the run of following arguments for which it is false becomes that group's parameter
        /// identifiers. Arguments before the first opener are skipped. For example, [A, p1, p2, B,
        /// p3], with A and B as openers, gives A with {p1, p2} and B with {p3}.
        /// </summary>
        public static CParameterArgument[] ParseArguments(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] funcArguments, int offset)
        {
            ArrayList list = new ArrayList();
            for (int i = offset; i < funcArguments.Length; ++i)
            {
                MIDETRA.DTM.PrivateFunctions.IFunctionArgument funcArg = funcArguments[i];
                bool isvar = CModelContext.IsConstant(funcArg);
                
                if (!isvar) continue;

                int pos = 0;
                int j;
                for (j = i + 1; j < funcArguments.Length; ++j)
                {
                    MIDETRA.DTM.PrivateFunctions.IFunctionArgument paramArg = funcArguments[j];
                    if (CModelContext.IsConstant(paramArg)) break;
                    ++pos;
                }

                string[] myparams = new string[pos];
                for (j = 0; j < pos; ++j)
                {
                    // The pre-increment moves i past the consumed run, so the outer loop goes on
                    // at the next opener.
                    myparams[j] = CModelContext.ParseArgument(funcArguments[++i]);
                }
     
                // The opener's text gives the identifier (the element text) and the property (its
                // "property" attribute, or empty if there is none).
                CVArgParameter vargpar = CVArgParameter.Parse(funcArg.Value);
                string identifier = vargpar.Value;
                string property = vargpar.GetValue("property");

                list.Add(new CParameterArgument(identifier, property, myparams));
            }
            return (CParameterArgument[]) list.ToArray(typeof(CParameterArgument));
        }

        public static CParameterArgument TryCast(IOperationArgument paramArg)
        {
            return paramArg as CParameterArgument;
        }

        public static int IndexOf(CParameterArgument[] paramArgs, string identifier)
        {
            for (int i = 0; i < paramArgs.Length; ++i)
            {
                IOperationArgument arg = paramArgs[i];
                if (arg.Identifier == identifier)
                {
                    return i;
                }
            }
            return -1;
        }
        /// <summary>
        /// A missing identifier never gives null: a fresh Empty argument is returned instead.
        /// </summary>
        public static CParameterArgument GetParameter(CParameterArgument[] paramArgs, string identifier)
        {
            int pos = IndexOf(paramArgs, identifier);
            if (pos == -1)
            {
                return CParameterArgument.Empty;
            }
            return paramArgs[pos];
        }

        // mothods and accessors
        public string Property { get { return m_Property; } }
        public string GetParamIdentifier(int index)
        {
            // An index out of range on either side gives an empty string instead of an exception.
            if (index < 0) return string.Empty;
            string[] paramIds = ParamIdentifier;
            if (index >= paramIds.Length) return string.Empty;
            return paramIds[index];
        }
        public string DefaultIdentifier { get { return GetParamIdentifier(0);}}
        /// <summary>
        /// Builds a new CProcessOperationTag for each stored identifier, in order, on every read.
        /// </summary>
        public IProcessOperationTag[] OperationTags
        {
            get
            {
                string[] paramIds = ParamIdentifier;
                IProcessOperationTag[] tags = new IProcessOperationTag[paramIds.Length];
                for (int i = 0; i < paramIds.Length; i++)
                {
                    tags[i] = new CProcessOperationTag(paramIds[i]);
                }
                return tags;
            }
        }

	}
	#endregion
}
