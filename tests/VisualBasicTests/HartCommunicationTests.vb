Imports System.IO
Imports System.Threading
Imports System.Xml
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataModel
Imports HartChannel
Imports MIDETRA.DTM.FDT.Comm_HART
Imports Xunit

''' <summary>
''' Communication of the generic HART DTM with a device: the business layer (002)
''' loads the HART plug-in (006, MidetraDtmFdtComm_HART) for the HART bus category; the plug-in's
''' creators open the shipped HART command database, its protocol and command objects carry the
''' commands through the FDT runtime's communicator (007) and the frame's HART channel stand-in to
''' a simulated device. The Profibus plug-in (031) is selected the same way.
''' </summary>
Public Class HartCommunicationTests

    Private Const PROFIBUS_DP As String = "036D1499-387B-11D4-86E1-00E0987270B9"

    ''' <summary>Commands in the order and direction given, as the runtime walks them.</summary>
    Private Class CCommandSequence
        Implements IRTCommandList
        Private ReadOnly m_Commands As New List(Of CDtmCommand)
        Public Sub Add(aCommand As CDtmCommand)
            m_Commands.Add(aCommand)
        End Sub
        Public Sub First(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean) Implements IRTCommandList.First
            aCommand = Nothing
            If m_Commands.Count = 0 Then Return
            aCommand = m_Commands(0)
            aDownLoad = m_Commands(0).DownloadMode
        End Sub
        Public Sub NextElement(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean) Implements IRTCommandList.NextElement
            Dim nIndex As Integer = m_Commands.IndexOf(CType(aCommand, CDtmCommand)) + 1
            aCommand = Nothing
            If nIndex <= 0 OrElse nIndex >= m_Commands.Count Then Return
            aCommand = m_Commands(nIndex)
            aDownLoad = m_Commands(nIndex).DownloadMode
        End Sub
    End Class

    ''' <summary>The plug-in, its command database and a runtime context talking to the device.</summary>
    Private Class CSetup
        Public Factory As CDtmProtocolFactory
        Public ComModule As CCommunicationModule
        Public Context As CRTContext
        Public Device As CHartDevice

        Public Sub New(aDevice As CHartDevice)
            Device = aDevice
            Factory = CDtmDefaultProtocolFactory.CreateMatchingProtocolFactory(HART)
            Dim ModelBase As New CZenvitecModelBase(InstallationPath(), "XMLData/DTMDataModel.xml", New CVersionDesc("1.0", 0, 0, String.Empty), 1033, Nothing, Factory.GetDatabaseCreators())
            Assert.True(ModelBase.Open())
            Dim ComBase As CCommunicationBase = ModelBase.CreateCommunicationBase()
            ComModule = ModelBase.CreateCommunicationModule()
            Assert.True(ComModule.Create(ComBase))
            Context = New CRTContext
            Context.XmlHelpers.XMLFormPath = Path.Combine(InstallationPath(), "XMLData")
            Context.XmlHelpers.SharedXMLFormPath = Path.Combine(InstallationPath(), "XMLData", "Runtime")
            Context.Communicator.CommProtocolObject = Factory.CreateCommProtocolObject()
            Context.Communicator.FdtCommunication = New CHartChannel(aDevice)
        End Sub

        ''' <summary>The database's command of the direction that carries the parameter.</summary>
        Public Function CommandFor(aServerKey As String, aType As CCommand.eType) As CCommand
            Return ComModule.GetCommands(TransIds(aServerKey), aType)(0)
        End Function

        ''' <summary>Runs the commands as one transaction group; its result.</summary>
        Public Function Execute(ParamArray aCommands As CDtmCommand()) As CRTTransactionGroup.RTTransactionGroupStatus
            Dim Sequence As New CCommandSequence
            For Each Command As CDtmCommand In aCommands
                Sequence.Add(Command)
            Next
            Dim Group As New CRTTransactionGroup(Context)
            Assert.Equal(CRTTransactionGroup.RTTransactionGroupStatus.tgsOK, Group.AddRequests(Sequence))
            Assert.Equal(CRTTransactionGroup.RTTransactionGroupStatus.tgsOK, Group.ExecuteRequests(Nothing, Nothing, False, True, False, True, String.Empty))
            Return Group.LastResultStatus
        End Function
    End Class

    Private Shared Function TransIds(ParamArray aKeys As String()) As CProcessTransIdList
        Dim List As New CProcessTransIdList
        For Each Key As String In aKeys
            List.Add(CSDCTransId.CreateFromServerKey(Key), True)
        Next
        Return List
    End Function

    ''' <summary>A simulated device answering the shipped command database, with its values.</summary>
    Private Shared Function NewDevice() As CHartDevice
        Dim Device As New CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml"))
        Device.SetValue("MANUFACTURER_ID", 38)
        Device.SetValue("DEVICE_TYPE", 7)
        Device.SetValue("DEVICE_ID", &H123456)
        Device.SetValue("TAG", "PT-101")
        Device.SetValue("DESCRIPTOR", "INLET PRESSURE")
        Device.SetValue("DATE", New Date(2024, 3, 5))
        Device.SetValue("PV", 42.25)
        Device.SetValue("PV_UNIT", 12)
        Device.SetValue("PV_URV", 250.0)
        Device.SetValue("PV_LRV", -10.0)
        Return Device
    End Function

    Private Shared Function ValueOf(aCommand As CCommand, aServerKey As String) As Object
        Dim Result As Object = Nothing
        aCommand.GetValue(aCommand.FindServerKey(aServerKey)).GetValue(Result)
        Return Result
    End Function

    <Fact>
    Public Sub ConnectReachesTheDeviceAndLearnsItsIdentity()
        Dim Setup As New CSetup(NewDevice())
        Dim Communicator As CRTCommunicator = Setup.Context.Communicator
        Assert.True(Communicator.OpenConnection())
        Dim Until As Date = Date.Now.AddSeconds(20)
        While Communicator.CommState = CRTCommunicator.RTCommunicatorCommState.Connecting AndAlso Date.Now < Until
            Thread.Sleep(10)
        End While
        Assert.Equal(CRTCommunicator.RTCommunicatorCommState.Connected, Communicator.CommState)
        Dim Protocol As MIDETRA.DTM.FDT.Comm_HART.CCommHartProtocol = CType(Communicator.CommProtocolObject, MIDETRA.DTM.FDT.Comm_HART.CCommHartProtocol)
        Assert.Equal("PT-101", Protocol.DeviceTag)
        Assert.Equal(CByte(38), Protocol.LongAddress.manufacturerId)
        Assert.Equal(CByte(&H56), Protocol.LongAddress.address3)

        ' A device at another polling address does not answer: the connection is disturbed.
        Dim Other As CHartDevice = NewDevice()
        Other.PollingAddress = 5
        Dim Setup2 As New CSetup(Other)
        Assert.True(Setup2.Context.Communicator.OpenConnection())
        Until = Date.Now.AddSeconds(20)
        While Setup2.Context.Communicator.CommState = CRTCommunicator.RTCommunicatorCommState.Connecting AndAlso Date.Now < Until
            Thread.Sleep(10)
        End While
        Assert.Equal(CRTCommunicator.RTCommunicatorCommState.Disturbed, Setup2.Context.Communicator.CommState)
    End Sub

    <Fact>
    Public Sub UploadReadsTheDevicesValuesIntoTheParameters()
        Dim Setup As New CSetup(NewDevice())
        Dim Ident As CCommand = Setup.CommandFor("TAG", CCommand.eType.ctRead)
        Dim Process As CCommand = Setup.CommandFor("PV", CCommand.eType.ctRead)
        Assert.Equal(CRTTransactionGroup.RTTransactionGroupStatus.tgsOK, Setup.Execute( _
            Setup.Factory.CreateCommandObject(Ident, False, Setup.Context, Nothing), _
            Setup.Factory.CreateCommandObject(Process, False, Setup.Context, Nothing)))
        Assert.Equal("PT-101", ValueOf(Ident, "TAG"))
        Assert.Equal("INLET PRESSURE", ValueOf(Ident, "DESCRIPTOR"))
        Assert.Equal("05.03.2024", ValueOf(Ident, "DATE"))
        Assert.Equal(42.25F, CSng(ValueOf(Process, "PV")))
        Assert.Equal(12, CInt(ValueOf(Process, "PV_UNIT")))
        Assert.False(Process.ResponseCode.IsFailed)
    End Sub

    <Fact>
    Public Sub DownloadedParameterIsHeldByTheDeviceWithTheValuesReadForIt()
        Dim Device As CHartDevice = NewDevice()
        Dim Setup As New CSetup(Device)
        ' Only the upper range value is written; command 35 carries the unit and the lower range
        ' value too, which the command read before it supplies.
        Dim Write As CCommand = Setup.CommandFor("PV_URV", CCommand.eType.ctWrite)
        Dim Requested As CProcessTransIdList = TransIds("PV_URV")
        Dim Reads As CCommandList = Setup.ComModule.GetNotRequested(Write, Requested)
        Write.SetValue(Write.FindServerKey("PV_URV"), New CProcessValue(300.0, TypeCode.Single))
        Assert.Equal(CRTTransactionGroup.RTTransactionGroupStatus.tgsOK, Setup.Execute( _
            Setup.Factory.CreateCommandObject(Reads(0), False, Setup.Context, Nothing), _
            Setup.Factory.CreateCommandObject(Write, True, Setup.Context, Reads)))
        Assert.Equal(300.0F, CSng(Device.GetValue("PV_URV")))
        Assert.Equal(-10.0F, CSng(Device.GetValue("PV_LRV")))
        Assert.Equal(12L, Device.GetValue("PV_UNIT"))
    End Sub

    <Fact>
    Public Sub DeviceErrorResponseCodeIsReportedToTheCaller()
        Dim Device As CHartDevice = NewDevice()
        Device.SetValue("WRITE_PROTECT", 1)
        Dim Setup As New CSetup(Device)
        Dim Write As CCommand = Setup.CommandFor("MESSAGE", CCommand.eType.ctWrite)
        Write.SetValue(Write.FindServerKey("MESSAGE"), New CProcessValue("NEW MESSAGE", TypeCode.String))
        ' The device answered and refused: the execution, which stops at a refusal, fails; the
        ' command carries the device's refusal.
        Assert.Equal(CRTTransactionGroup.RTTransactionGroupStatus.tgsError, Setup.Execute(Setup.Factory.CreateCommandObject(Write, True, Setup.Context, Nothing)))
        Assert.True(Write.ResponseCode.IsFailed)
        Assert.Equal(CByte(7), Write.Status.ResponseCodes(0))
        Assert.Equal("", CStr(Device.GetValue("MESSAGE")))
    End Sub

    <Fact>
    Public Sub BusyDeviceGetsTheCommandAgainUpToTheRetryCount()
        Dim Device As CHartDevice = NewDevice()
        Dim Setup As New CSetup(Device)
        Dim Process As CCommand = Setup.CommandFor("PV", CCommand.eType.ctRead)
        ' Two busy answers and two retries (the command list gives them from the device
        ' database's _SDC_ table): the third sending is answered.
        Device.BusyAnswers = 2
        Dim Command As CDtmCommand = Setup.Factory.CreateCommandObject(Process, False, Setup.Context, Nothing)
        Command.BusyRetryCount = 2
        Command.BusyRetryDelay = 10
        Assert.Equal(CRTTransactionGroup.RTTransactionGroupStatus.tgsOK, Setup.Execute(Command))
        Assert.False(Process.ResponseCode.IsFailed)
        Assert.Equal(42.25F, CSng(ValueOf(Process, "PV")))
        ' One busy answer more than retries: the busy answer is the command's response.
        Device.BusyAnswers = 3
        Assert.Equal(CRTTransactionGroup.RTTransactionGroupStatus.tgsError, Setup.Execute(Command))
        Assert.Equal(CByte(CHartDevice.RC_BUSY), Process.Status.ResponseCodes(0))
        Assert.Equal(0, Device.BusyAnswers)
    End Sub

    <Fact>
    Public Sub DeviceStatusComesWithTheDevicesAnswer()
        Dim Device As CHartDevice = NewDevice()
        Device.DeviceStatus = &H80   ' field device malfunction
        Dim Setup As New CSetup(Device)
        Dim Process As CCommand = Setup.CommandFor("PV", CCommand.eType.ctRead)
        Assert.Equal(CRTTransactionGroup.RTTransactionGroupStatus.tgsOK, Setup.Execute(Setup.Factory.CreateCommandObject(Process, False, Setup.Context, Nothing)))
        Assert.Equal(CByte(&H80), Process.Status.DeviceStatus)
    End Sub

    <Fact>
    Public Sub ProfibusDeviceTypeSelectsThePBPlugInAndBuildsItsDpv1Request()
        Dim Factory As CDtmProtocolFactory = CDtmDefaultProtocolFactory.CreateMatchingProtocolFactory(PROFIBUS_DP)
        Assert.Equal("MidetraDtmFdtComm_PB", Factory.GetType().Assembly.GetName().Name)
        Dim Protocol As CRTCommProtocol = Factory.CreateCommProtocolObject()
        Assert.Equal(PROFIBUS_DP, Protocol.ProtocolGUID)
        Dim Ctx As New CRTContext
        Ctx.XmlHelpers.SharedXMLFormPath = Path.Combine(InstallationPath(), "XMLData", "Runtime")
        Dim Request As New XmlDocument
        Request.LoadXml(Protocol.CreateRequestXML(Ctx, CRTCommPacket.RTCommSchemaType.cstConnectRequest, Nothing))
        Assert.NotNull(Request.DocumentElement.SelectSingleNode("ConnectRequest[@busAddress='0']"))
    End Sub

    ''' <summary>A device DTM (002) whose data model the HART plug-in's factory makes.</summary>
    Private Class CHartDtm
        Inherits CDeviceDtm
        Public Sub New(aContext As CRTContext)
            MyBase.New(aContext, InstallationPath())
        End Sub
        Protected Overrides Function CreateDataModel(aRtContext As CRTContext) As CDtmDataModel
            Return CDtmDefaultProtocolFactory.CreateMatchingProtocolFactory(HART).CreateDataModelObject(aRtContext)
        End Function
    End Class

    <Fact>
    Public Sub HartChannelParametersAreWrittenToTheFrameAndReadBack()
        Dim Ctx As New CRTContext
        Ctx.CurrentLanguageId = 1033
        Dim Dtm As New CHartDtm(Ctx)
        ' The primary variable: command 1 answers the unit byte and the float of channel PV.
        Dim ReadCommand As New CHartChannelElement.CCommand(False)
        ReadCommand.CommandNumber = 1
        ReadCommand.ReplyItems = New Object() {1, "PV"}
        Dim Channel As New CHartChannelParameter(Ctx.DataModel, "PV", False, CRTChannelElement.eDataType.fcdtFloat, _
            CRTChannelElement.eSignalType.fcstInput, 32, Nothing, Nothing, ReadCommand, Nothing, New CHartChannelElement.CRange(-10.0, 250.0, Nothing))
        Dim Xml As String = Channel.CreateXML(Ctx)
        Dim Doc As New XmlDocument
        Doc.LoadXml(Xml)
        Assert.Equal("4", Doc.SelectSingleNode("//FDTChannel/@byteLength").Value)
        Assert.Equal("1", Doc.SelectSingleNode("//FDTChannel/ReadCommand/@commandNumber").Value)
        Assert.Null(Doc.SelectSingleNode("//FDTChannel/WriteCommand"))

        Dim Other As New CHartChannelParameter(Ctx.DataModel, "SV", False, CRTChannelElement.eDataType.fcdtFloat, _
            CRTChannelElement.eSignalType.fcstInput, 8, Nothing, Nothing, Nothing, Nothing, Nothing)
        Assert.True(Other.ReadXML(Xml, Ctx))
        Dim Element As CHartChannelElement = Other.FDTChannelElement
        Assert.Equal("PV", Element.Id)
        Assert.Equal(4, Element.ByteLength)
        Assert.Equal(CByte(1), Element.ReadCommand.CommandNumber)
        Assert.Equal(New Object() {1, "PV"}, Element.ReadCommand.ReplyItems)
        Assert.Null(Element.WriteCommand)
        Assert.Equal(250.0, CDbl(Element.Range.UpperRangeNumberOrChannelId))
    End Sub

    ''' <summary>A device DTM (002) configured by the frame and talking to the device through its HART channel.</summary>
    Private Class COnlineDtm
        Inherits CDeviceDtm
        Public ReadOnly Context As CDtmContext
        Public Sub New(aContext As CDtmContext, aRoot As String)
            MyBase.New(aContext, aRoot)
            Context = aContext
        End Sub
    End Class

    ''' <summary>The frame's container, keeping the answers to the single data requests by invoke id.</summary>
    Private Class CSingleDataContainer
        Inherits CTestContainer
        Implements Jigfdt.Fdt100.IFdtContainer
        Private ReadOnly m_Responses As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)
        Private Sub OnResponse(invokeId As String, response As String) Implements Jigfdt.Fdt100.IFdtContainer.OnItemListResponse, Jigfdt.Fdt100.IFdtContainer.OnReadResponse, Jigfdt.Fdt100.IFdtContainer.OnWriteResponse
            m_Responses(invokeId) = response
        End Sub
        ''' <summary>The answer to the request, waited for.</summary>
        Public Function Response(aInvokeId As String) As XmlDocument
            Dim Until As Date = Date.Now.AddSeconds(20)
            While Not m_Responses.ContainsKey(aInvokeId) AndAlso Date.Now < Until
                Thread.Sleep(10)
            End While
            Dim Doc As New XmlDocument
            Doc.LoadXml(m_Responses(aInvokeId))
            Return Doc
        End Function
    End Class

    Private Shared Function OnlineDtm(aDevice As CHartDevice, Optional aContainer As CTestContainer = Nothing) As COnlineDtm
        Dim Dtm As New COnlineDtm(New CDtmContext(), InstallationPath())
        Dim Container As CTestContainer = If(aContainer, New CTestContainer)
        Container.Dtms("DTM_1") = Dtm
        ConfigureAsFrame(Dtm, Container)
        Assert.True(CType(Dtm, Jigfdt.Fdt100.IDtm).SetCommunication(New CHartChannel(aDevice)))
        Return Dtm
    End Function

    ''' <summary>The value of a parameter of the DTM's own data (the instance).</summary>
    Private Shared Function InstanceValue(aDtm As COnlineDtm, aName As String) As Object
        Return aDtm.Context.DataModel.GetParameterList(New String() {aName}).First().Value
    End Function

    <Fact>
    Public Sub OnlineCompareReadsTheDeviceAndAnswersWithAResult()
        Dim Dtm As COnlineDtm = OnlineDtm(NewDevice())
        Dim Diagnosis As Jigfdt.Fdt100.IDtmOnlineDiagnosis = Dtm
        ' The call returns once the read has finished; an answered read gives a compare result,
        ' no communication error. The device's values are read into a data set of their own:
        ' they differ from the instance's (upper range value 250, the instance's default 100),
        ' and the instance keeps its own.
        Dim Result As New XmlDocument
        Result.LoadXml(Diagnosis.OnlineCompare())
        Assert.Equal("notEqual", Result.SelectSingleNode("/FDT/CompareResult/@statusFlag").Value)
        Assert.Null(Result.SelectSingleNode("//*[local-name()='CommunicationError']"))
        Assert.Equal(100.0, CDbl(InstanceValue(Dtm, "PV_URV")))
    End Sub

    <Fact>
    Public Sub SingleItemsAreReadFromTheDeviceAndWrittenToIt()
        Dim Device As CHartDevice = NewDevice()
        Dim Container As New CSingleDataContainer
        Dim Dtm As COnlineDtm = OnlineDtm(Device, Container)
        Dim Access As Jigfdt.Fdt100.IDtmSingleDeviceDataAccess = Dtm
        Const FDT_NS As String = "xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"""
        Dim Ns As New XmlNamespaceManager(New NameTable)
        Ns.AddNamespace("fdt", "x-schema:FDTDataTypesSchema.xml")

        ' The item list names the items of the device's data set, with their labels.
        Assert.True(Access.ItemListRequest("List"))
        Dim Items As XmlDocument = Container.Response("List")
        Dim TagId As String = Items.SelectSingleNode("//DtmItemInfo[@fdt:name='TAG']/@fdt:id", Ns).Value
        Dim UrvId As String = Items.SelectSingleNode("//DtmItemInfo[@fdt:name='PV_URV']/@fdt:id", Ns).Value
        Assert.Equal("Upper range value", Items.SelectSingleNode("//DtmItemInfo[@fdt:name='PV_URV']/@label", Ns).Value)

        Assert.True(Access.ReadRequest("Read", "<FDT " & FDT_NS & "><DtmItemSelectionList><DtmItemSelection fdt:id=""" & TagId & """/><DtmItemSelection fdt:id=""" & UrvId & """/></DtmItemSelectionList></FDT>"))
        Dim Read As XmlDocument = Container.Response("Read")
        Assert.Equal("PT-101", Read.SelectSingleNode("//DtmItem[@fdt:id='" & TagId & "']/fdt:Variant/fdt:StringData/@string", Ns).Value)
        Assert.Equal("250", Read.SelectSingleNode("//DtmItem[@fdt:id='" & UrvId & "']/fdt:Variant/fdt:NumberData/@number", Ns).Value)

        Assert.True(Access.WriteRequest("Write", "<FDT " & FDT_NS & "><DtmItemList>" &
            "<DtmItem fdt:id=""" & TagId & """><fdt:Variant dataType=""ascii""><fdt:StringData string=""FT-7""/></fdt:Variant></DtmItem>" &
            "<DtmItem fdt:id=""" & UrvId & """><fdt:Variant dataType=""float""><fdt:NumberData number=""300""/></fdt:Variant></DtmItem></DtmItemList></FDT>"))
        Assert.Null(Container.Response("Write").SelectSingleNode("//ItemError"))
        Assert.Equal("FT-7", CStr(Device.GetValue("TAG")))
        Assert.Equal(300.0F, CSng(Device.GetValue("PV_URV")))
        ' The device's data set is not the instance: the instance keeps its value.
        Assert.Equal(100.0, CDbl(InstanceValue(Dtm, "PV_URV")))
    End Sub

    <Fact>
    Public Sub ReadWithARequestParameterAmongItsItemsIsAnsweredByAnEvent()
        Dim Dtm As COnlineDtm = OnlineDtm(NewDevice())
        Dim Communication As MIDETRA.DTM.PrivateFunctions.ICommunication = CType(Dtm.Context.DataModel, CDtmDataModel).GetDataServer(CProcessTransServer.MainServerId)
        Dim Answers As New System.Collections.Concurrent.ConcurrentQueue(Of String)
        AddHandler Communication.ReadAsyncEvent, Sub(e) Answers.Enqueue(e.Item)
        AddHandler Communication.ErrorAsyncEvent, Sub(e) Answers.Enqueue(e.Item)
        ' A private function's read whose request parameter is also its second item: the call
        ' returns and the read is answered through the events.
        Communication.readAsyncGroup(New String() {"PV_UNIT"}, New String() {"12"}, New String() {"PV_LRV", "PV_UNIT"})
        Dim Until As Date = Date.Now.AddSeconds(20)
        While Answers.IsEmpty AndAlso Date.Now < Until
            Thread.Sleep(10)
        End While
        Assert.NotEmpty(Answers)

        ' two rows of request values: the item is read once for each row
        Dim Reads As New System.Collections.Concurrent.ConcurrentQueue(Of String)
        AddHandler Communication.ReadAsyncEvent, Sub(e) If e.Item = "PV_URV" Then Reads.Enqueue(e.Item)
        Communication.readAsyncGroup(New String() {"PV_UNIT"}, New String() {"12", "13"}, New String() {"PV_URV"})
        Until = Date.Now.AddSeconds(20)
        While Reads.Count < 2 AndAlso Date.Now < Until
            Thread.Sleep(10)
        End While
        Assert.Equal(2, Reads.Count)

        ' the flow of such a read steps through the rows and ends after the last one
        Dim Flow As New MIDETRA.DTM.Model.DataServer.CCommandFlowClass
        Assert.True(Flow.Create(MIDETRA.DTM.Model.CommunicationModel.CCommand.eType.ctRead, _
            New MIDETRA.DTM.Model.DataServer.CMultiEnumeratedStatement(New String() {"PV_UNIT"}, New CProcessValue() {New CProcessValue("12"), New CProcessValue("13")}, _
                New MIDETRA.DTM.Model.DataServer.CCommandStatement(New String() {"PV_URV"}, Nothing))))
        Assert.Equal("12", Flow.CurrentStatement.Values(0).ToString())
        Assert.True(Flow.MoveNextStatement())
        Assert.Equal("13", Flow.CurrentStatement.Values(0).ToString())
        Assert.False(Flow.MoveNextStatement())
    End Sub

End Class
