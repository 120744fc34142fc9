Imports System.IO
Imports System.Xml
Imports Jigfdt.Fdt100
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports Xunit

' The DTM keeps its application data below its assembly's company and title (CDtmBusiness.InitializePaths)
' and reports title and description as its name and descriptor (CDtmDataModel.DtmProperty).
<Assembly: System.Reflection.AssemblyCompany("MIDETRA")>
<Assembly: System.Reflection.AssemblyTitle("VisualBasicTests")>
<Assembly: System.Reflection.AssemblyDescription("Tests of the DTM parts")>

''' <summary>
''' Jobs of the device DTM business layer (002) on the shipped device database (016 XMLData):
''' CDeviceDtm with its CDtmDataModel and CDtmServer, the chain CDtmMain joins below the licence
''' gate.
''' </summary>
Public Class BusinessTests

#Region "Test doubles"

    ''' <summary>A GUI open on the DTM.</summary>
    Private Class CTestGui
        Implements IGUIObserver
        ''' <summary>
        ''' Each GUI event is recorded in the order it arrives. Every event is answered with True,
        ''' and Release always returns 0.
        ''' </summary>
        Public ReadOnly Events As New List(Of IGUIObserver.GuiManEventType)
        Public Function GUIEvent(aEvent As IGUIObserver.GuiManEventType, Optional aEventParameter As Object = Nothing) As Boolean Implements IGUIObserver.GUIEvent
            Events.Add(aEvent)
            Return True
        End Function
        Public ReadOnly Property InvokeId() As String Implements IGUIObserver.InvokeId
            Get
                Return "{GUI-1}"
            End Get
        End Property
        Public Function Release() As Integer Implements IGUIObserver.Release
            Return 0
        End Function
    End Class

