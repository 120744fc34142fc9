Imports System.IO
Imports System.Windows.Forms
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.DeviceDTM.Presentation
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Controls.ToolBar
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports Xunit

''' <summary>
''' Jobs of the DTM's GUI (005 008 010 014 030) on a data server of the shipped device database
''' (016 XMLData): the GUI control of a function, as the frame opens it, with its navigation
''' tree, parameter grid and status bar. Run under Xvfb; the DTM is the business layer below the
''' licence gate.
''' </summary>
Public Class GuiTests

#Region "Test doubles"

    ''' <summary>A GUI control of a DTM function, open in a window of the frame.</summary>
    Private Class COpenGui
        Implements IDisposable
        Public ReadOnly Dtm As New CShippedDeviceDtm
        Public ReadOnly Control As New CDtmActiveXInterface
        Public ReadOnly Window As New Form
        Public DataServer As IGUIDataServer
        Public Opened As Boolean

        ''' <summary>Configures the DTM as the frame does and opens the control of the function.</summary>
        Public Sub New(ByVal anFunctionId As Integer, Optional ByVal aDevice As HartChannel.CHartDevice = Nothing)
            ConfigureAsFrame(Dtm, New CTestContainer)
            If aDevice IsNot Nothing Then Assert.True(CType(Dtm, IDtm).SetCommunication(New HartChannel.CHartChannel(aDevice)))
            Window.Width = 1000 : Window.Height = 700
            Control.Dock = DockStyle.Fill
            Window.Controls.Add(Control)
            Window.Show()
            Application.DoEvents()
            ' The frame's call of a DTM function names the function, not an application id.
            Dim Call_ As New CRTFunctionCall
            Call_.FunctionId = anFunctionId
            Call_.OperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopEngineering
            Dim FunctionCall As String = Call_.CreateXML(Dtm.RTContext)
            Dim Root As MIDETRA.DTM.DeviceDTM.Business.Remoting.CDtmRemotingRoot = CType(CType(Dtm, IRTRemotingProvider).GetRemotingRoot(), MIDETRA.DTM.DeviceDTM.Business.Remoting.CDtmRemotingRoot)
            DataServer = CType(Root.OriginalDataServer, IGUIDataServer).StartSubServer(FunctionCall)
            Opened = Control.InitDtmGUIControl("{GUI-1}", FunctionCall, DataServer, Root.Tracer)
            Application.DoEvents()
        End Sub

        Public Function Find(Of T As System.Windows.Forms.Control)() As T
            Return FindIn(Of T)(Control)
        End Function

        Private Shared Function FindIn(Of T As System.Windows.Forms.Control)(ByVal aControl As System.Windows.Forms.Control) As T
            If TypeOf aControl Is T Then Return CType(aControl, T)
            For Each Child As System.Windows.Forms.Control In aControl.Controls
                Dim Found As T = FindIn(Of T)(Child)
                If Found IsNot Nothing Then Return Found
            Next
            Return Nothing
        End Function

        ''' <summary>The dictionary text of a GUI key, as the GUI shows it.</summary>
        Public Function Text(ByVal astrKey As String) As String
            Return DataServer.GetDictionaryTexts("STRING", New String() {astrKey})(0)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' a test that failed with changes left is not held by the question to apply them
            If Opened Then
                Using Box As New CMessageBoxAnswer(DialogResult.No)
                    Control.PrepareToRelease()
                End Using
            End If
            Window.Close()
            Window.Dispose()
        End Sub
    End Class

    ''' <summary>Gives the answer to each modal message box the GUI shows while it lives, counting them.</summary>
    Private Class CMessageBoxAnswer
        Implements IDisposable
        Private ReadOnly m_Timer As New System.Windows.Forms.Timer
        Private ReadOnly m_Answer As DialogResult
        Public Asked As Integer

        Public Sub New(ByVal aAnswer As DialogResult)
            m_Answer = aAnswer
            m_Timer.Interval = 50
            AddHandler m_Timer.Tick, AddressOf Answer
            m_Timer.Start()
        End Sub

        Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
            For Each Box As Form In Application.OpenForms
                If Box.Modal AndAlso Box.DialogResult = DialogResult.None Then
                    Asked += 1
                    Box.DialogResult = m_Answer
                    Exit For
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Timer.Dispose()
        End Sub
    End Class

