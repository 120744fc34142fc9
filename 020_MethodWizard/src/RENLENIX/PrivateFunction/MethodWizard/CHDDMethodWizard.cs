/*
 * Runs a device method as a process-block operation. On its first Execute it either compiles a
 * source file into a dynamic method or creates a built-in one by class path, then passes it the
 * caller's parameter arguments. The running method calls back through CallFunction, which serves
 * Sleep, GetValues and SetValues from a static delegate table and forwards any other name to the
 * global operation provider. The public Execute packs five fixed arguments ahead of the caller's,
 * and the protected Execute reads them back by index, so both must keep the same order.
 */
using System;
using System.Collections;
using System.Threading;
using System.Windows.Forms;
using LANTAVIA.Libraries;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using RENLENIX.PrivateFunction.Core;
using RENLENIX.PrivateFunction.Mirror;
using LANTAVIA.Libraries.IpcNet;
using LANTAVIA.Libraries.EventLog;

namespace RENLENIX.PrivateFunction.MethodWizard
{
    public class CHDDMethodWizard : CProcessBlockOperation
    {
        /// <summary>
        /// Common signature of the functions kept in m_FuncTable; the wizard is passed explicitly
        /// because these functions are static.
        /// </summary>
        private delegate CVariantValue CallFunctionDelegate(  CHDDMethodWizard wizard
                                                            , IOperationArgument[] functionArgs
                                                            , IProcessOperationTag[] setTags
                                                            , IProcessOperationTag[] getTags);

        /// <summary>
        /// Count of fixed leading arguments: indexes 0 to 4 hold class path, source file, command
        /// table, language table and compiler output, and method parameters start at index 5.
        /// </summary>
        const int       cArgOffset          = 5;
        const string    cClass              = "class";
        const string    cSourceFile         = "sourcefile";
        const string    cCompilerOutput     = "compileroutput";
        const string    cCommand            = "command";
        const string    cLanguage           = "language";

        CHDDMethod m_Method = null;
        IProcessDialogProvider m_DialogProvider = null;
        bool m_Canceled = false;
        /// <summary>
        /// Static, so one table is shared by every instance; each constructor replaces it with a
        /// fresh table holding the same three entries.
        /// </summary>
        static Hashtable m_FuncTable = null;

        public CHDDMethodWizard( IProcessOperationProvider operationProvider, IProcessDialogProvider dialogProvider, CProcessBlock block )
        : base( operationProvider, block )
        {
            m_DialogProvider = dialogProvider;

            m_FuncTable = new Hashtable();
            m_FuncTable.Add( "Sleep", new CallFunctionDelegate( CHDDMethodWizard.Sleep));
            m_FuncTable.Add( "GetValues", new CallFunctionDelegate( CHDDMethodWizard.GetValues));
            m_FuncTable.Add( "SetValues", new CallFunctionDelegate( CHDDMethodWizard.SetValues));
        }

        /// <summary>
        /// Fills each operation tag with the current value of its process tag. An operation tag
        /// that already holds a value serves as a type hint, and ConvertValue fills init_val
        /// through ref using that value's data type. Returns True only if every tag was resolved
        /// and converted; a failed conversion leaves that operation tag unchanged and makes the
        /// result False.
        /// </summary>
        CVariantValue GetValues( IProcessOperationTag[] getTags)
        {
            if( getTags == null) 
            {
                return CVariantValue.False;
            }

            CProcessTagList tagList = GetTagListFromOperationTags( getTags);
            // A shorter tag list means some operation tags named no process tag, so the indexes of
            // the two lists would no longer line up.
            if( getTags.Length != tagList.Count)
            {
                return CVariantValue.False;
            }

            int results = 0;
            for( int i = 0; i < tagList.Count; i++) 
            {
                IProcessOperationTag iOpTag = (IProcessOperationTag)getTags[i];
                CProcessValue init_val = iOpTag.Value;
                if( init_val != null)
                {
                    if( ConvertValue( tagList[i], ((CVariantValue)init_val).DataType, ref init_val) == CVariantValue.eConvertValue.Failed)
                        continue;
                }
                else
                {
                    init_val = tagList[i].Value;
                }

                iOpTag.Value = init_val;
                results++;
            }

            if( results != tagList.Count)
            {
                return CVariantValue.False;
            }

            return CVariantValue.True;
        }