#End Region

    ''' <summary>
    ''' NewDtm hands this configuration to every DTM through Config, setting the user level the DTM
    ''' runs under.
    ''' </summary>
    Private Const USER As String = "<FDT><UserInformation userLevel=""planningEngineer"" name=""Tester""/></FDT>"

    ''' <summary>A DTM in the container under the tag, configured for a planning engineer.</summary>
    Private Shared Function NewDtm(ByVal aContainer As CTestContainer, ByVal astrTag As String, ByVal abInitNew As Boolean) As CShippedDeviceDtm
        ' The setup runs in this order, each step asserted: Environment with the tag and
        ' container, then Config, then InitNew if requested. Only after that is the DTM entered
        ' into the container's Dtms under the same tag. Passing False leaves InitNew to the
        ' caller, as ReadProcessGroup does after setting the language.
        Dim Dtm As New CShippedDeviceDtm
        Dim FdtDtm As IDtm = Dtm
        Assert.True(FdtDtm.Environment(astrTag, aContainer))
        Assert.True(FdtDtm.Config(USER))
        If abInitNew Then Assert.True(FdtDtm.InitNew(DEVICE_TYPE))
        aContainer.Dtms(astrTag) = Dtm
        Return Dtm
    End Function

    Private Shared Function FunctionCall(ByVal aDtm As CShippedDeviceDtm, ByVal anFunctionId As Integer) As String
        ' This builds the function-call XML for the given id in the engineering phase, created
        ' within the DTM's runtime context. The documentation test passes it to GetDocumentation.
        Dim Call_ As New CRTFunctionCall
        Call_.FunctionId = anFunctionId
        Call_.OperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopEngineering
        Return Call_.CreateXML(aDtm.RTContext)
    End Function

    <Fact>
    Public Sub InitNewCreatesTheDataModelOfTheShippedHartDevice()
        Dim Dtm As CShippedDeviceDtm = NewDtm(New CTestContainer, "DTM_1", True)
        Dim Model As CDtmDataModel = Assert.IsType(Of CDtmDataModel)(Dtm.RTContext.DataModel)
        Assert.Same(Dtm.DataServer, Model.GetDataServer(CProcessTransServer.MainServerId))
        Assert.NotNull(Dtm.GetInstanceParameter("TAG"))
        Assert.Equal(CRTDtmInterface.RTDtmFdtState.dfsConfigured, Dtm.FdtState)
    End Sub

    <Fact>
    Public Sub FunctionListHoldsTheShippedFunctions()
        Dim Dtm As CShippedDeviceDtm = NewDtm(New CTestContainer, "DTM_1", True)
        Dim Functions As New XmlDocument
        ' The request asks for the engineering phase. The list must contain function 1 and exactly
        ' 15 Status elements, so adding or removing a shipped status changes this count.
        Functions.LoadXml(CType(Dtm, IDtm).GetFunctions("<FDT xmlns:ops=""x-schema:FDTOperationPhaseSchema.xml"" ops:operationPhase=""engineering""/>"))
        Assert.NotNull(Functions.SelectSingleNode("//*[@functionId='1']"))
        Assert.Equal(15, Functions.SelectNodes("//Status").Count)
    End Sub

    <Fact>
    Public Sub DocumentationOfAFunctionListsTheParametersOfItsTree()
        Dim Dtm As CShippedDeviceDtm = NewDtm(New CTestContainer, "DTM_1", True)
        ' The tag is set before the document is generated, so its value "PT-100" can be found in
        ' the documentation of function 5.
        Dtm.GetInstanceParameter("TAG").ValueFromString("PT-100")
        Dim Doc As String = CType(Dtm, IDtmDocumentation).GetDocumentation(FunctionCall(Dtm, 5))
        Assert.Contains("DocumentVariable", Doc)
        Assert.Contains("PT-100", Doc)
    End Sub

    <Fact>
    Public Sub InstanceDataIsSavedAndLoadedThroughThePropertyBag()
        Dim Dtm As CShippedDeviceDtm = NewDtm(New CTestContainer, "DTM_1", True)
        Dtm.GetInstanceParameter("TAG").ValueFromString("PT-100")
        Dim Bag As New CRTPropertyBag
        ' The state of one DTM is written to a bag and then read into a second, separate DTM. The
        ' value is trimmed before comparing, so trailing padding in the loaded text does not fail
        ' the test.
        Dtm.RTContext.DtmDataState.WriteToPropBag(Bag)

        Dim Other As CShippedDeviceDtm = NewDtm(New CTestContainer, "DTM_2", True)
        Other.RTContext.DtmDataState.ReadFromPropBag(Bag)
        Assert.Equal("PT-100", CStr(Other.GetInstanceParameter("TAG").Value).Trim())
    End Sub

    <Fact>
    Public Sub OfflineCompareOfTwoInstancesFindsAChangedParameter()
        Dim Container As New CTestContainer
        Dim Dtm As CShippedDeviceDtm = NewDtm(Container, "DTM_1", True)
        Dim Other As CShippedDeviceDtm = NewDtm(Container, "DTM_2", True)
        Dim Diagnosis As IDtmDiagnosis = Dtm
        ' Both DTMs share one container, and InitCompare names the other one by its tag. Right
        ' after InitNew the two instances are equal, so the first Compare returns True. Once the
        ' other DTM's TAG changes, Compare returns False.
        Assert.True(Diagnosis.InitCompare("DTM_2"))
        Assert.True(Diagnosis.Compare())
        Other.GetInstanceParameter("TAG").ValueFromString("OTHER")
        Assert.False(Diagnosis.Compare())
        Assert.True(Diagnosis.ReleaseCompare())
    End Sub

    ''' <summary>A DTM on the HART channel to the device that has read group 3 ($DIR_PROCESS: PV and PV_UNIT).</summary>
    Private Shared Function ReadProcessGroup(ByVal aDevice As HartChannel.CHartDevice) As CShippedDeviceDtm
        ' The frame's language selects the command database's dictionary.
        Dim Dtm As CShippedDeviceDtm = NewDtm(New CTestContainer, "DTM_1", False)
        ' The language is set before InitNew, so it is already in effect when the data model is
        ' created.
        Assert.True(CType(Dtm, IDtm).SetLanguage(1033))
        Assert.True(CType(Dtm, IDtm).InitNew(DEVICE_TYPE))
        Assert.True(CType(Dtm, IDtm).SetCommunication(New HartChannel.CHartChannel(aDevice)))
        ' The read goes as an order of the data server.
        Assert.True(Dtm.DataServer.DtmMirror.ReadGroup("{READ-1}", "3", False, Nothing))
        ' The group read runs asynchronously, so the test polls every 10 ms for up to 20 seconds
        ' until PV_UNIT reads "12", the value NewDevice preset. On timeout the DTM is returned
        ' anyway, and the callers' assertions then fail.
        Dim Until As Date = Date.Now.AddSeconds(20)
        While CStr(Dtm.GetInstanceParameter("PV_UNIT").Value) <> "12" AndAlso Date.Now < Until
            Threading.Thread.Sleep(10)
        End While
        Return Dtm
    End Function

    Private Shared Function NewDevice() As HartChannel.CHartDevice
        ' The simulated device answers from the shipped command file in the installation's XMLData
        ' folder. PV_UNIT is preset to 12 because ReadProcessGroup waits for exactly that value.
        Dim Device As New HartChannel.CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml"))
        Device.SetValue("PV_UNIT", 12)
        Return Device
    End Function

    <Fact>
    Public Sub ReadingAGroupFetchesItsParametersFromTheDeviceThroughTheHartChannel()
        Dim Device As HartChannel.CHartDevice = NewDevice()
        Device.SetValue("MANUFACTURER_ID", 38)
        Device.SetValue("DEVICE_ID", &H123456)
        Device.SetValue("PV", 42.25)
        ' A busy device gets the commands again (DEVICE_BUSY_RETRIES of the database's _SDC_HART).
        Device.BusyAnswers = 2
        Dim Dtm As CShippedDeviceDtm = ReadProcessGroup(Device)
        ' The value is compared as a Single. 42.25 is exactly representable, so nothing is lost in
        ' the conversion from the device value.
        Assert.Equal(42.25F, CSng(Dtm.GetInstanceParameter("PV").Value))
        Assert.Equal("12", CStr(Dtm.GetInstanceParameter("PV_UNIT").Value))
    End Sub

    <Fact>
    Public Sub RangeValuesFollowTheUnitParameterTheyDependOnWhenItChanges()
        ' PV_URV's unit is the depend "&PV_UNIT.proc" (the name of the unit code); PV_URV is not in the group read.
        Dim Dtm As CShippedDeviceDtm = ReadProcessGroup(NewDevice())
        ' The unit code 12 read from the device gives both range values the unit kPa, even though
        ' neither PV_URV nor PV_LRV was in the group read.
        Assert.Equal("12", CStr(Dtm.GetInstanceParameter("PV_UNIT").Value))
        Assert.Equal("kPa", Dtm.GetInstanceParameter("PV_URV").Unit)
        Assert.Equal("kPa", Dtm.GetInstanceParameter("PV_LRV").Unit)
    End Sub

    <Fact>
    Public Sub PrepareToDeleteIsRefusedWhileAGuiIsRegistered()
        Dim Dtm As CShippedDeviceDtm = NewDtm(New CTestContainer, "DTM_1", True)
        Dim Gui As New CTestGui
        Dim DataServer As IGUIDataServer = Dtm.DataServer
        ' While the observer is registered for the data-model context, PrepareToDelete answers
        ' False. After the same observer is deregistered, it answers True.
        Assert.True(DataServer.RegisterGuiObserver(IGUIObserver.eControlingContext.ccDataModel, Gui))
        Assert.False(CType(Dtm, IDtm).PrepareToDelete())
        Assert.True(DataServer.DeregisterGuiObserver(IGUIObserver.eControlingContext.ccDataModel, Gui))
        Assert.True(CType(Dtm, IDtm).PrepareToDelete())
    End Sub

End Class