#End Region

    Private Const ONLINE_PARAMETER As Integer = 1

    <Fact>
    Public Sub GuiControlOfADeviceFunctionOpensAndCloses()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Assert.True(Gui.Opened)
            Assert.True(Gui.Control.PrepareToRelease())
            Gui.Opened = False
        End Using
    End Sub

    <Fact>
    Public Sub NavigationTreeShowsTheGroupsOfTheDevice()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Dim Tree As TreeView = Gui.Find(Of TreeView)()
            Assert.Equal(1, Tree.Nodes.Count)
            Assert.Equal("Device", Tree.Nodes(0).Text)
            Dim Groups As New List(Of String)
            For Each Node As TreeNode In Tree.Nodes(0).Nodes
                Groups.Add(Node.Text)
            Next
            Assert.Equal(New String() {"Identification", "Process value", "Range and output", "Diagnosis", "Device image", "Introduction", "About", "Calibration"}, Groups.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SelectingANodeShowsItsParametersInTheGrid()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Dim Tree As TreeView = Gui.Find(Of TreeView)()
            Tree.SelectedNode = Tree.Nodes(0).Nodes(2)
            Application.DoEvents()
            Dim Grid As C1.Win.C1FlexGrid.C1FlexGrid = Gui.Find(Of C1.Win.C1FlexGrid.C1FlexGrid)()
            Dim Shown As New List(Of String)
            For Row As Integer = Grid.Rows.Fixed To Grid.Rows.Count - 1
                Shown.Add(Convert.ToString(Grid(Row, "Name")))
            Next
            Assert.Equal(New String() {"PV_URV", "PV_LRV", "DAMPING"}, Shown.ToArray())
        End Using
    End Sub

    ''' <summary>Edits the value of a row of the grid as the user does: editor opened, text typed, edit finished.</summary>
    Private Shared Sub EditCell(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal anRow As Integer, ByVal astrText As String)
        Assert.True(aGrid.StartEditing(anRow, aGrid.Cols("Value").Index))
        aGrid.Editor.Text = astrText
        Assert.True(aGrid.FinishEditing())
        Application.DoEvents()
    End Sub

    ''' <summary>The grid showing the group "Range and output", whose last row is DAMPING (range 0..32 s).</summary>
    Private Shared Function RangeAndOutputGrid(ByVal aGui As COpenGui) As C1.Win.C1FlexGrid.C1FlexGrid
        Dim Tree As TreeView = aGui.Find(Of TreeView)()
        Tree.SelectedNode = Tree.Nodes(0).Nodes(2)
        Application.DoEvents()
        Return aGui.Find(Of C1.Win.C1FlexGrid.C1FlexGrid)()
    End Function

    <Fact>
    Public Sub AValueEditedInTheGridIsValidatedAndApplied()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Dim Grid As C1.Win.C1FlexGrid.C1FlexGrid = RangeAndOutputGrid(Gui)
            Dim Row As Integer = Grid.Rows.Count - 1
            Assert.Equal("DAMPING", Convert.ToString(Grid(Row, "Name")))
            Dim Damping As IGUIParameter = Gui.DataServer.Mirror.GetParameter("DAMPING")

            EditCell(Grid, Row, "40")
            Assert.Equal("0.00", Damping.Value)
            Assert.NotEqual(ParameterState.Modified, Damping.State)

            EditCell(Grid, Row, "5")
            Assert.Equal("5.00", Damping.Value)
            Assert.Equal(ParameterState.Modified, Damping.State)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingWithUnsavedChangesAsksToApplyThem()
        ' Online, the GUI reads the device as it opens.
        Using Gui As New COpenGui(ONLINE_PARAMETER, New HartChannel.CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml")))
            Dim Grid As C1.Win.C1FlexGrid.C1FlexGrid = RangeAndOutputGrid(Gui)
            Dim Damping As IGUIParameter = Gui.DataServer.Mirror.GetParameter("DAMPING")
            EditCell(Grid, Grid.Rows.Count - 1, "5")
            ' The GUI takes up the edit in its node states as the DTM has it update.
            Gui.Dtm.DtmEvent(CRTDtmInterface.RTDtmEventType.GuiUpdateAll)
            Dim Until As Date = Date.Now.AddSeconds(1)
            While Date.Now < Until
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While

            Using Box As New CMessageBoxAnswer(DialogResult.Cancel)
                Assert.False(Gui.Control.PrepareToRelease())
                Assert.Equal(1, Box.Asked)
            End Using
            Assert.Equal("5.00", Damping.Value)

            Using Box As New CMessageBoxAnswer(DialogResult.No)
                Assert.True(Gui.Control.PrepareToRelease())
                Assert.Equal(1, Box.Asked)
            End Using
            Gui.Opened = False
            Assert.Equal("0.00", Damping.Value)
        End Using
    End Sub

    <Fact>
    Public Sub StatusBarShowsTheConnectionStateOfTheDevice()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Dim Connection As StatusBarPanel = Gui.Find(Of StatusBar)().Panels(0)
            Assert.Equal(Gui.Text("GuiSbCnsNoneTxt"), Connection.Text)

            Dim Device As New HartChannel.CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml"))
            Assert.True(CType(Gui.Dtm, IDtm).SetCommunication(New HartChannel.CHartChannel(Device)))
            Application.DoEvents()
            ' Not connected yet, but with a channel: the GUI shows that a communication is set.
            Assert.Equal(Gui.Text("GuiSbCnsCommunicationSetTxt"), Connection.Text)

            Assert.True(Gui.DataServer.Communicator.OpenConnection())
            Dim Until As Date = Date.Now.AddSeconds(10)
            While Connection.Text <> Gui.Text("GuiSbCnsValidConnectedTxt") AndAlso Date.Now < Until
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Assert.Equal(Gui.Text("GuiSbCnsValidConnectedTxt"), Connection.Text)
        End Using
    End Sub

    ''' <summary>The HART device behind the frame's channel, connected, with the range of the group "Range and output".</summary>
    Private Shared Function ConnectDevice(ByVal aGui As COpenGui) As HartChannel.CHartDevice
        Dim Device As New HartChannel.CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml"))
        Device.SetValue("PV_URV", 250.0)
        Assert.True(CType(aGui.Dtm, IDtm).SetCommunication(New HartChannel.CHartChannel(Device)))
        Assert.True(aGui.DataServer.Communicator.OpenConnection())
        Dim Connection As StatusBarPanel = aGui.Find(Of StatusBar)().Panels(0)
        WaitFor(Function() Connection.Text = aGui.Text("GuiSbCnsValidConnectedTxt"))
        Return Device
    End Function

    ''' <summary>
    ''' Picks an entry of a tool bar button's drop-down menu as the user does: the button's
    ''' drop-down arrow (its handler: Mono cannot open the menu), then the entry's click. True
    ''' when the entry is enabled and its request was sent (the button stays pushed until done).
    ''' </summary>
    Private Shared Function PickToolBarEntry(ByVal aGui As COpenGui, ByVal aButton As ToolBarButtons, ByVal anEntry As Integer) As Boolean
        Dim Bar As CToolBar = aGui.Find(Of CToolBar)()
        Dim Button As CToolBarButton = Bar.Buttons.Item(aButton.ToString())
        If Not Button.Enabled OrElse Not Button.DropDownMenu.MenuItems(anEntry).Enabled Then Return False
        Dim DropDown As Reflection.MethodInfo = GetType(CToolBar).GetMethod("ToolBar1_ButtonDropDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        DropDown.Invoke(Bar, New Object() {Button.SystemToolBarButton.Parent, New ToolBarButtonClickEventArgs(Button.SystemToolBarButton)})
        Button.DropDownMenu.MenuItems(anEntry).PerformClick()
        Return Button.Pushed
    End Function

    ''' <summary>Lets the GUI work until the condition holds (10 s at most).</summary>
    Private Shared Sub WaitFor(ByVal aCondition As Func(Of Boolean))
        Dim Until As Date = Date.Now.AddSeconds(10)
        While Not aCondition() AndAlso Date.Now < Until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    <Fact>
    Public Sub ToolBarReadsAndWritesTheSelectedGroup()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Dim Device As HartChannel.CHartDevice = ConnectDevice(Gui)
            Dim Grid As C1.Win.C1FlexGrid.C1FlexGrid = RangeAndOutputGrid(Gui)
            Dim Upper As IGUIParameter = Gui.DataServer.Mirror.GetParameter("PV_URV")
            Assert.Equal("100.000", Upper.Value)

            ' The entry's text comes from the device's dictionary (DTMDataModel_eng).
            Dim Read As CToolBarButton = Gui.Find(Of CToolBar)().Buttons.Item(ToolBarButtons.ReadParameter.ToString())
            Assert.Equal("Read parameters of this group", Read.DropDownMenu.MenuItems(1).Text)
            Assert.True(PickToolBarEntry(Gui, ToolBarButtons.ReadParameter, 1))
            WaitFor(Function() Upper.Value = "250.000" AndAlso Not Read.Pushed)
            Assert.Equal("250.000", Upper.Value)
            Assert.False(Read.Pushed)

            EditCell(Grid, Grid.Rows.Count - 1, "5")
            Dim Write As CToolBarButton = Gui.Find(Of CToolBar)().Buttons.Item(ToolBarButtons.WriteParameter.ToString())
            Assert.True(PickToolBarEntry(Gui, ToolBarButtons.WriteParameter, 1))
            WaitFor(Function() Not Write.Pushed)
            Assert.False(Write.Pushed)
            Assert.Equal(5.0F, CSng(Device.GetValue("DAMPING")))
        End Using
    End Sub

    ''' <summary>The values in the grid's value column, row by row.</summary>
    Private Shared Function ShownValues(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid) As String()
        Dim Shown As New List(Of String)
        For Row As Integer = aGrid.Rows.Fixed To aGrid.Rows.Count - 1
            Shown.Add(Convert.ToString(aGrid(Row, "Value")))
        Next
        Return Shown.ToArray()
    End Function

    <Fact>
    Public Sub TheGridShowsTheValuesReadAsSoonAsTheReadEnds()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Dim Device As HartChannel.CHartDevice = ConnectDevice(Gui)
            Device.SetValue("PV_URV", 222.5) : Device.SetValue("PV_LRV", -7.5) : Device.SetValue("DAMPING", 4.0)
            Dim Grid As C1.Win.C1FlexGrid.C1FlexGrid = RangeAndOutputGrid(Gui)
            EditCell(Grid, Grid.Rows.Count - 1, "5")
            Dim Read As CToolBarButton = Gui.Find(Of CToolBar)().Buttons.Item(ToolBarButtons.ReadParameter.ToString())
            Assert.True(PickToolBarEntry(Gui, ToolBarButtons.ReadParameter, 1))
            WaitFor(Function() Not Read.Pushed)
            Assert.Equal(New String() {"222.500", "-7.500", "4.00"}, ShownValues(Grid))
        End Using
    End Sub

    <Fact>
    Public Sub AValueEditedInTheGridKeepsItsUnit()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Dim Grid As C1.Win.C1FlexGrid.C1FlexGrid = RangeAndOutputGrid(Gui)
            Dim Row As Integer = Grid.Rows.Count - 1
            Assert.Equal("s", Convert.ToString(Grid(Row, "Unit")))
            EditCell(Grid, Row, "5")
            Assert.Equal("s", Gui.DataServer.Mirror.GetParameter("DAMPING").Unit)
            Assert.Equal("s", Convert.ToString(Grid(Row, "Unit")))
        End Using
    End Sub

    <Fact>
    Public Sub UnitsShowByTheirNames()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            ' 7 is the HART unit code of bar.
            Dim Device As HartChannel.CHartDevice = ConnectDevice(Gui)
            Device.SetValue("PV_UNIT", 7)
            Dim Tree As TreeView = Gui.Find(Of TreeView)()
            Tree.SelectedNode = Tree.Nodes(0).Nodes(1)
            Application.DoEvents()
            Dim Read As CToolBarButton = Gui.Find(Of CToolBar)().Buttons.Item(ToolBarButtons.ReadParameter.ToString())
            Assert.True(PickToolBarEntry(Gui, ToolBarButtons.ReadParameter, 1))
            WaitFor(Function() Not Read.Pushed)
            ' The group "Process value": PV, whose unit is the depend "&PV_UNIT.proc", then PV_UNIT.
            Dim Grid As C1.Win.C1FlexGrid.C1FlexGrid = Gui.Find(Of C1.Win.C1FlexGrid.C1FlexGrid)()
            Assert.Equal("bar", Convert.ToString(Grid(Grid.Rows.Fixed + 1, "Value")))
            Assert.Equal("bar", Convert.ToString(Grid(Grid.Rows.Fixed, "Unit")))
            ' A unit picked and written: the grid shows it as PV's unit once the write has ended.
            Assert.True(Grid.StartEditing(Grid.Rows.Fixed + 1, Grid.Cols("Value").Index))
            Dim Units As ComboBox = CType(Grid.Editor, ComboBox)
            Units.SelectedIndex = Units.Items.IndexOf("kPa")
            GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Units, New Object() {EventArgs.Empty})
            Assert.True(Grid.FinishEditing())
            Dim Write As CToolBarButton = Gui.Find(Of CToolBar)().Buttons.Item(ToolBarButtons.WriteParameter.ToString())
            Assert.True(PickToolBarEntry(Gui, ToolBarButtons.WriteParameter, 1))
            WaitFor(Function() Not Write.Pushed)
            Application.DoEvents()
            Assert.Equal(12, CInt(Device.GetValue("PV_UNIT")))
            Assert.Equal("kPa", Convert.ToString(Grid(Grid.Rows.Fixed, "Unit")))
        End Using
    End Sub

    <Fact>
    Public Sub TheIdentBarShowsTheDeviceAreaAndTheDtmKeepsReadingPV()
        Dim Device As New HartChannel.CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml"))
        Device.SetValue("PV", 135.0)
        Device.SetValue("PV_UNIT", 12)
        Dim Gui As New COpenGui(ONLINE_PARAMETER, Device)
        Try
            ' The function's root group names the device-specific area (_FUNCTION row 2).
            Dim Area As Control = Gui.Find(Of RENLENIX.PrivateFunction.Mirror.PrivateControls.ctl_IdentAreaSpecific)()
            Assert.NotNull(Area)
            Dim PV As Label = FindControl(Of Label)(Area, "lblValue")
            WaitFor(Function() PV.Text = "135.000")
            Assert.Equal("135.000", PV.Text)
            Assert.Equal("kPa", FindControl(Of Label)(Area, "lblUnit").Text)
            ' Its refresh (every 5 s) follows the device and does not hold the GUI's thread.
            Device.SetValue("PV", 31.75)
            Dim Held As TimeSpan = TimeSpan.Zero
            Dim Until As Date = Date.Now.AddSeconds(10)
            While PV.Text <> "31.750" AndAlso Date.Now < Until
                Dim Start As Date = Date.Now
                Application.DoEvents()
                If Date.Now - Start > Held Then Held = Date.Now - Start
                Threading.Thread.Sleep(10)
            End While
            Assert.Equal("31.750", PV.Text)
            Assert.True(Held.TotalMilliseconds < 900, Held.ToString())
            Assert.True(Gui.Dtm.GetInstanceParameter("PV").IsReadable)
        Finally
            Gui.Dispose()
        End Try
        ' Once the GUI is closed, a group read of the DTM takes the device's PV.
        Device.SetValue("PV", 88.5)
        Assert.True(Gui.Dtm.DataServer.DtmMirror.ReadGroup("{READ-3}", "3", False, Nothing))
        WaitFor(Function() CStr(Gui.Dtm.GetInstanceParameter("PV").Value) = "88.5")
        Assert.Equal("88.5", CStr(Gui.Dtm.GetInstanceParameter("PV").Value))
    End Sub

    <Fact>
    Public Sub TheGuiOpensOnTheFunctionCallAsTheStartWritesIt()
        ' examples/FdtFrame names no application id, so it declares no appId prefix.
        Const FUNCTION_CALL As String = "<FDT xmlns:func=""x-schema:DTMFunctionCallSchema.xml"" xmlns:ops=""x-schema:FDTOperationPhaseSchema.xml"">" &
            "<FDTFunctionCall func:functionId=""1"" ops:operationPhase=""engineering""/></FDT>"
        Dim Dtm As New CShippedDeviceDtm
        ConfigureAsFrame(Dtm, New CTestContainer)
        Dim FunctionCall As New CRTFunctionCall
        Assert.True(FunctionCall.ReadXML(FUNCTION_CALL, Dtm.RTContext))
        Assert.Equal(ONLINE_PARAMETER, FunctionCall.FunctionId)
        Dim Control As New CDtmActiveXInterface
        Using Window As New Form
            Window.Controls.Add(Control)
            Window.Show()
            Assert.True(CType(Control, IDtmActiveXControl).Init("{GUI-1}", FUNCTION_CALL, Dtm))
            Application.DoEvents()
            Assert.True(Control.PrepareToRelease())
        End Using
    End Sub

    <Fact>
    Public Sub AButtonInsertedIntoTheToolBarTakesItsPlace()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Dim Bar As CToolBar = Gui.Find(Of CToolBar)()
            Dim Added As New CToolBarButton(Bar.Buttons)
            Bar.Buttons.Insert(1, Added)
            Added.Key = "Added"
            Dim SystemButtons As ToolBar.ToolBarButtonCollection = Bar.Buttons.Item(0).SystemToolBarButton.Parent.Buttons
            For Position As Integer = 0 To Bar.Buttons.Count - 1
                Dim Button As CToolBarButton = Bar.Buttons.Item(Position)
                Assert.Equal(Position, Button.Index)
                ' A click finds its button by the position of the system button.
                Assert.Equal(Position, SystemButtons.IndexOf(Button.SystemToolBarButton))
            Next
            Assert.Same(Added, Bar.Buttons.Item(1))
        End Using
    End Sub

    <Fact>
    Public Sub LockingTheSelectedNodeMovesTheSelectionPastALockedNeighbour()
        Using Gui As New COpenGui(ONLINE_PARAMETER)
            Dim Tree As TreeView = Gui.Find(Of TreeView)()
            Dim Groups As TreeNodeCollection = Tree.Nodes(0).Nodes
            Tree.SelectedNode = Groups(1)
            Application.DoEvents()
            ' As a user level does it: the group before the selected one is locked, then the selected one.
            CType(Groups(0), MIDETRA.DTM.GUI.Controls.NavigationArea.CTreeNode).Locked = True
            CType(Groups(1), MIDETRA.DTM.GUI.Controls.NavigationArea.CTreeNode).Locked = True
            Application.DoEvents()
            Assert.Equal("Range and output", Tree.SelectedNode.Text)
        End Using
    End Sub

End Class
