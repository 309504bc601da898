/*
 * A global scope built over a parent scope and sharing its engine; ImportStandardNamespaces
 * imports System, System.Collections and System.Reflection into that engine and returns null.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.JScript;

[CompilerGlobalScopeAttribute()]
public class ImportScope : Microsoft.JScript.GlobalScope
{
    public ImportScope(Microsoft.JScript.GlobalScope parent)
        : base(parent, parent.engine)
    {
    }
    public System.Object ImportStandardNamespaces()
    {
        Microsoft.JScript.Import.JScriptImport("System", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Collections", this.engine);
        Microsoft.JScript.Import.JScriptImport("System.Reflection", this.engine);
        return null;
    }
}