        /// <summary>
        /// Writes the process tags named by setTags. With getTags present, set tag i copies from
        /// get tag i, so both arrays must have equal length and resolve fully. Without getTags,
        /// each operation tag's own value is converted to the target tag's data type and written.
        /// Returns True only when every write succeeded.
        /// </summary>
        CVariantValue SetValues(IProcessOperationTag[] setTags, IProcessOperationTag[] getTags)
        {
            if( setTags == null) 
            {
                return CVariantValue.False;
            }

            CProcessTagList setTagList = GetTagListFromOperationTags( setTags);
            if( setTags.Length != setTagList.Count)
            {
                return CVariantValue.False;
            }

            int results = 0;
            if( getTags != null)
            {
                if( setTags.Length != getTags.Length)
                {
                    return CVariantValue.False;
                }

                CProcessTagList getTagList = GetTagListFromOperationTags( getTags);
                if( setTagList.Count != getTagList.Count)
                {
                    return CVariantValue.False;
                }

                for( int i = 0; i < setTagList.Count; i++) 
                {
                    CProcessTag setTag = setTagList[i];
                    CProcessTag getTag = getTagList[i];
                    if( setTag.SetValue( getTag))
                        results++;
                }

            }
            else
            {
                for( int i = 0; i < setTagList.Count; i++) 
                {
                    CProcessTag tag = setTagList[i];
                    CProcessValue value = null;
                    // value starts null and is filled by ConvertValue through ref; only a
                    // conversion that did not fail is written.
                    if( ConvertValue( setTags[i], tag.DataType, ref value) != CVariantValue.eConvertValue.Failed)
                    {
                        tag.SetValue( value, false);
                        results++;
                    }
                }
            }

            if( results != setTagList.Count)
            {
                return CVariantValue.False;
            }

            return CVariantValue.True;
        }

        /// <summary>
        /// Sleeps for functionArgs[0] seconds in slices of at most ten seconds and checks the
        /// cancel flag between slices. For 25 the loop sleeps 10, 10 and then 5 seconds; sleepTime
        /// then reaches -5 and the loop ends. A cancel is noticed within ten seconds, and zero or a
        /// negative value does not sleep at all.
        /// </summary>
        static CVariantValue Sleep(   CHDDMethodWizard wizard
                                    , IOperationArgument[] functionArgs
                                    , IProcessOperationTag[] setTags
                                    , IProcessOperationTag[] getTags)
        {
            int sleepTime = 0;
            functionArgs[0].Value.GetValue( ref sleepTime);
            while( sleepTime > 0 && !wizard.m_Canceled)
            {
                int itime = (sleepTime < 10) ? sleepTime : 10;
                Thread.Sleep( itime * 1000);
                sleepTime -= 10;
            }

            return CVariantValue.Empty;
        }

        /// <summary>
        /// Table adapter that forwards to the instance GetValues; functionArgs and setTags are not
        /// used.
        /// </summary>
        static CVariantValue GetValues(   CHDDMethodWizard wizard
                                        , IOperationArgument[] functionArgs
                                        , IProcessOperationTag[] setTags
                                        , IProcessOperationTag[] getTags)
        {
            if( getTags == null)
                return CVariantValue.False;

            return wizard.GetValues( getTags);
        }

        /// <summary>
        /// Table adapter for the instance SetValues; a null getTags selects the conversion path
        /// there.
        /// </summary>
        static CVariantValue SetValues(   CHDDMethodWizard wizard
                                        , IOperationArgument[] functionArgs
                                        , IProcessOperationTag[] setTags
                                        , IProcessOperationTag[] getTags)
        {
            if( setTags == null)
                return CVariantValue.False;

            return wizard.SetValues( setTags, getTags);
        }

