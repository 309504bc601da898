/*
 * Global scope that shares the parent scope's engine; ImportRuntimeNamespaces imports three
 * runtime namespaces into that engine and always returns null.
 */
using Microsoft.JScript; 

[System.Runtime.CompilerServices.CompilerGlobalScope()]
public class ScriptImports : Microsoft.JScript.GlobalScope {
    public ScriptImports(Microsoft.JScript.GlobalScope gs) : base(gs, gs.engine) {}
    public object ImportRuntimeNamespaces() {
        Microsoft.JScript.Import.JScriptImport("System", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Collections", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Reflection", this.engine);
        return null;
    }
}
