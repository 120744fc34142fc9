/*
 * Static entry points that the host calls with function arguments and an application environment.
 * Two of them build and return a GUI control. SendCommands builds a send-commands control and runs
 * it straight away through CStaticControlCaller.Execute.
 */
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.IpcNet;
using LANTAVIA.Libraries.ProcessModel;
using RENLENIX.PrivateFunction.Core;
using RENLENIX.PrivateFunction.Mirror;
using MIDETRA.DTM.PrivateFunctions;

public class CMethodWizardEntry
{
    public CMethodWizardEntry()
    {
    }

    public static IExternGUIControl InitMethodWizard(IFunctionArgument[] a_args, IAppEnvironment a_env)
    {
        return new RENLENIX.PrivateFunction.MethodWizard.ctl_HDDMethodWizard( a_args, a_env);
    }
    public static IExternGUIControl SendCommandButton(IFunctionArgument[] a_args, IAppEnvironment a_env)
    {
        return new RENLENIX.PrivateFunction.MethodWizard.ctl_SendCommands( a_args, a_env);
    }
    public static bool SendCommands(IFunctionArgument[] a_args, IAppEnvironment a_env)
    {
        RENLENIX.PrivateFunction.Mirror.CStaticControlCaller.Execute( new RENLENIX.PrivateFunction.MethodWizard.ctl_SendCommands( a_args, a_env));
        // The result is false whatever the control did, so callers get no success signal from this
        // entry.
        return false;
    }
}
