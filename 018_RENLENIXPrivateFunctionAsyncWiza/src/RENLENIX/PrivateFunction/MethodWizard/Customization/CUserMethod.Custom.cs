using System;
using System.Windows.Forms;
using RENLENIX.PrivateFunction.AsyncWizard;

namespace RENLENIX.PrivateFunction.MethodWizard.Customization
{
	/// <summary>
	/// CUserMethod implements a certain number of user methods functions
	/// identified by an index.
	/// Each user function consists of a certain number of steps implemented
	/// as case statements in a switch over the current step.
	/// The user functions can be activated by the Dialog Manager
	/// depending on which function is selected by the user.
	/// </summary>
	[CLSCompliant(true)]
	public class CUserMethod : IUserMethod
	{
		#region IUserMethod Members

		private Boolean bFixedCurrentSet = false;

		public string GetFunctionTitle(int aFunctionId, MethodEnvironment aMethodEnv)
		{
			switch (aFunctionId)
			{
				case 1:
					return aMethodEnv.MethodDataModel.GetDictionaryText("Method_Titel_LoopTest");
				// "Perform Analog Output Loop Test Function ("
				case 2:
					return aMethodEnv.MethodDataModel.GetDictionaryText("Method_Titel_AbortingReturnToNormal");
				//Performing Aborting Return to Normal
				case 3:
					return aMethodEnv.MethodDataModel.GetDictionaryText("Method_Titel_DACTrim");
				//"Perform Analog Output Trim DAC Values Function ("
				case 4:
					return aMethodEnv.MethodDataModel.GetDictionaryText("Method_Titel_ZeroTrim");
				//"Perform Analog Output Zero Trim Function ("
				case 5:
					return aMethodEnv.MethodDataModel.GetDictionaryText("Method_Titel_ScaledDACTrim");
				//"Perform Analog Output Scaled D/A Trim Function ("
				case 6:
					return aMethodEnv.MethodDataModel.GetDictionaryText("Method_Titel_AppliedRerange");
				//"Perform Analog Output Apply Rerange Values Function ("
				default:
					return string.Empty;
			}
		}


