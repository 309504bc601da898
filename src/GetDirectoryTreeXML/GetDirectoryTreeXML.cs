/*
 * Asks the host's server context for an XML directory tree and reports the result through the call
 * parameter accessor, and also provides a JScript runtime setup entry point. RunRoutine reads a
 * directory name and a response flag from the input arguments and calls GetDirectoryTreeXML on the
 * server accessor. It turns the returned structure into output arguments or error strings.
 * Exceptions become a JScript error value, whose Message is reported and which is logged. Main
 * builds an engine and global scope that reference the listed assemblies, then pushes an importing
 * scope, imports namespaces into it and pops it.
 */
using System;
using Microsoft.JScript.Vsa;

[System.Runtime.CompilerServices.CompilerGlobalScope()]
public class ImportingGlobalScope : Microsoft.JScript.GlobalScope {
    
    /// <summary>
    /// Passes the parent's engine to the base, so later imports act on the same engine as the
    /// parent scope.
    /// </summary>
    public ImportingGlobalScope(Microsoft.JScript.GlobalScope parent) : 
            base(parent, parent.engine) {
    }
    
    /// <summary>
    /// Imports three namespaces through this scope's engine, and returns null because the call
    /// yields no value.
    /// </summary>
    public System.Object ImportSystemNamespaces() {
        Microsoft.JScript.Import.JScriptImport("System", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Collections", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Reflection", this.engine);
        return null;
    }
}
[System.Serializable()]
public class GetDirectoryTreeXML : Microsoft.JScript.INeedEngine, CTSHost.IBasicRoutineRun1 {
    
    /// <summary>
    /// Because the field is not serialized, it is null after deserialization, and GetEngine then
    /// creates a fresh engine.
    /// </summary>
    [System.NonSerialized()]
    private Microsoft.JScript.Vsa.VsaEngine vsaEngine;
    
    public virtual bool RunRoutine(CTSHost.ServerContextAccessor oServerContextAccessor, CTSHost.SessionContextAccessor oSessionContextAccessor, CTSHost.CallParamsAccessor oCallParamsAccessor) {
        CTCommon.LogUtil log = CTCommon.LogUtil.Instance;
        bool bRet = false;
        try {
            // With no input arguments, no host call is made and the routine returns false.
            if ((oCallParamsAccessor.InputArgs.Count == 0)) {
                oCallParamsAccessor.OutputErrors.Add("No directory name provided");
            }
            else {
                System.String strDirName;
                System.Boolean bResponseNeeded;
                strDirName = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[0], true);
                // Uses loose JScript equality, so a second argument equal to the string "true"
                // sets the flag, and any other value clears it.
                if ((Microsoft.JScript.Equality.JScriptEquals(oCallParamsAccessor.InputArgs[1], "true") == true)) {
                    bResponseNeeded = true;
                }
                else {
                    bResponseNeeded = false;
                }
                CTCommon.BasicRetStruct treeResult;
                treeResult = (CTCommon.BasicRetStruct)oServerContextAccessor.GetDirectoryTreeXML(strDirName, bResponseNeeded);
                // A DBNull result from the host counts as a failed call, so no output arguments
                // are added.
                if ((Microsoft.JScript.Equality.JScriptEquals(treeResult, System.DBNull.Value) == true)) {
                    oCallParamsAccessor.OutputErrors.Add("Directory list operation failed");
                }
                else {
                    // Converts ReturnCode to a boolean; a nonzero number, for example 1, gives
                    // true.
                    bRet = System.Convert.ToBoolean(treeResult.ReturnCode);
                    oCallParamsAccessor.OutputArgs.Add(bRet);
                    // On success the output is [true, xml text]. On failure it is [false] and the
                    // host's error text goes to OutputErrors.
                    if (bRet) {
                        oCallParamsAccessor.OutputArgs.Add(System.Convert.ToString(treeResult.ReturnValue));
                    }
                    else {
                        oCallParamsAccessor.OutputErrors.Add(System.Convert.ToString(treeResult.Errors));
                    }
                }
            }
        }
        catch (System.Exception ex) {
            object errorValue;
            // Converts the .NET exception into a JScript error value so that its Message property
            // can be read by late binding.
            errorValue = Microsoft.JScript.Try.JScriptExceptionValue(ex, ((Microsoft.JScript.INeedEngine)(this)).GetEngine());
            Microsoft.JScript.LateBinding messageBinding = new Microsoft.JScript.LateBinding("Message");
            messageBinding.obj = Microsoft.JScript.Convert.ToObject(errorValue, ((Microsoft.JScript.INeedEngine)(this)).GetEngine());
            // Only the message goes back to the caller, while the full error text is written to
            // the framework log at error level.
            oCallParamsAccessor.OutputErrors.Add(messageBinding.GetNonMissingValue());
            log.LogOutput(CTCommon.LogUtil.LogSourceApp.kvFramework, CTCommon.LogUtil.LogLevel.kvErrorMsg, Microsoft.JScript.Convert.ToString(errorValue, true));
        }
        // The routine returns the host's success flag, so any early error path returns false.
        return bRet;
    }
    
    /// <summary>
    /// Creates an engine lazily on first use unless SetEngine has already supplied one.
    /// </summary>
    Microsoft.JScript.Vsa.VsaEngine Microsoft.JScript.INeedEngine.GetEngine() {
        if ((this.vsaEngine == null)) {
            this.vsaEngine = Microsoft.JScript.Vsa.VsaEngine.CreateEngine();
        }
        return this.vsaEngine;
    }
    
    void Microsoft.JScript.INeedEngine.SetEngine(Microsoft.JScript.Vsa.VsaEngine engine) {
        this.vsaEngine = engine;
    }
}
public class Program {
    
    public static void Main(string[] args) {
        Microsoft.JScript.GlobalScope globalScope = Microsoft.JScript.Vsa.VsaEngine.CreateEngineAndGetGlobalScope(true, new string[] {
                    "CTCommon, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                    "CTSHost, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                    "CTRClient, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                    "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089",
                    "mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"});
        ImportingGlobalScope importScope = new ImportingGlobalScope(globalScope);
        // Pushing the scope first makes the imports resolve against importScope, and popping it
        // afterwards restores the engine's scope stack.
        globalScope.engine.PushScriptObject(importScope);
        importScope.ImportSystemNamespaces();
        globalScope.engine.PopScriptObject();
    }
}
