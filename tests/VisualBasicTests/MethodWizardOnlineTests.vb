Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports HartChannel
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.DeviceDTM.Presentation
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports Xunit

''' <summary>
''' The method wizard screens (020) as the DTM joins them through the shipped device database
''' (016 XMLData: _DIRECTORY View cells naming _FUNCTION rows with their arguments), run online
''' against the HART device stand-in.
''' </summary>
Public Class MethodWizardOnlineTests

    ''' <summary>A DTM configured by the frame, talking to aDevice through its HART channel.</summary>
    Private Class COnline
        Implements IDisposable
        ''' <summary>
        ''' The simulated HART device behind the DTM's channel; the tests set its values before and
        ''' during a run and read back what the wizard's commands wrote into it.
        ''' </summary>
        Public ReadOnly Device As CHartDevice
        Public ReadOnly Dtm As New CShippedDeviceDtm
        ''' <summary>
        ''' The sub-server started for function 7; Node searches its mirror, and the controls that
        ''' Open makes come from its nodes.
        ''' </summary>
        Public ReadOnly DataServer As IGUIDataServer
        ''' <summary>
        ''' Every control that Open makes is added to this form. Dispose closes the form and
        ''' disposes it together with those controls.
        ''' </summary>
        Public ReadOnly Window As New Form

        ''' <summary>
        ''' The device gets its identity values first. The DTM is then put into the container as
        ''' "DTM_1" and configured as the frame does it, before SetCommunication gives it a channel
        ''' to that device. The sub-server is started last, so the function runs online against this
        ''' device.
        ''' </summary>
        Public Sub New()
            Device = New CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml"))
            Device.SetValue("MANUFACTURER_ID", 38)
            Device.SetValue("DEVICE_TYPE", 7)
            Device.SetValue("DEVICE_ID", &H123456)
            Device.SetValue("TAG", "PT-101")
            Device.SetValue("PV", 42.25)
            Device.SetValue("PV_UNIT", 12)
            Dim Container As New CTestContainer
            Container.Dtms("DTM_1") = Dtm
            ConfigureAsFrame(Dtm, Container)
            Assert.True(CType(Dtm, Jigfdt.Fdt100.IDtm).SetCommunication(New CHartChannel(Device)))
            ' The remoting root comes through the DTM's IRTRemotingProvider. Its
            ' OriginalDataServer is the server on which the function's sub-server is started.
            Dim Root As MIDETRA.DTM.DeviceDTM.Business.Remoting.CDtmRemotingRoot = CType(CType(Dtm, MIDETRA.DTM.FDT.Runtime.IRTRemotingProvider).GetRemotingRoot(), MIDETRA.DTM.DeviceDTM.Business.Remoting.CDtmRemotingRoot)
            ' The frame opens the DTM's loop test function (DTMFunctions 7, a calibration: online).
            Dim Call_ As New MIDETRA.DTM.FDT.Runtime.CRTFunctionCall
            Call_.FunctionId = 7
            Call_.OperationPhase = MIDETRA.DTM.FDT.Runtime.CRTOperationPhase.RTDtmOperationPhase.dopEngineering
            ' The function call is passed as XML built with the DTM's own runtime context.
            DataServer = CType(Root.OriginalDataServer, IGUIDataServer).StartSubServer(Call_.CreateXML(Dtm.RTContext))
            Window.Width = 800 : Window.Height = 600
            ' Showing the form creates the handles of the controls added later; the DoEvents calls
            ' in the helpers pump its messages.
            Window.Show()
        End Sub

        ''' <summary>The navigation node whose directory is the given dictionary text.</summary>
        Public Function Node(ByVal astrText As String) As IGUINavigationNode
            ' The search starts at the mirror's root group, asked for with Nothing.
            Return Find(DataServer.Mirror.GetRootGroupOfFunction(Nothing), astrText)
        End Function

        ''' <summary>
        ''' Depth-first and pre-order: a node is matched before its children, and children in index
        ''' order. The first match is returned, so when texts repeat, the earliest one in that order
        ''' wins. The result is Nothing when no node in the tree carries the text.
        ''' </summary>
        Private Shared Function Find(ByVal aNode As IGUINavigationNode, ByVal astrText As String) As IGUINavigationNode
            If aNode.Text = astrText Then Return aNode
            For i As Integer = 0 To aNode.ChildNodeCount - 1
                Dim Found As IGUINavigationNode = Find(aNode.ChildNode(i), astrText)
                If Found IsNot Nothing Then Return Found
            Next
            Return Nothing
        End Function

        ''' <summary>The control of the node's view cell as the GUI builds it, shown in the window.</summary>
        Public Function Show(ByVal aNode As IGUINavigationNode, ByVal astrView As String) As Control
            ' Same as Open, then the language is set, as the application area does once it holds
            ' one.
            Dim Data As IGUIDataControl = Open(aNode, astrView)
            ' The application area gives the control the GUI's language once it holds it.
            Data.SetLanguage("eng")
            ' Pumps the messages raised by the language change before the caller inspects the
            ' control.
            Application.DoEvents()
            Return Data.FormControl
        End Function

        ''' <summary>The same control, not yet given a language.</summary>
        Public Function Open(ByVal aNode As IGUINavigationNode, ByVal astrView As String) As IGUIDataControl
            ' The node must offer the named view as a control; otherwise the test fails before any
            ' control is made.
            Assert.True(aNode.IsControl(astrView))
            ' The node's external control is wrapped under the id "{GUI-1}"; the next assertion
            ' checks that the wrapping produced something.
            Dim Data As IGUIDataControl = CDtmExternalControl.CreateFromInterface(aNode.GetExternalControl(astrView), "{GUI-1}")
            Assert.NotNull(Data)
            Window.Controls.Add(Data.FormControl)
            Return Data
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Window.Close()
            Window.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Polls about every 10 ms and pumps messages each time, so device answers reach the UI on this
    ''' thread. The condition is checked once more after the deadline, so the result is its final
    ''' state. For example, 20000 ms allows roughly 2000 polls.
    ''' </summary>
    Private Shared Function WaitFor(ByVal aCondition As Func(Of Boolean), ByVal anMilliseconds As Integer) As Boolean
        Dim Until As Date = Date.Now.AddMilliseconds(anMilliseconds)
        While Not aCondition() AndAlso Date.Now < Until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return aCondition()
    End Function

    Private Shared Sub Click(ByVal aControl As Control, ByVal astrButton As String)
        Dim Button As Button = FindControl(Of Button)(aControl, astrButton)
        ' PerformClick raises a click only for a button that can be selected, so a hidden button
        ' would do nothing. The assertion turns that case into a failure that names the button.
        Assert.True(Button.Visible, astrButton & " is not offered")
        Button.PerformClick()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub SendCommandsShowsTheDevicesResponses()
        Using Online As New COnline
            ' Six status bytes. The screen shows them as two uppercase hex digits per byte, giving
            ' "0102030405A6".
            Online.Device.SetValue("Cmd048_AdditionalDeviceStatus", New Byte() {1, 2, 3, 4, 5, &HA6})
            Online.Device.SetValue("DESCRIPTOR", "INLET PRESSURE")
            Dim Screen As Control = Online.Show(Online.Node("Send commands"), "View")
            Dim Responses As ListView = FindControl(Of ListView)(Screen, "lvCommands")
            ' Column 0 holds the command's item, column 1 the value and column 2 the response. The
            ' rows are listed before anything is sent.
            Assert.Equal(New String() {"Cmd048_AdditionalDeviceStatus", "PV", "DESCRIPTOR"}, Responses.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).ToArray())
            Click(Screen, "cmdSend")
            ' Every response column must be filled, which takes up to 20 s.
            Assert.True(WaitFor(Function() Responses.Items.Cast(Of ListViewItem).All(Function(r) r.SubItems(2).Text <> String.Empty), 20000))
            ' Commands 48, 1 and 13 answered: each value with the device's response code.
            Assert.Equal(New String() {"0102030405A6", "42.25", "INLET PRESSURE"}, Responses.Items.Cast(Of ListViewItem).Select(Function(r) r.SubItems(1).Text).ToArray())
            ' Each response column starts with response code 0, followed by a space and its text.
            Assert.All(Responses.Items.Cast(Of ListViewItem), Sub(r) Assert.StartsWith("0 ", r.SubItems(2).Text))
        End Using
    End Sub

    <Fact>
    Public Sub LoopTestShowsTheRefusalOfAWriteProtectedDeviceAndFixesTheLoopCurrentOnceWritesAreTaken()
        Using Online As New COnline
            ' The fixed level starts at 0 and writes are refused, so the first run's command 40
            ' gets response code 7.
            Online.Device.SetValue("Cmd040_FixedPVCurrentLevel", 0)
            Online.Device.SetValue("WRITE_PROTECT", 1)
            Dim Screen As Control = Online.Show(Online.Node("Loop test"), "View")
            Dim Prompt As Label = FindControl(Of Label)(Screen, "lblAcknowledgeMessage")
            Dim Output As Label = FindControl(Of Label)(Screen, "lblOutputField")
            Dim Levels As ComboBox = FindControl(Of ComboBox)(Screen, "cboSelection")
            Dim NextButton As Button = FindControl(Of Button)(Screen, "cmdNext")
            ' Start, then Next to step past the opening prompt to the choice of the level.
            Click(Screen, "cmdStart")
            Click(Screen, "cmdNext")
            Assert.True(WaitFor(Function() Prompt.Text = "Choose the analog output level.", 5000), Prompt.Text)
            Levels.SelectedIndex = 1        ' 20 mA
            Click(Screen, "cmdNext")
            ' The device refuses command 40: the wizard shows its response and goes the abort path.
            Assert.True(WaitFor(Function() Prompt.Text = "Response code of command 40" AndAlso NextButton.Visible, 20000), Prompt.Text & " / " & Output.Text)
            Assert.Equal("7 - In write protect mode", Output.Text)
            ' The refused write left the device's fixed level unchanged.
            Assert.Equal(0.0F, CSng(Online.Device.GetValue("Cmd040_FixedPVCurrentLevel")))
            Click(Screen, "cmdNext")
            Assert.True(WaitFor(Function() Prompt.Text = "The loop may be returned to automatic control." AndAlso NextButton.Visible, 10000), Prompt.Text)
            Click(Screen, "cmdNext")
            ' The abort path ends here, where Retry is offered.
            Assert.Equal("The method has ended. Retry it or finish.", Prompt.Text)
            ' Once the device takes writes, a new run fixes its loop current and restores it.
            Online.Device.SetValue("WRITE_PROTECT", 0)
            ' Retry reruns the method on the same screen, so the labels and combo box found above
            ' still apply.
            Click(Screen, "cmdRetry")
            Click(Screen, "cmdNext")
            Assert.True(WaitFor(Function() Prompt.Text = "Choose the analog output level.", 5000), Prompt.Text)
            Levels.SelectedIndex = 1        ' 20 mA
            Click(Screen, "cmdNext")
            ' The device's stored level shows that command 40 went through; the prompt is checked
            ' after it.
            Assert.True(WaitFor(Function() CSng(Online.Device.GetValue("Cmd040_FixedPVCurrentLevel")) = 20, 20000), Prompt.Text)
            Assert.True(WaitFor(Function() Prompt.Text = "The field device output is fixed at 20 mA.", 5000), Prompt.Text)
            Click(Screen, "cmdNext")        ' back to the choice of the level
            Levels.SelectedIndex = 3        ' end: leave the fixed current mode
            Click(Screen, "cmdNext")
            ' Ending the loop test writes level 0 back, which leaves the fixed current mode.
            Assert.True(WaitFor(Function() CSng(Online.Device.GetValue("Cmd040_FixedPVCurrentLevel")) = 0, 20000), Prompt.Text)
            Assert.True(WaitFor(Function() Prompt.Text = "The loop may be returned to automatic control.", 10000), Prompt.Text)
        End Using
    End Sub

End Class
