/*
 * Declares the device-description builtins that user method steps call through the method
 * environment, and the result codes some of them return. Calls that wait on the user or the device
 * come in pairs. The _asyncstart half begins the action, and the matching _asyncend half, called
 * in a later step, collects the outcome. The ABORT_ON, RETRY_ON and IGNORE families, with XMTR
 * variants, set how status and response codes are handled before a send. Lowercase variants take a
 * par_names array naming parameters used with the prompt.
 */
using System;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// This interface resembles the functions of HCF DD Builtin
	/// </summary>
	/// <description>
	/// The first version of the managed code interpreter
	/// only supports these HCF DD Builtins. The interface will be 
	/// complemented with other functions that are jumped by the
	/// interpreter.
	/// </description>
	public interface IHCFDDBuiltin
	{
		void abort_async();
		/// <summary>
		/// The step methods call this to end a flow, both after an error and as their last step.
		/// </summary>
		void process_abort_async();
		/// <summary>
		/// Names passed here are step method names of the user method class. Callers first add
		/// "Method_return_to_normal", then swap it for "Method_leave_fixed_current_mode" once the
		/// fixed current command succeeds.
		/// </summary>
		Boolean add_abort_method(string aMethodName);
		Boolean remove_abort_method(string aMethodName);
		void remove_all_abort_methods();
		void SET_NUMBER_OF_RETRIES(Int32 n);
		void ABORT_ON_ALL_COMM_STATUS();
		void ABORT_ON_ALL_DEVICE_STATUS();
		void ABORT_ON_ALL_RESPONSE_CODES();
		void ABORT_ON_COMM_ERROR();
		void ABORT_ON_COMM_STATUS(byte comm_status);
		void ABORT_ON_DEVICE_STATUS(byte device_status);
		void ABORT_ON_NO_DEVICE();
		void ABORT_ON_RESPONSE_CODE(byte response_code);
		void RETRY_ON_ALL_COMM_STATUS();
		void RETRY_ON_ALL_DEVICE_STATUS();
		void RETRY_ON_ALL_RESPONSE_CODES();
		void RETRY_ON_COMM_ERROR();
		void RETRY_ON_COMM_STATUS(byte comm_status);
		void RETRY_ON_DEVICE_STATUS(byte device_status);
		void RETRY_ON_NO_DEVICE();
		void RETRY_ON_RESPONSE_CODE(byte response_code);
		void IGNORE_ALL_COMM_STATUS();
		void IGNORE_ALL_DEVICE_STATUS();
		void IGNORE_ALL_RESPONSE_CODES();
		void IGNORE_COMM_ERROR();
		void IGNORE_COMM_STATUS(byte comm_status);
		void IGNORE_DEVICE_STATUS(byte device_status);
		void IGNORE_NO_DEVICE();
		void IGNORE_RESPONSE_CODE(byte response_code);
		void XMTR_ABORT_ON_ALL_COMM_STATUS();
		void XMTR_ABORT_ON_ALL_DEVICE_STATUS();
		void XMTR_ABORT_ON_ALL_RESPONSE_CODES();
		void XMTR_ABORT_ON_COMM_ERROR();
		void XMTR_ABORT_ON_COMM_STATUS(byte comm_status);
		void XMTR_ABORT_ON_DATA(byte[] data);
		void XMTR_ABORT_ON_DEVICE_STATUS(byte device_status);
		void XMTR_ABORT_ON_NO_DEVICE();
		void XMTR_ABORT_ON_RESPONSE_CODE(byte response_code);
		void XMTR_RETRY_ON_ALL_COMM_STATUS();
		void XMTR_RETRY_ON_ALL_DEVICE_STATUS();
		void XMTR_RETRY_ON_ALL_RESPONSE_CODES();
		void XMTR_RETRY_ON_COMM_ERROR();
		void XMTR_RETRY_ON_COMM_STATUS(byte comm_status);
		void XMTR_RETRY_ON_DATA(byte[] data);
		void XMTR_RETRY_ON_DEVICE_STATUS(byte device_status);
		void XMTR_RETRY_ON_NO_DEVICE();
		void XMTR_RETRY_ON_RESPONSE_CODE(byte response_code);
		void XMTR_IGNORE_ALL_COMM_STATUS();
		void XMTR_IGNORE_ALL_DEVICE_STATUS();
		void XMTR_IGNORE_ALL_RESPONSE_CODES();
		void XMTR_IGNORE_COMM_ERROR();
		void XMTR_IGNORE_COMM_STATUS(byte comm_status);
		void XMTR_IGNORE_DATA(byte[] data);
		void XMTR_IGNORE_DEVICE_STATUS(byte device_status);
		void XMTR_IGNORE_NO_DEVICE();
		void XMTR_IGNORE_RESPONSE_CODE(byte response_code);
		Boolean ACKNOWLEDGE_async(string prompt);
		Boolean acknowledge_async(string prompt, string[] par_names);
		void PUT_MESSAGE(string message);
		/// <summary>
		/// Unlike PUT_MESSAGE, this takes par_names alongside the message.
		/// </summary>
		void put_message(string message, string[] par_names);
		void display_async(string prompt, string[] par_names);
		void DELAY_async(UInt32 delay_time, string prompt);
		void delay_async(UInt32 delay_time, string prompt, string[] par_names);
		void DELAY_TIME_async(UInt32 delay_time);
		Boolean send_asyncstart(string par_name, Boolean write);
		DDBuiltinResult send_asyncend(string par_name, ref byte[] cmd_status);
		Boolean send_command_asyncstart(string par_name, Boolean write);
		DDBuiltinResult send_command_asyncend(string par_name);
		/// <summary>
		/// Callers pass write as true to send the assigned value of par_name. They then call the
		/// matching asyncend in the next step.
		/// </summary>
		Boolean ext_send_command_asyncstart(string par_name, Boolean write);
		/// <summary>
		/// Callers pass a preallocated three-byte cmd_status and null more-data arrays and read
		/// cmd_status[0]. They treat 0 as success, and for some commands they treat 3 or 4 as a cue
		/// to re-enter the value.
		/// </summary>
		DDBuiltinResult ext_send_command_asyncend(string par_name, ref byte[] cmd_status, ref byte[] more_data_status, ref byte[] more_data_info);
		Boolean get_more_status_asyncstart();
		DDBuiltinResult get_more_status_asyncend(ref byte[] more_data_status, ref byte[] more_data_info);
		void GET_LOCAL_VAR_VALUE_asyncstart(string prompt, Object local_var);
		DDBuiltinResult GET_LOCAL_VAR_VALUE_asyncend(ref Object local_var);
		void get_local_var_value_asyncstart(string prompt, string[] par_names, Object local_var);
		DDBuiltinResult get_local_var_value_asyncend(ref Object local_var);
		/// <summary>
		/// The prompt lets the user edit par_name, and GET_DEV_VAR_VALUE_asyncend in the following
		/// step takes up the entered value.
		/// </summary>
		Boolean GET_DEV_VAR_VALUE_asyncstart(string prompt, string par_name);
		DDBuiltinResult GET_DEV_VAR_VALUE_asyncend(string par_name);
		Boolean get_dev_var_value_asyncstart(string prompt, string[] par_names, string par_name);
		DDBuiltinResult get_dev_var_value_asyncend(string par_name);
		/// <summary>
		/// option_list is one string, which callers fetch from the dictionary.
		/// SELECT_FROM_LIST_asyncend then returns the chosen item as an index. Callers map 0 to the
		/// first option and treat unexpected values as abort or retry.
		/// </summary>
		void SELECT_FROM_LIST_asyncstart(string prompt, string option_list);
		Int32 SELECT_FROM_LIST_asyncend();
		void select_from_list_asyncstart(string prompt, string[] par_names, string option_list);
		Int32 select_from_list_asyncend();
		/// <summary>
		/// Long and short names are declared side by side for each assignment. For example,
		/// assign_float and fassign both take a parameter name and a float.
		/// </summary>
		Boolean assign_double(string par_name, double new_value);
		Boolean dassign(string par_name, double new_value);
		Boolean assign_float(string par_name, float new_value);
		Boolean fassign(string par_name, float new_value);
		Boolean assign_int(string par_name, int new_value);
		Boolean iassign(string par_name, int new_value);
		Boolean assign_var(string destination_par_name, string source_par_name);
		Boolean vassign(string destination_par_name, string source_par_name);
		Boolean lassign(string par_name, long new_value);
		/// <summary>
		/// Both float readers return double, not float.
		/// </summary>
		double float_value(string par_name);
		double fvar_value(string par_name);
		int int_value(string par_name);
		int ivar_value(string par_name);
		long long_value(string par_name);
		long lvar_value(string par_name);
		void display_comm_status_async(byte comm_status_value);
		void display_device_status_async(byte device_status_value);
		void display_response_status_async(byte cmd_number, byte response_code_value);
		void display_xmtr_status_async(string par_name, Int64 status_code);
		/// <summary>
		/// The string comes back through response_string, and response_string_length is passed
		/// along as its length limit.
		/// </summary>
		void rspcode_string_async(byte cmd_number, byte response_code,
			ref string response_string, Int32 response_string_length);
		void get_status_code_string_async(string par_name, Int64 status_code,
			ref string status_string, Int32 status_string_length);
		/// <summary>
		/// The text is returned through str, and callers pass 60 as max_str_len. The step methods
		/// ignore the Boolean result and use str directly.
		/// </summary>
		Boolean get_dictionary_string(string dict_string_name, ref string str, int max_str_len);
	}

	/// <summary>
	/// BI_SUCCESS is 0 and every failure value is negative, so a result below zero means the
	/// builtin did not succeed.
	/// </summary>
	public enum DDBuiltinResult
	{
		BI_SUCCESS = 0,
		BI_ERROR = (- 1),
		BI_NO_DEVICE = (- 3),
		BI_COMM_ERR = (- 4)
	}
}
