/*
 * Maps three entry points onto three controls: each static method constructs a different control
 * from the same argument array and environment and returns it as an IExternGUIControl.
 */
using MIDETRA.DTM.PrivateFunctions;

public class CCoreEntry
{
    /// <summary>
    /// The arguments and environment are passed through unchanged, so any checking of them is up to
    /// the control's constructor.
    /// </summary>
    public static MIDETRA.DTM.PrivateFunctions.IExternGUIControl InitAbout(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
    {
        return new RENLENIX.PrivateFunction.Core.ctl_About(a_args, a_env);
    }

    public static MIDETRA.DTM.PrivateFunctions.IExternGUIControl DisplayImage(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
    {
        return new RENLENIX.PrivateFunction.Core.ctl_DisplayImage(a_args, a_env);
    }

    public static MIDETRA.DTM.PrivateFunctions.IExternGUIControl InitIntroDoc(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
    {
        return new RENLENIX.PrivateFunction.Core.ctl_IntroDoc(a_args, a_env);
    }


}
