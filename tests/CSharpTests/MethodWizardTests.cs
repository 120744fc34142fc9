/*
 * Drives the HART method wizards through their real Windows Forms controls: a wizard is built from
 * function arguments, shown in a form, stepped by clicking named buttons and checked through its
 * labels. WriteCommunication answers reads and writes through BeginInvoke on the shown form, so
 * its invokeControl is set after Show and the tests pump messages (Click, Answer, WaitFor) before
 * answers appear. Two compiled DD methods run in the dialog-based wizard, and ResponseCodeDevice
 * lets send_command be called directly to count its retries. The step wizard tests check prompts,
 * written items, parameter flags and the cancel, retry and finish buttons.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.AsyncWizard;
using RENLENIX.PrivateFunction.MethodWizard;
using RENLENIX.PrivateFunction.Mirror;
using RENLENIX.PrivateFunction.MethodWizard.Customization;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The step wizard (018): the HART methods of CUserMethod run step by step in ctl_MethodWizard,
    /// opened through its entry point on the shipped XMLData (DTMMethodWizard language table).
    /// Uses the environment and helpers of PrivateFunctionTests.cs.
    /// </summary>
    public partial class PrivateFunctionTests
    {
        #region step wizard helpers
        /// <summary>
        /// A device that takes each write and answers each read from the values it keeps (an
        /// unknown item with an error), on the GUI thread, as the frame's communication does
        /// through its invoke control.
        /// </summary>
        private class WriteCommunication : ICommunication
        {
            /// <summary>
            /// Each write as "item=value", added in call order before its answer is queued, so the
            /// list is complete as soon as the click that caused the write returns.
            /// </summary>
            public readonly List<string> Writes = new List<string>();
            /// <summary>
            /// Reads answer from here, and each write also stores its value here, so a later read
            /// of the same item returns what was written.
            /// </summary>
            public readonly Dictionary<string, string> Values = new Dictionary<string, string>();
            /// <summary>
            /// Response code put on every write answer; zero unless a test sets it, as the second
            /// run with 16 does.
            /// </summary>
            public int WriteResponseCode;
            /// <summary>
            /// These events are raised only from delegates queued with BeginInvoke, so handlers run
            /// on the thread that owns invokeControl.
            /// </summary>
            public event CommunicationResultEventHandler ErrorAsyncEvent;
            public event ReadResultEventHandler ReadAsyncEvent;
            public event CommunicationResultEventHandler WriteAsyncEvent;
            public void abortAllAsync() { }
            public Control invokeControl { get; set; }
            public bool openConnection(TValidateType anValidate) { return true; }
            public void closeConnection() { }
            /// <summary>
            /// Answers later, not inside the call: the kept value with status 0, or for an unknown
            /// item the value "0" with status 1.
            /// </summary>
            public void readAsync(string a_strItem)
            {
                invokeControl.BeginInvoke(new MethodInvoker(delegate
                {
                    string value;
                    if (Values.TryGetValue(a_strItem, out value))
                        ReadAsyncEvent(new ReadItem(a_strItem, value, 0));
                    else
                        ErrorAsyncEvent(new ReadItem(a_strItem, "0", 1));
                }));
            }
            /// <summary>
            /// The other read and group overloads and the whole-device operations do nothing and
            /// raise no event.
            /// </summary>
            public void readAsync(string[] p, string[] v, string a_strItem) { }
            public void readAsyncGroup(string[] a_strItems) { }
            public void readAsyncGroup(string[] p, string[] v, string[] a_strItems) { }
            public void writeAsync(string a_strItem, string a_strValue)
            {
                Writes.Add(a_strItem + "=" + a_strValue);
                Values[a_strItem] = a_strValue;
                // invokeControl must be set before the first read or write; the tests assign it
                // right after showing the form, once its handle exists for BeginInvoke.
                invokeControl.BeginInvoke(new MethodInvoker(delegate
                {
                    // The handler is copied before the null check, so a write with no subscriber
                    // is simply not answered.
                    CommunicationResultEventHandler written = WriteAsyncEvent;
                    if (written != null) written(new ReadItem(a_strItem, a_strValue, 0) { ResponseCode = new[] { WriteResponseCode } });
                }));
            }
            public void writeAsyncGroup(string[] a_strItems, string[] a_strValues) { }
            public void readCompleteDeviceAsync(ProgressDelegate a_ProgressDelegate) { }
            public void writeCompleteDeviceAsync(ProgressDelegate a_ProgressDelegate) { }
        }

        /// <summary>
        /// Arguments of the step wizard: function id, user method class, then the method's parameters.
        /// </summary>
        private static IFunctionArgument[] MethodArguments(int aFunctionId, params string[] aItems)
        {
            // The order is fixed and index-based checks depend on it: index 0 the function id, 1
            // the user method class, then one argument per item. With three items, args[3] is the
            // second item, Cmd045_MeasuredCurrentLevelZero.
            List<IFunctionArgument> args = new List<IFunctionArgument>();
            TestArgument id = new TestArgument("function", string.Empty);
            // IntValue stores the number as invariant text, so 3 becomes the value "3".
            id.IntValue = aFunctionId;
            args.Add(id);
            args.Add(new TestArgument("class", typeof(CUserMethod).AssemblyQualifiedName));
            foreach (string item in aItems)
                args.Add(DeviceValue(item, item, "0", "mA"));
            return args.ToArray();
        }

        private static void Click(Control aWizard, string aButton)
        {
            // Find returns null for an unknown name, so a mistyped button name fails here with a
            // NullReferenceException.
            Button button = Find<Button>(aWizard, aButton);
            // Checking Visible first makes a hidden button fail with its own name instead of later
            // at an unexpected prompt.
            Assert.True(button.Visible, aButton + " is not offered");
            button.PerformClick();
            // DoEvents runs what the click queued, such as a device answer sent through
            // BeginInvoke, before the caller looks at the screen.
            Application.DoEvents();
        }

        private static string Prompt(Control aWizard)
        {
            Label label = Find<Label>(aWizard, "lblAcknowledgeMessage");
            // A hidden label counts as no prompt, so a test can compare with string.Empty after
            // Finish.
            return label.Visible ? label.Text : string.Empty;
        }
        #endregion

        #region 020 HART DD methods
        /// <summary>
        /// A DD method compiled in: two prompts to acknowledge with a message between them.
        /// </summary>
        public class AcknowledgeMethod : CHDDMethod
        {
            /// <summary>
            /// Passes the four providers to the base unchanged; the tests name this class to the
            /// wizard by its assembly-qualified name.
            /// </summary>
            public AcknowledgeMethod(IProcessOperationProvider aOperation, IProcessDialogProvider aDialog,
                ICommandTable aCommands, RENLENIX.PrivateFunction.Core.CLanguageTable aLanguage)
                : base(aOperation, aDialog, aCommands, aLanguage) { }

            /// <summary>
            /// Each ACKNOWLEDGE holds the method until cmdOk; the test checks lblPrompt for each
            /// text, and after cancel and retry at the second prompt the run starts again at the
            /// first.
            /// </summary>
            protected override void ExecuteDDMethod()
            {
                ACKNOWLEDGE("first prompt");
                PUT_MESSAGE("a message");
                ACKNOWLEDGE("second prompt");
            }
        }

        /// <summary>
        /// A DD method compiled in: sends command 1 and tells whether it succeeded.
        /// </summary>
        public class SendCommandMethod : CHDDMethod
        {
            public SendCommandMethod(IProcessOperationProvider aOperation, IProcessDialogProvider aDialog,
                ICommandTable aCommands, RENLENIX.PrivateFunction.Core.CLanguageTable aLanguage)
                : base(aOperation, aDialog, aCommands, aLanguage) { }

            protected override void ExecuteDDMethod()
            {
                // The prompt text shows which branch send_command took, so the GUI test can read
                // the result from lblPrompt.
                ACKNOWLEDGE(send_command(1) == BI_SUCCESS ? "command 1 succeeded" : "command 1 failed");
            }
        }

        /// <summary>
        /// A connected device that answers each read with response code 5.
        /// </summary>
        private class ResponseCodeDevice : IProcessOperationProvider
        {
            /// <summary>
            /// Counts ReadTags calls; with two retries set, the test expects three.
            /// </summary>
            public int Reads;
            /// <summary>
            /// Every read reports Ok, so the failure the test sees comes from LastErrorCode alone.
            /// </summary>
            public eOperationResult ReadTags(IProcessOperationTag[] readTags, object[] transArgs) { Reads++; return eOperationResult.Ok; }
            public eOperationResult WriteTags(IProcessOperationTag[] writeTags) { return eOperationResult.Ok; }
            public eOperationResult ReadTagDirect(IProcessOperationTag readTag) { return eOperationResult.Ok; }
            public eOperationResult WriteTagDirect(IProcessOperationTag writeTag) { return eOperationResult.Ok; }
            public CVariantValue CallFunction(IOperationArgument functionId, IOperationArgument[] functionArgs,
                IProcessOperationTag[] setTags, IProcessOperationTag[] getTags) { return CVariantValue.Empty; }
            public bool CancelTransaction() { return true; }
            public bool IsConnected { get { return true; } }
            public CProcessTagErrorCode DeviceStatus { get { return CProcessTagErrorCode.SuccessCode; } }
            public CProcessTagErrorCode LastErrorCode
            {
                // A new response code 5 on the protocol tier each time it is asked for; with
                // retries on all response codes, the test expects send_command to repeat the read
                // and finally return -4.
                get { return new CProcessTagErrorCode(5, CProcessTagErrorCode.eTier.tProtocol, string.Empty); }
            }
        }

        /// <summary>
        /// Answers a dialog of the method as a user does, a moment after it shows: the method's
        /// thread registers its dialog order just after the buttons appear.
        /// </summary>
        private static void Answer(Control aWizard, string aButton)
        {
            // A condition that is never true turns WaitFor into a 500 ms pause that keeps pumping
            // messages, unlike Thread.Sleep, which would freeze the form the method's thread
            // updates.
            WaitFor(() => false, 500);
            Click(aWizard, aButton);
        }

        [Fact]
        public void HddMethodWizardRunsTheDialogsOfTheMethodAndOffersRetryAfterCancel()
        {
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            WriteCommunication device = new WriteCommunication();
            env.Communication = device;
            // Only the method class and an empty source; no command table arguments follow, since
            // this method sends no command.
            IFunctionArgument[] args = { new TestArgument("class", typeof(AcknowledgeMethod).AssemblyQualifiedName), new TestArgument("source", string.Empty) };
            IExternGUIControl wizard = CMethodWizardEntry.InitMethodWizard(args, env);
            Form form = Show(wizard.ExternControl);
            // Set after Show, when the form's handle exists, because WriteCommunication answers
            // through BeginInvoke on it.
            device.invokeControl = form;
            Control control = wizard.ExternControl;
            Label prompt = Find<Label>(control, "lblPrompt");
            Button next = Find<Button>(control, "cmdOk");
            try
            {
                Click(control, "cmdStart");
                // The method runs on its own thread, so the test polls for up to five seconds
                // instead of checking right after the click.
                Assert.True(WaitFor(() => next.Visible, 5000));
                Assert.Equal("first prompt", prompt.Text);

                Answer(control, "cmdOk");        // the message passes, the second prompt waits
                Assert.True(WaitFor(() => prompt.Text == "second prompt" && next.Visible, 5000), prompt.Text);

                Answer(control, "cmdCancel");
                // Cancel does not close the wizard: it waits on this prompt, and Retry starts the
                // method again from its first prompt.
                Assert.True(WaitFor(() => prompt.Text == "The method was cancelled. Retry it or finish.", 5000), prompt.Text);
                Answer(control, "cmdRetry");
                Assert.True(WaitFor(() => prompt.Text == "first prompt" && next.Visible, 5000), prompt.Text);

                Answer(control, "cmdOk");
                Assert.True(WaitFor(() => prompt.Text == "second prompt" && next.Visible, 5000), prompt.Text);
                Answer(control, "cmdOk");
                Assert.True(WaitFor(() => prompt.Text == "The method has ended. Retry it or finish.", 5000), prompt.Text);
                Answer(control, "cmdOk");        // finish
                // Finish brings back cmdStart, the state the wizard opened in.
                Assert.True(WaitFor(() => Find<Button>(control, "cmdStart").Visible, 5000));
                // TestEnvironment records every ShowMessage, so an empty list means the run raised
                // no message box.
                Assert.Empty(env.Messages);
            }
            finally
            {
                form.Close();
            }
        }

        [Fact]
        public void HddMethodSendCommandSucceedsForAnAnsweredCommandAndRetriesOnTheSetResponseCodes()
        {
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            // TestCommunication answers reads from a thread-pool thread, so this run needs no
            // invokeControl.
            TestCommunication device = new TestCommunication();
            device.Values["PV"] = "1.5";
            env.Communication = device;
            // The arguments after class and source make up the command table: "command1:r", "1"
            // and the PV device value; the same array is parsed again below.
            IFunctionArgument[] commands = { new TestArgument("", "command1:r"), new TestArgument("", "1"), DeviceValue("PV", "PV", "0", "mA") };
            IFunctionArgument[] args = { new TestArgument("class", typeof(SendCommandMethod).AssemblyQualifiedName), new TestArgument("source", string.Empty),
                commands[0], commands[1], commands[2] };
            IExternGUIControl wizard = CMethodWizardEntry.InitMethodWizard(args, env);
            Form form = Show(wizard.ExternControl);
            Control control = wizard.ExternControl;
            Label prompt = Find<Label>(control, "lblPrompt");
            try
            {
                Click(control, "cmdStart");     // command 1 reads PV, the device answers it
                Assert.True(WaitFor(() => Find<Button>(control, "cmdOk").Visible, 5000), prompt.Text);
                // PV has a kept value, so the read behind command 1 is answered and the method
                // reaches the success branch.
                Assert.Equal("command 1 succeeded", prompt.Text);
                Assert.Empty(env.Messages);
            }
            finally
            {
                form.Close();
            }

            // two retries on every response code: sent three times, then a communication error
            CCommandTable table = new CCommandTable();
            // Parses the three command arguments from index 0, outside any wizard, to build the
            // table in which send_command finds command 1.
            table.ParseArguments(commands, 0);
            ResponseCodeDevice answering5 = new ResponseCodeDevice();
            // Dialog provider and language table are left null; only SET_NUMBER_OF_RETRIES,
            // RETRY_ON_ALL_RESPONSE_CODES and send_command are called on this method.
            SendCommandMethod method = new SendCommandMethod(answering5, null, table, null);
            // One first send plus two retries: 1 + 2 = 3 reads of ResponseCodeDevice, each ending
            // with code 5.
            method.SET_NUMBER_OF_RETRIES(2);
            method.RETRY_ON_ALL_RESPONSE_CODES();
            Assert.Equal(-4, method.send_command(1));   // BI_COMM_ERR
            Assert.Equal(3, answering5.Reads);

            // a command argument with nothing after it stays an argument
            Assert.Single(new CCommandTable().ParseArguments(new IFunctionArgument[] { new TestArgument("", "command1:r") }, 0));
        }

        [Fact]
        public void MirrorOfTheMethodsTakesTheRangeOfItsArgumentAndFailsAWriteOfAValueItsTagCannotTake()
        {
            // A readable device value 5 in mA with range 0..9; the mirror is expected to carry
            // that range onto its LEVEL tag.
            TestArgument level = DeviceValue("LEVEL", "LEVEL", "5", "mA");
            level.Range = "0..9";
            IFunctionArgument[] args = { level };
            // Started with these arguments and stopped in finally, so a failing assertion does not
            // leave the server running.
            CTransServer server = new CTransServer(null);
            Assert.True(server.Start(args));
            try
            {
                // the private function hands its arguments to the mirror, as its control does
                server.Exchange(args, false);
                CMirror mirror = (CMirror)server.Mirror;
                // The range comes back as the same text, so the tag kept the argument's bounds.
                Assert.Equal("0..9", mirror.FunctionBlock.Tags.GetTag("LEVEL").Range.ToString());

                // A tag addressed by the function key and the name LEVEL, holding the string
                // "high".
                CProcessOperationTag text = new CProcessOperationTag(CModelBase.cFunctionKey, "LEVEL");
                text.Value = new CProcessValue("high", TypeCode.String);
                // Written through the mirror's IProcessOperationProvider side, the text is
                // expected to be refused with Error.
                Assert.Equal(eOperationResult.Error, ((IProcessOperationProvider)mirror).WriteTags(new IProcessOperationTag[] { text }));
            }
            finally
            {
                server.Stop();
            }
        }
        #endregion

        #region 018 step wizard
        [Fact]
        public void DacTrimWithSeveralParametersTakesTheWriteResponseAndAsksForTheMeterValue()
        {
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            WriteCommunication device = new WriteCommunication();
            env.Communication = device;
            // Function 3 with three parameters; args[3] is the second,
            // Cmd045_MeasuredCurrentLevelZero, as MethodArguments lays them out.
            IFunctionArgument[] args = MethodArguments(3, "Cmd040_FixedPVCurrentLevel", "Cmd045_MeasuredCurrentLevelZero", "Cmd046_MeasuredCurrentLevelFullScale");
            // The step wizard entry, not the DD method wizard used above; both give an
            // IExternGUIControl whose control is shown here.
            IExternGUIControl wizard = CAsyncWizardEntry.InitMethodWizard(args, env);
            Form form = Show(wizard.ExternControl);
            device.invokeControl = form;
            Control control = wizard.ExternControl;
            try
            {
                // Each Click pumps messages once, so steps without device traffic are checked at
                // once; only the write answer needs WaitFor.
                Click(control, "cmdStart");
                Click(control, "cmdNext");
                Assert.Equal("Connect a reference meter to the analog output.", Prompt(control));
                Click(control, "cmdNext");
                Click(control, "cmdNext");      // fixed current of 4 mA written, its response awaited
                Assert.True(WaitFor(() => Prompt(control) == "Enter the value read on the meter.", 5000), Prompt(control));
                // writeAsync records synchronously, so by the time the meter prompt shows the list
                // holds every write of the run.
                Assert.Equal(new[] { "Cmd040_FixedPVCurrentLevel=4" }, device.Writes);
                // Masking with visible and locked and expecting only visible means the second
                // parameter is shown and not locked at this step.
                Assert.Equal(TTreeItemFlags.tiVisible, args[3].TreeItemFlags & (TTreeItemFlags.tiVisible | TTreeItemFlags.tiLocked));
                Assert.Empty(env.Messages);
            }
            finally
            {
                form.Close();
            }

            // the device refuses the fixed current with response code 16: the method shows that code
            device = new WriteCommunication();
            device.WriteResponseCode = 16;
            env.Communication = device;
            // MethodArguments builds a fresh array; flags set on the first array stay with the
            // first wizard.
            wizard = CAsyncWizardEntry.InitMethodWizard(MethodArguments(3, "Cmd040_FixedPVCurrentLevel", "Cmd045_MeasuredCurrentLevelZero", "Cmd046_MeasuredCurrentLevelFullScale"), env);
            form = Show(wizard.ExternControl);
            device.invokeControl = form;
            control = wizard.ExternControl;
            try
            {
                Click(control, "cmdStart");
                Click(control, "cmdNext");
                Click(control, "cmdNext");
                Click(control, "cmdNext");
                Label output = Find<Label>(control, "lblOutputField");
                // The output label is expected to start with the code and a separator, "16 - ",
                // followed by text not checked here.
                Assert.True(WaitFor(() => output.Visible && output.Text.StartsWith("16 - "), 5000), output.Text);
                Assert.Empty(env.Messages);
            }
            finally
            {
                form.Close();
            }
        }

        [Fact]
        public void StepWizardCancelEndsTheMethodAndRetryStartsItAgain()
        {
            TestEnvironment env = new TestEnvironment(ShippedAppPath());
            WriteCommunication device = new WriteCommunication();
            env.Communication = device;
            IExternGUIControl wizard = CAsyncWizardEntry.InitMethodWizard(MethodArguments(1, "Cmd040_FixedPVCurrentLevel"), env);
            Form form = Show(wizard.ExternControl);
            device.invokeControl = form;
            Control control = wizard.ExternControl;
            try
            {
                Assert.False(Find<Button>(control, "cmdNext").Visible);
                Click(control, "cmdStart");
                Assert.False(Find<Button>(control, "cmdStart").Visible);

                Click(control, "cmdCancel");
                // Cancelling before any step ends the method straight away, and the Writes check
                // below confirms nothing reached the device.
                Assert.Equal("The method has ended. Retry it or finish.", Prompt(control));
                Assert.False(Find<Button>(control, "cmdCancel").Visible);
                Assert.False(Find<Button>(control, "cmdNext").Visible);
                Assert.Empty(device.Writes);

                Click(control, "cmdRetry");
                // Retry starts the method again at its first prompt and offers Cancel in place of
                // Retry.
                Assert.Equal("Remove the loop from automatic control.", Prompt(control));
                Assert.False(Find<Button>(control, "cmdRetry").Visible);
                Assert.True(Find<Button>(control, "cmdCancel").Visible);

                Click(control, "cmdNext");
                Click(control, "cmdCancel");    // once the abort method is registered it runs on cancel
                // The abort method's prompt is shown instead of the end prompt; one more Next ends
                // the method.
                Assert.Equal("The loop may be returned to automatic control.", Prompt(control));
                Click(control, "cmdNext");
                Assert.Equal("The method has ended. Retry it or finish.", Prompt(control));

                // Finish clears the prompt and brings back Start, the state the wizard opened in.
                Click(control, "cmdFinish");
                Assert.Equal(string.Empty, Prompt(control));
                Assert.True(Find<Button>(control, "cmdStart").Visible);
                Assert.Empty(env.Messages);
            }
            finally
            {
                form.Close();
            }
        }
        #endregion
    }
}