		// This will give the function a meaningful name
		// since the name that is shown from GetFunctionTitle has spaces in it.
		public string GetMethodName(int aFunctionId)
		{
			switch (aFunctionId)
			{
				case 1:
					return "Method_loop_test";
				//Perform Analog Output Loop Test Function
				case 2:
					return "Method_return_to_normal";
				//Perform Analog Output Loop Test Abort Return to Normal
				case 3:
					return "Method_DAC_Trim";
				//Performing Analog Output Trim DAC Values Function
				case 4:
					return "Method_Zero_Trim";
				//Perform Analog Output Zero Trim Function
				case 5:
					return "Method_Scaled_DAC_Trim";
				//Perform Analog Output Scaled D/A Trim Function
				case 6:
					return "Method_Applied_Rerange";
				//Perform Analog Output Apply Rerange Values Function
				default:
					return string.Empty;
			}
		}
        #region Loop Test
        public void Method_loop_test(int aStep, MethodEnvironment aMethodEnv)
		{
			string AckMessageText = string.Empty;
			string MessageText = string.Empty;

			int selectedAnswer = 0; // Answer value from the question screen
			byte[] cmd_status = new byte[3];
			byte[] more_data_status = null;
			byte[] more_data_info = null;

			switch (aStep)
			{
				case 1:
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_RemoveLoopFromAuto", ref AckMessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(AckMessageText);
					break;
				case 2:
					aMethodEnv.HCFDDBuiltin.add_abort_method("Method_return_to_normal");
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_RESPONSE_CODES();
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_RESPONSE_CODES();
					aMethodEnv.MethodNavigation.GoStep();
					break;
				case 3:
					// "Field Device Output should be set to either the 4 mA or 20 mA output current level "
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_ChooseAnalogOutputLevel", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("CboItems_4_20_other_end", ref AckMessageText, 60);
					aMethodEnv.HCFDDBuiltin.SELECT_FROM_LIST_asyncstart(MessageText, AckMessageText);
					break;
				case 4:
					//Get the result of the last question
					selectedAnswer = aMethodEnv.HCFDDBuiltin.SELECT_FROM_LIST_asyncend();
					switch (selectedAnswer)
					{
						case 0: //"4mA"
							aMethodEnv.HCFDDBuiltin.assign_float("Cmd040_FixedPVCurrentLevel", 4.0f);
							aMethodEnv.MethodNavigation.GoStep(6);
							break;
						case 1: //"20mA"
							aMethodEnv.HCFDDBuiltin.assign_float("Cmd040_FixedPVCurrentLevel", 20.0f);
							aMethodEnv.MethodNavigation.GoStep(6);
							break;
						case 2: //"other"
							//Output Test value
							aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_LoopOutput", ref MessageText, 60);
							aMethodEnv.HCFDDBuiltin.GET_DEV_VAR_VALUE_asyncstart(MessageText, "Cmd040_FixedPVCurrentLevel");
							break;
						default:
							//abort
							aMethodEnv.HCFDDBuiltin.process_abort_async();
							break;
					}
					break;
				case 5:
					// setting outpt level
					aMethodEnv.HCFDDBuiltin.GET_DEV_VAR_VALUE_asyncend("Cmd040_FixedPVCurrentLevel");
					aMethodEnv.MethodNavigation.GoStep(6);
					break;
				case 6:
					// send to the device
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncstart("Cmd040_FixedPVCurrentLevel", true);
					break;
				case 7:
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncend("Cmd040_FixedPVCurrentLevel", ref cmd_status, ref more_data_status, ref more_data_info);

					switch (cmd_status[0])
					{
						case 0:
							if (!bFixedCurrentSet)
							{
								aMethodEnv.HCFDDBuiltin.remove_abort_method("Method_return_to_normal");
								aMethodEnv.HCFDDBuiltin.add_abort_method("Method_leave_fixed_current_mode");
								bFixedCurrentSet = true;
							}
							// Screen: Field device output is fixed at the (@1) value.
							aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_FldDevOtptFixed", ref MessageText, 60);
							aMethodEnv.HCFDDBuiltin.acknowledge_async(MessageText, new string[] { "Cmd040_FixedPVCurrentLevel" });
							aMethodEnv.MethodNavigation.SetNextStep(3);
							break;
						default:
							aMethodEnv.HCFDDBuiltin.display_response_status_async(40, cmd_status[0]);
							if ((cmd_status[0] == 3) || (cmd_status[0] == 4))
							{
								aMethodEnv.MethodNavigation.SetNextStep(3);
							}
							else
							{
								aMethodEnv.MethodNavigation.SetNextSubFlow("SubFlow_Delay_Abort", new object[0]);
							}
							break;
					}
					break;
			}
		}

