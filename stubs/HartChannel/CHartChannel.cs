// Stand-in for the FDT frame's HART channel (the IFdtCommunication a frame hands to a DTM) with
// the field device behind it (CHartDevice); no frame is part of this project. It reads the FDT
// HART requests that the DTM writes (ConnectRequest, DataExchangeRequest, DisconnectRequest,
// Abort) and answers them as a frame does, later and in order, through the caller's
// IFdtCommunicationEvents: ConnectResponse, DataExchangeResponse (response data, device status,
// command response), DisconnectResponse, or fdt:CommunicationError.

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using Jigfdt.Fdt100;

namespace HartChannel
{
	/// <summary>The frame's HART channel to one simulated device.</summary>
	public class CHartChannel : IFdtCommunication
	{
		/// <summary>The FDT protocol id of HART.</summary>
		public const string HartProtocolId = "036D1498-387B-11D4-86E1-00E0987270B9";
		public const string FdtNamespace = "x-schema:FDTDataTypesSchema.xml";

		private readonly CHartDevice m_Device;
		private readonly Dictionary<string, IFdtCommunicationEvents> m_Connections = new Dictionary<string, IFdtCommunicationEvents>(StringComparer.OrdinalIgnoreCase);
		private readonly object m_Lock = new object();
		private Task m_Tail = Task.FromResult(0);

		public CHartChannel(CHartDevice aDevice)
		{
			m_Device = aDevice;
		}

		public CHartDevice Device
		{
			get { return m_Device; }
		}

		/// <summary>Runs the answer after the answers before it, on another thread.</summary>
		private void Later(Action aAnswer)
		{
			lock (m_Lock)
			{
				m_Tail = m_Tail.ContinueWith(t => aAnswer(), TaskScheduler.Default);
			}
		}

		#region IFdtCommunication

		/// <summary>
		/// Accepts a HART connect request. The device answers when the long address (if given) is
		/// its own, else when the short address is its polling address; otherwise the answer is
		/// a communication error "noConnection".
		/// </summary>
		public bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string connectRequest)
		{
			if (callBack == null || !SameGuid(protocolId, HartProtocolId)) return false;
			XmlElement Request = RequestElement(connectRequest, "ConnectRequest");
			if (Request == null) return false;
			bool PrimaryMaster = ReadFlag(Request.GetAttribute("primaryMaster"), true);
			XmlElement LongAddress = (XmlElement)Request.SelectSingleNode("LongAddress");
			XmlElement ShortAddress = (XmlElement)Request.SelectSingleNode("ShortAddress");
			bool Found;
			if (LongAddress != null)
			{
				Found = m_Device.HasLongAddress(ReadByte(LongAddress, "manufacturerId"), ReadByte(LongAddress, "deviceTypeId"),
					ReadByte(LongAddress, "address1"), ReadByte(LongAddress, "address2"), ReadByte(LongAddress, "address3"));
			}
			else
			{
				Found = ShortAddress != null && ReadByte(ShortAddress, "shortAddress") == m_Device.PollingAddress;
			}
			Later(() =>
			{
				if (!Found)
				{
					callBack.OnConnectResponse(invokeId, CommunicationError("noConnection"));
					return;
				}
				string Reference = Guid.NewGuid().ToString("B").ToUpperInvariant();
				lock (m_Lock) m_Connections[Reference] = callBack;
				callBack.OnConnectResponse(invokeId, ConnectResponse(Reference, PrimaryMaster));
			});
			return true;
		}

		/// <summary>Accepts a disconnect of an open connection; False for an unknown reference.</summary>
		public bool DisconnectRequest(string invokeId, string disconnectRequest)
		{
			XmlElement Request = RequestElement(disconnectRequest, "DisconnectRequest");
			if (Request == null) return false;
			string Reference = Request.GetAttribute("communicationReference");
			IFdtCommunicationEvents CallBack;
			lock (m_Lock)
			{
				if (!m_Connections.TryGetValue(Reference, out CallBack)) return false;
			}
			Later(() =>
			{
				lock (m_Lock)
				{
					if (!m_Connections.Remove(Reference)) return;
				}
				CallBack.OnDisconnectResponse(invokeId, Document("DisconnectResponse", Reference).OwnerDocument.OuterXml);
			});
			return true;
		}

