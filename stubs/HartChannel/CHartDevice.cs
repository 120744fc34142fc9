// Stand-in for the HART field device behind the FDT frame's HART channel (no device is part of
// this project). The simulated device keeps its values as the bytes of its memory and answers
// the commands that the shipped HART command database (XMLData/DTMCommands.xml) lists: a read
// command answers the parameters of its read response in their order, a write command stores the
// parameters of its write request and answers those of its write response. The byte layout of
// each parameter is the type the database's _PARAMTYPE table gives it.
//
// Response codes (HART): 0 success, 5 too few data bytes, 7 in write protect mode (the device's
// WRITE_PROTECT value is not 0), 32 busy (while BusyAnswers is above 0), 64 command not
// implemented (not in the database).

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Xml;

namespace HartChannel
{
	/// <summary>The simulated HART field device.</summary>
	public class CHartDevice
	{
		public const byte RC_SUCCESS = 0;
		public const byte RC_TOO_FEW_BYTES = 5;
		public const byte RC_WRITE_PROTECTED = 7;
		public const byte RC_BUSY = 32;
		public const byte RC_NOT_IMPLEMENTED = 64;

		private enum Kind { Unsigned, Signed, Float, Double, Ascii, PackedAscii, Date, Raw }

		/// <summary>A parameter type of the database: its kind, size in bytes and byte order.</summary>
		private class ParamType
		{
			public Kind Kind;
			public int Size;
			public bool LittleEndian;
		}

		/// <summary>A command of the database with its parameters in their orders.</summary>
		private class Command
		{
			public byte Number;
			public bool Write;
			public List<string> ReadRequest = new List<string>();
			public List<string> WriteRequest = new List<string>();
			public List<string> ReadResponse = new List<string>();
			public List<string> WriteResponse = new List<string>();
		}

		private readonly Dictionary<string, ParamType> m_Types = new Dictionary<string, ParamType>(StringComparer.Ordinal);
		private readonly Dictionary<byte, Command> m_Commands = new Dictionary<byte, Command>();
		private readonly Dictionary<string, byte[]> m_Memory = new Dictionary<string, byte[]>(StringComparer.Ordinal);
		private readonly object m_Lock = new object();

		/// <summary>
		/// A device answering the commands of the command database at aCommandDatabasePath.
		/// Every parameter starts at zero (text: spaces); SetValue gives it its value.
		/// </summary>
		public CHartDevice(string aCommandDatabasePath)
		{
			XmlDocument Doc = new XmlDocument();
			Doc.Load(aCommandDatabasePath);
			ReadTypes(Doc);
			ReadCommands(Doc);
			foreach (KeyValuePair<string, ParamType> Entry in m_Types)
			{
				byte[] Bytes = new byte[Entry.Value.Size];
				m_Memory[Entry.Key] = Bytes;
				if (Entry.Value.Kind == Kind.Ascii || Entry.Value.Kind == Kind.PackedAscii)
					SetValue(Entry.Key, string.Empty);
			}
		}

		/// <summary>The polling (short) address the device answers to.</summary>
		public byte PollingAddress { get; set; }

		/// <summary>The device status byte sent with every answer (HART field device status).</summary>
		public byte DeviceStatus { get; set; }

		/// <summary>How many of the next commands the device answers busy, without doing them.</summary>
		public int BusyAnswers { get; set; }

		public byte ManufacturerId
		{
			get { return (byte)ValueOrZero("MANUFACTURER_ID"); }
		}

		public byte DeviceTypeId
		{
			get { return (byte)ValueOrZero("DEVICE_TYPE"); }
		}

		/// <summary>The three bytes of the device id (address1 to address3 of the long address).</summary>
		public byte[] DeviceIdBytes
		{
			get
			{
				long Id = ValueOrZero("DEVICE_ID");
				return new byte[] { (byte)(Id >> 16), (byte)(Id >> 8), (byte)Id };
			}
		}

		/// <summary>The device's tag (TAG), spaces at the end removed.</summary>
		public string Tag
		{
			get { return m_Types.ContainsKey("TAG") ? (string)GetValue("TAG") : string.Empty; }
		}

		/// <summary>Whether the long address (manufacturer, device type, device id) is this device's.</summary>
		public bool HasLongAddress(byte aManufacturerId, byte aDeviceTypeId, byte aAddress1, byte aAddress2, byte aAddress3)
		{
			byte[] Id = DeviceIdBytes;
			return aManufacturerId == ManufacturerId && aDeviceTypeId == DeviceTypeId &&
				aAddress1 == Id[0] && aAddress2 == Id[1] && aAddress3 == Id[2];
		}

		private long ValueOrZero(string aName)
		{
			if (!m_Types.ContainsKey(aName)) return 0;
			return Convert.ToInt64(GetValue(aName), CultureInfo.InvariantCulture);
		}

