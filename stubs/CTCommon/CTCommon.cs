// Stand-in for the host's CTCommon assembly: only the members that the routines call.
using System;

namespace CTCommon
{
    public class BasicRetStruct
    {
        public bool ReturnCode;
        public object ReturnValue;
        public string Errors;
    }

    public class LogUtil
    {
        public enum LOG_SEVERITIES { Error }
        public enum LevelEnum { ERROR }
        public enum LogSourceApp { kvFramework }
        public enum LogLevel { kvErrorMsg }

        public static readonly LogUtil Instance = new LogUtil();

        // The callers give source and level as ints or as the enums above; each call writes one line to the console.
        public void LogOutput(object source, object level, string message)
        {
            Console.WriteLine("[" + source + "/" + level + "] " + message);
        }
    }
}
