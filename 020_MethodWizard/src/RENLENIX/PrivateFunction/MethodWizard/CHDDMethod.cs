/*
 * Serves as the base class for device description methods. A subclass supplies the method body,
 * and Execute runs it in a loop that repeats while the closing dialog answers Retry. The body
 * calls the public builtins on this class. Device commands go through send_command, which applies
 * the abort and retry masks and may follow up with command 48. Device values are read and written
 * through the operation provider's GetValues and SetValues functions, and every prompt goes
 * through the dialog provider. Abort methods are registered by name and run by process_abort,
 * which then throws a CProcessOperationException that Execute catches; name lookups only work
 * after Execute has stored the method arguments.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Text.RegularExpressions;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.ProcessModel;
using RENLENIX.PrivateFunction.Mirror;

namespace RENLENIX.PrivateFunction.MethodWizard
{
	/// <summary>
	/// Base class for device description methods providing the builtin functions
	/// used by the method implementations.
	/// </summary>
	public abstract class CHDDMethod : IHCFDDBuiltin, IHCFDDAbortMethods, IEmbeddedVariables
	{
		/// <summary>
		/// Layout of the caller's cmd_status array: byte 0 is the response code, byte 1 the
		/// communication status and byte 2 the device status. send_command fills it only when the
		/// array has at least STATUS_SIZE bytes.
		/// </summary>
		protected const int STATUS_SIZE = 3;
		protected const int STATUS_RESPONSE_CODE = 0;
		protected const int STATUS_COMM_STATUS = 1;
		protected const int STATUS_DEVICE_STATUS = 2;
		/// <summary>
		/// SUCCESS, TRUE and FALSE are the integer results of the value helpers, while the BI_
		/// codes are the results of the command and dialog builtins.
		/// </summary>
		protected const int SUCCESS = 1;
		protected const int TRUE = 1;
		protected const int FALSE = 0;
		protected const int BI_SUCCESS = 1;
		protected const int BI_ERROR = -1;
		protected const int BI_ABORT = -2;
		protected const int BI_NO_DEVICE = -3;
		protected const int BI_COMM_ERR = -4;
		/// <summary>
		/// Device-status bit with value 16 (0x10). When it is passed as moreMask48 and the bit is
		/// set in a reply, command 48 is sent as a follow-up.
		/// </summary>
		private const byte BIT_MORE_STATUS_AVAILABLE = 16;
		/// <summary>
		/// Keys for texts. They are either resolved here through GetDictionaryString or passed as
		/// prompts for the dialog provider to resolve.
		/// </summary>
		protected const string remove_loop_from_auto = "MessageText_RemoveLoopFromAuto";
		protected const string abort_last_error = "MessageText_AbortLastError";
		protected const string yes_no = "CboItems_yes_no";
		protected const string connect_reference_meter = "MessageText_ConnectReferenceMeter";
		protected const string setting_fld_dev_4_ma = "MessageText_SettingFldDev4mA";
		protected const string enter_meter_value = "MessageText_EnterMeterValue";
		protected const string enter_meter_value_20_ma = "MessageText_EnterMeterValue20mA";
		protected const string setting_fld_dev_20_ma = "MessageText_SettingFldDev20mA";
		protected const string end_dialog_prompt = "MessageText_EndDialogPrompt";
		protected const string user_cancel_dialog_prompt = "MessageText_UserCancelDialogPrompt";
		protected const string response_code_for_cmd_x = "MessageText_response_code_for_cmd_x";
		protected const string connect_device = "MessageText_ConnectDevice";
		protected const string communication_error = "BitListItems_communication_error";
		protected const string communication_error_desc = "MessageText_BitList_CommunicationError";
		protected const string device_status = "BitListItems_device_status";
		protected const string device_status_desc = "MessageText_BitList_DeviceStatus";
		/// <summary>
		/// Names under which the constructor enters the two built-in abort methods in
		/// m_AbortMethodTable; add_abort_method and remove_abort_method take these names.
		/// </summary>
		protected const string return_to_normal = "return_to_normal";
		protected const string leave_fixed_current_mode = "leave_fixed_current_mode";
		public const string loop_may_be_returned_to_auto = "MessageText_LoopMayBeReturnedToAuto";
		public const string return_fld_dev_to_orig_otpt = "MessageText_ReturningFieldDeviceToOrginalOutput";

		/// <summary>
		/// Delegate type of a registered abort method
		/// </summary>
		public delegate void AbortMethodDelegate();

		/// <summary>
		/// Static, so it is shared by every instance, yet each constructor replaces it with a new
		/// table. Its delegates are bound to whichever instance built it, which is why
		/// BindAbortMethod rebinds them to the calling instance.
		/// </summary>
		protected static Hashtable m_AbortMethodTable = null;

		protected IProcessOperationProvider m_OperationProvider = null;
		protected IProcessDialogProvider m_DialogProvider = null;
		/// <summary>
		/// Set only by Execute. Before that it is null, so name lookups, VARID and GetArgument
		/// require a running Execute.
		/// </summary>
		private CParameterArgument[] m_MethodArguments = null;
		private ICommandTable m_CommandTable = null;
		private RENLENIX.PrivateFunction.Core.CLanguageTable m_LanguageTable = null;
		/// <summary>
		/// Extra attempts allowed after the first send when the retry mask matches. A value of 0
		/// means one transmission only.
		/// </summary>
		private int m_Retries = 0;
		/// <summary>
		/// Normal commands are checked against m_AbortMasks and m_RetryMasks, while the command-48
		/// follow-up uses the two Cmd48 mask objects.
		/// </summary>
		private CAbortMasks m_AbortMasks = null;
		private CRetryMasks m_RetryMasks = null;
		private CCmd48AbortMasks m_Cmd48AbortMasks = null;
		private CCmd48RetryMasks m_Cmd48RetryMasks = null;
		/// <summary>
		/// Buttons offered by acknowledge. acknowledge sets it to Cancel when the user cancels, so
		/// process_abort reports Cancel; process_abort then narrows it to Ok while abort methods
		/// run and restores Ok|Cancel afterwards.
		/// </summary>
		private eDialogAction m_AcknowledgeAction = eDialogAction.Ok | eDialogAction.Cancel;
		/// <summary>
		/// Re-entry guard. Abort methods call builtins such as ACKNOWLEDGE and send, which can
		/// reach process_abort again.
		/// </summary>
		private bool m_Is_process_abort_started = false;
		/// <summary>
		/// Delegates bound to this instance, in registration order, with no duplicates and at most
		/// 20 entries (enforced by add_abort_method).
		/// </summary>
		protected ArrayList m_RegisteredAbortMethods = new ArrayList();

		/// <summary>
		/// Method body of the device description method
		/// </summary>
		protected abstract void ExecuteDDMethod();

		/// <summary>
		/// Leaves the providers, tables and masks null, so only the four-argument constructor
		/// produces an instance whose builtins can run.
		/// </summary>
		protected CHDDMethod()
		{
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="operationProvider">provider for device operations</param>
		/// <param name="dialogProvider">provider for user dialogs</param>
		/// <param name="commandTable">table of device commands</param>
		/// <param name="languageTable">table of language dependent texts</param>
		public CHDDMethod(IProcessOperationProvider operationProvider, IProcessDialogProvider dialogProvider, ICommandTable commandTable, RENLENIX.PrivateFunction.Core.CLanguageTable languageTable)
		{
			m_OperationProvider = operationProvider;
			m_DialogProvider = dialogProvider;
			m_CommandTable = commandTable;
			m_LanguageTable = languageTable;
			m_AbortMasks = new CAbortMasks();
			m_RetryMasks = new CRetryMasks();
			m_Cmd48AbortMasks = new CCmd48AbortMasks();
			m_Cmd48RetryMasks = new CCmd48RetryMasks();
			// Builds a fresh static table on every construction, replacing the table used by any
			// earlier instance.
			m_AbortMethodTable = new Hashtable();
			m_AbortMethodTable.Add(return_to_normal, new AbortMethodDelegate(_return_to_normal));
			m_AbortMethodTable.Add(leave_fixed_current_mode, new AbortMethodDelegate(_leave_fixed_current_mode));
		}

		/// <summary>
		/// Runs the registered abort methods in registration order and then clears the list, so a
		/// completed abort does not run them again. If one throws, the later ones do not run and
		/// the list is not cleared; process_abort catches that exception.
		/// </summary>
		private void process_abort_inner()
		{
			foreach (AbortMethodDelegate abortMethod in m_RegisteredAbortMethods)
			{
				abortMethod.Invoke();
			}
			remove_all_abort_methods();
		}

		private eOperationResult ReadTags(IProcessOperationTag[] readTags, bool isIndexed)
		{
			// The indexed flag is handed to the provider as the only extra argument of the read.
			return m_OperationProvider.ReadTags(readTags, new object[] { isIndexed });
		}

		private eOperationResult WriteTags(IProcessOperationTag[] writeTags)
		{
			return m_OperationProvider.WriteTags(writeTags);
		}

		/// <summary>
		/// Sends one command and retries while the retry mask matches the last error code. It may
		/// abort through the abort mask and may insert a command-48 follow-up, then copies the
		/// final status into cmd_status. The result is BI_SUCCESS, or BI_COMM_ERR when the command
		/// is empty, the transfer fails or the retries run out.
		/// </summary>
		private int send_command(CCommand command, CAbortMasks abortMask, CRetryMasks retryMask, byte moreMask48, byte[] cmd_status)
		{
			// A command with no tags is rejected before any connection prompt or device access.
			if (command.Count == 0)
			{
				return BI_COMM_ERR;
			}
			// Tags are created once with empty values and reused on every attempt.
			CProcessOperationTag[] tags = new CProcessOperationTag[command.Count];
			for (int index = 0; index < command.Count; index++)
			{
				tags[index] = new CProcessOperationTag(command.GetServerKey(index), CProcessValue.Empty);
			}
			// A Cancel answer ends the whole method through Execute, which then shows the
			// user-cancel dialog. Any other answer goes on to send even if the provider is still
			// not connected.
			if (!m_OperationProvider.IsConnected)
			{
				eDialogAction action = AskForConnection();
				if (action == eDialogAction.Cancel)
				{
					throw new CProcessOperationException(action);
				}
			}
			CProcessTagErrorCode errorCode = null;
			CProcessTagErrorCode deviceStatus = null;
			int attempts = 0;
			// Example: with m_Retries at 2 and a retry mask that matches every reply, attempts
			// reaches 1, 2 and 3, so the command is transmitted three times.
			do
			{
				eOperationResult result = command.IsWrite ? WriteTags(tags) : ReadTags(tags, command.IsIndexed);
				if (result == eOperationResult.Failed)
				{
					// process_abort throws unless an abort is already under way. The return below
					// is reached only in that case, for instance when an abort method sends a
					// command.
					process_abort();
					return BI_COMM_ERR;
				}
				errorCode = m_OperationProvider.LastErrorCode;
				deviceStatus = m_OperationProvider.DeviceStatus;
				// A moreMask48 of 0 disables this check. send_command48 passes 0, so the follow-up
				// never triggers another follow-up.
				if ((deviceStatus.DeviceStatus & moreMask48) != 0)
				{
					int result48 = send_command48();
					// A failed follow-up ends this command at once, without copying status or
					// retrying.
					if (result48 != BI_SUCCESS)
					{
						return result48;
					}
				}
				// On a match process_abort throws. During an abort it returns instead, and the
				// retry loop carries on.
				if (abortMask.IsSetMask(errorCode))
				{
					process_abort();
				}
				attempts++;
			} while (attempts <= m_Retries && retryMask.IsSetMask(errorCode));

			// The status comes from the last attempt's error code. When the response is empty,
			// byte 0 keeps whatever the caller had there.
			if (cmd_status != null && cmd_status.Length >= STATUS_SIZE)
			{
				byte[] response = errorCode.CommandResponse;
				if (response.Length != 0)
				{
					cmd_status[STATUS_RESPONSE_CODE] = response[0];
				}
				cmd_status[STATUS_COMM_STATUS] = (byte)errorCode.CommunicationStatus;
				cmd_status[STATUS_DEVICE_STATUS] = (byte)errorCode.DeviceStatus;
			}
			// The exchange is triggered even when the command ends with BI_COMM_ERR because the
			// retries ran out.
			if (command.IsUpdate)
			{
				TriggerExchange(2000);
			}
			// Example: with m_Retries at 0 and a matching retry mask, attempts is 1, which is
			// greater than 0, so the result is BI_COMM_ERR even though the status was copied.
			if (attempts > m_Retries && retryMask.IsSetMask(errorCode))
			{
				return BI_COMM_ERR;
			}
			return BI_SUCCESS;
		}

		/// <summary>
		/// Looks up the command by the decimal text of its number, so 48 becomes the key "48". It
		/// shows a send_command dialog offering only Continue before sending and traces the number
		/// afterwards.
		/// </summary>
		private int send_command(int cmd_number, CAbortMasks abortMask, CRetryMasks retryMask, byte moreMask48, byte[] cmd_status)
		{
			CCommand command = m_CommandTable.GetCommand(cmd_number.ToString());
			if (command.Count == 0)
			{
				return BI_COMM_ERR;
			}
			IOperationArgument[] arguments = new IOperationArgument[1];
			arguments[0] = new COperationArgument("cmd_number", cmd_number);
			CVariantValue retValue = null;
			ShowDialog(new COperationArgument("functionId", "send_command"), arguments, ref retValue, eDialogAction.Continue);
			int result = send_command(command, abortMask, retryMask, moreMask48, cmd_status);
			CTraceLog.TraceCC(null, "Command number {0} send.", cmd_number);
			return result;
		}

		/// <summary>
		/// The follow-up uses the Cmd48 masks, disables its own more-status check and discards its
		/// status bytes.
		/// </summary>
		private int send_command48()
		{
			return send_command(48, m_Cmd48AbortMasks, m_Cmd48RetryMasks, 0, null);
		}

		/// <summary>
		/// Passes the raw byte together with the keys of its bit labels and description to the
		/// display_device_bits dialog.
		/// </summary>
		private void display_bitlist(byte bitValues, string bitLabels, string bitListDesc)
		{
			IOperationArgument[] arguments = new IOperationArgument[3];
			arguments[0] = new COperationArgument("bitValues", bitValues);
			arguments[1] = new COperationArgument("bitLabels", bitLabels);
			arguments[2] = new COperationArgument("bitlistDesc", bitListDesc);
			CVariantValue retValue = null;
			ShowDialog(new COperationArgument("functionId", "display_device_bits"), arguments, ref retValue, eDialogAction.Ok);
		}

		/// <summary>
		/// The method-argument name is replaced by the parameter's default identifier before it
		/// goes to the dialog.
		/// </summary>
		private void display_bitlist(string variable_name, int variable_value, bool displayOnlySetBits)
		{
			CParameterArgument parameter = CParameterArgument.GetParameter(m_MethodArguments, variable_name);
			IOperationArgument[] arguments = new IOperationArgument[3];
			arguments[0] = new COperationArgument("variable_name", parameter.DefaultIdentifier);
			arguments[1] = new COperationArgument("variable_value", variable_value);
			arguments[2] = new COperationArgument("display_only_set_bits", displayOnlySetBits);
			CVariantValue retValue = null;
			ShowDialog(new COperationArgument("functionId", "display_bitlist"), arguments, ref retValue, eDialogAction.Ok);
		}

		/// <summary>
		/// Returns BI_ERROR for any answer other than Ok. When direct is false, Synchronize reads
		/// the device value and writes it back to every tag of the parameter; both public callers
		/// pass false.
		/// </summary>
		protected int GetDevVarValue(string prompt, int[] global_var_ids, string device_var_name, bool direct)
		{
			CParameterArgument parameter = CParameterArgument.GetParameter(m_MethodArguments, device_var_name);
			IOperationArgument[] arguments = new IOperationArgument[4];
			arguments[0] = new COperationArgument("prompt", prompt);
			arguments[1] = new COperationArgument("global_var_ids", global_var_ids);
			arguments[2] = new COperationArgument("device_var_name", parameter.DefaultIdentifier);
			arguments[3] = new COperationArgument("direct", direct);
			CVariantValue retValue = null;
			eDialogAction action = ShowDialog(new COperationArgument("functionId", "get_dev_var_value"), arguments, ref retValue, eDialogAction.Ok);
			if (action != eDialogAction.Ok)
			{
				return BI_ERROR;
			}
			if (!direct)
			{
				Synchronize(parameter);
			}
			return BI_SUCCESS;
		}

		/// <summary>
		/// local_var_name is both the text shown and the text returned. It returns BI_ERROR when
		/// the answer is not Ok or the dialog result cannot be read as a string.
		/// </summary>
		protected int GetLocalVarValue(string prompt, int[] global_var_ids, ref string local_var_name)
		{
			IOperationArgument[] arguments = new IOperationArgument[3];
			arguments[0] = new COperationArgument("prompt", prompt);
			arguments[1] = new COperationArgument("global_var_ids", global_var_ids);
			arguments[2] = new COperationArgument("local_var", local_var_name);
			CVariantValue retValue = null;
			eDialogAction action = ShowDialog(new COperationArgument("functionId", "get_local_var_value"), arguments, ref retValue, eDialogAction.Ok);
			if (action != eDialogAction.Ok)
			{
				return BI_ERROR;
			}
			if (!retValue.GetValue(ref local_var_name))
			{
				return BI_ERROR;
			}
			return BI_SUCCESS;
		}

		protected int GetValues(IProcessOperationTag[] getTags)
		{
			// TRUE only when the provider's result compares equal to CVariantValue.True; any other
			// result, including null, gives FALSE.
			CVariantValue result = m_OperationProvider.CallFunction(new COperationArgument("functionId", "GetValues"), null, null, getTags);
			if (!(result == CVariantValue.True))
			{
				return FALSE;
			}
			return TRUE;
		}

		/// <summary>
		/// Reads a single tag named by the parameter's default identifier, then takes the value the
		/// provider left in that tag.
		/// </summary>
		protected int GetValue(CParameterArgument paramArg, ref CProcessValue prcValue)
		{
			string identifier = paramArg.DefaultIdentifier;
			IProcessOperationTag tag = new CProcessOperationTag(identifier);
			IProcessOperationTag[] tags = new IProcessOperationTag[1];
			tags[0] = tag;
			if (GetValues(tags) == FALSE)
			{
				return FALSE;
			}
			prcValue = tag.Value;
			return TRUE;
		}

		/// <summary>
		/// The callers seed new_value with a value of the wanted type (0d, 0 or 0L) before calling.
		/// It returns FALSE when the read fails or the conversion reports an invalid value.
		/// </summary>
		protected int GetValue(string device_var, ref object new_value)
		{
			CParameterArgument parameter = CParameterArgument.GetParameter(m_MethodArguments, device_var);
			CProcessValue processValue = CProcessValue.Empty;
			if (GetValue(parameter, ref processValue) == FALSE)
			{
				return FALSE;
			}
			if (((CVariantValue)processValue).GetConvertValue(ref new_value) == CVariantValue.eConvertValue.InvalidValue)
			{
				return FALSE;
			}
			return TRUE;
		}

		protected int SetValues(IProcessOperationTag[] setTags, IProcessOperationTag[] getTags)
		{
			CVariantValue result = m_OperationProvider.CallFunction(new COperationArgument("functionId", "SetValues"), null, setTags, getTags);
			if (!(result == CVariantValue.True))
			{
				return FALSE;
			}
			return TRUE;
		}

		/// <summary>
		/// Writes the same value into every operation tag of the parameter, then commits them all
		/// in one SetValues call.
		/// </summary>
		protected int SetValue(CParameterArgument paramArg, CProcessValue prcValue)
		{
			IProcessOperationTag[] tags = paramArg.OperationTags;
			for (int index = 0; index < tags.Length; index++)
			{
				tags[index].Value = prcValue;
			}
			return SetValues(tags, null);
		}

		protected int SetValue(string device_var, object new_value)
		{
			CParameterArgument parameter = CParameterArgument.GetParameter(m_MethodArguments, device_var);
			return SetValue(parameter, new CProcessValue(new_value));
		}

		/// <summary>
		/// Reads the current value and writes it back to all of the parameter's tags. It returns
		/// FALSE without writing when the read fails.
		/// </summary>
		protected int Synchronize(CParameterArgument paramArg)
		{
			CProcessValue processValue = CProcessValue.Empty;
			if (GetValue(paramArg, ref processValue) == FALSE)
			{
				return FALSE;
			}
			return SetValue(paramArg, processValue);
		}

		/// <summary>
		/// Copies rather than assigns: the destination tags are passed as the set list and the
		/// source tags as the get list of a single SetValues call.
		/// </summary>
		protected int SetValue(string destination_par_name, string source_par_name)
		{
			CParameterArgument parameter = CParameterArgument.GetParameter(m_MethodArguments, destination_par_name);
			IProcessOperationTag[] destinationTags = parameter.OperationTags;
			parameter = CParameterArgument.GetParameter(m_MethodArguments, source_par_name);
			IProcessOperationTag[] sourceTags = parameter.OperationTags;
			return SetValues(destinationTags, sourceTags);
		}

		/// <summary>
		/// Asks the provider to run its TriggerExchange function, passing wait as its only
		/// argument.
		/// </summary>
		protected void TriggerExchange(int wait)
		{
			IOperationArgument[] arguments = new IOperationArgument[1];
			arguments[0] = new COperationArgument("wait", wait);
			m_OperationProvider.CallFunction(new COperationArgument("functionId", "TriggerExchange"), arguments, null, null);
		}

		/// <summary>
		/// Without a dialog provider, nothing is shown and Continue is returned, so every prompt
		/// behaves as if it were confirmed. Titles are empty and the timeout is 0.
		/// </summary>
		protected eDialogAction ShowDialog(IOperationArgument functionId, IOperationArgument[] functionArgs, ref CVariantValue retValue, eDialogAction actionMask)
		{
			if (m_DialogProvider == null)
			{
				return eDialogAction.Continue;
			}
			return m_DialogProvider.ShowDialog(string.Empty, string.Empty, functionId, functionArgs, ref retValue, null, null, 0, actionMask);
		}

		/// <summary>
		/// Same as ShowDialog, but the provider also receives the timeout in milliseconds.
		/// </summary>
		protected eDialogAction DelayDialog(IOperationArgument functionId, IOperationArgument[] functionArgs, ref CVariantValue retValue, int milliseconds, eDialogAction actionMask)
		{
			if (m_DialogProvider == null)
			{
				return eDialogAction.Continue;
			}
			return m_DialogProvider.ShowDialog(string.Empty, string.Empty, functionId, functionArgs, ref retValue, null, null, milliseconds, actionMask);
		}

		/// <summary>
		/// langResolution is true only for EndDialog and UserCancelDialog, whose prompts are text
		/// keys; the public acknowledge builtins pass false.
		/// </summary>
		protected eDialogAction Acknowledge(string prompt, int[] global_var_ids, eDialogAction action, bool langResolution)
		{
			IOperationArgument[] arguments = new IOperationArgument[4];
			arguments[0] = new COperationArgument("prompt", prompt);
			arguments[1] = new COperationArgument("global_var_ids", global_var_ids);
			arguments[2] = new COperationArgument("langResolution", langResolution);
			CVariantValue retValue = null;
			return ShowDialog(new COperationArgument("functionId", "acknowledge"), arguments, ref retValue, action);
		}

		/// <summary>
		/// Offers Retry; Execute runs the method again when that is the answer.
		/// </summary>
		protected eDialogAction EndDialog()
		{
			return Acknowledge(end_dialog_prompt, null, eDialogAction.Retry, true);
		}

		protected eDialogAction UserCancelDialog()
		{
			return Acknowledge(user_cancel_dialog_prompt, null, eDialogAction.Retry, true);
		}

		/// <summary>
		/// Offers only Cancel; send_command treats a Cancel answer as the end of the method.
		/// </summary>
		protected eDialogAction AskForConnection()
		{
			IOperationArgument[] arguments = new IOperationArgument[1];
			arguments[0] = new COperationArgument("prompt", connect_device);
			CVariantValue retValue = null;
			return ShowDialog(new COperationArgument("functionId", "askforconnection"), arguments, ref retValue, eDialogAction.Cancel);
		}

		/// <summary>
		/// The text comes from the provider's last error code.
		/// </summary>
		protected string GetResponseCodeText(int cmd_number, int response_code)
		{
			CProcessTagErrorCode errorCode = m_OperationProvider.LastErrorCode;
			return errorCode.ErrorText;
		}

		/// <summary>
		/// Looks up the text for the key, turns escape sequences such as \n into characters,
		/// returns FALSE for an empty result and truncates when max_str_len is positive. Example: a
		/// 75-character text with max 60 keeps the first 60 characters, and max 0 keeps all 75.
		/// </summary>
		protected virtual int GetDictionaryString(string dict_string_name, int max_str_len, ref string dictString)
		{
			dictString = ((MIDETRA.DTM.Model.DataModel.CZenvitecLanguageTable)m_LanguageTable).GetRefName(dict_string_name);
			dictString = Regex.Unescape(dictString);
			if (dictString.Length == 0)
			{
				return FALSE;
			}
			if (max_str_len > 0 && dictString.Length > max_str_len)
			{
				dictString = dictString.Substring(0, max_str_len);
			}
			return TRUE;
		}

		/// <summary>
		/// Hook run after every pass of the method body, including passes ended by a caught
		/// cancellation, before the closing dialog.
		/// </summary>
		protected virtual void DDMethodExecuted()
		{
		}

		/// <summary>
		/// Creates a new method instance of the given type
		/// </summary>
		/// <returns>new method instance or null</returns>
		public static CHDDMethod Create(string classType, IProcessOperationProvider operationProvider, IProcessDialogProvider dialogProvider, ICommandTable commandTable, RENLENIX.PrivateFunction.Core.CLanguageTable languageTable)
		{
			// A null dialog provider is replaced by a CSystemTypeString naming the provider
			// interface before the constructor is resolved. Any failure, such as an unknown class
			// name, is traced and gives null instead of an exception.
			try
			{
				object dialog = dialogProvider;
				if (dialog == null)
				{
					dialog = new CSystemTypeString("LANTAVIA.Libraries.ProcessModel", "IProcessDialogProvider", "LANTAVIALibrariesProcessModel");
				}
				object[] arguments = new object[4];
				arguments[0] = operationProvider;
				arguments[1] = dialog;
				arguments[2] = commandTable;
				arguments[3] = languageTable;
				return (CHDDMethod)CDynamicConstructor.Create(Type.GetType(classType), arguments);
			}
			catch (Exception exc)
			{
				CTraceLog.TraceErrorExceptionCC(null, exc);
				return null;
			}
		}

		/// <summary>
		/// Executes the method with the given arguments
		/// </summary>
		/// <param name="ddArguments">method arguments</param>
		public void Execute(CParameterArgument[] ddArguments)
		{
			// Repeats the method body while the closing dialog answers Retry.
			eDialogAction action = eDialogAction.Continue;
			do
			{
				bool cancelled = false;
				// Clears the abort guard so a new pass can start a fresh abort.
				m_Is_process_abort_started = false;
				try
				{
					m_MethodArguments = ddArguments;
					ExecuteDDMethod();
				}
				catch (Exception exc)
				{
					CTraceLog.TraceErrorExceptionCC(null, exc);
					// Only the exact exception type is handled. Derived types and all other
					// exceptions are traced and rethrown.
					if (exc.GetType() == typeof(CProcessOperationException))
					{
						CProcessOperationException operationException = (CProcessOperationException)exc;
						action = operationException.Action;
						// An action of None leaves at once, skipping DDMethodExecuted and the
						// closing dialog.
						if (action == eDialogAction.None)
						{
							break;
						}
						// Cancel leads to the user-cancel dialog, while Continue (the usual action
						// from process_abort) leads to the normal end dialog.
						cancelled = operationException.Action == eDialogAction.Cancel;
					}
					else
					{
						throw;
					}
				}
				DDMethodExecuted();
				action = cancelled ? UserCancelDialog() : EndDialog();
			} while (action == eDialogAction.Retry);
		}

		/// <summary>
		/// Indexes outside the argument array give CParameterArgument.Empty instead of throwing.
		/// </summary>
		public CParameterArgument GetArgument(int index)
		{
			if (index < 0 || index >= m_MethodArguments.Length)
			{
				return CParameterArgument.Empty;
			}
			return m_MethodArguments[index];
		}

		/// <summary>
		/// Returns null here; subclasses may override it.
		/// </summary>
		public virtual IEmbeddedVariables LocalVariables
		{
			get { return null; }
		}

		/// <summary>
		/// Looks up a non-public instance field of the runtime type by name via reflection.
		/// Inherited private fields are not found that way. An empty name, a missing field or any
		/// reflection error gives a process value holding null.
		/// </summary>
		CProcessValue IEmbeddedVariables.GetValue(string name)
		{
			Type type = GetType();
			object value = null;
			try
			{
				if (name != string.Empty)
				{
					FieldInfo field = type.GetField(name, BindingFlags.Instance | BindingFlags.NonPublic);
					if (field != null)
					{
						value = field.GetValue(this);
					}
				}
			}
			catch (Exception exc)
			{
				CTraceLog.TraceErrorExceptionCC(null, exc);
			}
			return new CProcessValue(value);
		}

		public void abort()
		{
			CProcessTagErrorCode errorCode = m_OperationProvider.LastErrorCode;
			string errorText = errorCode.ErrorText;
			if (errorText == string.Empty)
			{
				errorText = CProcessTagErrorCode.UnknownError.ErrorText;
			}
			int maxLength = 60;
			string message = string.Empty;
			GetDictionaryString(abort_last_error, maxLength, ref message);
			ACKNOWLEDGE(message + errorText);
			process_abort();
		}

		/// <summary>
		/// Runs the abort methods once and then always throws, so the caller's flow ends and
		/// Execute takes over. When an abort is already running it returns instead, and the caller
		/// continues.
		/// </summary>
		public void process_abort()
		{
			if (m_Is_process_abort_started)
			{
				return;
			}
			m_Is_process_abort_started = true;
			eDialogAction action = eDialogAction.Continue;
			// A Cancel recorded by acknowledge becomes the Cancel action of the exception;
			// otherwise the action is Continue.
			if (m_AcknowledgeAction == eDialogAction.Cancel)
			{
				action = eDialogAction.Cancel;
			}
			// While abort methods run, their acknowledge dialogs offer only Ok, so they cannot
			// start a nested abort by cancelling.
			m_AcknowledgeAction = eDialogAction.Ok;
			try
			{
				process_abort_inner();
			}
			catch (Exception exc)
			{
				CTraceLog.TraceErrorExceptionCC(null, exc);
			}
			m_AcknowledgeAction = eDialogAction.Ok | eDialogAction.Cancel;
			m_Is_process_abort_started = false;
			throw new CProcessOperationException(action);
		}

		/// <summary>
		/// Returns FALSE when 20 methods are already registered, when the name is unknown or when
		/// that method is already registered. Freshly bound delegates compare equal when target and
		/// method match, so the duplicate check works.
		/// </summary>
		public int add_abort_method(string abort_method_name)
		{
			if (m_RegisteredAbortMethods.Count >= 20)
			{
				return FALSE;
			}
			object abortMethod = BindAbortMethod(m_AbortMethodTable[abort_method_name]);
			if (abortMethod == null || m_RegisteredAbortMethods.Contains(abortMethod))
			{
				return FALSE;
			}
			m_RegisteredAbortMethods.Add(abortMethod);
			return TRUE;
		}

		/// <summary>
		/// Rebinds the stored delegate's method to this instance, because the static table may have
		/// been built by another instance.
		/// </summary>
		private object BindAbortMethod(object abortMethod)
		{
			if (abortMethod == null)
			{
				return null;
			}
			return Delegate.CreateDelegate(typeof(AbortMethodDelegate), this, ((Delegate)abortMethod).Method);
		}

		/// <summary>
		/// Returns TRUE only when the named method was registered and has been removed.
		/// </summary>
		public int remove_abort_method(string abort_method_name)
		{
			object abortMethod = BindAbortMethod(m_AbortMethodTable[abort_method_name]);
			if (abortMethod == null)
			{
				return FALSE;
			}
			if (m_RegisteredAbortMethods.Contains(abortMethod))
			{
				m_RegisteredAbortMethods.Remove(abortMethod);
				return TRUE;
			}
			return FALSE;
		}

		public void remove_all_abort_methods()
		{
			m_RegisteredAbortMethods.Clear();
		}

		/// <summary>
		/// Applies to later send_command calls and returns the new value.
		/// </summary>
		public int SET_NUMBER_OF_RETRIES(int n)
		{
			return m_Retries = n;
		}

		/// <summary>
		/// The ABORT_ON_ builtins set bits in the abort masks for normal commands; they affect
		/// later sends only.
		/// </summary>
		public void ABORT_ON_ALL_COMM_STATUS()
		{
			m_AbortMasks.ON_ALL_COMM_STATUS();
		}

		public void ABORT_ON_ALL_DEVICE_STATUS()
		{
			m_AbortMasks.ON_ALL_DEVICE_STATUS();
		}

		public void ABORT_ON_ALL_RESPONSE_CODES()
		{
			m_AbortMasks.ON_ALL_RESPONSE_CODES();
		}

		public void ABORT_ON_COMM_ERROR()
		{
			m_AbortMasks.ON_COMM_ERROR();
		}

		public void ABORT_ON_COMM_STATUS(int comm_status)
		{
			// The int is cast to byte, keeping the low 8 bits, so 300 becomes 44.
			m_AbortMasks.ON_COMM_STATUS((byte)comm_status);
		}

		public void ABORT_ON_DEVICE_STATUS(int device_status)
		{
			m_AbortMasks.ON_DEVICE_STATUS((byte)device_status);
		}

		public void ABORT_ON_NO_DEVICE()
		{
			m_AbortMasks.ON_NO_DEVICE();
		}

		public void ABORT_ON_RESPONSE_CODE(int response_code)
		{
			m_AbortMasks.ON_RESPONSE_CODE((byte)response_code);
		}

		/// <summary>
		/// The RETRY_ON_ builtins set bits in the retry masks for normal commands, which together
		/// with m_Retries decide whether send_command repeats.
		/// </summary>
		public void RETRY_ON_ALL_COMM_STATUS()
		{
			m_RetryMasks.ON_ALL_COMM_STATUS();
		}

		public void RETRY_ON_ALL_DEVICE_STATUS()
		{
			m_RetryMasks.ON_ALL_DEVICE_STATUS();
		}

		public void RETRY_ON_ALL_RESPONSE_CODES()
		{
			m_RetryMasks.ON_ALL_RESPONSE_CODES();
		}

		public void RETRY_ON_COMM_ERROR()
		{
			m_RetryMasks.ON_COMM_ERROR();
		}

		public void RETRY_ON_COMM_STATUS(int comm_status)
		{
			m_RetryMasks.ON_COMM_STATUS((byte)comm_status);
		}

		public void RETRY_ON_DEVICE_STATUS(int device_status)
		{
			m_RetryMasks.ON_DEVICE_STATUS((byte)device_status);
		}

		public void RETRY_ON_NO_DEVICE()
		{
			m_RetryMasks.ON_NO_DEVICE();
		}

		public void RETRY_ON_RESPONSE_CODE(int response_code)
		{
			m_RetryMasks.ON_RESPONSE_CODE((byte)response_code);
		}

		/// <summary>
		/// The IGNORE_ builtins clear the condition in both the abort and the retry masks, so it
		/// neither aborts nor retries.
		/// </summary>
		public void IGNORE_ALL_COMM_STATUS()
		{
			m_AbortMasks.IGNORE_ALL_COMM_STATUS();
			m_RetryMasks.IGNORE_ALL_COMM_STATUS();
		}

		public void IGNORE_ALL_DEVICE_STATUS()
		{
			m_AbortMasks.IGNORE_ALL_DEVICE_STATUS();
			m_RetryMasks.IGNORE_ALL_DEVICE_STATUS();
		}

		public void IGNORE_ALL_RESPONSE_CODES()
		{
			m_AbortMasks.IGNORE_ALL_RESPONSE_CODES();
			m_RetryMasks.IGNORE_ALL_RESPONSE_CODES();
		}

		public void IGNORE_COMM_ERROR()
		{
			m_AbortMasks.IGNORE_COMM_ERROR();
			m_RetryMasks.IGNORE_COMM_ERROR();
		}

		public void IGNORE_COMM_STATUS(int comm_status)
		{
			m_AbortMasks.IGNORE_COMM_STATUS((byte)comm_status);
			m_RetryMasks.IGNORE_COMM_STATUS((byte)comm_status);
		}

		public void IGNORE_DEVICE_STATUS(int device_status)
		{
			m_AbortMasks.IGNORE_DEVICE_STATUS((byte)device_status);
			m_RetryMasks.IGNORE_DEVICE_STATUS((byte)device_status);
		}

		public void IGNORE_NO_DEVICE()
		{
			m_AbortMasks.IGNORE_NO_DEVICE();
			m_RetryMasks.IGNORE_NO_DEVICE();
		}

		public void IGNORE_RESPONSE_CODE(int response_code)
		{
			m_AbortMasks.IGNORE_RESPONSE_CODE((byte)response_code);
			m_RetryMasks.IGNORE_RESPONSE_CODE((byte)response_code);
		}

		/// <summary>
		/// The XMTR_ builtins configure the masks used only by the command-48 follow-up in
		/// send_command48.
		/// </summary>
		public void XMTR_ABORT_ON_ALL_COMM_STATUS()
		{
			m_Cmd48AbortMasks.ON_ALL_COMM_STATUS();
		}

		public void XMTR_ABORT_ON_ALL_DEVICE_STATUS()
		{
			m_Cmd48AbortMasks.ON_ALL_DEVICE_STATUS();
		}

		public void XMTR_ABORT_ON_ALL_RESPONSE_CODES()
		{
			m_Cmd48AbortMasks.ON_ALL_RESPONSE_CODES();
		}

		public void XMTR_ABORT_ON_COMM_ERROR()
		{
			m_Cmd48AbortMasks.ON_COMM_ERROR();
		}

		public void XMTR_ABORT_ON_COMM_STATUS(int comm_status)
		{
			m_Cmd48AbortMasks.ON_COMM_STATUS((byte)comm_status);
		}

		/// <summary>
		/// Wraps the single byte, truncated from the int, in a one-element data pattern.
		/// </summary>
		public void XMTR_ABORT_ON_DATA(int data)
		{
			m_Cmd48AbortMasks.ON_DATA(new byte[] { (byte)data });
		}

		public void XMTR_ABORT_ON_DEVICE_STATUS(int device_status)
		{
			m_Cmd48AbortMasks.ON_DEVICE_STATUS((byte)device_status);
		}

		public void XMTR_ABORT_ON_NO_DEVICE()
		{
			m_Cmd48AbortMasks.ON_NO_DEVICE();
		}

		public void XMTR_ABORT_ON_RESPONSE_CODE(int response_code)
		{
			m_Cmd48AbortMasks.ON_RESPONSE_CODE((byte)response_code);
		}

		public void XMTR_RETRY_ON_ALL_COMM_STATUS()
		{
			m_Cmd48RetryMasks.ON_ALL_COMM_STATUS();
		}

		public void XMTR_RETRY_ON_ALL_DEVICE_STATUS()
		{
			m_Cmd48RetryMasks.ON_ALL_DEVICE_STATUS();
		}

		public void XMTR_RETRY_ON_ALL_RESPONSE_CODES()
		{
			m_Cmd48RetryMasks.ON_ALL_RESPONSE_CODES();
		}

		public void XMTR_RETRY_ON_COMM_ERROR()
		{
			m_Cmd48RetryMasks.ON_COMM_ERROR();
		}

		public void XMTR_RETRY_ON_COMM_STATUS(int comm_status)
		{
			m_Cmd48RetryMasks.ON_COMM_STATUS((byte)comm_status);
		}

		public void XMTR_RETRY_ON_DATA(int data)
		{
			m_Cmd48RetryMasks.ON_DATA(new byte[] { (byte)data });
		}

		public void XMTR_RETRY_ON_DEVICE_STATUS(int device_status)
		{
			m_Cmd48RetryMasks.ON_DEVICE_STATUS((byte)device_status);
		}

		public void XMTR_RETRY_ON_NO_DEVICE()
		{
			m_Cmd48RetryMasks.ON_NO_DEVICE();
		}

		public void XMTR_RETRY_ON_RESPONSE_CODE(int response_code)
		{
			m_Cmd48RetryMasks.ON_RESPONSE_CODE((byte)response_code);
		}

		public void XMTR_IGNORE_ALL_COMM_STATUS()
		{
			m_Cmd48AbortMasks.IGNORE_ALL_COMM_STATUS();
			m_Cmd48RetryMasks.IGNORE_ALL_COMM_STATUS();
		}

		public void XMTR_IGNORE_ALL_DEVICE_STATUS()
		{
			m_Cmd48AbortMasks.IGNORE_ALL_DEVICE_STATUS();
			m_Cmd48RetryMasks.IGNORE_ALL_DEVICE_STATUS();
		}

		public void XMTR_IGNORE_ALL_RESPONSE_CODES()
		{
			m_Cmd48AbortMasks.IGNORE_ALL_RESPONSE_CODES();
			m_Cmd48RetryMasks.IGNORE_ALL_RESPONSE_CODES();
		}

		public void XMTR_IGNORE_COMM_ERROR()
		{
			m_Cmd48AbortMasks.IGNORE_COMM_ERROR();
			m_Cmd48RetryMasks.IGNORE_COMM_ERROR();
		}

		public void XMTR_IGNORE_COMM_STATUS(int comm_status)
		{
			m_Cmd48AbortMasks.IGNORE_COMM_STATUS((byte)comm_status);
			m_Cmd48RetryMasks.IGNORE_COMM_STATUS((byte)comm_status);
		}

		public void XMTR_IGNORE_DEVICE_STATUS(int device_status)
		{
			m_Cmd48AbortMasks.IGNORE_DEVICE_STATUS((byte)device_status);
			m_Cmd48RetryMasks.IGNORE_DEVICE_STATUS((byte)device_status);
		}

		public void XMTR_IGNORE_NO_DEVICE()
		{
			m_Cmd48AbortMasks.IGNORE_NO_DEVICE();
			m_Cmd48RetryMasks.IGNORE_NO_DEVICE();
		}

		public void XMTR_IGNORE_RESPONSE_CODE(int response_code)
		{
			m_Cmd48AbortMasks.IGNORE_RESPONSE_CODE((byte)response_code);
			m_Cmd48RetryMasks.IGNORE_RESPONSE_CODE((byte)response_code);
		}

		public int ACKNOWLEDGE(string prompt)
		{
			return acknowledge(prompt, null);
		}

		/// <summary>
		/// Uses the current m_AcknowledgeAction as the buttons. A Cancel answer is recorded and
		/// process_abort throws; any other answer returns BI_SUCCESS.
		/// </summary>
		public int acknowledge(string prompt, int[] global_var_ids)
		{
			eDialogAction action = Acknowledge(prompt, global_var_ids, m_AcknowledgeAction, false);
			if (action == eDialogAction.Cancel)
			{
				m_AcknowledgeAction = eDialogAction.Cancel;
				process_abort();
			}
			return BI_SUCCESS;
		}

		public void PUT_MESSAGE(string message)
		{
			put_message(message, null);
		}

		/// <summary>
		/// Offers only Continue, and the answer is ignored.
		/// </summary>
		public void put_message(string message, int[] global_var_ids)
		{
			Acknowledge(message, global_var_ids, eDialogAction.Continue, false);
		}

		/// <summary>
		/// Offers Ok together with NoWait, and the answer is ignored.
		/// </summary>
		public void display(string prompt, int[] global_var_ids)
		{
			Acknowledge(prompt, global_var_ids, eDialogAction.Ok | eDialogAction.NoWait, false);
		}

		public void DELAY(int delay_time, string prompt)
		{
			delay(delay_time, prompt, null);
		}

		/// <summary>
		/// delay_time is in seconds and is multiplied by 1000 for the dialog timeout, so 3 becomes
		/// 3000. The Cancel answer is ignored, so cancelling does not abort.
		/// </summary>
		public void delay(int delay_time, string prompt, int[] global_var_ids)
		{
			IOperationArgument[] arguments = new IOperationArgument[3];
			arguments[0] = new COperationArgument("delay_time", delay_time);
			arguments[1] = new COperationArgument("prompt", prompt);
			arguments[2] = new COperationArgument("global_var_ids", global_var_ids);
			CVariantValue retValue = null;
			DelayDialog(new COperationArgument("functionId", "delay"), arguments, ref retValue, delay_time * 1000, eDialogAction.Cancel);
		}

		/// <summary>
		/// Waits through the provider's Sleep function, with no dialog.
		/// </summary>
		public void DELAY_TIME(int delay_time)
		{
			IOperationArgument[] arguments = new IOperationArgument[1];
			arguments[0] = new COperationArgument("delay_time", delay_time);
			m_OperationProvider.CallFunction(new COperationArgument("functionId", "Sleep"), arguments, null, null);
		}

		/// <summary>
		/// Copies the status bytes but skips the command-48 follow-up, because the more-status mask
		/// is 0.
		/// </summary>
		public int send(int cmd_number, byte[] cmd_status)
		{
			return send_command(cmd_number, m_AbortMasks, m_RetryMasks, 0, cmd_status);
		}

		/// <summary>
		/// Follows up with command 48 when device-status bit 16 is set, but returns no status
		/// bytes.
		/// </summary>
		public int send_command(int cmd_number)
		{
			return send_command(cmd_number, m_AbortMasks, m_RetryMasks, BIT_MORE_STATUS_AVAILABLE, null);
		}

		public int ext_send_command(int cmd_number, byte[] cmd_status, byte[] more_data_status, byte[] more_data_info)
		{
			return 0;
		}

		public int get_more_status(byte[] more_data_status, byte[] more_data_info)
		{
			return 0;
		}

		/// <summary>
		/// The float makes a round trip through text: it is formatted and parsed with the current
		/// culture, and it is parsed even when the dialog returns BI_ERROR.
		/// </summary>
		public int GET_LOCAL_VAR_VALUE(string prompt, ref float local_var_name)
		{
			string text = local_var_name.ToString();
			int result = GetLocalVarValue(prompt, null, ref text);
			local_var_name = float.Parse(text);
			return result;
		}

		public int get_local_var_value(string prompt, int[] global_var_ids, ref float local_var_name)
		{
			string text = local_var_name.ToString();
			int result = GetLocalVarValue(prompt, global_var_ids, ref text);
			local_var_name = float.Parse(text);
			return result;
		}

		/// <summary>
		/// Passes direct as false, so an Ok answer is followed by a read and write-back of the
		/// device variable.
		/// </summary>
		public int GET_DEV_VAR_VALUE(string prompt, string device_var_name)
		{
			return GetDevVarValue(prompt, null, device_var_name, false);
		}

		public int get_dev_var_value(string prompt, int[] global_var_ids, string device_var_name)
		{
			return GetDevVarValue(prompt, global_var_ids, device_var_name, false);
		}

		public int SELECT_FROM_LIST(string prompt, string option_list)
		{
			return select_from_list(prompt, null, option_list);
		}

		/// <summary>
		/// Returns the selection read from the dialog result, or 0 when there is no provider or no
		/// result; a cancelled dialog is not reported separately.
		/// </summary>
		public int select_from_list(string prompt, int[] global_var_ids, string option_list)
		{
			IOperationArgument[] arguments = new IOperationArgument[3];
			arguments[0] = new COperationArgument("prompt", prompt);
			arguments[1] = new COperationArgument("global_var_ids", global_var_ids);
			arguments[2] = new COperationArgument("option_list", option_list);
			CVariantValue retValue = null;
			ShowDialog(new COperationArgument("functionId", "select_from_list"), arguments, ref retValue, eDialogAction.Ok);
			int selection = 0;
			if ((object)retValue != null)
			{
				retValue.GetValue(ref selection);
			}
			return selection;
		}

		public int assign_double(string device_var, double new_value)
		{
			// The cast to object selects the overload that writes this value. Without it, a string
			// argument would select the overload that copies another parameter.
			return SetValue(device_var, (object)new_value);
		}

		public int dassign(string device_var, double new_value)
		{
			return SetValue(device_var, (object)new_value);
		}

		public int assign_float(string device_var, float new_value)
		{
			return SetValue(device_var, (object)new_value);
		}

		public int fassign(string device_var, float new_value)
		{
			return SetValue(device_var, (object)new_value);
		}

		public int assign_int(string device_var, int new_value)
		{
			return SetValue(device_var, (object)new_value);
		}

		public int iassign(string device_var, int new_value)
		{
			return SetValue(device_var, (object)new_value);
		}

		/// <summary>
		/// Both strings are parameter names, so this copies the source parameter's value rather
		/// than writing literal text.
		/// </summary>
		public int assign_var(string destination_var, string source_value)
		{
			return SetValue(destination_var, source_value);
		}

		public int vassign(string device_var, string source_var)
		{
			return SetValue(device_var, source_var);
		}

		public int lassign(string device_var, int new_value)
		{
			return SetValue(device_var, (object)new_value);
		}

		/// <summary>
		/// Returns 0 when the read or the conversion fails, so a real zero cannot be told apart
		/// from a failure.
		/// </summary>
		public double float_value(string source_var_name)
		{
			object value = 0d;
			if (GetValue(source_var_name, ref value) == SUCCESS)
			{
				return (double)value;
			}
			return 0d;
		}

		public double fvar_value(string source_var_name)
		{
			return float_value(source_var_name);
		}

		/// <summary>
		/// Seeded with a boxed int, and returns 0 on failure.
		/// </summary>
		public int int_value(string source_var_name)
		{
			object value = 0;
			if (GetValue(source_var_name, ref value) == SUCCESS)
			{
				return (int)value;
			}
			return 0;
		}

		public int ivar_value(string source_var_name)
		{
			return int_value(source_var_name);
		}

		/// <summary>
		/// Reads as a 64-bit value, then keeps only the low 32 bits, so 4294967297 becomes 1.
		/// </summary>
		public int long_value(string source_var_name)
		{
			object value = 0L;
			if (GetValue(source_var_name, ref value) == SUCCESS)
			{
				return (int)Convert.ToInt64(value);
			}
			return 0;
		}

		public int lvar_value(string source_var_name)
		{
			return long_value(source_var_name);
		}

		/// <summary>
		/// Only the low 8 bits of the value are shown, against the communication-error bit labels.
		/// </summary>
		public void display_comm_status(int comm_status_value)
		{
			display_bitlist((byte)comm_status_value, communication_error, communication_error_desc);
		}

		public void display_device_status(int device_status_value)
		{
			display_bitlist((byte)device_status_value, device_status, device_status_desc);
		}

		/// <summary>
		/// The prompt is a text key, and the response text is taken from the provider's last error
		/// code.
		/// </summary>
		public void display_response_status(int cmd_number, int reponse_code_value)
		{
			string prompt = response_code_for_cmd_x;
			string responseText = GetResponseCodeText(cmd_number, reponse_code_value);
			IOperationArgument[] arguments = new IOperationArgument[4];
			arguments[0] = new COperationArgument("cmd_number", cmd_number);
			arguments[1] = new COperationArgument("reponse_code_value", reponse_code_value);
			arguments[2] = new COperationArgument("prompt", prompt);
			arguments[3] = new COperationArgument("reponse_code_text", responseText);
			CVariantValue retValue = null;
			ShowDialog(new COperationArgument("functionId", "display_response_status"), arguments, ref retValue, eDialogAction.Ok);
		}

		/// <summary>
		/// Maps the argument index to its identifier. An index out of range yields
		/// CParameterArgument.Empty, whose identifier is then used.
		/// </summary>
		public void display_xmtr_status(int xmtr_variable, int response_code_value)
		{
			string variableName = string.Empty;
			IOperationArgument argument = GetArgument(xmtr_variable);
			if (argument != null)
			{
				variableName = argument.Identifier;
			}
			display_bitlist(variableName, response_code_value, true);
		}

		public void display_xmtr_status(string xmtr_variable, int response_code_value)
		{
			display_bitlist(xmtr_variable, response_code_value, true);
		}

		/// <summary>
		/// The text is truncated only when the given length is positive and shorter than the text.
		/// </summary>
		public void rspcode_string(int cmd_number, int response_code, ref string response_string, int response_string_length)
		{
			response_string = GetResponseCodeText(cmd_number, response_code);
			if (response_string_length > 0 && response_string.Length > response_string_length)
			{
				response_string = response_string.Substring(0, response_string_length);
			}
		}

		public void get_status_code_string(string variable_name, int status_code, ref string status_string, int status_string_length)
		{
		}

		public int get_dictionary_string(string dict_string_name, ref string str, int max_str_len)
		{
			return GetDictionaryString(dict_string_name, max_str_len, ref str);
		}

		/// <summary>
		/// Gives the position of the named variable in the current method arguments.
		/// </summary>
		public int VARID(string variable_name)
		{
			return CParameterArgument.IndexOf(m_MethodArguments, variable_name);
		}

		/// <summary>
		/// Triggers an exchange with a wait of 0 and always reports BI_SUCCESS.
		/// </summary>
		public int save_values()
		{
			TriggerExchange(0);
			return BI_SUCCESS;
		}

		public void XMTR_IGNORE_DATA(byte[] data)
		{
			m_Cmd48AbortMasks.IGNORE_DATA(data);
			m_Cmd48RetryMasks.IGNORE_DATA(data);
		}

		/// <summary>
		/// Abort method registered as return_to_normal. It shows the dictionary text, capped at 60
		/// characters, in an acknowledge dialog; during an abort that dialog offers Ok only.
		/// </summary>
		public void _return_to_normal()
		{
			string message = string.Empty;
			int maxLength = 60;
			GetDictionaryString(loop_may_be_returned_to_auto, maxLength, ref message);
			ACKNOWLEDGE(message);
		}

		/// <summary>
		/// Abort method registered as leave_fixed_current_mode. It writes 0 to PV.ANALOG_VALUE,
		/// clears the response-code and device-status bits in all four masks (which stays in effect
		/// for later sends), then repeats a 3-second delay and command 40 until byte 0 of the
		/// status is 0. The status array starts as zeros and is reused. A send that returns before
		/// copying status ends the loop, while a reply with an empty response keeps the previous
		/// code and loops again.
		/// </summary>
		public void _leave_fixed_current_mode()
		{
			byte[] status = new byte[STATUS_SIZE];
			string message = string.Empty;
			int maxLength = 60;
			assign_float("PV.ANALOG_VALUE", 0f);
			IGNORE_ALL_RESPONSE_CODES();
			XMTR_IGNORE_ALL_RESPONSE_CODES();
			IGNORE_ALL_DEVICE_STATUS();
			XMTR_IGNORE_ALL_DEVICE_STATUS();
			do
			{
				GetDictionaryString(return_fld_dev_to_orig_otpt, maxLength, ref message);
				DELAY(3, message);
				send(40, status);
				if (status[STATUS_RESPONSE_CODE] != 0)
				{
					display_response_status(40, status[STATUS_RESPONSE_CODE]);
				}
			} while (status[STATUS_RESPONSE_CODE] != 0);
			GetDictionaryString(loop_may_be_returned_to_auto, maxLength, ref message);
			ACKNOWLEDGE(message);
		}
	}
}