		#region Values

		/// <summary>
		/// The parameter's value: a long for integers, float, double, the text without trailing
		/// spaces, a DateTime for a HART date, the bytes for raw data.
		/// </summary>
		public object GetValue(string aName)
		{
			ParamType Type = GetType(aName);
			byte[] Bytes;
			lock (m_Lock) Bytes = (byte[])m_Memory[aName].Clone();
			return Decode(Type, Bytes);
		}

		/// <summary>Sets the parameter's value (converted to the parameter's type).</summary>
		public void SetValue(string aName, object aValue)
		{
			byte[] Bytes = Encode(GetType(aName), aValue);
			lock (m_Lock) m_Memory[aName] = Bytes;
		}

		private ParamType GetType(string aName)
		{
			ParamType Type;
			if (!m_Types.TryGetValue(aName, out Type))
				throw new ArgumentException(string.Format("The device has no parameter '{0}'.", aName), "aName");
			return Type;
		}

		private static object Decode(ParamType aType, byte[] aBytes)
		{
			switch (aType.Kind)
			{
				case Kind.Unsigned:
				case Kind.Signed:
					{
						long Value = 0;
						for (int i = 0; i < aBytes.Length; i++)
						{
							int Index = aType.LittleEndian ? aBytes.Length - 1 - i : i;
							Value = (Value << 8) | aBytes[Index];
						}
						if (aType.Kind == Kind.Signed && aBytes.Length > 0 && aBytes.Length < 8)
						{
							int Bits = aBytes.Length * 8;
							if ((Value & (1L << (Bits - 1))) != 0) Value -= 1L << Bits;
						}
						return Value;
					}
				case Kind.Float:
					return BitConverter.ToSingle(ToLittleEndian(aType, aBytes), 0);
				case Kind.Double:
					return BitConverter.ToDouble(ToLittleEndian(aType, aBytes), 0);
				case Kind.Ascii:
					return Encoding.ASCII.GetString(aBytes).TrimEnd(' ', '\0');
				case Kind.PackedAscii:
					return UnpackAscii(aBytes).TrimEnd(' ');
				case Kind.Date:
					return new DateTime(1900 + aBytes[2], Math.Max((int)aBytes[1], 1), Math.Max((int)aBytes[0], 1));
				default:
					return aBytes.Clone();
			}
		}

		private static byte[] Encode(ParamType aType, object aValue)
		{
			byte[] Bytes = new byte[aType.Size];
			switch (aType.Kind)
			{
				case Kind.Unsigned:
				case Kind.Signed:
					{
						long Value = Convert.ToInt64(aValue, CultureInfo.InvariantCulture);
						for (int i = 0; i < Bytes.Length; i++)
						{
							int Index = aType.LittleEndian ? i : Bytes.Length - 1 - i;
							Bytes[Index] = (byte)(Value >> (8 * i));
						}
						return Bytes;
					}
				case Kind.Float:
					return FromLittleEndian(aType, BitConverter.GetBytes(Convert.ToSingle(aValue, CultureInfo.InvariantCulture)));
				case Kind.Double:
					return FromLittleEndian(aType, BitConverter.GetBytes(Convert.ToDouble(aValue, CultureInfo.InvariantCulture)));
				case Kind.Ascii:
					{
						string Text = Convert.ToString(aValue, CultureInfo.InvariantCulture) ?? string.Empty;
						for (int i = 0; i < Bytes.Length; i++)
							Bytes[i] = i < Text.Length ? (byte)Text[i] : (byte)' ';
						return Bytes;
					}
				case Kind.PackedAscii:
					return PackAscii(Convert.ToString(aValue, CultureInfo.InvariantCulture) ?? string.Empty, aType.Size);
				case Kind.Date:
					{
						DateTime Date = Convert.ToDateTime(aValue, CultureInfo.InvariantCulture);
						return new byte[] { (byte)Date.Day, (byte)Date.Month, (byte)(Date.Year - 1900) };
					}
				default:
					{
						byte[] Raw = (byte[])aValue;
						Array.Copy(Raw, Bytes, Math.Min(Raw.Length, Bytes.Length));
						return Bytes;
					}
			}
		}

		private static byte[] ToLittleEndian(ParamType aType, byte[] aBytes)
		{
			byte[] Bytes = (byte[])aBytes.Clone();
			if (aType.LittleEndian != BitConverter.IsLittleEndian) Array.Reverse(Bytes);
			return Bytes;
		}

		private static byte[] FromLittleEndian(ParamType aType, byte[] aBytes)
		{
			if (aType.LittleEndian != BitConverter.IsLittleEndian) Array.Reverse(aBytes);
			return aBytes;
		}