        /// <summary>
        /// Replaces %{...} placeholders, scanning from the last one toward the start so a
        /// replacement never shifts a placeholder still to be handled. An integer in the braces
        /// indexes global_var_values, and any other text is looked up by name in local_var. A
        /// placeholder that is missing, out of range, empty-valued or unclosed stays as written.
        /// Example: "A %{0} B %{x}" with global_var_values[0] = 5 and local x = 7 becomes "A %{0} B
        /// 7", then "A 5 B 7".
        /// </summary>
        protected static string FormatPrompt( string prompt, CProcessValue[] global_var_values, IEmbeddedVariables local_var)
        {
            int fromIndex		= prompt.LastIndexOf("%{");
            int strLen			= prompt.Length;
            while( fromIndex != -1)
            {
                // Searches from the placeholder to the end of the current prompt; strLen is
                // refreshed after each replacement so this count stays in range.
                int toIndex = prompt.IndexOf("}", fromIndex, strLen - fromIndex);
                if( toIndex >= 0)
                {
                    string stg = prompt.Substring( fromIndex + 2, toIndex - fromIndex - 2);

                    // TryParse gives Empty for non-numeric text such as a variable name, which
                    // selects the local lookup instead.
                    CVariantValue ret = CVariantValue.TryParse( stg, TypeCode.Int32);
                    CProcessValue val = CProcessValue.Empty;
                    if( ! ret.IsEmpty)
                    {
                        if( global_var_values != null)
                        {
                            int id = 0;
                            ret.GetValue( ref id);
                            if( id >= 0 && id < global_var_values.Length && global_var_values[ id] != null)
                                val = global_var_values[ id];
                        }
                    }
                    else
                    {
                        if( local_var != null)
                        {
                            val = local_var.GetValue( stg);
                        }
                    }

                    if( ! val.IsEmpty)
                    {
                        prompt = prompt.Substring(0, fromIndex) 
                            + val.ToString() + prompt.Substring(toIndex+1);
                    }

                    strLen = prompt.Length;
                }

                // Stepping back one character keeps LastIndexOf from finding the same placeholder
                // again; a placeholder at index 0 ends the scan.
                fromIndex--;
                if( fromIndex >= 0)
                    fromIndex = prompt.LastIndexOf("%{", fromIndex);
            }

            return prompt;
        }

        /// <summary>
        /// Builds the values for numeric placeholders: entry i is the property named by method
        /// argument global_var_ids[i], read from the parameter it identifies. So %{n} refers to
        /// position n in the id list, not to the id itself. An id of -1 leaves a null entry, which
        /// FormatPrompt treats as unresolved, and a parameter that cannot be found yields Empty.
        /// Needs m_Method to be set.
        /// </summary>
        protected CProcessValue[] GetValues( int[] global_var_ids)
        {
            CProcessValue[] values = new CProcessValue[ global_var_ids.Length];
            for( int i = 0; i < global_var_ids.Length; i++)
            {
                int id = global_var_ids[i];
                if( id == -1)
                    continue;

                CParameterArgument arg = m_Method.GetArgument( id);
                CParameter param = (CParameter)GetTag( arg.DefaultIdentifier);
                if( param == null)
                { 
                    values[i] = CProcessValue.Empty;
                    continue;
                }

                values[i] = param.GetPropertyValue( arg.Property);
            }

            return values;
        }

