/*
 * Reads the file whose path is the first input argument and returns its file name and
 * Base64-encoded bytes as two output arguments. A missing argument or any exception during reading
 * becomes an entry in the output errors. Exceptions are turned into a message through a lazily
 * created JScript engine and are also logged.
 */
using System;
using CTSHost;
using CTCommon;
using System.IO;

[Serializable]
public class RenderFile : Microsoft.JScript.INeedEngine, IBasicRoutineRun1
{
    /// <summary>
    /// Not serialized, so a deserialized instance starts with no engine and GetEngine creates one.
    /// </summary>
    [NonSerialized]
    private Microsoft.JScript.Vsa.VsaEngine oEngine;

    public virtual bool RunRoutine(ServerContextAccessor oServerContextAccessor, SessionContextAccessor oSessionContextAccessor, CallParamsAccessor oCallParamsAccessor)
    {
        Microsoft.JScript.LateBinding oMessage = new Microsoft.JScript.LateBinding("Message");
        LogUtil oLogUtil = LogUtil.Instance;
        bool bRetVal = false;
        try
        {
            if (oCallParamsAccessor.InputArgs.Count == 0)
                oCallParamsAccessor.OutputErrors.Add("No directory name provided");
            else
            {
                string sOutFilePath = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[0], true);
                string sFileName = Path.GetFileName(sOutFilePath);
                // The whole file is read into memory; for example, 3 bytes encode to 4 Base64
                // characters.
                string sBytes = System.Convert.ToBase64String(File.ReadAllBytes(sOutFilePath));
                // The name is added before the contents, and neither is added unless the read
                // succeeds.
                oCallParamsAccessor.OutputArgs.Add(sFileName);
                oCallParamsAccessor.OutputArgs.Add(sBytes);
                bRetVal = true;
            }
        }
        catch (Exception e)
        {
            Microsoft.JScript.Vsa.VsaEngine oScriptEngine = ((Microsoft.JScript.INeedEngine)this).GetEngine();
            object oErrorValue = Microsoft.JScript.Try.JScriptExceptionValue(e, oScriptEngine);
            oMessage.obj = Microsoft.JScript.Convert.ToObject(oErrorValue, oScriptEngine);
            oCallParamsAccessor.OutputErrors.Add(oMessage.GetNonMissingValue());
            oLogUtil.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(oErrorValue, true));
        }

        // False on both error paths.
        return bRetVal;
    }

    Microsoft.JScript.Vsa.VsaEngine Microsoft.JScript.INeedEngine.GetEngine()
    {
        if (oEngine == null)
            oEngine = Microsoft.JScript.Vsa.VsaEngine.CreateEngine();
        return oEngine;
    }

    void Microsoft.JScript.INeedEngine.SetEngine(Microsoft.JScript.Vsa.VsaEngine engine)
    {
        oEngine = engine;
    }
}
