/*
 * Defines the contracts between the mirror and its host. A block exchange selects a block and
 * hands out one exchange per parameter, which CParameter.Exchange reads or fills. IMirrorExchange
 * is passed to CTransServer for its mirror, and CStaticControlCaller runs and then disposes an
 * IStaticCall.
 */
using System;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Mirror
{
	public interface IBlockExchange
	{
		bool Select(CProcessKey blockKey);
		IParameterExchange GetParameterExchange(string name);
	}
	public interface IParameterExchange
	{
		/// <summary>
		/// True means data flows from the exchange into the mirrored parameter; false means the
		/// parameter writes its value and flags back through the setters.
		/// </summary>
		bool ToMirror
		{
			get;
		}
		bool IsSetLanguage
		{
			get;
		}

		string Name
		{
			get;
		}
        CProcessValue Value
        {
            get;
            set;
        }
		string DisplayValue
		{
			get;
		}
        CProcessRange Range
        {
            get;
            set;
        }
        string Unit
        {
            get;
        }
        string Text
        {
            get;
        }
        string ShortName
        {
            get;
        }
        string Comment
        {
            get;
        }
        string DefaultValue
        {
            get;
        }
        string ValueList
        {
            get;
        }
        int IconIndex
        {
            get;
            set;
        }
        bool Invalid
        {
            get;
            set;
        }
        bool Modified
        {
            get;
            set;
        }
        bool Readable
        {
            get;
            set;
        }
        bool Writeable
        {
            get;
            set;
        }
        bool NonPersistent
        {
            get;
            set;
        }
        bool Visible
        {
            get;
            set;
        }
        bool Locked
        {
            get;
            set;
        }

    }

	public interface IMirrorExchange
	{
		void Trigger(int wait);
	}
	public interface IStaticCall : System.IDisposable
	{
		bool Execute();
	}

}
