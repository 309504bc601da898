 using Microsoft.JScript.Vsa;
 using Microsoft.JScript;
 using System.Reflection;



[assembly: System.Runtime.InteropServices.ComVisible(false)]
[assembly: AssemblyFileVersion("7.5.2.1")]