		/// <summary>HART packed ASCII: four 6-bit characters in three bytes, padded with spaces.</summary>
		private static byte[] PackAscii(string aText, int aSize)
		{
			byte[] Bytes = new byte[aSize];
			int Chars = aSize * 4 / 3;
			string Text = aText.ToUpperInvariant();
			for (int i = 0; i < Chars; i++)
			{
				int Code = (i < Text.Length ? Text[i] : ' ') & 0x3F;
				int Bit = i * 6;
				for (int b = 5; b >= 0; b--, Bit++)
				{
					if ((Code & (1 << b)) != 0) Bytes[Bit / 8] |= (byte)(0x80 >> (Bit % 8));
				}
			}
			return Bytes;
		}

		private static string UnpackAscii(byte[] aBytes)
		{
			int Chars = aBytes.Length * 4 / 3;
			StringBuilder Text = new StringBuilder(Chars);
			for (int i = 0; i < Chars; i++)
			{
				int Code = 0;
				int Bit = i * 6;
				for (int b = 0; b < 6; b++, Bit++)
				{
					Code <<= 1;
					if ((aBytes[Bit / 8] & (0x80 >> (Bit % 8))) != 0) Code |= 1;
				}
				Text.Append((char)(Code < 32 ? Code + 64 : Code));
			}
			return Text.ToString();
		}

		#endregion

		#region Commands

		/// <summary>
		/// Answers one command: the response code and the response data. The device status is
		/// DeviceStatus.
		/// </summary>
		public byte[] Answer(byte aCommandNumber, byte[] aRequest, out byte aResponseCode)
		{
			Command Cmd;
			if (!m_Commands.TryGetValue(aCommandNumber, out Cmd))
			{
				aResponseCode = RC_NOT_IMPLEMENTED;
				return new byte[0];
			}
			if (aRequest == null) aRequest = new byte[0];
			List<string> Request = Cmd.Write ? Cmd.WriteRequest : Cmd.ReadRequest;
			List<string> Response = Cmd.Write ? Cmd.WriteResponse : Cmd.ReadResponse;
			lock (m_Lock)
			{
				if (BusyAnswers > 0)
				{
					BusyAnswers--;
					aResponseCode = RC_BUSY;
					return new byte[0];
				}
				int Needed = 0;
				foreach (string Name in Request) Needed += m_Types[Name].Size;
				if (aRequest.Length < Needed)
				{
					aResponseCode = RC_TOO_FEW_BYTES;
					return new byte[0];
				}
				if (Cmd.Write)
				{
					if (m_Types.ContainsKey("WRITE_PROTECT") && ValueOrZero("WRITE_PROTECT") != 0)
					{
						aResponseCode = RC_WRITE_PROTECTED;
						return new byte[0];
					}
					int Offset = 0;
					foreach (string Name in Request)
					{
						byte[] Bytes = new byte[m_Types[Name].Size];
						Array.Copy(aRequest, Offset, Bytes, 0, Bytes.Length);
						m_Memory[Name] = Bytes;
						Offset += Bytes.Length;
					}
				}
				List<byte> Data = new List<byte>();
				foreach (string Name in Response) Data.AddRange(m_Memory[Name]);
				aResponseCode = RC_SUCCESS;
				return Data.ToArray();
			}
		}

		#endregion

		#region Command database

		private static Dictionary<string, string> ReadRow(XmlNode aRow)
		{
			Dictionary<string, string> Row = new Dictionary<string, string>(StringComparer.Ordinal);
			foreach (XmlNode Col in aRow.SelectNodes("Col"))
				Row[Col.Attributes["name"].Value] = Col.InnerText;
			return Row;
		}

		private static string Get(Dictionary<string, string> aRow, string aColumn)
		{
			string Value;
			return aRow.TryGetValue(aColumn, out Value) ? Value.Trim() : string.Empty;
		}

		private static XmlNode Table(XmlDocument aDoc, string aName)
		{
			foreach (XmlNode Node in aDoc.DocumentElement.SelectNodes("Table"))
				if (Node.Attributes["name"] != null && Node.Attributes["name"].Value == aName) return Node;
			return null;
		}

		private void ReadTypes(XmlDocument aDoc)
		{
			XmlNode Types = Table(aDoc, "_PARAMTYPE");
			if (Types == null) throw new InvalidOperationException("The command database has no _PARAMTYPE table.");
			foreach (XmlNode RowNode in Types.SelectNodes("Row"))
			{
				Dictionary<string, string> Row = ReadRow(RowNode);
				m_Types[Get(Row, "ID")] = ParseType(Get(Row, "Type"));
			}
		}

