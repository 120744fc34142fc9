/*
 * Pulls command definitions out of a function's argument list into a table keyed by command
 * number, and returns every other argument in its original order. A definition reads
 * "command<number>:<flags>". The flags must hold exactly one of r or w, and may add i (indexed) or
 * u (update). GetTypeMask packs the flags into a CCommand bitmask. The definition is followed
 * either by a single server key or by a constant count and that many keys. GetCommand returns the
 * stored CCommand, or an invalid empty one.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.Core;
using RENLENIX.PrivateFunction.Mirror;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.MethodWizard
{
	/// <summary>
	/// Custom command for modifying default statements
	/// </summary>
	public class CCommand
	{
		private enum eProperties
		{
			ctRead		= 0,
			ctWrite		= 1,
			ctIndexed	= 2,
			ctUpdate	= 3
		}	///	CCommand.eProperties
		
		public ArrayList	m_ServerKeys = new ArrayList();

		private CBitmask	m_Properties = null;

		protected CCommand()
		{}

		public CCommand(uint typeMask)
		{
			if (typeMask != 0)
				m_Properties = new CBitmask(typeMask);
		}

		public static uint GetTypeMask(string typeCode)
		{
			typeCode = typeCode.ToLower();
			CBitmask	properties = new CBitmask();
			bool		isRead = (typeCode.IndexOf("r") != -1);
			bool		isWrite = (typeCode.IndexOf("w") != -1);
			// Rejects both no direction and both directions, so "ri" gives read plus indexed while
			// "rw" gives 0.
			if ((!isRead &&! isWrite) || (isRead == isWrite))
				return 0;

			properties.Set((int)eProperties.ctRead, isRead);
			properties.Set((int)eProperties.ctWrite, isWrite);
			properties.Set((int)eProperties.ctIndexed, (typeCode.IndexOf("i") != -1));
			properties.Set((int)eProperties.ctUpdate, (typeCode.IndexOf("u") != -1));
			return (uint)properties;
		}	///	GetTypeMask

		public static CCommand Empty
		{
			get{
				return new CCommand();
			}
		}	///	Empty

		public int Count
		{
			get{
				return m_ServerKeys.Count;
			}
		}	///	Count

		public string GetServerKey(int index)
		{
			// An out-of-range index yields an empty string instead of throwing.
			if ((index < 0) || (index >= Count))
				return string.Empty;
			return (string)m_ServerKeys[index];
		}

		public void Add(string serverKey)
		{
			m_ServerKeys.Add(serverKey);
		}

		public bool IsValid
		{
			get{
				return (m_Properties != null);
			}
		}	///	IsValid

		/// <summary>
		/// m_Properties is null when the mask was 0 or the instance came from Empty, so check
		/// IsValid before reading this or the next two flags.
		/// </summary>
		public bool IsWrite
		{
			get{
				return m_Properties.IsSet((int)eProperties.ctWrite);
			}
		}	///	IsWrite

		public bool IsIndexed
		{
			get{
				return m_Properties.IsSet((int)eProperties.ctIndexed);
			}
		}	///	IsIndexed

		public bool IsUpdate
		{
			get{
				return m_Properties.IsSet((int)eProperties.ctUpdate);
			}
		}	///	IsUpdate
	}	///	CCommand

	/// <summary>
	/// Define command table handler used for extending default statements
	/// </summary>
	public class CCommandTable : ICommandTable
	{
		public	const string	cCommand = "command";
		public	const char		cSplitChar = ':';

		private Hashtable		m_Table = new Hashtable();

		public IFunctionArgument[]	ParseArguments(IFunctionArgument[] funcArguments, int offset)
		{
			string		pattern = cCommand;

			ArrayList	args = new ArrayList();
			// Arguments before offset are copied through without being inspected.
			for (int i = 0; i < offset; i++)
				args.Add(funcArguments[i]);

			int	index = offset;
			while (index < funcArguments.Length)
			{
				// start marks the first argument to copy back; moving it up to index drops
				// everything consumed by a stored command.
				int		start = index;
				string	arg = funcArguments[index++].Value.ToLower();
				if (arg.StartsWith(pattern))
				{
					string[]	parts = arg.Split(cSplitChar);
					uint		type = 0;
					string		key = string.Empty;

					if (parts.Length == 2)
					{
						type = CCommand.GetTypeMask(parts[1]);
						// For "command12:ri", parts are "command12" and "ri", so the key is "12".
						key = parts[0].Replace(pattern, string.Empty);
					}

					CVariantValue	value = CVariantValue.Empty;
					if ((key != string.Empty) && (type != 0))
						value = CVariantValue.TryParse(key, TypeCode.UInt32);
					
					if (!value.IsEmpty && (index < funcArguments.Length))
					{
						start = index;
						IFunctionArgument	functionArg = funcArguments[index++];

						string				data = CModelContext.ParseArgument(functionArg);

						int					count = 0;
						if (data != string.Empty)
						{
							// Steps back so the loop below rereads this same argument as the only
							// key.
							index--;
							count = 1;
						}
						else if (CModelContext.IsConstant(functionArg))
						{
							value = CVariantValue.TryParse(functionArg.Value, TypeCode.UInt32);
							if (!value.IsEmpty)
								value.GetValue(ref count);
						}

						if (count > 0)
						{
							CCommand	cd = new CCommand(type);
							for (int cnt = 0; (cnt < count) && (index < funcArguments.Length); cnt++)
							{
								functionArg = funcArguments[index++];
								data = CModelContext.ParseArgument(functionArg);

								if (data == string.Empty)
									break;

								cd.Add(data);
							}

							// Only a complete key set is stored; a short one leaves start
							// unchanged, so the consumed arguments are emitted as ordinary ones.
							// Hashtable.Add throws on a repeated command number.
							if (cd.Count == count)
							{
								start = index;
								m_Table.Add(key, cd);
							}
						}
					}
				}
					
				for (int i = start; i < index; i++)
					args.Add(funcArguments[i]);
			}

			return (IFunctionArgument[])args.ToArray(typeof(IFunctionArgument));
		}	///	ParseArguments

		CCommand ICommandTable.GetCommand(string commandId)
		{
			if (m_Table.Contains(commandId))
				return (CCommand)m_Table[commandId];
			return CCommand.Empty;
		}	///	ICommandTable.GetCommand

		CCommand ICommandTable.GetCommand(int commandId)
		{
			// Lookup uses the decimal string, so 12 finds key "12" but not "012".
			return ((ICommandTable)this).GetCommand(commandId.ToString());
		}	///	ICommandTable.GetCommand
	}	///	CCommandTable
}	///	namespace RENLENIX.PrivateFunction.MethodWizard
