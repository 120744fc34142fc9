Imports System.IO
Imports System.Xml
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.FDT.Runtime
Imports Xunit

''' <summary>
''' Jobs of the FDT runtime (007) on the shipped XML forms: function list, instance data, private
''' store file, information and device type identification, parameters, channels, form tags.
''' </summary>
Public Class FdtRuntimeTests

#Region "Test doubles"

    ''' <summary>A parameter holding a value, written as the DtmVariable's value attribute.</summary>
    Private Class CTestParameter
        Implements IRTParameter2
        ''' <summary>
        ''' The full name is the key that CTestParameterList.Lookup matches exactly, leading slash
        ''' included, and Label is derived from it.
        ''' </summary>
        Private ReadOnly m_FullName As String
        ''' <summary>
        ''' Held as Object: the constructor may store any value, but ReadFromDtmVariable replaces it
        ''' with the attribute's string.
        ''' </summary>
        Private m_Value As Object
        Public Sub New(aFullName As String, aValue As Object)
            m_FullName = aFullName
            m_Value = aValue
        End Sub
        Public ReadOnly Property FullName As String Implements IRTParameter.FullName
            Get
                Return m_FullName
            End Get
        End Property
        Public ReadOnly Property Label As String Implements IRTParameter.Label
            Get
                ' TrimStart removes every leading slash, so "/PV_UNIT" gives "PV_UNIT" and "//X"
                ' gives "X"; slashes further in are kept.
                Return m_FullName.TrimStart("/"c)
            End Get
        End Property
        Public Property Value As Object Implements IRTParameter.Value
            Get
                Return m_Value
            End Get
            Set(v As Object)
                m_Value = v
            End Set
        End Property
        Public ReadOnly Property IsDirectory As Boolean Implements IRTParameter.IsDirectory
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' GetAttribute returns an empty string when the attribute is absent, so a variable without
        ''' a value attribute sets the value to "" rather than Nothing; the read always reports
        ''' success.
        ''' </summary>
        Public Function ReadFromDtmVariable(aDOMNode As XmlElement) As Boolean Implements IRTParameter.ReadFromDtmVariable
            m_Value = aDOMNode.GetAttribute("value")
            Return True
        End Function
        Public Function WriteToDtmVariable(aDOMNode As XmlElement) As Boolean Implements IRTParameter.WriteToDtmVariable
            aDOMNode.SetAttribute("value", CStr(m_Value))
            Return True
        End Function
        ''' <summary>
        ''' Delegates to WriteToDtmVariable, so documentation output and parameter XML carry the
        ''' same value attribute.
        ''' </summary>
        Public Function WriteToDocVariable(aDOMNode As XmlElement) As Boolean Implements IRTParameter.WriteToDocVariable
            Return WriteToDtmVariable(aDOMNode)
        End Function
        ''' <summary>
        ''' The comparison is textual: after ParametersXmlIsCreatedReadBackAndCompared changes
        ''' "/PV_UNIT" from "bar" to "psi", this returns False for the saved "bar" attribute.
        ''' </summary>
        Public Function CompareDtmVariable(aDOMNode As XmlElement) As Boolean Implements IRTParameter2.CompareDtmVariable
            Return aDOMNode.GetAttribute("value") = CStr(m_Value)
        End Function
        ''' <summary>
        ''' The three item methods all report failure; this parameter only takes part through the
        ''' DtmVariable form.
        ''' </summary>
        Public Function ReadFromDtmItem(aDOMNode As XmlElement, bDeviceAccess As Boolean) As Boolean Implements IRTParameter2.ReadFromDtmItem
            Return False
        End Function
        Public Function WriteToDtmItem(aDOMNode As XmlElement, bDeviceAccess As Boolean) As Boolean Implements IRTParameter2.WriteToDtmItem
            Return False
        End Function
        Public Function WriteToDtmItemInfo(aDOMNode As XmlElement) As Boolean Implements IRTParameter2.WriteToDtmItemInfo
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A flat list: FirstChildOf always answers Nothing, so a walk over it is First followed by
    ''' NextOf until Nothing, with no directories.
    ''' </summary>
    Private Class CTestParameterList
        Implements IRTParameterList
        Public ReadOnly Items As New List(Of IRTParameter)
        Public Function First() As IRTParameter Implements IRTParameterList.First
            Return If(Items.Count > 0, Items(0), Nothing)
        End Function
        Public Function FirstChildOf(aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.FirstChildOf
            Return Nothing
        End Function
        Public Function NextOf(aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.NextOf
            ' IndexOf finds the first occurrence, so each instance should appear at most once;
            ' with [A, A], NextOf(A) returns A again and a walk never ends. An item not in the
            ' list gives -1 and the last item has no successor; both answer Nothing.
            Dim i As Integer = Items.IndexOf(aCurrent)
            Return If(i >= 0 AndAlso i + 1 < Items.Count, Items(i + 1), Nothing)
        End Function
        Public Function Lookup(aFullName As String) As IRTParameter Implements IRTParameterList.Lookup
            ' List.Find returns Nothing when no parameter has exactly this name, e.g. "PV_UNIT"
            ' without its slash.
            Return Items.Find(Function(p) p.FullName = aFullName)
        End Function
    End Class

    ''' <summary>A channel whose parameters are those of a HART channel form.</summary>
    Private Class CTestChannelParameter
        Inherits CRTChannelParameter
        Public Sub New(aDataModel As IRTDataModel, aId As String)
            ' The channel type element gets the label that
            ' ChannelParametersAreGotAndSetThroughIFdtChannel later reads from the
            ' VersionInformation name, and a fresh channel element whose fields are filled below.
            MyBase.New(New CRTChannelTypeElement(aDataModel, "Analog channel", "036D1498-387B-11D4-86E1-00E0987270B9"), New CRTChannelElement)
            ' Tag and Id both take the given id; the id is what CTestChannel reports as ChannelId
            ' and what the channel collection is indexed by.
            FDTChannelElement.Tag = aId
            FDTChannelElement.Id = aId
            ' Float is the data type the channel test expects in the fdt:dataType attribute.
            FDTChannelElement.DataType = CRTChannelElement.eDataType.fcdtFloat
        End Sub
        Protected Overrides ReadOnly Property XmlFormName As String
            Get
                Return "HartChannelParameter"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Serves as both the channel and its one-entry channel list: First returns the channel itself
    ''' and NextOf always Nothing, so GetChannels sees exactly one channel.
    ''' </summary>
    Private Class CTestChannel
        Implements IRTChannel, IRTChannelList
        ''' <summary>
        ''' The context is kept for CreateXML and ReadXML, which both need it.
        ''' </summary>
        Private ReadOnly m_Context As CRTContext
        Public ReadOnly Parameter As CTestChannelParameter
        Public Sub New(aContext As CRTContext, aId As String)
            m_Context = aContext
            Parameter = New CTestChannelParameter(aContext.DataModel, aId)
        End Sub
        ''' <summary>
        ''' Starts active; nothing in these tests clears it.
        ''' </summary>
        Public Property Active As Boolean = True Implements IRTChannel.Active
        Public ReadOnly Property ChannelId As String Implements IRTChannel.ChannelId
            Get
                ' Read from the channel element on each call, so it follows the id set in
                ' CTestChannelParameter's constructor, e.g. "PV".
                Return Parameter.FDTChannelElement.Id
            End Get
        End Property
        Public ReadOnly Property BusCategory As String Implements IRTChannel.BusCategory
            Get
                Return "036D1498-387B-11D4-86E1-00E0987270B9"
            End Get
        End Property
        ''' <summary>
        ''' The path and protocol id are ignored; every call returns the whole channel XML built by
        ''' the parameter object.
        ''' </summary>
        Public Function Fdt100GetChannelParameters(parameterPath As String, protocolId As String) As String Implements IRTChannel.Fdt100GetChannelParameters
            Return Parameter.CreateXML(m_Context)
        End Function
        Public Function Fdt100GetChannelPath() As String Implements IRTChannel.Fdt100GetChannelPath
            ' The path is the id behind one slash, e.g. "/PV".
            Return "/" & ChannelId
        End Function
        Public Function Fdt100SetChannelParameters(parameterPath As String, protocolId As String, XmlDocument As String) As Boolean Implements IRTChannel.Fdt100SetChannelParameters
            ' The result of ReadXML is passed straight back, so an unreadable document such as
            ' "<FDT/>" makes the frame's set call return False.
            Return Parameter.ReadXML(XmlDocument, m_Context)
        End Function
        Public Function First() As IRTChannel Implements IRTChannelList.First
            Return Me
        End Function
        Public Function NextOf(aCurrent As IRTChannel) As IRTChannel Implements IRTChannelList.NextOf
            Return Nothing
        End Function
    End Class

    ''' <summary>The device's data model as far as the runtime asks it.</summary>
    Private Class CTestDataModel
        Implements IRTDataModel
        ''' <summary>
        ''' Keyed by the device data enum; a key never set reads back as Nothing.
        ''' </summary>
        Public ReadOnly DeviceValues As New Hashtable
        ''' <summary>
        ''' One shared list: every GetParameterList overload below returns it whatever path, names
        ''' or dataset id are passed.
        ''' </summary>
        Public ReadOnly Parameters As New CTestParameterList
        ''' <summary>
        ''' Stays Nothing until a test assigns it, and GetChannelList hands it out unchanged.
        ''' </summary>
        Public Channel As CTestChannel
        Public Sub CreateDataModel(aDtmInit As CRTDtmInit) Implements IRTDataModel.CreateDataModel
        End Sub
        ''' <summary>
        ''' This and the other trigger and cancel methods down to ReadDeviceStatus refuse at once;
        ''' the model never reaches a device itself.
        ''' </summary>
        Public Function TriggerUpDownload(aInvokeId As String, aParameterPath As String, abDownload As Boolean) As Boolean Implements IRTDataModel.TriggerUpDownload
            Return False
        End Function
        Public Function CancelUpDownload(aInvokeId As String) As Boolean Implements IRTDataModel.CancelUpDownload
            Return False
        End Function
        Public Function TriggerReadWrite(aInvokeId As String, aParameterList As IRTParameterList, abWrite As Boolean, aAuditTrailText As String, aCallback As IRTProgress) As Boolean Implements IRTDataModel.TriggerReadWrite
            Return False
        End Function
        Public Function CancelReadWrite(aInvokeId As String, aParameterList As IRTParameterList) As Boolean Implements IRTDataModel.CancelReadWrite
            Return False
        End Function
        Public Function ReadDeviceStatus(aInvokeId As String, aParameterList As IRTParameterList, aCallback As IRTProgress) As Boolean Implements IRTDataModel.ReadDeviceStatus
            Return False
        End Function
        Public Function GetParameterList(aParameterPath As String, Optional aFunctionCall As CRTFunctionCall = Nothing) As IRTParameterList Implements IRTDataModel.GetParameterList
            Return Parameters
        End Function
        Public Function GetParameterList(aParameterPath As String, aDatasetId As Guid) As IRTParameterList Implements IRTDataModel.GetParameterList
            Return Parameters
        End Function
        Public Function GetParameterList(aParameterNames() As String) As IRTParameterList Implements IRTDataModel.GetParameterList
            Return Parameters
        End Function
        Public Function GetParameterList(aParameterNames() As String, aDatasetId As Guid) As IRTParameterList Implements IRTDataModel.GetParameterList
            Return Parameters
        End Function
        ''' <summary>
        ''' A new id on each call; it is not stored, and the dataset overloads ignore it anyway.
        ''' </summary>
        Public Function CreateDataset(Optional aParameterPath As String = "") As Guid Implements IRTDataModel.CreateDataset
            Return Guid.NewGuid()
        End Function
        Public Function GetChannelList() As IRTChannelList Implements IRTDataModel.GetChannelList
            Return Channel
        End Function
        Default Public ReadOnly Property DtmProperty(aKey As IRTDataModel.RTDtmPropertyKey) As Object Implements IRTDataModel.DtmProperty
            Get
                ' Fixed answers for name, vendor, version and date, with one fallback string for
                ' every other key; the information test expects the same name, vendor and date.
                Select Case aKey
                    Case IRTDataModel.RTDtmPropertyKey.DtmName : Return "Prinovel Generic HART"
                    Case IRTDataModel.RTDtmPropertyKey.DtmVendor : Return "RENLENIX"
                    Case IRTDataModel.RTDtmPropertyKey.DtmVersion : Return "1.2.0.0"
                    Case IRTDataModel.RTDtmPropertyKey.DtmDate : Return New Date(2009, 11, 3)
                    Case Else : Return "Generic HART DTM"
                End Select
            End Get
        End Property
        Public Property DeviceData(aKey As IRTDataModel.RTDeviceDataKey) As Object Implements IRTDataModel.DeviceData
            Get
                ' Hashtable indexing gives Nothing for a missing key, and the setter adds or
                ' overwrites.
                Return DeviceValues(aKey)
            End Get
            Set(value As Object)
                DeviceValues(aKey) = value
            End Set
        End Property
        ''' <summary>
        ''' Written by the runtime: the tests read it after ReadFromPropBag and after an upload to
        ''' see which state was set.
        ''' </summary>
        Public Property DataSetState As CRTDtmDataState.RTDtmDataSetState Implements IRTDataModel.DataSetState
        Public Property ActiveBusCategory As String = "" Implements IRTDataModel.ActiveBusCategory
    End Class

    ''' <summary>
    ''' The frame's channel: answers every request at once; a command named in FailingCommand
    ''' gets an error answer.
    ''' </summary>
    Private Class CTestChannelCommunication
        Implements IFdtCommunication
        ''' <summary>
        ''' Every request text in order of arrival, connect and disconnect included, so the upload
        ''' test can compare the whole sequence.
        ''' </summary>
        Public ReadOnly Requests As New List(Of String)
        ''' <summary>
        ''' VB string equality treats Nothing like "", so while this is Nothing an empty transaction
        ''' request would also get the error answer.
        ''' </summary>
        Public FailingCommand As String = Nothing
        Private m_CallBack As IFdtCommunicationEvents
        ''' <summary>
        ''' The answer is given inside the call, before True is returned, so the runtime receives
        ''' its response on its own call stack. The callback kept here is the only one later
        ''' requests use, so a connect must come first.
        ''' </summary>
        Public Function ConnectRequest(callBack As IFdtCommunicationEvents, invokeId As String, protocolId As String, connectRequest1 As String) As Boolean Implements IFdtCommunication.ConnectRequest
            m_CallBack = callBack
            Requests.Add(connectRequest1)
            callBack.OnConnectResponse(invokeId, "<Connected/>")
            Return True
        End Function
        Public Function DisconnectRequest(invokeId As String, disconnectRequest1 As String) As Boolean Implements IFdtCommunication.DisconnectRequest
            Requests.Add(disconnectRequest1)
            m_CallBack.OnDisconnectResponse(invokeId, "<Disconnected/>")
            Return True
        End Function
        Public Function TransactionRequest(invokeId As String, transactionRequest1 As String) As Boolean Implements IFdtCommunication.TransactionRequest
            Requests.Add(transactionRequest1)
            ' Only a request whose text equals FailingCommand gets "<Error/>"; every other one
            ' gets "<Done/>".
            m_CallBack.OnTransactionResponse(invokeId, If(transactionRequest1 = FailingCommand, "<Error/>", "<Done/>"))
            Return True
        End Function
        Public Sub AbortRequest(communicationReference As String) Implements IFdtCommunication.AbortRequest
        End Sub
    End Class

    ''' <summary>A protocol writing the request as the command's name and reading any answer but an error.</summary>
    Private Class CTestProtocol
        Inherits Comm.CRTCommProtocol
        ''' <summary>
        ''' The request text is just the command's full name; with no command, a connect request
        ''' gives "connect" and any other schema type gives "disconnect". That yields sequences such
        ''' as connect, CMD0, CMD3, disconnect.
        ''' </summary>
        Public Overrides Function CreateRequestXML(aRTContext As CRTContext, aCst As Comm.CRTCommPacket.RTCommSchemaType, aCommand As Comm.IRTCommand) As String
            If aCommand IsNot Nothing Then Return aCommand.FullName
            Return If(aCst = Comm.CRTCommPacket.RTCommSchemaType.cstConnectRequest, "connect", "disconnect")
        End Function
        Public Overrides Function ReadResponseXML(aRTContext As CRTContext, aCstExpected As Comm.CRTCommPacket.RTCommSchemaType, aXml As String, aCommand As Comm.IRTCommand) As Boolean
            ' Any answer but the exact error text counts as read, "<Connected/>" and
            ' "<Disconnected/>" included.
            Return aXml <> "<Error/>"
        End Function
        Public Overrides ReadOnly Property ValidationNotFinished As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property CommError As Comm.CRTCommPacket.RTCommErrorCode
            Get
                ' A fixed code, reported whether or not an error happened.
                Return Comm.CRTCommPacket.RTCommErrorCode.cecDtmSpecific
            End Get
        End Property
        Public Overrides ReadOnly Property CommErrorInfo As Comm.CRTCommPacket.RTFdtCommErrorInfo
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property ProtocolGUID As String
            Get
                ' The same bus category constant that DEVICE_TYPE lists as the device's only bus.
                Return HART
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One class plays two roles: the public constructor makes the command list, and the private
    ''' one makes each single command that the list hands out.
    ''' </summary>
    Private Class CTestCommand
        Implements Comm.IRTCommand, Comm.IRTCommandList
        ''' <summary>
        ''' Set only on the list instance; a single command has no names, so First must only be
        ''' called on the list.
        ''' </summary>
        Private ReadOnly m_Names As String()
        Private m_Index As Integer
        Private ReadOnly m_Name As String
        ''' <summary>
        ''' Each argument becomes one command, e.g. ("CMD0", "CMD3") gives two; with no arguments
        ''' the first NextElement already returns Nothing.
        ''' </summary>
        Public Sub New(ParamArray aNames As String())
            m_Names = aNames
        End Sub
        ''' <summary>
        ''' The unused Boolean gives this constructor a signature distinct from the ParamArray one,
        ''' which a lone String argument would otherwise bind to.
        ''' </summary>
        Private Sub New(aName As String, aDummy As Boolean)
            m_Name = aName
        End Sub
        Public ReadOnly Property FullName As String Implements Comm.IRTCommand.FullName
            Get
                Return m_Name
            End Get
        End Property
        Public Property CommError As Comm.CRTCommPacket.RTCommErrorCode Implements Comm.IRTCommand.CommError
        ''' <summary>
        ''' Building and evaluating always succeed, so whether a transaction fails depends only on
        ''' CTestProtocol.ReadResponseXML.
        ''' </summary>
        Public Function BuildTransactionRequest(aRTContext As CRTContext, aRequestObj As Comm.CRTCommPacket, aDownload As Boolean) As Boolean Implements Comm.IRTCommand.BuildTransactionRequest
            Return True
        End Function
        Public Function EvaluateTransactionResponse(aRTContext As CRTContext, aResponseObj As Comm.CRTCommPacket, aDownload As Boolean) As Boolean Implements Comm.IRTCommand.EvaluateTransactionResponse
            Return True
        End Function
        ''' <summary>
        ''' Resetting the index lets the same list be walked again from the start.
        ''' </summary>
        Public Sub First(ByRef aCommand As Comm.IRTCommand, ByRef aDownLoad As Boolean) Implements Comm.IRTCommandList.First
            m_Index = 0
            NextElement(aCommand, aDownLoad)
        End Sub
        Public Sub NextElement(ByRef aCommand As Comm.IRTCommand, ByRef aDownLoad As Boolean) Implements Comm.IRTCommandList.NextElement
            ' A fresh command per step; past the end Nothing ends the walk. For ("CMD1", "CMD2"):
            ' index 0 gives CMD1, 1 gives CMD2, 2 gives Nothing. The index keeps rising past the
            ' length, which only ever gives Nothing.
            aCommand = If(m_Index < m_Names.Length, New CTestCommand(m_Names(m_Index), False), Nothing)
            ' Every command is marked as an upload, never a download.
            aDownLoad = False
            m_Index += 1
        End Sub
    End Class

    ''' <summary>Work queued on the DTM's in-queue: a call that fails once the next is queued, and one that ends.</summary>
    Private Class CQueuedWork
        ''' <summary>
        ''' Set by the test only after both calls are queued; Fail waits for it, so its exception
        ''' comes while Finish is already waiting behind it.
        ''' </summary>
        Public ReadOnly Queued As New Threading.ManualResetEvent(False)
        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        Public Sub Fail()
            ' The timeout's result is ignored: if Queued is never set, Fail still throws after
            ' five seconds instead of blocking the queue for good.
            Queued.WaitOne(5000)
            Throw New InvalidOperationException("The client has gone.")
        End Sub
        Public Sub Finish()
            ' Signals the event the test waits on, proving the queue got past the failed call.
            Done.Set()
        End Sub
    End Class

#End Region


    ''' <summary>
    ''' The device type passed to InitNew; other tests replace only deviceTypeId or manufacturerId
    ''' to get a type that differs in one field. Name, manufacturer id, the two language ids and the
    ''' bus category are asserted after a round trip.
    ''' </summary>
    Private Const DEVICE_TYPE As String = "<FDT xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" &
        "<fdt:DtmDeviceType manufacturerId=""38"" deviceTypeId=""7"" classificationId=""pressure"">" &
        "<fdt:VersionInformation name=""PT 100"" vendor=""ACME"" version=""2.1""/>" &
        "<fdt:SupportedLanguages><fdt:LanguageId languageId=""1033""/><fdt:LanguageId languageId=""1031""/></fdt:SupportedLanguages>" &
        "<fdt:BusCategories><fdt:BusCategory busCategory=""" & HART & """ busCategoryName=""HART"">" &
        "<fdt:CommunicationTypeEntry communicationType=""required""/></fdt:BusCategory></fdt:BusCategories>" &
        "</fdt:DtmDeviceType></FDT>"

    ''' <summary>
    ''' The user information that NewDtm passes to Config.
    ''' </summary>
    Private Const USER As String = "<FDT><UserInformation userLevel=""planningEngineer"" name=""Tester""/></FDT>"

    ''' <summary>The XMLData folder shipped with the DTM (016), found above the test assembly.</summary>
    Private Shared Function XMLDataPath() As String
        ' Starts at the test assembly's folder and checks each parent in turn; at the root Parent
        ' is Nothing, the loop ends and the exception is thrown.
        Dim Dir As DirectoryInfo = New FileInfo(GetType(FdtRuntimeTests).Assembly.Location).Directory
        While Dir IsNot Nothing
            Dim Candidate As String = Path.Combine(Dir.FullName, "016_PrinovelGenericHART", "XMLData")
            If Directory.Exists(Candidate) Then Return Candidate
            Dir = Dir.Parent
        End While
        Throw New DirectoryNotFoundException("XMLData")
    End Function

    ''' <summary>A DTM object on a fresh context, with container, data model and the XML forms.</summary>
    Private Shared Function NewDtm(ByRef aContext As CRTContext, ByRef aModel As CTestDataModel) As CRTDtmInterface
        ' Form paths and the language are set on the context before the model is attached and the
        ' DTM is built on it; both are handed back through the ByRef arguments.
        aContext = New CRTContext
        aContext.XmlHelpers.XMLFormPath = XMLDataPath()
        ' Shared forms sit in the Runtime subfolder; XMLDataPath walks the folders again for this
        ' second call.
        aContext.XmlHelpers.SharedXMLFormPath = Path.Combine(XMLDataPath(), "Runtime")
        aContext.CurrentLanguageId = 1033
        aModel = New CTestDataModel
        aContext.DataModel = aModel
        Dim Dtm As New CRTDtmInterface(aContext)
        Dim FdtDtm As IDtm = Dtm
        ' Environment must succeed before Config; the container given here is what the upload test
        ' later reads back from the context to check upload reports.
        Assert.True(FdtDtm.Environment("DTM_1", New CTestContainer))
        Assert.True(FdtDtm.Config(USER))
        ' The DTM is returned before InitNew, so each test decides whether to give it a device
        ' type.
        Return Dtm
    End Function

    Private Shared Function StatusOf(aDoc As XmlDocument, aFunction As String) As XmlElement
        ' The fdt prefix must map to the same URI the forms use, or the fdt:name attribute is
        ' never matched.
        Dim Mgr As New XmlNamespaceManager(aDoc.NameTable)
        Mgr.AddNamespace("fdt", "x-schema:FDTDataTypesSchema.xml")
        ' Matches any element whose fdt:name equals the function name and takes its Status child;
        ' Nothing when there is none. The name is pasted into the XPath, so it must not contain an
        ' apostrophe.
        Return CType(aDoc.SelectSingleNode("//*[@fdt:name='" & aFunction & "']/Status", Mgr), XmlElement)
    End Function

    <Fact>
    Public Sub FunctionListFromTheFormAppliesTheFilterOfItsPhaseOnly()
        Dim Ctx As CRTContext = Nothing, Model As CTestDataModel = Nothing
        NewDtm(Ctx, Model)
        Dim Functions As New CRTDtmFunctions
        ' The filter the DTM sets for the trim and loop test functions: available but hidden.
        Functions.SetFunctionFilter("LoopTest", CRTDtmFunctions.RTFunctionStatusFlags.Demo Or CRTDtmFunctions.RTFunctionStatusFlags.Hide, False, CRTOperationPhase.RTDtmOperationPhase.dopEngineering)

        Dim Engineering As New XmlDocument
        ' In the engineering phase the filter hides LoopTest but leaves it enabled, while the
        ' unfiltered ZeroTrim stays visible; the count expects one Status per function in the
        ' form, 15 in all.
        Engineering.LoadXml(Functions.CreateXML(Ctx, "DTMFunctions", CRTOperationPhase.RTDtmOperationPhase.dopEngineering))
        Assert.Equal("1", StatusOf(Engineering, "LoopTest").GetAttribute("hidden"))
        Assert.Equal("1", StatusOf(Engineering, "LoopTest").GetAttribute("enabled"))
        Assert.Equal("0", StatusOf(Engineering, "ZeroTrim").GetAttribute("hidden"))
        Assert.Equal(15, Engineering.SelectNodes("//Status").Count)

        Dim Runtime As New XmlDocument
        ' The same filter, asked for in the runtime phase, leaves LoopTest visible because it was
        ' set for engineering only.
        Runtime.LoadXml(Functions.CreateXML(Ctx, "DTMFunctions", CRTOperationPhase.RTDtmOperationPhase.dopRuntime))
        Assert.Equal("0", StatusOf(Runtime, "LoopTest").GetAttribute("hidden"))

        ' The cached entries are read after CreateXML; the test expects entry 1 to be the standard
        ' online parameter function and entry 12 to have no GUI.
        Dim Online As CRTDtmFunctions.CRTFunctionInfo = Functions.GetCachedFunctionInfo(1)
        Assert.Equal("OnlineParameter", Online.Name)
        Assert.True(Online.IsStandard)
        Assert.Equal(CRTFunctionCall.RTFdtApplicationId.faiOnlineParameterize, Online.ApplicationId)
        Assert.False(Functions.GetCachedFunctionInfo(12).HasGui)
    End Sub

    <Fact>
    Public Sub InstanceDataWrittenToAPropertyBagIsReadBack()
        Dim Ctx As CRTContext = Nothing, Model As CTestDataModel = Nothing
        Dim Dtm As IDtm = NewDtm(Ctx, Model)
        Assert.True(Dtm.InitNew(DEVICE_TYPE))
        ' Setting the data set state before writing the bag lets the second model's DataSetState
        ' show that it was restored.
        Ctx.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssValidModified
        ' A persisted property travels in the same bag and is read back on the second context.
        Ctx.PersistMan.WriteProperty("Token", 42, Nothing, True)
        Dim Bag As New CRTPropertyBag
        Ctx.DtmDataState.WriteToPropBag(Bag)

        Dim Ctx2 As CRTContext = Nothing, Model2 As CTestDataModel = Nothing
        NewDtm(Ctx2, Model2)
        Dim Bag2 As New CRTPropertyBag
        ' Copying the contents hands the stored data to a new DTM that never gets InitNew, so its
        ' device info can only come from the bag.
        Bag2.Contents = Bag.Contents
        Ctx2.DtmDataState.ReadFromPropBag(Bag2)

        Assert.Equal("PT 100", Ctx2.DtmDeviceInfo.DeviceName)
        Assert.Equal(38, Ctx2.DtmDeviceInfo.ManufacturerId)
        Assert.Equal(New Integer() {1033, 1031}, Ctx2.DtmDeviceInfo.LanguageIds)
        Assert.Equal(New String() {HART}, Ctx2.DtmDeviceInfo.BusCategories)
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.dssValidModified, Model2.DataSetState)
        Assert.Equal(42, Ctx2.PersistMan.ReadProperty("Token", Nothing))
    End Sub

    <Fact>
    Public Sub PrivateStoreFileIsSavedAndLoadedOnlyForTheSameDeviceType()
        Dim Ctx As CRTContext = Nothing, Model As CTestDataModel = Nothing
        Dim Dtm As IDtm = NewDtm(Ctx, Model)
        Assert.True(Dtm.InitNew(DEVICE_TYPE))
        Ctx.PersistMan.WriteProperty("Token", "saved", Nothing, True)
        ' A GUID in "N" format, 32 hex digits without dashes, gives each run its own file.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".dtm")
        Assert.True(CRTDtmParamPersist.SaveDataToFile(Ctx, sFile, False))

        ' Changing the property after saving means the following successful load must restore
        ' "saved".
        Ctx.PersistMan.WriteProperty("Token", "changed", Nothing, True)
        Assert.True(CRTDtmParamPersist.LoadDataFromFile(Ctx, sFile, False))
        Assert.Equal("saved", Ctx.PersistMan.ReadProperty("Token", Nothing))

        ' Another device type refuses the file.
        Dim Other As CRTContext = Nothing, OtherModel As CTestDataModel = Nothing
        Dim OtherDtm As IDtm = NewDtm(Other, OtherModel)
        ' Only deviceTypeId differs, 7 against 8; the load is refused and the property, never
        ' written on this context, stays Nothing.
        Assert.True(OtherDtm.InitNew(DEVICE_TYPE.Replace("deviceTypeId=""7""", "deviceTypeId=""8""")))
        Assert.False(CRTDtmParamPersist.LoadDataFromFile(Other, sFile, False))
        Assert.Null(Other.PersistMan.ReadProperty("Token", Nothing))
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub InformationAndDeviceTypeIdentificationComeFromTheForms()
        Dim Ctx As CRTContext = Nothing, Model As CTestDataModel = Nothing
        NewDtm(Ctx, Model)
        Dim Info As New CRTDtmInformation
        Assert.True(Info.LoadDtmInformation(Ctx))
        Assert.Equal("Prinovel Generic HART", Info.DtmName)
        Assert.Equal("RENLENIX", Info.DtmVendor)
        Assert.Equal(New Date(2009, 11, 3), Info.DtmDate)
        Assert.Equal(1, Info.DtmDeviceTypes.Length)
        Assert.Equal("Generic HART Device", Info.DtmDeviceTypes(0).DeviceName)
        Assert.Equal(New String() {HART}, Info.DtmDeviceTypes(0).BusCategories)

        Dim Ident As New CRTDtmDeviceTypeIdent
        ' With only a protocol id and an empty device type, the expected XML carries the bus
        ' category but no selector attribute.
        Ident.ProtocolId = "hart"
        Ident.DtmDeviceType = New CRTDtmInit
        Dim Doc As New XmlDocument
        Doc.LoadXml(Ident.CreateXML(Ctx))
        Dim Element As XmlElement = CType(Doc.DocumentElement.SelectSingleNode("DeviceTypeIdent"), XmlElement)
        Assert.False(Element.HasAttribute("selector"))
        Assert.Equal(HART, Element.GetAttribute("busCategory"))

        Ident.DtmDeviceType.ManufacturerId = 38
        ' Once a manufacturer id is set on the device type, the test expects an empty string
        ' instead of XML.
        Assert.Equal("", Ident.CreateXML(Ctx))
    End Sub

    <Fact>
    Public Sub ParametersXmlIsCreatedReadBackAndCompared()
        Dim Ctx As CRTContext = Nothing, Model As CTestDataModel = Nothing
        Dim Dtm As IDtm = NewDtm(Ctx, Model)
        Assert.True(Dtm.InitNew(DEVICE_TYPE))
        ' Tag and address go into the model's device data; the XML below is expected to hold them
        ' as the DtmDevice tag and the SlaveAddress.
        Model.DeviceData(IRTDataModel.RTDeviceDataKey.Tag) = "PT-100"
        Model.DeviceData(IRTDataModel.RTDeviceDataKey.Address) = "3"
        Model.Parameters.Items.Add(New CTestParameter("/PV_UNIT", "bar"))
        Model.Parameters.Items.Add(New CTestParameter("/UPPER_RANGE", "16.5"))
        Dim Xml As String = CType(Dtm, IDtmParameter).GetParameters("")

        Dim Doc As New XmlDocument
        Doc.LoadXml(Xml)
        Assert.Equal("PT-100", Doc.SelectSingleNode("//DtmDevice/@*[local-name()='tag']").Value)
        Assert.Equal("3", Doc.SelectSingleNode("//SlaveAddress/@slaveAddress").Value)
        ' No MasterSlaveBus element is expected for this device.
        Assert.Null(Doc.SelectSingleNode("//MasterSlaveBus"))

        Dim Ctx2 As CRTContext = Nothing, Model2 As CTestDataModel = Nothing
        Dim Dtm2 As IDtm = NewDtm(Ctx2, Model2)
        Assert.True(Dtm2.InitNew(DEVICE_TYPE))
        ' The same names with empty values, so finding "16.5" after SetParameters shows the value
        ' came from the XML.
        Model2.Parameters.Items.Add(New CTestParameter("/PV_UNIT", ""))
        Model2.Parameters.Items.Add(New CTestParameter("/UPPER_RANGE", ""))
        Assert.True(CType(Dtm2, IDtmParameter).SetParameters("", Xml))
        Assert.Equal("16.5", Model2.Parameters.Lookup("/UPPER_RANGE").Value)
        Assert.Equal("PT-100", Model2.DeviceData(IRTDataModel.RTDeviceDataKey.Tag))

        ' Equal when the device info matches; after "/PV_UNIT" becomes "psi", CTestParameter's
        ' textual compare makes the same XML differ.
        Assert.True(Ctx.DtmParameters.CompareXML(Xml, Ctx, Model2.Parameters, Ctx.DtmDeviceInfo))
        Model2.Parameters.Lookup("/PV_UNIT").Value = "psi"
        Assert.False(Ctx.DtmParameters.CompareXML(Xml, Ctx, Model2.Parameters))

        ' Parameters of another device type are rejected.
        Dim Ctx3 As CRTContext = Nothing, Model3 As CTestDataModel = Nothing
        Dim Dtm3 As IDtm = NewDtm(Ctx3, Model3)
        ' Only the manufacturer id differs, 38 against 39, which is enough for SetParameters to
        ' refuse.
        Assert.True(Dtm3.InitNew(DEVICE_TYPE.Replace("manufacturerId=""38""", "manufacturerId=""39""")))
        Assert.False(CType(Dtm3, IDtmParameter).SetParameters("", Xml))
        ' Nor do they compare as equal, even with the same values.
        Assert.False(Ctx3.DtmParameters.CompareXML(Xml, Ctx3, Model.Parameters, Ctx3.DtmDeviceInfo))
    End Sub

    <Fact>
    Public Sub ChannelParametersAreGotAndSetThroughIFdtChannel()
        Dim Ctx As CRTContext = Nothing, Model As CTestDataModel = Nothing
        Dim Dtm As IDtm = NewDtm(Ctx, Model)
        Assert.True(Dtm.InitNew(DEVICE_TYPE))
        ' The channel has to be in place before GetChannels, since GetChannelList hands out this
        ' field.
        Model.Channel = New CTestChannel(Ctx, "PV")

        Dim Channels As IFdtChannelCollection = CType(Dtm, IDtmChannel).GetChannels()
        Assert.Equal(1, Channels.Count)
        ' The collection is indexed by channel id, here "PV" from CTestChannel.
        Dim Channel As IFdtChannel = Channels.get_Item(CObj("PV"))
        Dim Xml As String = Channel.GetChannelParameters("", HART)
        Dim Doc As New XmlDocument
        Doc.LoadXml(Xml)
        Dim ChannelNode As XmlElement = CType(Doc.SelectSingleNode("//FDTChannel"), XmlElement)
        ' Float comes from CTestChannelParameter's constructor; an unassigned channel reports
        ' protection "0" and has no frame application tag.
        Assert.Equal("float", ChannelNode.GetAttribute("fdt:dataType"))
        Assert.Equal("0", ChannelNode.GetAttribute("protectedByChannelAssignment"))
        Assert.False(ChannelNode.HasAttribute("frameApplicationTag"))
        Assert.Equal("Analog channel", Doc.SelectSingleNode("//FDTChannelType/*[local-name()='VersionInformation']/@name").Value)

        ' The document returned by the get call is edited and sent back, so the set call must take
        ' the same format it produced.
        ChannelNode.SetAttribute("frameApplicationTag", "TT-1")
        ChannelNode.SetAttribute("protectedByChannelAssignment", "1")
        Assert.True(Channel.SetChannelParameters("", HART, Doc.OuterXml))
        Assert.Equal("TT-1", Model.Channel.Parameter.FDTChannelElement.FrameApplicationTag)
        Assert.True(Model.Channel.Parameter.FDTChannelElement.ProtectedByChannelAssignment)
        ' A document without channel data is refused through ReadXML's result.
        Assert.False(Channel.SetChannelParameters("", HART, "<FDT/>"))
    End Sub

    <Fact>
    Public Sub FormTagsAreReplacedAndTaggedElementsRepeatedPerEntry()
        Dim Helpers As New CRTXmlHelpers
        ' Each $(name) marks a place the helper calls below fill in or remove.
        Dim Form As String = "<FDT><Device tag=""$(tag)"" descriptor=""$(descriptor)""><Entry value=""$(value)""/></Device><Info>$(info)</Info></FDT>"
        ' With True the value is escaped as text, so after parsing the attribute reads back
        ' exactly A<B & "C"; with False, "<Part/>" is pasted in as markup and becomes a child
        ' element of Info.
        Helpers.ReplaceXMLFormTag(Form, "tag", "A<B & ""C""", True)
        Helpers.ReplaceXMLFormTag(Form, "info", "<Part/>", False)
        ' A Nothing value removes the descriptor attribute entirely instead of leaving it empty.
        Helpers.ProcessXMLFormTagAttribute(Form, "descriptor", Nothing)
        ' The Entry element is repeated once per array item: 1 gives "1", True gives "1", and
        ' bytes &HA and &HFF give "0AFF", two upper-case hex digits per byte.
        Helpers.ProcessXMLFormTagElementArray(Form, "value", New Object() {1, True, New Byte() {&HA, &HFF}})

        Dim Doc As XmlDocument = Helpers.CreateDocFromXML(Form, False)
        Dim Device As XmlElement = CType(Doc.SelectSingleNode("/FDT/Device"), XmlElement)
        Assert.Equal("A<B & ""C""", Device.GetAttribute("tag"))
        Assert.False(Device.HasAttribute("descriptor"))
        Assert.NotNull(Doc.SelectSingleNode("/FDT/Info/Part"))
        Assert.Equal(New Object() {"1", "1", "0AFF"}, Helpers.ReadAttributeArray("value", Helpers.SelectNodes(Device, "Entry", True, Nothing)))
        ' With True passed, a selection that finds no element is expected to throw rather than
        ' return an empty result.
        Assert.Throws(Of CRTXmlHelpers.CRTXmlException)(Sub() Helpers.SelectNodes(Device, "Missing", True, Nothing))
    End Sub

    <Fact>
    Public Sub UploadSendsEachCommandThroughTheFramesChannelAndReportsItsEnd()
        Dim Ctx As CRTContext = Nothing, Model As CTestDataModel = Nothing
        Dim Dtm As IDtm = NewDtm(Ctx, Model)
        Assert.True(Dtm.InitNew(DEVICE_TYPE))
        Dim Channel As New CTestChannelCommunication
        ' The protocol is set before SetCommunication, so every packet of the upload is built and
        ' read by CTestProtocol.
        Ctx.Communicator.CommProtocolObject = New CTestProtocol
        Assert.True(Dtm.SetCommunication(Channel))
        ' The container given to Environment in NewDtm, cast back to read its upload reports.
        Dim Container As CTestContainer = CType(Ctx.FDTContainer.FdtContainer, CTestContainer)

        ' Two commands under invoke id "{1}": the channel must see connect, both commands in list
        ' order, then disconnect, and the container one report "{1}=True".
        Assert.True(Ctx.OnlineParameters.UploadRequest("{1}", New CTestCommand("CMD0", "CMD3"), False, False))
        Assert.Equal(New String() {"connect", "CMD0", "CMD3", "disconnect"}, Channel.Requests.ToArray())
        Assert.Equal(New String() {"{1}=True"}, Container.Uploads.ToArray())
        ' After a good upload all data is loaded, the communicator is disconnected and the DTM is
        ' back to the state it had once communication was set.
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.dssAllDataLoaded, Model.DataSetState)
        Assert.Equal(CRTCommunicator.RTCommunicatorCommState.Disconnected, Ctx.Communicator.CommState)
        Assert.Equal(CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet, CType(Dtm, CRTDtmInterface).FdtState)
        ' The uploaded data is not saved yet.
        Assert.Equal(IRTPersist.RTDataPersistState.dpsTransient, Ctx.DtmDataState.DataPersistState)

        ' A failed command stops the upload, which then reports failure.
        Channel.Requests.Clear()
        ' CMD1 gets the error answer: CMD2 is never sent, but disconnect still is.
        Channel.FailingCommand = "CMD1"
        ' The request itself is still accepted with True; the failure only shows in the report
        ' "{2}=False" and in LastResultStatus.
        Assert.True(Ctx.OnlineParameters.UploadRequest("{2}", New CTestCommand("CMD1", "CMD2"), False, False))
        Assert.Equal(New String() {"connect", "CMD1", "disconnect"}, Channel.Requests.ToArray())
        ' Index 1 is the second report, the first one being "{1}=True" from the upload above.
        Assert.Equal("{2}=False", Container.Uploads(1))
        Assert.Equal(CRTTransactionGroup.RTTransactionGroupStatus.tgsError, Ctx.OnlineParameters.LastResultStatus)
    End Sub

    <Fact>
    Public Sub AsyncCallsQueuedBehindAFailingOneStillRun()
        Dim Ctx As CRTContext = Nothing, Model As CTestDataModel = Nothing
        ' No InitNew is needed: the queue works on the DTM object as NewDtm returns it.
        Dim Dtm As CRTDtmInterface = NewDtm(Ctx, Model)
        Dim Work As New CQueuedWork
        ' Fail blocks until Queued is set, so Finish is queued before Fail throws; Done being
        ' signalled within five seconds shows that the exception did not stop the queue.
        Dtm.InQueue.AsyncInvoke(Work, "Fail")
        Dtm.InQueue.AsyncInvoke(Work, "Finish")
        Work.Queued.Set()
        Assert.True(Work.Done.WaitOne(5000))
        ' Emptying the queue afterwards leaves no work behind this test.
        Dtm.InQueue.Clear()
    End Sub

End Class
