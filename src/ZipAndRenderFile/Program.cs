/*
 * Builds a JScript engine with a fixed list of referenced assemblies, then imports the System,
 * System.Collections and System.Reflection namespaces through a scope nested inside the engine's
 * global scope. Main pushes that scope before the imports and pops it afterwards.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.JScript;
using Microsoft.JScript.Vsa;

[CompilerGlobalScope]
public class SystemImportScope : Microsoft.JScript.GlobalScope
{
    /// <summary>
    /// Passes the outer scope's engine to the base, so the imports below act on the same engine
    /// Main created.
    /// </summary>
    public SystemImportScope(Microsoft.JScript.GlobalScope outer) : base(outer, outer.engine)
    {
    }

    public object ImportSystemNamespaces()
    {
        Microsoft.JScript.Import.JScriptImport("System", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Collections", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Reflection", this.engine);
        return null;
    }
}

public class Program
{
    public static void Main(string[] argv)
    {
        Microsoft.JScript.GlobalScope globalScope = VsaEngine.CreateEngineAndGetGlobalScope(true, new string[] { 
            "CTCommon, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", "CTSHost, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", "CTRClient, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814", "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", "mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
         });
        SystemImportScope importScope = new SystemImportScope(globalScope);
        // The push makes importScope current while the imports run, and the pop right after
        // restores the previous scope.
        globalScope.engine.PushScriptObject(importScope);
        importScope.ImportSystemNamespaces();
        globalScope.engine.PopScriptObject();
    }
}