        #endregion
        #region Zero Trim
        public void Method_Zero_Trim(int aStep, MethodEnvironment aMethodEnv)
		{
			string MessageText = string.Empty;
			string MessageTextZero = string.Empty;
			byte[] cmd_status = new byte[3];
			byte[] more_data_status = null;
			byte[] more_data_info = null;

			int selectedAnswer;

			switch (aStep)
			{
				case 1:
					//if connected to the loop, ensure that the loop is removed  
					//from the automatic control of the system
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_RESPONSE_CODES();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_RESPONSE_CODES();
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_RemoveLoopFromAuto", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
					break;
				case 2:
					// Adding Abort Method 
					aMethodEnv.HCFDDBuiltin.add_abort_method("Method_return_to_normal");
					//  Input value changes, effecting sensor calibaration
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_ThisWillAffectSensorCal", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
					break;
				case 3:
					// "Apply ZERO input to the device.";
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_Apply_0_InputToSensor", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
					break;
				case 4:
					//tell the user to wait for stabilization
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_SensorInputStabilizing", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.DELAY_async(3, MessageText);
					break;
				case 5:
					// Getting the 0 map captured value
					aMethodEnv.HCFDDBuiltin.GET_DEV_VAR_VALUE_asyncend("Cmd043_SetPVZero");
					aMethodEnv.MethodNavigation.GoStep(6);
					break;
				case 6:
					// Send out the zero command
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncstart("Cmd043_SetPVZero", true);
					break;
				case 7:
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncend("Cmd043_SetPVZero", ref cmd_status, ref more_data_status, ref more_data_info);
					if (cmd_status[0] != 0)
					{
						//"Apply 0 input.  Sensor zero failed";
						aMethodEnv.HCFDDBuiltin.display_response_status_async(43, cmd_status[0]);
						if ((cmd_status[0] == 9) || (cmd_status[0] == 10))
						{
							aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_ZeroTheInputAndTryAgain", ref MessageText, 60);
							aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
							// "Zero the input and try again?"
							aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_ChooseYesNo", ref MessageText, 60);
							aMethodEnv.HCFDDBuiltin.get_dictionary_string("CboItems_yes_no", ref MessageTextZero, 60);
							aMethodEnv.HCFDDBuiltin.SELECT_FROM_LIST_asyncstart(MessageText, MessageTextZero);
						}
						else
						{
							//Error Occurred: Do you want to continue..
							aMethodEnv.MethodNavigation.SetNextSubFlow("SubFlow_Delay_Abort", new object[0]);

						}
					}
					else
					{
						//"Sensor Zero Successful";
						aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_SensorZeroSucceeded", ref MessageText, 60);
						aMethodEnv.HCFDDBuiltin.DELAY_async(3, MessageText);
						aMethodEnv.MethodNavigation.SetNextStep(9);
					}
					break;
				case 8:
					//"Apply 0 input.  Sensor zero failed - Invalid Selection";
					selectedAnswer = aMethodEnv.HCFDDBuiltin.SELECT_FROM_LIST_asyncend();
					switch (selectedAnswer)
					{
						case 0: //"yes"
							aMethodEnv.MethodNavigation.GoStep(3);
							break;
						case 1:
							aMethodEnv.HCFDDBuiltin.process_abort_async();
							break;
						default:
							aMethodEnv.HCFDDBuiltin.process_abort_async();
							break;
					}
					break;
				case 9:
					aMethodEnv.HCFDDBuiltin.process_abort_async();
					break;
			}
		}
        #endregion
		#region Applied Rerange
		public void Method_Applied_Rerange(int aStep, MethodEnvironment aMethodEnv)
		{
			switch (aStep)
			{
				case 1:
					break;
				case 2:
					break;
				case 3:
					break;
				case 4:
					break;
				case 5:
					break;
				case 6:
					break;
				case 7:
					break;
				case 8:
					break;
				case 9:
					break;
			}
		}
		#endregion
        #region DAC Trim
        public void Method_DAC_Trim(int aStep, MethodEnvironment aMethodEnv)
		{
			string MessageText = string.Empty;
			string MessageTextYesNo = string.Empty;
			byte[] cmd_status = new byte[3];
			byte[] more_data_status = null;
			byte[] more_data_info = null;

			int selectedAnswer; //answer from teh Yes or No question

			switch (aStep)
			{
				case 1:
					//if connected to the loop, the loop must be removed from auto
					//Wait for ACK only

					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_RemoveLoopFromAuto", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
					break;
				case 2:
					//"connect to refference meter at analog output terminal"
					//Wait for ACK only
					aMethodEnv.HCFDDBuiltin.add_abort_method("Method_return_to_normal");

					aMethodEnv.HCFDDBuiltin.get_dictionary_string("connect_reference_meter", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
					break;
				case 3:
					//"One moment while the field device is placed into fixed current mode to
					// start the DAC trim"
					// Wait for ACK only
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_RESPONSE_CODES();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_RESPONSE_CODES();

					aMethodEnv.HCFDDBuiltin.get_dictionary_string("setting_fld_dev_4_ma", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
					break;
				case 4:
					//"Set Fixed Current value to 4 mA
					aMethodEnv.HCFDDBuiltin.assign_float("Cmd040_FixedPVCurrentLevel", 4.0f);
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncstart("Cmd040_FixedPVCurrentLevel", true);
					break;
				case 5:
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncend("Cmd040_FixedPVCurrentLevel", ref cmd_status, ref more_data_status, ref more_data_info);
					if (cmd_status[0] == 0)
					{
						aMethodEnv.HCFDDBuiltin.remove_abort_method("Method_return_to_normal");
						aMethodEnv.HCFDDBuiltin.add_abort_method("Method_leave_fixed_current_mode");
						aMethodEnv.MethodNavigation.GoStep(6);
					}
					else
					{
						//Otherwise, abort
						aMethodEnv.MethodNavigation.GoSubFlow("SubFlow_DispRespCode_Delay_Abort", new object[] { (byte)40, "Cmd040_FixedPVCurrentLevel" });


					}
					break;
				case 6:
					//"Enter the value from the meter into the left window. Click OK ro go on";
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("enter_meter_value", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.GET_DEV_VAR_VALUE_asyncstart(MessageText, "Cmd045_MeasuredCurrentLevelZero");
					break;
				case 7:
					// "Send the measured 4 mA value to device.";
					aMethodEnv.HCFDDBuiltin.GET_DEV_VAR_VALUE_asyncend("Cmd045_MeasuredCurrentLevelZero");
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncstart("Cmd045_MeasuredCurrentLevelZero", true);
					break;
				case 8:
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncend("Cmd045_MeasuredCurrentLevelZero", ref cmd_status, ref more_data_status, ref more_data_info);
					if (cmd_status[0] == 3 || cmd_status[0] == 4)
					{
						//Data Out of Renage
						aMethodEnv.HCFDDBuiltin.display_response_status_async(45, cmd_status[0]);
						aMethodEnv.MethodNavigation.SetNextStep(6);
					}
					else if (cmd_status[0] == 0) 
					{   //was the meter value equal to the meter value
						//"Does the Field Device Output (@1) mA equal the reference meter output?"
						//The data is in range
						//Ask if value is dquqak to the reference meter
						aMethodEnv.HCFDDBuiltin.get_dictionary_string("fld_dev_otpt_equal_ref_meter {0}", ref MessageText, 60);
						aMethodEnv.HCFDDBuiltin.acknowledge_async(MessageText, new string[] { "Cmd045_MeasuredCurrentLevelZero" });
						

						aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_ChooseYesNo", ref MessageText, 60);
						aMethodEnv.HCFDDBuiltin.get_dictionary_string("CboItems_yes_no", ref MessageTextYesNo, 60);
						
						aMethodEnv.HCFDDBuiltin.SELECT_FROM_LIST_asyncstart(MessageText, MessageTextYesNo);
					}
					else
					{
						//Otherwise, error
						aMethodEnv.MethodNavigation.GoSubFlow("SubFlow_DispRespCode_Delay_Abort", new object[] { (byte)45, "Cmd045_MeasuredCurrentLevelZero" });
					}
					break;
				case 9:
					//"Field Device Analog Output is at 4 mA - Invalid Selection";

					selectedAnswer = aMethodEnv.HCFDDBuiltin.SELECT_FROM_LIST_asyncend();
					switch (selectedAnswer)
					{
						case 0: //"yes"
							aMethodEnv.HCFDDBuiltin.get_dictionary_string("setting_fld_dev_20_ma", ref MessageText, 60);
							aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
							break;
						case 1: //"no"
							aMethodEnv.MethodNavigation.GoStep(6);
							break;
						default:
							aMethodEnv.MethodNavigation.GoStep(6);
							break;
					}
					break;
				case 10:
					// Current Value at 20 mA
					aMethodEnv.HCFDDBuiltin.assign_float("Cmd040_FixedPVCurrentLevel", 20.0f);
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncstart("Cmd040_FixedPVCurrentLevel", true);
					break;
				case 11:
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncend("Cmd040_FixedPVCurrentLevel", ref cmd_status, ref more_data_status, ref more_data_info);
					if (cmd_status[0] != 0)
					{
						aMethodEnv.MethodNavigation.GoSubFlow("SubFlow_DispRespCode_Delay_Abort", new object[] { (byte)40, "Cmd040_FixedPVCurrentLevel" });
					}
					else
					{
						//Jump to the next step
						aMethodEnv.MethodNavigation.GoStep(12);
					}
					break;
				case 12:
					// A/D trim at 20
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("enter_meter_value", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.GET_DEV_VAR_VALUE_asyncstart(MessageText, "Cmd046_MeasuredCurrentLevelFullScale");
					break;
				case 13:
					//Send the measured 20 mA value to device. 
					aMethodEnv.HCFDDBuiltin.GET_DEV_VAR_VALUE_asyncend("Cmd046_MeasuredCurrentLevelFullScale");
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncstart("Cmd046_MeasuredCurrentLevelFullScale", true);
					break;
				case 14:
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncend("Cmd046_MeasuredCurrentLevelFullScale", ref cmd_status, ref more_data_status, ref more_data_info);
					if (cmd_status[0] == 3 || cmd_status[0] == 4)
					{
						// data out of range
						aMethodEnv.HCFDDBuiltin.display_response_status_async(46, cmd_status[0]); // Cmd046_MeasuredCurrentLevelFullScale
						aMethodEnv.MethodNavigation.SetNextStep(12);
					}
					else if (cmd_status[0] == 0)
					{   //reading is in range
						//ask if the reading is what was connected
						//"Does the Field Device Output (@1) mA equal the reference meter output?"
						aMethodEnv.HCFDDBuiltin.get_dictionary_string("fld_dev_otpt_equal_ref_meter {0}", ref MessageText, 60);
						aMethodEnv.HCFDDBuiltin.acknowledge_async(MessageText, new string[] { "Cmd046_MeasuredCurrentLevelFullScale" });

						aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_ChooseYesNo", ref MessageText, 60);
						aMethodEnv.HCFDDBuiltin.get_dictionary_string("CboItems_yes_no", ref MessageTextYesNo, 60);

						aMethodEnv.HCFDDBuiltin.SELECT_FROM_LIST_asyncstart(MessageText, MessageTextYesNo);
					}
					else
					{
						//Otherwide it is an error
						//Abort 
						aMethodEnv.MethodNavigation.GoSubFlow("SubFlow_DispRespCode_Delay_Abort", new object[] { (byte)46, "Cmd046_MeasuredCurrentLevelFullScale" });
					}
					break;
				case 15:
					selectedAnswer = aMethodEnv.HCFDDBuiltin.SELECT_FROM_LIST_asyncend();
					switch (selectedAnswer)
					{
						case 0: //"yes" --> Abort
							aMethodEnv.HCFDDBuiltin.process_abort_async();

							break;
						case 1: //"no" --> Retry Measurement
							aMethodEnv.MethodNavigation.GoStep(12);
							break;
						default:
							aMethodEnv.MethodNavigation.GoStep(12);
							break;
					}
					break;
			}
		}
        #endregion
        #region Scaled DAC Trim
        public void Method_Scaled_DAC_Trim(int aStep, MethodEnvironment aMethodEnv)
		{
			string MessageText = string.Empty;

			switch (aStep)
			{
				case 1:
					//if connected to the loop, ensure that the loop is removed
					//from the automatic control of the system
					//Gets acknowledged
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_RESPONSE_CODES();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_RESPONSE_CODES();

					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_RemoveLoopFromAuto", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
					break;
				case 2:
					//Adding Aboirt method to the method called Method_return_to_normal
					aMethodEnv.HCFDDBuiltin.add_abort_method("Method_return_to_normal");
					aMethodEnv.MethodNavigation.GoStep();
					break;
				case 3:
					break;
				case 4:
					break;
				case 5:
					break;
				case 6:
					break;
				case 7:
					break;
				case 8:
					break;
				case 9:
					break;
				case 10:
					break;
				case 11:
					break;
				case 12:
					break;
				case 13:
					break;
				case 14:
					break;
				case 15:
					break;
				case 16:
					break;
				case 17:
					break;
				case 18:
					break;
				case 19:
					break;
				case 20:
					break;
			}
		}
		#endregion

		#region Abort Return to Normal
		public void Method_return_to_normal(int aStep, MethodEnvironment aMethodEnv)
		{
			string MessageText = string.Empty;


			switch (aStep)
			{
				case 1:
					//ACK to notify user that loop maybe returned to auto
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_LoopMayBeReturnedToAuto", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);

					break;
				case 2:
					aMethodEnv.MethodAction.CompleteFlow();
					break;
			}
		}
		#endregion
        
		#region Leave Fixed Current Mode
        public void Method_leave_fixed_current_mode(int aStep, MethodEnvironment aMethodEnv)
		{
			string MessageText = string.Empty;
			byte[] cmd_status = new byte[3];
			byte[] more_data_status = null;
			byte[] more_data_info = null;

			switch (aStep)
			{
				case 1:
					//Putting an initial value into  Cmd040_FixedPVCurrentLevel where
					//0 was before
					aMethodEnv.HCFDDBuiltin.assign_float("Cmd040_FixedPVCurrentLevel", 0);
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_RESPONSE_CODES();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_RESPONSE_CODES();
					aMethodEnv.HCFDDBuiltin.IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.HCFDDBuiltin.XMTR_IGNORE_ALL_DEVICE_STATUS();
					aMethodEnv.MethodNavigation.GoStep();
					break;
				case 2:
					//Returning Field Device Output to Original Value
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_ReturningFieldDeviceToOrginalOutput", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.DELAY_async(3, MessageText);
					break;
				case 3:
					//Send command to leave fixed current mode.
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncstart("Cmd040_FixedPVCurrentLevel", true);

					break;
				case 4:
					aMethodEnv.HCFDDBuiltin.ext_send_command_asyncend("Cmd040_FixedPVCurrentLevel", ref cmd_status, ref more_data_status, ref more_data_info);
					if (cmd_status[0] != 0) //0 means no error condition
					{
						aMethodEnv.HCFDDBuiltin.display_response_status_async(40, cmd_status[0]); // Cmd040_FixedPVCurrentLevel
						aMethodEnv.MethodNavigation.SetNextStep(2);
					}
					else //data is fine
					{
						//Tell the user loop may be returned to automatic control
						//Ack Only
						aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_LoopMayBeReturnedToAuto", ref MessageText, 60);
						aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(MessageText);
					}
					break;
				case 5:
					aMethodEnv.MethodAction.CompleteFlow();
					break;

			}
		}

		public static void SubFlow_Delay_Abort(int aStep, MethodEnvironment aMethodEnv)
		{
			//Error Occurred: Do you want to continue..
			string MessageText = string.Empty;
			switch (aStep)
			{
				case 1:
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_AbortLastError", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.DELAY_async(2, MessageText);
					break;
				case 2:
					aMethodEnv.HCFDDBuiltin.process_abort_async();
					break;
			}	
		}

		public static void SubFlow_DispRespCode_Delay_Abort(int aStep, MethodEnvironment aMethodEnv, byte cmdNumber, string parameterName)
		{
			string MessageText = string.Empty;
			byte[] cmd_status = new byte[3]; 

			switch (aStep)
			{
				case 1:
					aMethodEnv.HCFDDBuiltin.send_asyncend(parameterName, ref cmd_status);
					aMethodEnv.HCFDDBuiltin.display_response_status_async(cmdNumber, cmd_status[0]);
					break;
				case 2:
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_AbortLastError", ref MessageText, 60);
					aMethodEnv.HCFDDBuiltin.DELAY_async(3, MessageText);
					break;
				case 3:
					aMethodEnv.HCFDDBuiltin.process_abort_async();
					break;
			}
		}

        #endregion
        #endregion
    }
}
