// Stand-in for the FDT 1.2 interop assembly Jigfdt.Fdt100 (no registry serves it).
// It holds only the interfaces and the enum that the DTM uses or implements, each with the
// members that the code calls or implements. The frame side (IFdtContainer, IFdtCommunication,
// IPropertyBag) is implemented by the host; the DTM side (IDtm ... IDtmEvents, IDtmInformation2,
// IPersistPropertyBag) by MIDETRA.DTM.FDT.Runtime.CRTDtmInterface.
using System.Collections;
using System.ComponentModel;

namespace Jigfdt.Fdt100
{
	/// <summary>Device status reported in the FDT device status XML.</summary>
	public enum FdtDeviceStatus
	{
		FDT_OK = 0,
		FDT_WARNING = 1,
		FDT_ERROR = 2
	}

	// ------------------------------------------------------------------ frame side

	/// <summary>The frame's container services that a DTM calls back.</summary>
	public interface IFdtContainer
	{
		bool SaveRequest(string systemTag);
		bool LockDataSet(string systemTag);
		bool UnlockDataSet(string systemTag);
		void OnFunctionChanged(string systemTag);
		bool CloseActiveXControlRequest(string invokeId);
		void OnApplicationClosed(string invokeId);
		void OnInvokedFunctionFinished(string invokeId, bool success);
		void OnUploadFinished(string invokeId, bool success);
		void OnDownloadFinished(string invokeId, bool success);
		void OnProgress(string systemTag, string title, short percent, bool show);
		void OnErrorMessage(string systemTag, string errorMessage);
		object GetDtmForSystemTag(string systemTag);
		bool ReleaseDtmForSystemTag(string systemTag);
		void OnAuditTrailEvent(string systemTag, string auditTrailEvent);
		bool OnStartTransaction(string systemTag);
		bool OnEndTransaction(string systemTag);
		void OnItemListResponse(string invokeId, string response);
		void OnReadResponse(string invokeId, string response);
		void OnWriteResponse(string invokeId, string response);
		void OnDeviceItemListChanged(string systemTag);
		void OnInstanceItemListChanged(string systemTag);
	}

	/// <summary>The frame's communication channel handed to the DTM by IDtm.SetCommunication.</summary>
	public interface IFdtCommunication
	{
		bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string connectRequest);
		bool DisconnectRequest(string invokeId, string disconnectRequest);
		bool TransactionRequest(string invokeId, string transactionRequest);
		void AbortRequest(string communicationReference);
	}

	/// <summary>A channel object of a DTM.</summary>
	public interface IFdtChannel
	{
		string GetChannelParameters(string parameterPath, string protocolId);
		string GetChannelPath();
		bool SetChannelParameters(string parameterPath, string protocolId, string XmlDocument);
	}

	/// <summary>The channels a DTM hands out through IDtmChannel.GetChannels.</summary>
	public interface IFdtChannelCollection
	{
		IFdtChannel get_Item(ref object aIndex);
		int Count { get; }
		IEnumerator GetEnumerator();
	}

	/// <summary>The presentation object of a DTM function.</summary>
	public interface IDtmActiveXControl
	{
		bool Init(string invokeId, string functionCall, IDtm dtm);
		bool SetLanguage(int LanguageId);
		bool PrepareToRelease();
		ISynchronizeInvoke SynchronizeInvoke { get; }
	}

	// ------------------------------------------------------------------ DTM side

	/// <summary>The DTM's main interface: environment, InitNew, functions, language, release.</summary>
	public interface IDtm
	{
		bool Environment(string systemTag, IFdtContainer container);
		bool Config(string userInformation);
		bool InitNew(string deviceType);
		bool SetLanguage(int languageId);
		string GetInformation(string parameterPath);
		string GetFunctions(string operationState);
		bool InvokeFunctionRequest(string invokeId, string functionCall);
		bool SetCommunication(IFdtCommunication communication);
		bool PrepareToReleaseCommunication();
		bool ReleaseCommunication();
		bool PrepareToRelease();
		bool PrepareToDelete();
	}

	public interface IDtmParameter
	{
		string GetParameters(string parameterPath);
		bool SetParameters(string parameterPath, string xmlDocument);
	}

	public interface IDtmOnlineParameter
	{
		bool Upload(string invokeId, string parameterPath);
		bool Download(string invokeId, string parameterPath);
		bool CancelAction(string invokeId);
	}

	public interface IDtmDocumentation
	{
		string GetDocumentation(string functionCall);
	}

	public interface IDtmChannel
	{
		IFdtChannelCollection GetChannels();
	}

	public interface IDtmDiagnosis
	{
		bool InitCompare(string systemTag);
		bool Compare();
		bool ReleaseCompare();
	}

	public interface IDtmOnlineDiagnosis
	{
		string OnlineCompare();
		string GetDeviceStatus();
	}

	public interface IDtmSingleDeviceDataAccess
	{
		bool ItemListRequest(string invokeId);
		bool ReadRequest(string invokeId, string itemSelectionList);
		bool WriteRequest(string invokeId, string itemList);
		bool CancelRequest(string invokeId);
	}

	public interface IDtmSingleInstanceDataAccess
	{
		string GetItemList();
		string Read(string itemSelectionList);
		string Write(string itemList);
	}

	/// <summary>Device type identification of a DTM (FDT 1.2.1): the identification of one of its device types for a protocol.</summary>
	public interface IDtmInformation2
	{
		string GetDeviceIdentificationInformation(string deviceTypeId, string protocolId);
	}

	/// <summary>The frame's store of one DTM instance in its project: values by name.</summary>
	public interface IPropertyBag
	{
		void Read(string propName, out object value, object errorLog);
		void Write(string propName, ref object value);
	}

	/// <summary>
	/// The persistence a frame calls on a DTM instance: Save puts the instance into the frame's
	/// bag; Load restores a stored instance in place of IDtm.InitNew. Both answer whether they
	/// succeeded.
	/// </summary>
	public interface IPersistPropertyBag
	{
		bool Load(IPropertyBag propBag, object errorLog);
		bool Save(IPropertyBag propBag, bool clearDirty, bool saveAllProperties);
	}

	/// <summary>Answers of the frame's communication channel to the DTM.</summary>
	public interface IFdtCommunicationEvents
	{
		void OnConnectResponse(string invokeId, string response);
		void OnDisconnectResponse(string invokeId, string response);
		void OnTransactionResponse(string invokeId, string response);
		void OnAbort(string communicationReference);
	}

	/// <summary>Notifications of the frame to the DTM about its data set.</summary>
	public interface IDtmEvents
	{
		bool OnLockDataSet(string systemTag, string userName);
		bool OnUnlockDataSet(string systemTag, string userName);
		bool OnParameterChanged(string systemTag, string parameterPath);
		bool OnChildParameterChanged(string systemTag);
	}
}
