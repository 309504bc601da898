/*
 * Host-called routine that returns the tail of a text file, at most its last 512 KiB, from the
 * path given as the first input argument, and adds the file name and the Base64-encoded text as
 * output arguments. On any failure it turns the exception into a JScript error value, adds that
 * value to the output errors, logs it and returns false. The engine for that conversion is created
 * on first use unless one was set.
 */
using System; 
using System.Collections; 
using System.IO; 
using System.Text; 
using CTCommon; 
using CTSHost; 

[Serializable()]
public class TailFile : Microsoft.JScript.INeedEngine, CTSHost.IBasicRoutineRun1 {
    [System.NonSerialized()]
    private Microsoft.JScript.Vsa.VsaEngine engine;
    public virtual bool RunRoutine(CTSHost.ServerContextAccessor oServerContextAccessor, CTSHost.SessionContextAccessor oSessionContextAccessor, CTSHost.CallParamsAccessor oCallParamsAccessor) {
        Microsoft.JScript.LateBinding message = new Microsoft.JScript.LateBinding("Message");
        CTCommon.LogUtil log = CTCommon.LogUtil.Instance; 
        bool ret_val = false; 
        try {
            // 512 * 1024 = 524,288 bytes, so a 1,000,000-byte file is read from byte 475,712
            // onward.
            int buffer_size = 512 * 1024; 
            string file_path = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[0], true); 
            if (!File.Exists(file_path)) {
                throw Microsoft.JScript.Throw.JScriptThrow("Specified file path does not exist");
            }
            StringBuilder tail_text = new StringBuilder(); 
            StreamReader sr = null; 
            try {
                sr = new StreamReader(file_path); 
                // The seek lands on a byte offset, not a line start, so the first line read may
                // begin partway through a line.
                if (sr.BaseStream.Length > buffer_size) {
                    // if size is too large, then we advanced to end minus buffer size 
                    sr.BaseStream.Seek((-1*buffer_size), SeekOrigin.End); 
                }
                // ReadLine drops each line ending and AppendLine adds Environment.NewLine, so the
                // file's own line endings are not kept.
                String line = sr.ReadLine(); 
                while (line != null) {
                    tail_text.AppendLine(line); 
                    line = sr.ReadLine(); 
                }
                String filename_only = Path.GetFileName(file_path); 
                oCallParamsAccessor.OutputArgs.Add(filename_only); 
                oCallParamsAccessor.OutputArgs.Add(oServerContextAccessor.StringToBase64String(tail_text.ToString())); 
                ret_val = true;
            } finally {
                if (sr != null) {
                    sr.Close(); 
                    sr.Dispose(); 
                }
            }
        } catch (Exception ex) {
            // Uses this object's engine, which GetEngine creates on first use.
            object error_value = Microsoft.JScript.Try.JScriptExceptionValue(ex, ((Microsoft.JScript.INeedEngine)(this)).GetEngine()); 
            #pragma warning disable 618 
            message.obj = Microsoft.JScript.Convert.ToObject(error_value, ((Microsoft.JScript.INeedEngine)(this)).GetEngine()); 
            oCallParamsAccessor.OutputErrors.Add(message.GetNonMissingValue()); 
            #pragma warning restore 618 
            log.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(error_value, true));
        }
        // True only after both output arguments were added.
        return ret_val; 
    }
    Microsoft.JScript.Vsa.VsaEngine Microsoft.JScript.INeedEngine.GetEngine() {
        if (engine == null)
            engine = Microsoft.JScript.Vsa.VsaEngine.CreateEngine();
        return engine;
    }
    void Microsoft.JScript.INeedEngine.SetEngine(Microsoft.JScript.Vsa.VsaEngine engine) {
        this.engine = engine;
    }
}
