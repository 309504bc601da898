// Stand-in for the product's host (CTSHost), which loads the routines as plug-ins: the types that
// the routines are handed, and the host's part as one command,
//   CTSHost.exe <RoutineClass> [args...]
// which creates the routine class from the part assemblies beside it, passes the args as its
// input and the request's origin (user and machine name), calls RunRoutine and prints the result.
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml.Linq;
using CTCommon;

namespace CTSHost
{
    public interface IBasicRoutineRun1
    {
        bool RunRoutine(ServerContextAccessor oServerContextAccessor, SessionContextAccessor oSessionContextAccessor, CallParamsAccessor oCallParamsAccessor);
    }

    public class CallParamsAccessor
    {
        public ArrayList InputArgs = new ArrayList();
        public ArrayList OutputArgs = new ArrayList();
        public ArrayList OutputErrors = new ArrayList();
        public ArrayList ReqOriginArgs = new ArrayList();
    }

    public class SessionContextAccessor
    {
    }

    public class ServerContextAccessor
    {
        public string StringToBase64String(string s)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(s));
        }

        // The paths of the files under dir, at any depth, whose names hold the term.
        public ArrayList SearchFileNames(string dir, string term)
        {
            return new ArrayList(Directory.GetFiles(dir, "*" + term + "*", SearchOption.AllDirectories));
        }

        public BasicRetStruct GetDirectoryTreeXML(string dir, bool bResponseNeeded)
        {
            BasicRetStruct result = new BasicRetStruct();
            try
            {
                XElement tree = DirectoryElement(new DirectoryInfo(dir));
                if (bResponseNeeded)
                    result.ReturnValue = tree.ToString(SaveOptions.DisableFormatting);
                result.ReturnCode = true;
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                result.Errors = e.Message;
            }
            return result;
        }

        private static XElement DirectoryElement(DirectoryInfo dir)
        {
            return new XElement("dir", new XAttribute("name", dir.Name),
                dir.GetDirectories().Select(DirectoryElement),
                dir.GetFiles().Select(file => new XElement("file", new XAttribute("name", file.Name))));
        }

        // The bytes of a zip archive that holds the file; null when the file can't be read.
        public byte[] GetCompressedFileBytes(string path)
        {
            try
            {
                return FTPClient.CompressFile(path);
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                return null;
            }
        }

        // A client for the FTP server that the environment names: CTS_FTP_SERVER, CTS_FTP_PORT,
        // CTS_FTP_USER, CTS_FTP_PASSWORD and CTS_FTP_UPLOADS_DIR, the server's folder for uploads.
        public FTPClient GetFTPClient()
        {
            return new FTPClient(Environment.GetEnvironmentVariable("CTS_FTP_SERVER"), Environment.GetEnvironmentVariable("CTS_FTP_PORT"),
                Environment.GetEnvironmentVariable("CTS_FTP_USER"), Environment.GetEnvironmentVariable("CTS_FTP_PASSWORD"),
                Environment.GetEnvironmentVariable("CTS_FTP_UPLOADS_DIR"));
        }
    }

    public static class Host
    {
        public static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("Usage: CTSHost <RoutineClass> [args...]");
                return 2;
            }
            CallParamsAccessor callParams = new CallParamsAccessor();
            callParams.InputArgs.AddRange(args.Skip(1).ToArray());
            callParams.ReqOriginArgs.Add(Environment.UserName);
            callParams.ReqOriginArgs.Add(Environment.MachineName);

            bool result = CreateRoutine(args[0]).RunRoutine(new ServerContextAccessor(), new SessionContextAccessor(), callParams);

            Console.WriteLine("Result: " + result);
            foreach (object output in callParams.OutputArgs)
                Console.WriteLine("Output: " + output);
            foreach (object error in callParams.OutputErrors)
                Console.WriteLine("Error: " + error);
            return result ? 0 : 1;
        }

        // The routine class of that name in the assemblies beside the host.
        private static IBasicRoutineRun1 CreateRoutine(string className)
        {
            string dir = Path.GetDirectoryName(typeof(Host).Assembly.Location);
            foreach (string file in Directory.GetFiles(dir, "*.dll").Concat(Directory.GetFiles(dir, "*.exe")))
            {
                Type type = Assembly.LoadFrom(file).GetType(className);
                if (type != null && typeof(IBasicRoutineRun1).IsAssignableFrom(type))
                    return (IBasicRoutineRun1)Activator.CreateInstance(type);
            }
            throw new ArgumentException("No routine class named " + className + " in " + dir);
        }
    }
}
