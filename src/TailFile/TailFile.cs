using System; 
using System.Collections; 
using System.IO; 
using System.Text; 
using CTCommon; 
using CTSHost; 

[Serializable()]
public class TailFile : Microsoft.JScript.INeedEngine, CTSHost.IBasicRoutineRun1 {
    [System.NonSerialized()]
    private Microsoft.JScript.Vsa.VsaEngine @__engine;
    public TailFile() {
        InitializeComponent();
    }
    private void InitializeComponent() {
    }
    public virtual bool RunRoutine(CTSHost.ServerContextAccessor oServerContextAccessor, CTSHost.SessionContextAccessor oSessionContextAccessor, CTSHost.CallParamsAccessor oCallParamsAccessor) {
        Microsoft.JScript.LateBinding __jscript__late__binding__ = new Microsoft.JScript.LateBinding("Message");
        CTCommon.LogUtil __log = CTCommon.LogUtil.Instance; 
        bool __ret__val = false; 
        try {
            int buffer_size = 512 * 1024; 
            string file_path = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[0], true); 
            if (!File.Exists(file_path)) {
                throw Microsoft.JScript.Throw.JScriptThrow("Specified file path does not exist");
            }
            StringBuilder ms = new StringBuilder(); 
            StreamReader sr = null; 
            try {
                sr = new StreamReader(file_path); 
                if (sr.BaseStream.Length > buffer_size) {
                    // if size is too large, then we advanced to end minus buffer size 
                    sr.BaseStream.Seek((-1*buffer_size), SeekOrigin.End); 
                }
                String line = sr.ReadLine(); 
                while (line != null) {
                    ms.AppendLine(line); 
                    line = sr.ReadLine(); 
                }
                String filename_only = Path.GetFileName(file_path); 
                oCallParamsAccessor.OutputArgs.Add(filename_only); 
                oCallParamsAccessor.OutputArgs.Add(oServerContextAccessor.StringToBase64String(ms.ToString())); 
                __ret__val = true;
            } catch (Exception) {
                // read failures go on to the handler below, which reports them
                throw;
            } finally {
                if (sr != null) {
                    sr.Close(); 
                    sr.Dispose(); 
                }
            }
        } catch (Exception ex) {
            Exception __jscript__ex = ex; 
            object __errobj__ = Microsoft.JScript.Try.JScriptExceptionValue(__jscript__ex, ((Microsoft.JScript.INeedEngine)(this)).GetEngine()); 
            #pragma warning disable 618 
            __jscript__late__binding__.obj = Microsoft.JScript.Convert.ToObject(__errobj__, ((Microsoft.JScript.INeedEngine)(this)).GetEngine()); 
            ((ArrayList)oCallParamsAccessor.OutputErrors).Add(__jscript__late__binding__.GetNonMissingValue()); 
            #pragma warning restore 618 
            __log.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(__errobj__, true));
        }
        return __ret__val; 
    }
    Microsoft.JScript.Vsa.VsaEngine Microsoft.JScript.INeedEngine.GetEngine() {
        if (@__engine == null)
            @__engine = Microsoft.JScript.Vsa.VsaEngine.CreateEngine();
        return @__engine;
    }
    void Microsoft.JScript.INeedEngine.SetEngine(Microsoft.JScript.Vsa.VsaEngine engine) {
        @__engine = engine;
    }
    static TailFile() {
    }
}
