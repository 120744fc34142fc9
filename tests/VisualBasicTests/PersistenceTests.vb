Imports System.IO
Imports System.Xml
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports Xunit

''' <summary>
''' A DTM instance in the frame's project (IPersistPropertyBag), the main parameters tag and address
''' (IDtmParameter), the device type identification (IDtmInformation2) and the device status
''' (IDtmOnlineDiagnosis), each through the calls a frame makes.
''' </summary>
Public Class PersistenceTests

#Region "Test doubles"

    ''' <summary>The frame's property bag of one instance in its project.</summary>
    Private Class CTestPropertyBag
        Implements IPropertyBag
        ''' <summary>
        ''' Save fills this dictionary and Load on another DTM reads it back, keyed by property
        ''' name. The refused-type test rewrites its entries in place between the two calls.
        ''' </summary>
        Public ReadOnly Values As New Dictionary(Of String, Object)
        Public Sub Read(propName As String, ByRef value As Object, errorLog As Object) Implements IPropertyBag.Read
            ' A name that was never written reads as Nothing instead of throwing, so Load sees an
            ' absent entry as empty.
            value = If(Values.ContainsKey(propName), Values(propName), Nothing)
        End Sub
        Public Sub Write(propName As String, ByRef value As Object) Implements IPropertyBag.Write
            ' Writing a name that is already present replaces its value, so a second Save into the
            ' same bag leaves one entry per name.
            Values(propName) = value
        End Sub
    End Class

    ''' <summary>The shipped DTM keeping the events it raises inside.</summary>
    Private Class CEventRecordingDtm
        Inherits CShippedDeviceDtm
        ''' <summary>
        ''' The event types, in the order the DTM raised them, across every call since the last
        ''' Clear.
        ''' </summary>
        Public ReadOnly Events As New List(Of CRTDtmInterface.RTDtmEventType)
        Public Overrides Sub DtmEvent(aEvent As CRTDtmInterface.RTDtmEventType, Optional aEventParameter As Object = Nothing)
            ' The event is recorded before the base handling runs, so it is kept even if that
            ' handling throws.
            Events.Add(aEvent)
            MyBase.DtmEvent(aEvent, aEventParameter)
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' The tag attribute of DtmDevice lives in this namespace, so it has to be set and read with
    ''' it; the bare attribute name would not find it.
    ''' </summary>
    Private Const FDT_NAMESPACE As String = "x-schema:FDTDataTypesSchema.xml"

    ''' <summary>A DTM the frame has created and given its environment, user and language, not yet InitNew.</summary>
    Private Shared Function NewDtm(ByVal aContainer As CTestContainer) As CEventRecordingDtm
        Dim lDtm As New CEventRecordingDtm
        ' Environment comes first, then Config and SetLanguage, as a frame calls them. This leaves
        ' the DTM in dfsEnvironmentSet, the state a refused Load must leave it in.
        Assert.True(CType(lDtm, IDtm).Environment("DTM_2", aContainer))
        Assert.True(CType(lDtm, IDtm).Config("<FDT><UserInformation userLevel=""planningEngineer"" name=""Tester""/></FDT>"))
        Assert.True(CType(lDtm, IDtm).SetLanguage(1033))
        Return lDtm
    End Function

    <Fact>
    Public Sub FrameSavesAnInstanceAndLoadsItIntoANewDtm()
        Dim lContainer As New CTestContainer
        Dim lDtm As New CShippedDeviceDtm
        ConfigureAsFrame(lDtm, lContainer)
        lDtm.GetInstanceParameter("TAG").ValueFromString("FT-17")
        lDtm.GetInstanceParameter("PV_URV").ValueFromString("250.5")
        ' The data set state is set before Save so that the loaded DTM can show it came through
        ' the bag too.
        lDtm.RTContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssValidModified
        Dim lBag As New CTestPropertyBag
        ' Errors are cleared here so the last assertion sees only what Save and Load report.
        lContainer.Errors.Clear()
        Assert.True(CType(lDtm, IPersistPropertyBag).Save(lBag, True, True))
        ' The source's values are changed after Save, so the values the loaded DTM shows can only
        ' have come from the bag.
        lDtm.GetInstanceParameter("TAG").ValueFromString("XX-1")
        lDtm.GetInstanceParameter("PV_URV").ValueFromString("1")

        Dim lLoaded As CEventRecordingDtm = NewDtm(lContainer)
        ' The calls in NewDtm may raise events of their own; clearing leaves only those raised by
        ' Load for the after-load check.
        lLoaded.Events.Clear()
        Assert.True(CType(lLoaded, IPersistPropertyBag).Load(lBag, Nothing))
        ' A successful Load moves the DTM from dfsEnvironmentSet to dfsConfigured without an
        ' InitNew.
        Assert.Equal(CRTDtmInterface.RTDtmFdtState.dfsConfigured, lLoaded.FdtState)
        Assert.Contains(CRTDtmInterface.RTDtmEventType.FDTEventRequestAfterLoad, lLoaded.Events)
        Assert.Equal("FT-17", CStr(lLoaded.GetInstanceParameter("TAG").Value).Trim())
        Assert.Equal(250.5, CDbl(lLoaded.GetInstanceParameter("PV_URV").Value))
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.dssValidModified, lLoaded.RTContext.DtmDataState.DataSetState)
        ' Every persistent parameter, the main ones included, is saved and found again.
        Assert.DoesNotContain(lContainer.Errors, Function(strError) strError.Contains("parameter"))
    End Sub

    <Fact>
    Public Sub FrameLoadingTheInstanceOfAnotherDeviceTypeIsRefused()
        Dim lContainer As New CTestContainer
        Dim lOther As New CShippedDeviceDtm
        ConfigureAsFrame(lOther, lContainer)
        Dim lBag As New CTestPropertyBag
        Assert.True(CType(lOther, IPersistPropertyBag).Save(lBag, True, True))
        ' The stored instance becomes one of a device type of manufacturer 38.
        For Each strName As String In New List(Of String)(lBag.Values.Keys)
            ' Each value Save wrote is a byte array holding a property bag. Only the device type
            ' identification read from it is changed and written back under the same name, so the
            ' rest of the stored instance stays as saved.
            Dim lStored As New CRTPropertyBag
            lStored.Contents = CType(lBag.Values(strName), Byte())
            Dim lDeviceType As New CRTDtmInit
            lDeviceType.ReadFromPropBag(lStored)
            lDeviceType.ManufacturerId = 38
            lDeviceType.WriteToPropBag(lStored)
            ' This assignment changes the dictionary during the loop, which works only because the
            ' loop runs over a copy of the keys rather than over the Keys collection itself.
            lBag.Values(strName) = lStored.Contents
        Next

        Dim lDtm As CEventRecordingDtm = NewDtm(lContainer)
        lContainer.Errors.Clear()
        ' Load refuses the foreign device type with False and names it in a "devtype" error.
        Assert.False(CType(lDtm, IPersistPropertyBag).Load(lBag, Nothing))
        Assert.Contains(lContainer.Errors, Function(strError) strError.Contains("devtype"))
        ' The failed Load leaves the state where NewDtm put it, not configured.
        Assert.Equal(CRTDtmInterface.RTDtmFdtState.dfsEnvironmentSet, lDtm.FdtState)
    End Sub

    <Fact>
    Public Sub TagAndAddressTheFrameSetsAreGivenBackAlsoAfterSaveAndLoad()
        Dim lContainer As New CTestContainer
        Dim lDtm As New CShippedDeviceDtm
        ConfigureAsFrame(lDtm, lContainer)
        Dim lDoc As New XmlDocument
        ' GetParameters with an empty path answers the whole parameter document. Its DtmDevice
        ' element carries the tag and, under BusInformation/SlaveAddress, the address.
        lDoc.LoadXml(CType(lDtm, IDtmParameter).GetParameters(""))
        Dim lDevice As XmlElement = CType(lDoc.DocumentElement.SelectSingleNode("DtmDevice"), XmlElement)
        lDevice.SetAttribute("tag", FDT_NAMESPACE, "FT-17")
        CType(lDevice.SelectSingleNode("BusInformation/SlaveAddress"), XmlElement).SetAttribute("slaveAddress", "5")
        ' The edited document goes back whole, as a frame would send it.
        Assert.True(CType(lDtm, IDtmParameter).SetParameters("", lDoc.OuterXml))
        Dim lBag As New CTestPropertyBag
        Assert.True(CType(lDtm, IPersistPropertyBag).Save(lBag, True, True))

        Dim lLoaded As CEventRecordingDtm = NewDtm(lContainer)
        Assert.True(CType(lLoaded, IPersistPropertyBag).Load(lBag, Nothing))
        ' The original and the reloaded DTM must answer the same tag and address. lDoc is reused
        ' because LoadXml replaces its content on each pass.
        For Each lAnswer As CShippedDeviceDtm In New CShippedDeviceDtm() {lDtm, lLoaded}
            lDoc.LoadXml(CType(lAnswer, IDtmParameter).GetParameters(""))
            lDevice = CType(lDoc.DocumentElement.SelectSingleNode("DtmDevice"), XmlElement)
            Assert.Equal("FT-17", lDevice.GetAttribute("tag", FDT_NAMESPACE))
            Assert.Equal("5", CType(lDevice.SelectSingleNode("BusInformation/SlaveAddress"), XmlElement).GetAttribute("slaveAddress"))
        Next
    End Sub

    <Fact>
    Public Sub DeviceTypeIdentificationIsAnsweredForTheShippedTypeOnly()
        Dim lContainer As New CTestContainer
        Dim lDtm As New CShippedDeviceDtm
        ConfigureAsFrame(lDtm, lContainer)
        Dim lInformation As IDtmInformation2 = lDtm
        Dim lDoc As New XmlDocument
        ' The type identification the DTM was made for and the "hart" protocol give a document
        ' whose DeviceTypeIdent carries the bus category.
        lDoc.LoadXml(lInformation.GetDeviceIdentificationInformation(DEVICE_TYPE, "hart"))
        Dim lIdent As XmlElement = CType(lDoc.DocumentElement.SelectSingleNode("DeviceTypeIdent"), XmlElement)
        Assert.Equal(HART, lIdent.GetAttribute("busCategory"))

        ' A protocol, or a device type, the DTM does not have.
        For Each lRequest As String() In {New String() {DEVICE_TYPE, "profibus"}, New String() {DEVICE_TYPE.Replace("subDeviceType=""""", "manufacturerId=""38"" subDeviceType="""""), "hart"}}
            ' Errors are cleared on each pass so that each refused request must produce its own
            ' error.
            lContainer.Errors.Clear()
            ' The second request is DEVICE_TYPE with manufacturerId="38" inserted before its empty
            ' subDeviceType attribute. Either refusal is an empty string, with the reason sent to
            ' the frame.
            Assert.Equal("", lInformation.GetDeviceIdentificationInformation(lRequest(0), lRequest(1)))
            Assert.Contains(lContainer.Errors, Function(strError) strError.Contains("The device type is not supported"))
        Next
    End Sub

    ''' <summary>The statusFlag GetDeviceStatus answers for the device on the frame's HART channel.</summary>
    Private Shared Function StatusFlagOf(ByVal aDtm As CShippedDeviceDtm) As String
        Dim lDoc As New XmlDocument
        lDoc.LoadXml(CType(aDtm, IDtmOnlineDiagnosis).GetDeviceStatus())
        ' The XPath //@statusFlag takes the first statusFlag attribute anywhere in the answer,
        ' whatever element carries it.
        Return CType(lDoc.DocumentElement.SelectSingleNode("//@statusFlag"), XmlAttribute).Value
    End Function

    Private Shared Function DtmOnChannelTo(ByVal aDevice As HartChannel.CHartDevice) As CShippedDeviceDtm
        Dim lDtm As New CShippedDeviceDtm
        ConfigureAsFrame(lDtm, New CTestContainer)
        ' From here on, the DTM's online calls go through this channel to the given device.
        Assert.True(CType(lDtm, IDtm).SetCommunication(New HartChannel.CHartChannel(aDevice)))
        Return lDtm
    End Function

    <Fact>
    Public Sub DeviceStatusIsTheStatusOfTheDevicesLastAnswer()
        Dim lDevice As New HartChannel.CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml"))
        Dim lDtm As CShippedDeviceDtm = DtmOnChannelTo(lDevice)
        ' A device with no status bits set reports ok.
        Assert.Equal("ok", StatusFlagOf(lDtm))
        ' Device malfunction.
        lDevice.DeviceStatus = &H80
        ' Each GetDeviceStatus asks the device again, so the flag follows the DeviceStatus set
        ' just before it: &H80 gives error and &H10 gives warning.
        Assert.Equal("error", StatusFlagOf(lDtm))
        ' More status available.
        lDevice.DeviceStatus = &H10
        Assert.Equal("warning", StatusFlagOf(lDtm))
    End Sub

    <Fact>
    Public Sub DeviceStatusOfADeviceThatDoesNotAnswerIsInvalid()
        Dim lDevice As New HartChannel.CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml"))
        ' The device sits at polling address 5 and does not answer the DTM. GetDeviceStatus then
        ' reports invalid rather than error.
        lDevice.PollingAddress = 5
        Dim lDtm As CShippedDeviceDtm = DtmOnChannelTo(lDevice)
        Assert.Equal("invalid", StatusFlagOf(lDtm))
    End Sub

End Class
