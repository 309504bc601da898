// Stand-in for the JScript .NET runtime (Microsoft.JScript), which Mono does not ship: only the
// members that the routines and their launchers call, each doing that work.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.JScript.Vsa;

namespace Microsoft.JScript
{
    public interface INeedEngine
    {
        VsaEngine GetEngine();
        void SetEngine(VsaEngine engine);
    }

    public class GlobalScope
    {
        public VsaEngine engine;
        internal readonly List<string> importedNamespaces = new List<string>();

        public GlobalScope(GlobalScope parent, VsaEngine engine)
        {
            this.engine = engine;
        }
    }

    public static class Import
    {
        // Imports the namespace into the engine's current scope; no referenced assembly holding it is an error.
        public static void JScriptImport(string name, VsaEngine engine)
        {
            if (!engine.references.Any(assembly => assembly.GetExportedTypes().Any(type => type.Namespace == name)))
                throw new Exception("Namespace '" + name + "' is not in any referenced assembly");
            engine.CurrentScope.importedNamespaces.Add(name);
        }
    }

    public class LateBinding
    {
        public object obj;
        private readonly string name;

        public LateBinding(string name)
        {
            this.name = name;
        }

        public LateBinding(string name, object obj)
        {
            this.name = name;
            this.obj = obj;
        }

        // Reads the property or field of obj with this binding's name; null where it has none.
        public object GetNonMissingValue()
        {
            PropertyInfo property = obj.GetType().GetProperty(name);
            if (property != null)
                return property.GetValue(obj, null);
            FieldInfo field = obj.GetType().GetField(name);
            return field == null ? null : field.GetValue(obj);
        }
    }

    public static class Try
    {
        // A .NET exception is its own script value: its Message is the error's message.
        public static object JScriptExceptionValue(object e, VsaEngine engine)
        {
            return e;
        }
    }

    public static class Throw
    {
        public static Exception JScriptThrow(object value)
        {
            return new Exception(Convert.ToString(value, true));
        }
    }

    public static class Convert
    {
        // JScript's string form: null as "null", booleans in lower case, an exception as its full text.
        public static string ToString(object value, bool explicitOK)
        {
            if (value == null || value is DBNull)
                return "null";
            if (value is bool)
                return (bool)value ? "true" : "false";
            return System.Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        public static object ToObject(object value, VsaEngine engine)
        {
            return value;
        }
    }

    public static class Equality
    {
        // JScript's loose equality: null and DBNull equal each other; other values are equal when their string forms are.
        public static bool JScriptEquals(object v1, object v2)
        {
            bool v1IsNull = v1 == null || v1 is DBNull;
            bool v2IsNull = v2 == null || v2 is DBNull;
            if (v1IsNull || v2IsNull)
                return v1IsNull && v2IsNull;
            return Convert.ToString(v1, true) == Convert.ToString(v2, true);
        }
    }
}

namespace Microsoft.JScript.Vsa
{
    public class VsaEngine
    {
        internal readonly List<Assembly> references = new List<Assembly>();
        private readonly Stack<GlobalScope> scopes = new Stack<GlobalScope>();

        internal GlobalScope CurrentScope
        {
            get { return scopes.Peek(); }
        }

        public static VsaEngine CreateEngine()
        {
            return new VsaEngine();
        }

        // An engine that references those of the named assemblies that load here, with its global scope current.
        public static GlobalScope CreateEngineAndGetGlobalScope(bool fast, string[] assemblyNames)
        {
            VsaEngine engine = new VsaEngine();
            foreach (string assemblyName in assemblyNames)
            {
                try
                {
                    engine.references.Add(Assembly.Load(assemblyName));
                }
                catch (IOException)
                {
                    // not to be had here
                }
            }
            GlobalScope scope = new GlobalScope(null, engine);
            engine.PushScriptObject(scope);
            return scope;
        }

        public void PushScriptObject(GlobalScope scope)
        {
            scopes.Push(scope);
        }

        public GlobalScope PopScriptObject()
        {
            return scopes.Pop();
        }
    }
}
