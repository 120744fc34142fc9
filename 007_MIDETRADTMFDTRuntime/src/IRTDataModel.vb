Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports System.Runtime.InteropServices

''' <summary>
''' The interface IRTDataModel defines the encapsulation of all data interactions between
''' DTM and Device.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTDataModel
  ''' <summary>
  ''' Call to instruct a DTM to create its DataModel using device type specific information
  ''' provided in XML format using the DTM’s device type CatalogueDataSection. The
  ''' DTM must be prepared for repeated calls of CreateDataModel. As no DataModel
  ''' State exists in the FDT Object Model standard data read from the DTM Catalog
  ''' (e.g. DtmName) shall be returned by the property call without having or after closing
  ''' the data model.
  ''' </summary>
  Sub CreateDataModel(ByVal aDtmInit As CRTDtmInit)

  ''' <summary>
  ''' Call to trigger an upload or download of a device parameter or all device parameters.
  ''' </summary>
  ''' <param name="aParameterPath">must
  ''' contain the management path to the parameter to be downloaded. If <paramref name="aParameterPath"/> 
  ''' is set to the empty string all parameters may be downloaded. </param>
  ''' <param name="abDownload">If <paramref name="abDownload"/> is True the parameter value is downloaded to the
  ''' device, otherwise the parameter value is uploaded from the device. </param>
  ''' <returns>Bool indicating success</returns>
  ''' <remarks>
  ''' a parameterPath of an Array or a Structure will upload or download all members of a structure or
  ''' an array. ParameterNode can point here to grid area to add things made possible by FDT object model.
  ''' </remarks>
  Function TriggerUpDownload(ByVal aInvokeId As String, _
                  ByVal aParameterPath As String, _
                  ByVal abDownload As Boolean) As Boolean
  ''' <summary>
  ''' Allows the FDT frame application to cancel a previously triggered upload or
  ''' download method.
  ''' The ProgressCallback method shall pass to the callback object that the request was
  ''' cancelled by the FDT frame application.
  ''' </summary>
  ''' <returns>Bool indicating success</returns>
  Function CancelUpDownload(ByVal aInvokeId As String) As Boolean
  ''' <summary>
  ''' Call to trigger a ReadMode/WriteMode of a device parameter or all parameters. A
  ''' parameterName of an Array or a Structure will read/write all members of a structure/array.
  ''' </summary>
  ''' <param name="aParameterList">list of parameters to be read or written</param>
  ''' <param name="abWrite">If <paramref name="abWrite"/> is TRUE, write data, if FALSE read data </param>
  ''' <param name="aCallback">Object to send progress / completion information to</param>
  ''' <returns>Bool indicating success</returns>
  Function TriggerReadWrite(ByVal aInvokeId As String, _
                            ByVal aParameterList As IRTParameterList, _
                            ByVal abWrite As Boolean, _
                            ByVal aAuditTrailText As String, _
                            ByVal aCallback As IRTProgress) As Boolean
  ''' <summary>
  ''' Allows the FDT framework to cancel a previously triggered reading or writing
  ''' process.
  ''' The ProgressCallback method shall pass to the callback object that the request was
  ''' cancelled by the FDT framework.
  ''' </summary>
  ''' <param name="aParameterList">list of parameters for which the reading / writing shall be canceled</param>
  ''' <returns>Bool indicating success</returns>
  Function CancelReadWrite(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList) As Boolean
  ''' <summary>
  ''' Call to trigger an uploading of the DTM properties including changes in
  ''' DTM properties not related to FDT standard parameters (i.e., DTM property
  ''' section)
  ''' </summary>
  ''' <param name="aParameterList">list of parameters to read device status from</param>
  ''' <param name="aCallback">Object to send progress / completion information to</param>
  ''' <returns>Bool indicating success</returns>
  Function ReadDeviceStatus(ByVal aInvokeId As String, _
                            ByVal aParameterList As IRTParameterList, _
                            ByVal aCallback As IRTProgress) As Boolean

  ''' <summary>
  ''' The default of an Optional parameter is fixed by the declaration the caller compiles against.
  ''' Calls through this interface get Nothing here, whatever default an implementing class
  ''' declares.
  ''' </summary>
  Function GetParameterList(ByVal aParameterPath As String, Optional ByVal aFunctionCall As CRTFunctionCall = Nothing) As IRTParameterList
  ''' <summary>
  ''' The Guid overloads take a dataset id such as the one CreateDataset returns. The other
  ''' overloads take no dataset.
  ''' </summary>
  Function GetParameterList(ByVal aParameterPath As String, ByVal aDatasetId As Guid) As IRTParameterList
  ''' <summary>
  ''' Takes a set of parameter names instead of a single path.
  ''' </summary>
  Function GetParameterList(ByVal aParameterNames() As String) As IRTParameterList
  Function GetParameterList(ByVal aParameterNames() As String, ByVal aDatasetId As Guid) As IRTParameterList
  ''' <summary>
  ''' The Optional default "" is also fixed by this interface declaration for callers that use the
  ''' interface.
  ''' </summary>
  Function CreateDataset(Optional ByVal aParameterPath As String = "") As Guid
  Function GetChannelList() As IRTChannelList

  ''' <summary>
  ''' Encapsulates access to a dtm property via MIDETRA property page.
  ''' The propertys value is stored in a property bag.
  ''' </summary>
  ''' <param name="aKey">Type of dtm property to be accessed, according to the
  ''' enumeration RTDtmPropertyKey</param>
  ''' <value>Dtm property to be accessed (read only)</value>
  ''' <remarks>
  ''' a lot of data stored in the DTM property section of the catalog is needed at DataModel-Runtime.
  ''' They can be stored within the Runtime object, which is creating the properties.  
  ''' </remarks>
  Default ReadOnly Property [DtmProperty](ByVal aKey As IRTDataModel.RTDtmPropertyKey) As Object

  ''' <summary>
  ''' Encapsulates access to device relevant data, that are used in the DataModel level and
  ''' individually defined by each DTM.
  ''' </summary>
  ''' <param name="aKey">Type of device data to be accessed, according to the convention
  ''' of protocol specific enumeration</param>
  ''' <value>Device data to be accessed (read/write)</value>
  ''' <remarks>
  ''' Via this property parameters on the grid can be managed. Also devices type specific
  ''' information or data required to be passed to the instance of the device control object
  ''' during operation. These parameters are not available via the FDT programming
  ''' interface, such as address, tag and bus structure related information used for the
  ''' communication channel within a fieldbus. In almost all cases the property is provided
  ''' by a PropertyBag via RTP functions.
  ''' For example a “Tag” might be a property in the devicedata section (get the Tag from the FDT frame
  ''' application instead of retrieving from the DTM properties). If  a tag name is transmitted, then the
  ''' DTM has to override its own tag name. </remarks>
  Property DeviceData(ByVal aKey As IRTDataModel.RTDeviceDataKey) As Object
  ''' <summary>
  ''' Provides access to the state of the DataModel. Allows FDT framework to get information
  ''' on which action is specific task is allowed at a given moment. May also be used by the
  ''' FDT framework for defining the in-memory persistence state while the DataModel is
  ''' open. If the FDT framework, the DTM PropertySheet or DeviceSheet updates the DTM’s
  ''' parameters the DTM is instructed to update its parameter list and device data.
  ''' These parameters are not available via the FDT programming interface, such as
  ''' address, tag and bus structure related information used for the communication
  ''' channel within a fieldbus.
  ''' </summary>
  Property [DataSetState]() As CRTDtmDataState.RTDtmDataSetState
  ''' <summary>
  ''' The FDT frame application assigns the bus category ID to the DTM whenever
  ''' bus category is activated/deactivated
  ''' </summary>
  ''' <remarks>
  ''' The FDT frame application assigns the bus category ID to the DTM whenever
  ''' bus category (communication channel) is activated/deactivated.
  ''' An empty ActiveBusCategory property is expressed by an empty string. If a
  ''' certain bus category is active this string is equal to the value associated with
  ''' the ID attribute of one of the &lt;Channel&gt; element defined within the
  ''' &lt;ChannelTypes&gt; catalog data section.</remarks>
  Property ActiveBusCategory() As String

  ''' <summary>
  ''' Only Address and ProtocolSpecificData have explicit values. The rest count up from 1: Tag = 2,
  ''' API = 3, BusMasterConfigurationPart = 4, UserDefinedBusPart = 5, FDTDeviceStatus = 6.
  ''' Inserting a member shifts the later numbers, so any stored number would then name a different
  ''' key. 0 is no key.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> _
  Enum RTDeviceDataKey
    Address = 1
    Tag
    API
    BusMasterConfigurationPart
    UserDefinedBusPart
    FDTDeviceStatus
    ''' <summary>
    ''' Fixed at 100, apart from the standard keys, as the protocol specific key.
    ''' </summary>
    ProtocolSpecificData = 100
    ' Other spellings of the same keys.
    DeviceAddress = Address
    DeviceTag = Tag
    ApuKey = API
    BMCP = BusMasterConfigurationPart
    Communication = BusMasterConfigurationPart
    FDT_DeviceStatus = FDTDeviceStatus
  End Enum

  ''' <summary>
  ''' Counts from 1: DtmDate = 1, DtmDescriptor = 2, DtmName = 3, DtmVendor = 4, DtmVersion = 5.
  ''' Insert new keys only at the end.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> _
  Enum RTDtmPropertyKey
    DtmDate = 1
    DtmDescriptor
    DtmName
    DtmVendor
    DtmVersion
    ' Other spellings of the same keys.
    BuildDate = DtmDate
    Description = DtmDescriptor
    Name = DtmName
    Vendor = DtmVendor
    Version = DtmVersion
  End Enum
End Interface
