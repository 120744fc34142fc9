/*
 * Builds a CHDDMethod from a class name through the inherited Construct of CDynamicAssembly. It
 * passes the operation provider, dialog provider, command table and language table as the argument
 * array, in that order. Any exception, including a failed cast to CHDDMethod, is traced and turned
 * into a null result.
 */
using System;

using LANTAVIA.Libraries.ProcessModel;
using LANTAVIA.Libraries.IpcNet;
using LANTAVIA.Libraries.EventLog;
using RENLENIX.PrivateFunction.Core;

namespace RENLENIX.PrivateFunction.MethodWizard
{
  public class CHDDDynamicMethod : LANTAVIA.Libraries.Core.CDynamicAssembly
  {
    public CHDDDynamicMethod ()
    {
    } // constructor

    public CHDDDynamicMethod (string [] referencePaths) : base(referencePaths)
    {
    } // constructor

    public CHDDMethod Create (string classType, IProcessOperationProvider operationProvider, IProcessDialogProvider dialogProvider,ICommandTable commandTable, CLanguageTable languageTable)
    {
      object [] args = { operationProvider, dialogProvider, commandTable,languageTable };
      CHDDMethod method;

      try
      {
        method = (CHDDMethod)Construct (classType, args);
        return method;
      }

      catch (Exception e)
      {
        CTraceLog.TraceErrorExceptionCC (null, e);
      }

      // Callers must check for null, since a construction or cast failure is only logged above.
      return null;
    } // Create

  } // CHDDDynamicMethod class
} // RENLENIX.PrivateFunction.MethodWizard namespace