        /// <summary>
        /// Creates the method only on the first call and keeps it for later calls. A source file
        /// that exists is compiled into a dynamic method; an empty or missing path falls back to
        /// CHDDMethod.Create with the class path. A compile failure, or a creation that returns
        /// null, finishes the operation without running anything. Every path returns Finishing.
        /// </summary>
        protected override CProcessOperation.eState Execute()
        {
            string classPath	= m_Arguments[0].Value.ToString();
            if( m_Method == null)
            {
                string sourceFilePath	= m_Arguments[1].Value.ToString();
                object value = null;
                ICompilerOutput compilerOutput;
                // value is reused as the out slot for each object-valued argument and is cast to
                // the type expected at that index.
                m_Arguments[ 4].Value.GetValue( ref value);
                compilerOutput = (ICompilerOutput)value;

                CHDDDynamicMethod dynMethod = null;
                if( sourceFilePath != string.Empty && System.IO.File.Exists( sourceFilePath.ToString()))
                {
                    dynMethod = new CHDDDynamicMethod();
                    if( !dynMethod.Compile( sourceFilePath, compilerOutput))
                        return CProcessOperation.eState.Finishing;
                }

                m_Arguments[2].Value.GetValue( ref value);
                ICommandTable commandTable = (ICommandTable)value;
                m_Arguments[3].Value.GetValue( ref value);
                RENLENIX.PrivateFunction.Core.CLanguageTable languageTable = (RENLENIX.PrivateFunction.Core.CLanguageTable)value;
                if( dynMethod == null)
                    m_Method = CHDDMethod.Create( classPath, this, m_DialogProvider, commandTable, languageTable);
                else
                    m_Method = dynMethod.Create( classPath, this, m_DialogProvider, commandTable, languageTable);
            }

            if( m_Method == null)
                return CProcessOperation.eState.Finishing;

            // Arguments after the five fixed ones go to the method as parameter arguments, in the
            // same order.
            CParameterArgument[] reqArg = new CParameterArgument[ m_Arguments.Length - cArgOffset];

            for( int i = 0; i < reqArg.Length; i++)
            {
                reqArg[ i] = CParameterArgument.TryCast( m_Arguments[ i + cArgOffset]);
            }

            m_Method.Execute( reqArg);
            return CProcessOperation.eState.Finishing;
        }

        /// <summary>
        /// Places the fixed arguments at indexes 0 to 4 in the order the protected Execute reads
        /// them, appends the caller's arguments and hands the combined array to base.Execute.
        /// </summary>
        public void Execute(  string className, string sourceName
                            , ICommandTable commandTable
                            , RENLENIX.PrivateFunction.Core.CLanguageTable languageTable
                            , ICompilerOutput compilerOutput
                            , IOperationArgument[] argument)
        {
            IOperationArgument[] allArg = new COperationArgument[ cArgOffset + argument.Length];

            int i = 0;
            allArg[i++] = new COperationArgument( cClass, className); 
            allArg[i++] = new COperationArgument( cSourceFile, sourceName); 
            allArg[i++] = new COperationArgument( cCommand, (object)commandTable); 
            allArg[i++] = new COperationArgument( cLanguage, (object)languageTable); 
            allArg[i++] = new COperationArgument( cCompilerOutput, (object)compilerOutput); 

            for( int j = 0; j < argument.Length; j++)
            {
                allArg[i++] = argument[ j];
            }

            base.Execute( allArg);
        }

        /// <summary>
        /// Expands a prompt for a running method: numeric placeholders resolve against the values
        /// named by global_var_ids, and names resolve against the method's local variables. With
        /// null ids, only named placeholders can resolve. m_Method must already exist.
        /// </summary>
        public string FormatPrompt( string prompt, int[] global_var_ids)
        {
            CProcessValue[] global_var_values = null;
            if( global_var_ids != null)
                global_var_values = GetValues( global_var_ids);
            return FormatPrompt( prompt, global_var_values, m_Method.LocalVariables);
        }

        /// <summary>
        /// The flag stops Sleep at its next slice and makes CallFunction throw once the current
        /// call returns.
        /// </summary>
        public override bool Cancel()
        {
            m_Canceled = true;
            return base.Cancel ();
        }

        /// <summary>
        /// Names in m_FuncTable run locally and all other names go to the global operation
        /// provider. After the call returns, a pending cancel throws CProcessOperationException
        /// with eDialogAction.None instead of returning the result, so the method is unwound at its
        /// next function call.
        /// </summary>
        public override CVariantValue CallFunction( IOperationArgument functionId, IOperationArgument[] functionArgs, IProcessOperationTag[] setTags, IProcessOperationTag[] getTags)
        {
            string funcName = functionId.Value.ToString();
            CVariantValue ret = CVariantValue.Empty;
            if( ! m_FuncTable.Contains( funcName))
            {
                ret = base.GlobalOperationProvider.CallFunction( functionId, functionArgs, setTags, getTags);
            }
            else
            {
                CallFunctionDelegate funcDelegate = (CallFunctionDelegate)m_FuncTable[ funcName];
                ret = funcDelegate( this, functionArgs, setTags, getTags);
            }

            if( m_Canceled)
                throw new CProcessOperationException( eDialogAction.None);
            return ret;
        }
    }
}
