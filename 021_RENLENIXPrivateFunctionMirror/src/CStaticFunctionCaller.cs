/*
 * Serves as the template for one-shot functions. Execute starts a transaction server from the
 * arguments, attaches the host's communication module, runs the subclass's DoWork on the mirror
 * and its function block, then stops the server. If an exception occurs, it stops the server,
 * traces the exception and returns false.
 */
using System;
using LANTAVIA.Libraries.EventLog;

namespace RENLENIX.PrivateFunction.Mirror
{
	public abstract class CStaticFunctionCaller
	{
		#region abstract methods
		protected abstract bool DoWork(CMirror mirror, CBlock block);
		#endregion

		public bool Execute(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
		{
			CTransServer transServer = null;
			try
			{
				transServer = new CTransServer(null);
				bool res = transServer.Start(a_args);
				if (!res) 
				{
					return false;
				}
                transServer.OpenCommunication(a_env.Communication, a_args);
				CMirror mirror = (CMirror)transServer.Mirror;
				CBlock block = mirror.FunctionBlock;

				res = this.DoWork(mirror, block);

				if (transServer != null) 
				{
					transServer.Stop();
				}
				return res;				
			}
			catch(Exception e)
			{
				if (transServer != null) 
				{
					transServer.Stop();
				}
				CTraceLog.TraceErrorExceptionCC(null, e);
			}
			return false;
		}
	}
}