		/// <summary>
		/// Accepts a data exchange on an open connection; False for an unknown reference. The
		/// device answers the command number with the request's data bytes.
		/// </summary>
		public bool TransactionRequest(string invokeId, string transactionRequest)
		{
			XmlElement Request = RequestElement(transactionRequest, "DataExchangeRequest");
			if (Request == null) return false;
			string Reference = Request.GetAttribute("communicationReference");
			byte CommandNumber;
			if (!byte.TryParse(Request.GetAttribute("commandNumber"), NumberStyles.Integer, CultureInfo.InvariantCulture, out CommandNumber)) return false;
			XmlElement Data = (XmlElement)Request.SelectSingleNode("fdt:CommunicationData", Namespaces(Request.OwnerDocument));
			byte[] RequestBytes = Data == null ? new byte[0] : HexToBytes(Data.GetAttribute("byteArray"));
			IFdtCommunicationEvents CallBack;
			lock (m_Lock)
			{
				if (!m_Connections.TryGetValue(Reference, out CallBack)) return false;
			}
			Later(() =>
			{
				lock (m_Lock)
				{
					// An abort or disconnect in between drops the answer.
					if (!m_Connections.ContainsKey(Reference)) return;
				}
				byte ResponseCode;
				byte[] ResponseBytes = m_Device.Answer(CommandNumber, RequestBytes, out ResponseCode);
				CallBack.OnTransactionResponse(invokeId, DataExchangeResponse(Reference, CommandNumber, ResponseBytes, ResponseCode));
			});
			return true;
		}

		/// <summary>Closes the connection at once; answers still due on it are dropped.</summary>
		public void AbortRequest(string communicationReference)
		{
			lock (m_Lock)
			{
				if (communicationReference != null) m_Connections.Remove(communicationReference);
			}
		}

		#endregion

		#region Documents

		private static bool SameGuid(string a, string b)
		{
			if (a == null || b == null) return false;
			return string.Equals(a.Trim().Trim('{', '}'), b.Trim().Trim('{', '}'), StringComparison.OrdinalIgnoreCase);
		}

		private static XmlNamespaceManager Namespaces(XmlDocument aDoc)
		{
			XmlNamespaceManager Ns = new XmlNamespaceManager(aDoc.NameTable);
			Ns.AddNamespace("fdt", FdtNamespace);
			return Ns;
		}

		/// <summary>The request element below the document's root, or Nothing for other XML.</summary>
		private static XmlElement RequestElement(string aXml, string aName)
		{
			if (string.IsNullOrEmpty(aXml)) return null;
			XmlDocument Doc = new XmlDocument();
			try
			{
				Doc.LoadXml(aXml);
			}
			catch (XmlException)
			{
				return null;
			}
			if (Doc.DocumentElement == null) return null;
			if (Doc.DocumentElement.LocalName == aName) return Doc.DocumentElement;
			return Doc.DocumentElement.SelectSingleNode(aName) as XmlElement;
		}

		private static byte ReadByte(XmlElement aElement, string aName)
		{
			byte Value;
			byte.TryParse(aElement.GetAttribute(aName), NumberStyles.Integer, CultureInfo.InvariantCulture, out Value);
			return Value;
		}

		private static bool ReadFlag(string aText, bool aDefault)
		{
			if (string.IsNullOrEmpty(aText)) return aDefault;
			return aText == "1" || string.Equals(aText, "true", StringComparison.OrdinalIgnoreCase);
		}

