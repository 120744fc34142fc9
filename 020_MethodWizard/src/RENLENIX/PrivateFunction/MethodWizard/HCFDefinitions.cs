/*
 * Declares the contracts between the method wizard and the methods it runs: a command lookup, a
 * name-to-value source for embedded variables, abort callbacks and two sets of builtin routines.
 * None of it holds code. The wizard passes an ICommandTable through its argument list into method
 * creation, and it asks an IEmbeddedVariables for the values of named %{...} placeholders in
 * prompts.
 */
using System;
using System.Windows.Forms;

using RENLENIX.PrivateFunction.Core;
using RENLENIX.PrivateFunction.Mirror;
using LANTAVIA.Libraries.ProcessModel;
using LANTAVIA.Libraries.Core;

namespace RENLENIX.PrivateFunction.MethodWizard
{
    /// <summary>
    /// Finds commands either by text id or by number; the wizard hands the table to method creation
    /// without using it itself.
    /// </summary>
    public interface ICommandTable
    {
        CCommand GetCommand( string commandId);
        CCommand GetCommand( int commandId);
    }

    /// <summary>
    /// Source for named placeholders: FormatPrompt calls GetValue with the text inside %{...} and
    /// keeps the placeholder when the returned value is empty.
    /// </summary>
    public interface IEmbeddedVariables
    {
        CProcessValue GetValue( string name);
    }

    /// <summary>
    /// Names of methods that can be run on abort, each marked below with the revision it applies
    /// to.
    /// </summary>
    public interface IHCFDDAbortMethods
    {
        // legacy
        void _return_to_normal();

        // HCF rev 7.0 only
        void _leave_fixed_current_mode();
    }

    /// <summary>
    /// Builtin routines for method code, grouped by the comments below into abort handling,
    /// response policies, user interaction, command sending, variable assignment and reading, and
    /// internal helpers.
    /// </summary>
    public interface IHCFDDBuiltin
    {
        // Object, not a native dd data type
        void abort();

        // starting revision 6.1 -- recommended callback on abort
        void process_abort();

        // starting revision 7.0
        int add_abort_method( string abort_method_name);

        // starting revision 7.0
        int remove_abort_method( string abort_method_name);

        // starting revision 7.0
        void remove_all_abort_methods();

        // Number of Retries
        int SET_NUMBER_OF_RETRIES(int n);

        // Fail on...
        // Device Internal
        void ABORT_ON_ALL_COMM_STATUS();
        /// <summary>
        /// Each response policy comes in ABORT_ON, RETRY_ON and IGNORE forms, for one given code or
        /// for all codes; the XMTR_ group repeats the set and adds DATA variants.
        /// </summary>
        void ABORT_ON_ALL_DEVICE_STATUS();
        void ABORT_ON_ALL_RESPONSE_CODES();
        void ABORT_ON_COMM_ERROR();
        void ABORT_ON_COMM_STATUS(int comm_status);
        void ABORT_ON_DEVICE_STATUS(int device_status);
        void ABORT_ON_NO_DEVICE();
        void ABORT_ON_RESPONSE_CODE(int response_code);
        void RETRY_ON_ALL_COMM_STATUS();
        void RETRY_ON_ALL_DEVICE_STATUS();
        void RETRY_ON_ALL_RESPONSE_CODES();
        void RETRY_ON_COMM_ERROR();
        void RETRY_ON_COMM_STATUS(int comm_status);
        void RETRY_ON_DEVICE_STATUS(int device_status);
        void RETRY_ON_NO_DEVICE();
        void RETRY_ON_RESPONSE_CODE(int response_code);
        void IGNORE_ALL_COMM_STATUS();
        void IGNORE_ALL_DEVICE_STATUS();
        void IGNORE_ALL_RESPONSE_CODES();
        void IGNORE_COMM_ERROR();
        void IGNORE_COMM_STATUS(int comm_status);
        void IGNORE_DEVICE_STATUS(int device_status);
        void IGNORE_NO_DEVICE();
        void IGNORE_RESPONSE_CODE(int response_code);
        // Transmitter
        void XMTR_ABORT_ON_ALL_COMM_STATUS();
        void XMTR_ABORT_ON_ALL_DEVICE_STATUS();
        void XMTR_ABORT_ON_ALL_RESPONSE_CODES();
        void XMTR_ABORT_ON_COMM_ERROR();
        void XMTR_ABORT_ON_COMM_STATUS(int comm_status);
        void XMTR_ABORT_ON_DATA(int data);
        void XMTR_ABORT_ON_DEVICE_STATUS(int device_status);
        void XMTR_ABORT_ON_NO_DEVICE();
        void XMTR_ABORT_ON_RESPONSE_CODE(int response_code);
        void XMTR_RETRY_ON_ALL_COMM_STATUS();
        void XMTR_RETRY_ON_ALL_DEVICE_STATUS();
        void XMTR_RETRY_ON_ALL_RESPONSE_CODES();
        void XMTR_RETRY_ON_COMM_ERROR();
        void XMTR_RETRY_ON_COMM_STATUS(int comm_status);
        void XMTR_RETRY_ON_DATA(int data);
        void XMTR_RETRY_ON_DEVICE_STATUS(int device_status);
        void XMTR_RETRY_ON_NO_DEVICE();
        void XMTR_RETRY_ON_RESPONSE_CODE(int response_code);
        void XMTR_IGNORE_ALL_COMM_STATUS();
        void XMTR_IGNORE_ALL_DEVICE_STATUS();
        void XMTR_IGNORE_ALL_RESPONSE_CODES();
        void XMTR_IGNORE_COMM_ERROR();
        void XMTR_IGNORE_COMM_STATUS(int comm_status);
        void XMTR_IGNORE_DEVICE_STATUS(int device_status);
        void XMTR_IGNORE_NO_DEVICE();
        void XMTR_IGNORE_RESPONSE_CODE(int response_code);