		/// <summary>
		/// Reads a type of the database: [MOTOROLA_|INTEL_]INT1..4/UINT1..4/FLOAT/DOUBLE/BYTE/WORD/DWORD,
		/// "ASCII STRING:n", "PACKEDASCII STRING:n" (n bytes), HART_DATE, RAW:n.
		/// </summary>
		private static ParamType ParseType(string aType)
		{
			ParamType Type = new ParamType();
			string Text = aType.Trim();
			if (Text == "HART_DATE")
			{
				Type.Kind = Kind.Date;
				Type.Size = 3;
				return Type;
			}
			int Colon = Text.LastIndexOf(':');
			if (Text.Contains("STRING"))
			{
				Type.Kind = Text.StartsWith("PACKEDASCII", StringComparison.Ordinal) ? Kind.PackedAscii : Kind.Ascii;
				Type.Size = int.Parse(Text.Substring(Colon + 1).Trim().Split(' ')[0], CultureInfo.InvariantCulture);
				return Type;
			}
			if (Text.StartsWith("RAW", StringComparison.Ordinal))
			{
				Type.Kind = Kind.Raw;
				Type.Size = int.Parse(Text.Substring(Colon + 1), CultureInfo.InvariantCulture);
				return Type;
			}
			if (Text.StartsWith("INTEL", StringComparison.Ordinal)) Type.LittleEndian = true;
			int Underscore = Text.IndexOf('_');
			if (Underscore >= 0 && (Text.StartsWith("MOTOROLA", StringComparison.Ordinal) || Text.StartsWith("INTEL", StringComparison.Ordinal)))
				Text = Text.Substring(Underscore + 1);
			switch (Text)
			{
				case "UINT1": case "BYTE": Type.Kind = Kind.Unsigned; Type.Size = 1; break;
				case "UINT2": case "WORD": Type.Kind = Kind.Unsigned; Type.Size = 2; break;
				case "UINT3": Type.Kind = Kind.Unsigned; Type.Size = 3; break;
				case "UINT4": case "DWORD": Type.Kind = Kind.Unsigned; Type.Size = 4; break;
				case "INT1": Type.Kind = Kind.Signed; Type.Size = 1; break;
				case "INT2": Type.Kind = Kind.Signed; Type.Size = 2; break;
				case "INT3": Type.Kind = Kind.Signed; Type.Size = 3; break;
				case "INT4": Type.Kind = Kind.Signed; Type.Size = 4; break;
				case "FLOAT": Type.Kind = Kind.Float; Type.Size = 4; break;
				case "DOUBLE": Type.Kind = Kind.Double; Type.Size = 8; break;
				default: throw new InvalidOperationException(string.Format("Unknown parameter type '{0}' in the command database.", aType));
			}
			return Type;
		}

		private void ReadCommands(XmlDocument aDoc)
		{
			XmlNode Commands = Table(aDoc, "_COMMAND");
			if (Commands == null) throw new InvalidOperationException("The command database has no _COMMAND table.");
			foreach (XmlNode RowNode in Commands.SelectNodes("Row"))
			{
				Dictionary<string, string> Row = ReadRow(RowNode);
				byte Number;
				if (!byte.TryParse(Get(Row, "CmdNr"), NumberStyles.Integer, CultureInfo.InvariantCulture, out Number)) continue;
				Command Cmd = new Command();
				Cmd.Number = Number;
				Cmd.Write = Get(Row, "CmdType").IndexOf("write", StringComparison.OrdinalIgnoreCase) >= 0;
				XmlNode Params = Table(aDoc, Get(Row, "Details"));
				if (Params != null)
				{
					List<Dictionary<string, string>> Rows = new List<Dictionary<string, string>>();
					foreach (XmlNode ParamRow in Params.SelectNodes("Row")) Rows.Add(ReadRow(ParamRow));
					Cmd.ReadRequest = Ordered(Rows, "Read_RequestOrder");
					Cmd.WriteRequest = Ordered(Rows, "Write_RequestOrder");
					Cmd.ReadResponse = Ordered(Rows, "Read_ResponseOrder");
					Cmd.WriteResponse = Ordered(Rows, "Write_ResponseOrder");
				}
				m_Commands[Number] = Cmd;
			}
		}

		private List<string> Ordered(List<Dictionary<string, string>> aRows, string aOrderColumn)
		{
			SortedList<int, string> Order = new SortedList<int, string>();
			foreach (Dictionary<string, string> Row in aRows)
			{
				int Position;
				if (!int.TryParse(Get(Row, aOrderColumn), NumberStyles.Integer, CultureInfo.InvariantCulture, out Position) || Position < 0) continue;
				string Name = Get(Row, "Parameter");
				if (!m_Types.ContainsKey(Name))
					throw new InvalidOperationException(string.Format("Parameter '{0}' has no type in the command database.", Name));
				Order[Position] = Name;
			}
			return new List<string>(Order.Values);
		}

		#endregion
	}
}
