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
    // Methods


    public virtual bool RunRoutine(ServerContextAccessor oServerContextAccessor, SessionContextAccessor oSessionContextAccessor, CallParamsAccessor oCallParamsAccessor)
    {
        LogUtil logUtil = LogUtil.Instance;
        bool flag = false;
        try
        {
            string dspath = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[0], true);
            string fileName = Path.GetFileName(dspath);
            int num = fileName.LastIndexOf(".");
            if (num > -1)
            {
                fileName = fileName.Substring(0, num);
            }
            fileName = fileName + ".zip";
            
            byte[] bytes = oServerContextAccessor.GetCompressedFileBytes(dspath);
            if (Equality.JScriptEquals(bytes, System.DBNull.Value))
            {
                oCallParamsAccessor.OutputErrors.Add("Compress file bytes operation failed");
            }
            else
            {
                oCallParamsAccessor.OutputArgs.Add(fileName);

                oCallParamsAccessor.OutputArgs.Add(System.Convert.ToBase64String(bytes));
                flag = true;
            }
        }
        catch (Exception exception)
        {
            object obj = Try.JScriptExceptionValue(exception, ((INeedEngine)this).GetEngine());
            oCallParamsAccessor.OutputErrors.Add(new LateBinding("Message") { obj = Microsoft.JScript.Convert.ToObject(obj, ((INeedEngine)this).GetEngine()) }.GetNonMissingValue());
            logUtil.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(obj, true));
        }
        return flag;
    }

    // Fields
    [NonSerialized]
    private VsaEngine ___engine;

    // Methods
    static ZipAndRenderFile()
    {
    }

    public ZipAndRenderFile()
    {
        InitializeGlobalObject();
    }

    private void InitializeGlobalObject()
    {
    }

    VsaEngine INeedEngine.GetEngine()
    {
        if (___engine == null)
        {
            ___engine = VsaEngine.CreateEngine();
        }
        return ___engine;
    }

    void INeedEngine.SetEngine(VsaEngine engine)
    {
        ___engine = engine;
    }
}
