/*
 * Creates a JScript engine whose global scope references the listed assemblies, then imports the
 * System, System.Collections and System.Reflection namespaces through a temporary import scope.
 */
using System;
using Microsoft.JScript;
using Microsoft.JScript.Vsa;

public class Launcher {
    public static void Main(String[] args) {
        GlobalScope gs = Microsoft.JScript.Vsa.VsaEngine.CreateEngineAndGetGlobalScope(true, new string[] {
            "CTCommon, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
            "CTSHost, Version=2.0.2.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
            "CTRClient, Version=2.0.1.0, Culture=neutral, PublicKeyToken=85f024f73da0c814",
            "System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089",
            "mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
        });
        ScriptImports importScope = new ScriptImports(gs);
        // The import scope is pushed before the imports and popped after them, so the imports run
        // with it as the engine's current script object.
        gs.engine.PushScriptObject(importScope);
        importScope.ImportRuntimeNamespaces ();
        gs.engine.PopScriptObject();
    }
}
