/*
 * Packages one file for download: the first input argument is a path, the server context supplies
 * that file's compressed bytes, and the routine outputs a .zip name followed by those bytes as
 * Base64. Failed compression and any exception go to OutputErrors instead of being thrown, and
 * exceptions are also logged.
 */
using System;
using System.IO;
using CTCommon;
using CTSHost;
using System.Runtime.CompilerServices;
using Microsoft.JScript;
using Microsoft.JScript.Vsa;

[Serializable]
public class ZipAndRenderFile : INeedEngine, IBasicRoutineRun1
{
    public virtual bool RunRoutine(ServerContextAccessor oServerContextAccessor, SessionContextAccessor oSessionContextAccessor, CallParamsAccessor oCallParamsAccessor)
    {
        LogUtil logUtil = LogUtil.Instance;
        bool succeeded = false;
        try
        {
            string filePath = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[0], true);
            string fileName = Path.GetFileName(filePath);
            // Only the last extension is replaced: "report.v2.txt" becomes "report.v2.zip",
            // "README" becomes "README.zip", and ".bashrc" becomes ".zip".
            int dot = fileName.LastIndexOf(".");
            if (dot > -1)
            {
                fileName = fileName.Substring(0, dot);
            }
            fileName = fileName + ".zip";
            
            byte[] bytes = oServerContextAccessor.GetCompressedFileBytes(filePath);
            if (Equality.JScriptEquals(bytes, System.DBNull.Value))
            {
                oCallParamsAccessor.OutputErrors.Add("Compress file bytes operation failed");
            }
            else
            {
                // The name is added before the payload, so consumers depend on this order.
                oCallParamsAccessor.OutputArgs.Add(fileName);

                oCallParamsAccessor.OutputArgs.Add(System.Convert.ToBase64String(bytes));
                succeeded = true;
            }
        }
        catch (Exception exception)
        {
            object errorValue = Try.JScriptExceptionValue(exception, ((INeedEngine)this).GetEngine());
            // The error text is the late-bound Message property of the JScript exception value.
            oCallParamsAccessor.OutputErrors.Add(new LateBinding("Message") { obj = Microsoft.JScript.Convert.ToObject(errorValue, ((INeedEngine)this).GetEngine()) }.GetNonMissingValue());
            logUtil.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(errorValue, true));
        }
        return succeeded;
    }

    /// <summary>
    /// Not serialized, so a deserialized instance has no engine until GetEngine creates one lazily
    /// or SetEngine supplies one.
    /// </summary>
    [NonSerialized]
    private VsaEngine engine;

    VsaEngine INeedEngine.GetEngine()
    {
        if (engine == null)
        {
            engine = VsaEngine.CreateEngine();
        }
        return engine;
    }

    void INeedEngine.SetEngine(VsaEngine engine)
    {
        this.engine = engine;
    }
}
