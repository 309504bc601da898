/*
 * Exposes a host-callable routine that takes a directory and a search term, asks the server
 * context for matching file names, and returns them as one XML string. Failures go into the error
 * list as messages instead of being thrown. A JScript engine is used only to turn a caught
 * exception into a script error value whose Message is read. Main builds a global scope over a
 * fixed set of assemblies, pushes an import scope, imports three namespaces into it and pops it
 * again.
 */
using System;
using CTSHost;
using System.Xml;
using Microsoft.JScript;
using Microsoft.JScript.Vsa;
using System.Collections;
using CTCommon;


[System.SerializableAttribute()]
public class SearchFileNames : Microsoft.JScript.INeedEngine, CTSHost.IBasicRoutineRun1 {
    [System.NonSerialized()]
    private Microsoft.JScript.Vsa.VsaEngine engine;
    
    public virtual bool RunRoutine(CTSHost.ServerContextAccessor oServerContextAccessor, CTSHost.SessionContextAccessor oSessionContextAccessor, CTSHost.CallParamsAccessor oCallParamsAccessor) {
        CTCommon.LogUtil Log = CTCommon.LogUtil.Instance;
        // Stays false on missing arguments or any exception, so the caller sees false together
        // with an entry in OutputErrors.
        bool runStatus = false;
        try {
            // Arguments beyond the first two are ignored.
            if ((oCallParamsAccessor.InputArgs.Count < 2)) {
                oCallParamsAccessor.OutputErrors.Add("The directory name and search term are required");
            }
            else {
                // Both arguments go through JScript conversion, so non-string values are passed on
                // in their script string form.
                string strDirectory = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[0], true);
                string strSearchTerm = Microsoft.JScript.Convert.ToString(oCallParamsAccessor.InputArgs[1], true);
                System.Collections.ArrayList arrFiles = oServerContextAccessor.SearchFileNames(strDirectory, strSearchTerm);
                System.Xml.XmlDocument xmlDocument = new System.Xml.XmlDocument();
                // Each match becomes an f element under the root l, so two hits give
                // <l><f>a</f><f>b</f></l> and no hits give <l />.
                xmlDocument.LoadXml("<l />");
                int i = 0;
                for (; (i < arrFiles.Count); i = (i + 1)) {
                    System.Xml.XmlNode xmlNode = xmlDocument.CreateElement("f");
                    xmlNode.InnerText = Microsoft.JScript.Convert.ToString(arrFiles[i], true);
                    // The root is found again by XPath on every pass, and InnerText escapes
                    // characters such as < in file names.
                    xmlDocument.SelectSingleNode("//l").AppendChild(xmlNode);
                }
                oCallParamsAccessor.OutputArgs.Add(xmlDocument.OuterXml);
                runStatus = true;
            }
        }
        catch (System.Exception e) {
            // The exception is turned into a script error value so that its Message property can
            // be read late-bound, and the full text is also logged.
            object errorValue = Microsoft.JScript.Try.JScriptExceptionValue(e, ((Microsoft.JScript.INeedEngine)(this)).GetEngine());
            oCallParamsAccessor.OutputErrors.Add(new Microsoft.JScript.LateBinding("Message", Microsoft.JScript.Convert.ToObject(errorValue, ((Microsoft.JScript.INeedEngine)(this)).GetEngine())).GetNonMissingValue());
            Log.LogOutput(1, 5, Microsoft.JScript.Convert.ToString(errorValue, true));
        }
        return runStatus;
    }
    
    /// <summary>
    /// Creates the engine only on the first call and reuses it afterward, unless SetEngine replaces
    /// it.
    /// </summary>
    Microsoft.JScript.Vsa.VsaEngine Microsoft.JScript.INeedEngine.GetEngine() {
        if ((this.engine == null)) {
            this.engine = Microsoft.JScript.Vsa.VsaEngine.CreateEngine();
        }
        return this.engine;
    }
    
    void Microsoft.JScript.INeedEngine.SetEngine(Microsoft.JScript.Vsa.VsaEngine engine) {
        this.engine = engine;
    }
}

[System.Runtime.CompilerServices.CompilerGlobalScopeAttribute()]
public class JScriptImportScope : Microsoft.JScript.GlobalScope {
    
    /// <summary>
    /// Shares the parent's engine, so imports land in the same engine that the global scope uses.
    /// </summary>
    public JScriptImportScope(Microsoft.JScript.GlobalScope parent) : 
            base(parent, parent.engine) {
    }
    
    public System.Object ImportNamespaces() {
        Microsoft.JScript.Import.JScriptImport("System", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Collections", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Reflection", this.engine);
        return null;
    }
}

public class EngineBootstrap {
    
    public static void Main(string[] args) {
        Microsoft.JScript.GlobalScope globalScope = Microsoft.JScript.Vsa.VsaEngine.CreateEngineAndGetGlobalScope(true, new string[] {
                    "CTCommon, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                    "CTSHost, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                    "CTRClient, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
                    "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089",
                    "System.Xml, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089",
                    "mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"});
        JScriptImportScope importScope = new JScriptImportScope(globalScope);
        // The import scope has to be on the engine's scope stack while ImportNamespaces runs, and
        // popping it afterward leaves the global scope on top again.
        globalScope.engine.PushScriptObject(importScope);
        importScope.ImportNamespaces();
        globalScope.engine.PopScriptObject();
    }
}