        // Common Routines
        int ACKNOWLEDGE(string prompt);
        /// <summary>
        /// Prompt routines come in pairs: the upper-case form takes only text, and the lower-case
        /// form also takes global_var_ids, the same shape as CHDDMethodWizard.FormatPrompt(prompt,
        /// global_var_ids).
        /// </summary>
        int acknowledge(string prompt, int[] global_var_ids);
        void PUT_MESSAGE(string message);
        void put_message(string message, int[] global_var_ids);
        void display(string prompt, int[] global_var_ids);
        void DELAY(int delay_time, string prompt);
        void delay(int delay_time, string prompt, int[] global_var_ids);
        void DELAY_TIME(int delay_time);

        /// <summary>
        /// Command routines identify the command by int, the same key type as
        /// ICommandTable.GetCommand(int); status data travels in byte arrays.
        /// </summary>
        int send(int cmd_number, byte[] cmd_status);
        int send_command(int cmd_number);
        int ext_send_command(int cmd_number, byte[] cmd_status,
            byte[] more_data_status, byte[] more_data_info);
        int get_more_status(byte[] more_data_status, byte[] more_data_info);

        /// <summary>
        /// Local values come back through ref parameters, while device variables are named by
        /// string.
        /// </summary>
        int GET_LOCAL_VAR_VALUE(string prompt, ref float local_var_name);
        int get_local_var_value(string prompt, int[] global_var_ids, ref float local_var_name);
        int GET_DEV_VAR_VALUE(string prompt, string device_var_name);
        int get_dev_var_value(string prompt, int[] global_var_ids, string device_var_name);
        int SELECT_FROM_LIST(string prompt, string option_list);
        int select_from_list(string prompt, int[] global_var_ids, string option_list);

        // Assignment Statements
        int assign_double(string device_var, double new_value);
        /// <summary>
        /// Assignments name the device variable by string and differ in the type of the new value;
        /// several names are short forms with identical signatures, such as dassign beside
        /// assign_double.
        /// </summary>
        int dassign(string device_var, double new_value);
        int assign_float(string device_var, float new_value);
        int fassign(string device_var, float new_value);
        int assign_int(string device_var, int new_value);
        int iassign(string device_var, int new_value);
        int assign_var(string destination_var, string source_value);
        int vassign(string device_var, string source_var);
        int lassign(string device_var, int new_value);

        /// <summary>
        /// Float variables are read back as double and long variables as int.
        /// </summary>
        double float_value(string source_var_name);
        double fvar_value(string source_var_name);
        int int_value(string source_var_name);
        int ivar_value(string source_var_name);
        int long_value(string source_var_name);
        int lvar_value(string source_var_name);

        // Internal use only
        void display_comm_status(int comm_status_value);
        void display_device_status(int device_status_value);
        void display_response_status(int cmd_number, int reponse_code_value);
        void display_xmtr_status(int xmtr_variable, int response_code_value);
        /// <summary>
        /// Text lookups return through ref strings and take an explicit maximum length.
        /// </summary>
        void rspcode_string(int cmd_number, int response_code, ref string response_string, int response_string_length);
        void get_status_code_string(string variable_name, int status_code, ref string status_string, int status_string_length);
        int get_dictionary_string(string dict_string_name, ref string str, int max_str_len);
        int VARID(string variable_name);
        int save_values();
        void XMTR_IGNORE_DATA(byte[] data);

    }

    /// <summary>
    /// Further routines beside the set above: inline device variable input, string-typed local
    /// input, string assignment and reading, and an information setter whose flags mark a
    /// dictionary key, an RTF document and full size.
    /// </summary>
    public interface IHDDUserBuiltin
    {
        int UNTIL_ACKNOWLEDGE( string prompt);
        void VALIDATE_ONCE();
        void SET_INFORMATION( string information, bool dictionaryKey, bool rtfDocument, bool fullSize);
        int GET_DEV_VAR_VALUE_INLINE( string prompt, string device_var_name);
        int get_dev_var_value_inline( string prompt, int[] global_var_ids, string device_var_name);
        int GET_LOCAL_VAR_VALUE_STR( string prompt, ref string local_var_name);
        int get_local_var_value_str( string prompt, int[] global_var_ids, ref string local_var_name);
        int assign_string( string device_var, string new_value);
        string string_value( string source_var_name);
    }
}
