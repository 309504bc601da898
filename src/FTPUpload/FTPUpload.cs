/*
 * Uploads one file, named by the first call argument, through the server's FTP client and reports
 * the outcome as a boolean plus messages in the call's error list. RunRoutine keeps only the file
 * name from that path and uploads the file into the client's upload directory. A DBNull result or
 * a false return code becomes an error message. Exceptions are turned into a script error value
 * through a lazily created engine. Main builds a global scope over the listed assemblies and
 * imports standard namespaces into it.
 */
using System;
using System.IO;
using System.IO.Compression;

using CTCommon;
using CTSHost;

[Serializable()]
public class FTPUpload : Microsoft.JScript.INeedEngine, IBasicRoutineRun1
{
    /// <summary>
    /// Not serialized, so after deserialization it is null until GetEngine or SetEngine assigns it.
    /// </summary>
    [NonSerialized()]
    private Microsoft.JScript.Vsa.VsaEngine engine;

    /// RunRoutine 
    /// args -> File_Path
    public virtual bool RunRoutine(ServerContextAccessor oServerContextAccessor, SessionContextAccessor oSessionContextAccessor, CallParamsAccessor oCallParamsAccessor)
    {
        var log = LogUtil.Instance;
        bool bSuccess = false;
        try
        {
            if(oCallParamsAccessor.InputArgs.Count > 0)
            {
                string filePath = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[0], true);
                // Only the last path segment is kept, so C:\data\a.txt is stored as a.txt directly
                // inside FTPUploadsDir.
                String fileName = Path.GetFileName(filePath);

                FTPClient objClient = ((FTPClient)(oServerContextAccessor.GetFTPClient()));
                BasicRetStruct result = (BasicRetStruct)objClient.UploadFile(filePath, ((String)(objClient.FTPUploadsDir)), fileName);

                if(Microsoft.JScript.Equality.JScriptEquals(result, DBNull.Value))
                {
                    oCallParamsAccessor.OutputErrors.Add("Upload operation failed");
                }
                else
                {
                    // ReturnCode is converted to a boolean; a false result leaves bSuccess false
                    // and adds the same failure message.
                    bSuccess = Convert.ToBoolean(result.ReturnCode);
                    if(!bSuccess)
                    {
                        oCallParamsAccessor.OutputErrors.Add("Upload operation failed");
                    }
                }
            }
            else
            {
                oCallParamsAccessor.OutputErrors.Add("No file path provided");
            }
        }
        catch(Exception ex)
        {
            // The exception is wrapped as a script value so its Message property can be read
            // late-bound for the error list, while its full text is logged.
            Object errorValue = Microsoft.JScript.Try.JScriptExceptionValue(ex, (this as Microsoft.JScript.INeedEngine).GetEngine());
            Microsoft.JScript.LateBinding message = new Microsoft.JScript.LateBinding("Message");
            message.obj = Microsoft.JScript.Convert.ToObject(errorValue, (this as Microsoft.JScript.INeedEngine).GetEngine());
            oCallParamsAccessor.OutputErrors.Add(message.GetNonMissingValue());
            log.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(errorValue, true));
        }
        
        return bSuccess;
    }

    Microsoft.JScript.Vsa.VsaEngine Microsoft.JScript.INeedEngine.GetEngine()
    {
        // Created on first use so an engine exists even when SetEngine was never called.
        if(engine == null)
        {
            engine = Microsoft.JScript.Vsa.VsaEngine.CreateEngine();
        }
        return engine;
    }

    void Microsoft.JScript.INeedEngine.SetEngine(Microsoft.JScript.Vsa.VsaEngine value)
    {
        engine = value;
    }
}

public class Program
{
    public static void Main(string[] args)
    {
        Microsoft.JScript.GlobalScope globalScope = Microsoft.JScript.Vsa.VsaEngine.CreateEngineAndGetGlobalScope(true, new string[]
        {
            "CTCommon, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
            "CTSHost, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
            "CTRClient, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
            "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089",
            "mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
        });
        ImportScope scope = new ImportScope(globalScope);
        // The scope is pushed only while the imports run, then popped so the engine's scope stack
        // ends as it began.
        globalScope.engine.PushScriptObject(scope);
        scope.ImportStandardNamespaces();
        globalScope.engine.PopScriptObject();
    }
}
