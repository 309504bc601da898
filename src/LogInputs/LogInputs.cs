/*
 * Logs the count and each value of the call's input arguments, then of its request-origin
 * arguments, through the shared log instance. An exception adds its message to the call's output
 * errors, logs the full exception and returns false.
 */
using System;
using CTCommon;
using CTSHost;


[Serializable]
public class LogInputs : CTSHost.IBasicRoutineRun1 
{

	#pragma warning disable 618

	public virtual Boolean RunRoutine(CTSHost.ServerContextAccessor oServerContextAccessor, CTSHost.SessionContextAccessor oSessionContextAccessor, CTSHost.CallParamsAccessor oCallParamsAccessor)
	{
		
		

		CTCommon.LogUtil oLog = CTCommon.LogUtil.Instance;

		// Set to true only after both loops finish, so any exception leaves it false.
		bool bStatus = false;
		int iArg;

		try
		{
			
			oLog.LogOutput(1, 5, "Logging input arguments, " + oCallParamsAccessor.InputArgs.Count.ToString() + " total");
			for (iArg = 0; iArg < oCallParamsAccessor.InputArgs.Count; iArg++)
				oLog.LogOutput(1, 5, "Input Arg " + iArg.ToString() + " = " + Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[iArg], true));


			oLog.LogOutput(1, 5, "Logging request origin parameters, " + oCallParamsAccessor.ReqOriginArgs.Count.ToString() + " total");
			for (iArg = 0; iArg < oCallParamsAccessor.ReqOriginArgs.Count; iArg++)
				oLog.LogOutput(1, 5, "Request Origin Arg " + iArg.ToString() + " = " + Microsoft.JScript.Convert.ToString(oCallParamsAccessor.ReqOriginArgs[iArg], true));

			bStatus = true;
		}
		catch (Exception ex)
		{
			// The caller sees only the message, while the log gets the whole exception.
			oCallParamsAccessor.OutputErrors.Add(ex.Message);
			oLog.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(ex, true));
		}
		
		return bStatus;
			
	}
	#pragma warning restore 618

}