		private static byte[] HexToBytes(string aHex)
		{
			StringBuilder Digits = new StringBuilder();
			foreach (char C in aHex ?? string.Empty)
				if (!char.IsWhiteSpace(C)) Digits.Append(C);
			if (Digits.Length % 2 != 0) Digits.Insert(0, '0');
			byte[] Bytes = new byte[Digits.Length / 2];
			for (int i = 0; i < Bytes.Length; i++)
				Bytes[i] = byte.Parse(Digits.ToString(i * 2, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture);
			return Bytes;
		}

		private static string BytesToHex(byte[] aBytes)
		{
			StringBuilder Hex = new StringBuilder(aBytes.Length * 2);
			foreach (byte B in aBytes) Hex.Append(B.ToString("X2", CultureInfo.InvariantCulture));
			return Hex.ToString();
		}

		/// <summary>An FDT document with one answer element (and its communication reference).</summary>
		private static XmlElement Document(string aElement, string aReference)
		{
			XmlDocument Doc = new XmlDocument();
			XmlElement Root = Doc.CreateElement("FDT");
			Root.SetAttribute("xmlns:fdt", FdtNamespace);
			Doc.AppendChild(Root);
			XmlElement Answer = Doc.CreateElement(aElement);
			if (aReference != null) Answer.SetAttribute("communicationReference", aReference);
			Root.AppendChild(Answer);
			return Answer;
		}

		private static string CommunicationError(string aError)
		{
			XmlDocument Doc = new XmlDocument();
			XmlElement Root = Doc.CreateElement("FDT");
			Root.SetAttribute("xmlns:fdt", FdtNamespace);
			Doc.AppendChild(Root);
			XmlElement Error = Doc.CreateElement("fdt", "CommunicationError", FdtNamespace);
			Error.SetAttribute("communicationError", aError);
			Root.AppendChild(Error);
			return Doc.OuterXml;
		}

		private string ConnectResponse(string aReference, bool aPrimaryMaster)
		{
			XmlElement Answer = Document("ConnectResponse", aReference);
			XmlDocument Doc = Answer.OwnerDocument;
			XmlAttribute Tag = Doc.CreateAttribute("fdt", "tag", FdtNamespace);
			Tag.Value = m_Device.Tag;
			Answer.Attributes.Append(Tag);
			Answer.SetAttribute("preambleCount", "5");
			Answer.SetAttribute("primaryMaster", aPrimaryMaster ? "1" : "0");
			XmlElement LongAddress = Doc.CreateElement("LongAddress");
			byte[] Id = m_Device.DeviceIdBytes;
			LongAddress.SetAttribute("manufacturerId", m_Device.ManufacturerId.ToString(CultureInfo.InvariantCulture));
			LongAddress.SetAttribute("deviceTypeId", m_Device.DeviceTypeId.ToString(CultureInfo.InvariantCulture));
			LongAddress.SetAttribute("address1", Id[0].ToString(CultureInfo.InvariantCulture));
			LongAddress.SetAttribute("address2", Id[1].ToString(CultureInfo.InvariantCulture));
			LongAddress.SetAttribute("address3", Id[2].ToString(CultureInfo.InvariantCulture));
			Answer.AppendChild(LongAddress);
			XmlElement ShortAddress = Doc.CreateElement("ShortAddress");
			ShortAddress.SetAttribute("shortAddress", m_Device.PollingAddress.ToString(CultureInfo.InvariantCulture));
			Answer.AppendChild(ShortAddress);
			return Doc.OuterXml;
		}

		private string DataExchangeResponse(string aReference, byte aCommandNumber, byte[] aData, byte aResponseCode)
		{
			XmlElement Answer = Document("DataExchangeResponse", aReference);
			XmlDocument Doc = Answer.OwnerDocument;
			Answer.SetAttribute("commandNumber", aCommandNumber.ToString(CultureInfo.InvariantCulture));
			XmlElement Data = Doc.CreateElement("fdt", "CommunicationData", FdtNamespace);
			Data.SetAttribute("byteArray", BytesToHex(aData));
			Answer.AppendChild(Data);
			XmlElement Status = Doc.CreateElement("Status");
			Status.SetAttribute("deviceStatus", m_Device.DeviceStatus.ToString(CultureInfo.InvariantCulture));
			XmlElement CommStatus = Doc.CreateElement("CommunicationStatus");
			CommStatus.SetAttribute("value", "0");
			Status.AppendChild(CommStatus);
			XmlElement Response = Doc.CreateElement("CommandResponse");
			Response.SetAttribute("value", aResponseCode.ToString(CultureInfo.InvariantCulture));
			Status.AppendChild(Response);
			Answer.AppendChild(Status);
			return Doc.OuterXml;
		}

		#endregion
	}
}
