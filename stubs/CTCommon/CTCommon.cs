// Stand-in for the host's CTCommon assembly: only the members that the routines call.
using System;
using System.IO;
using System.IO.Compression;
using System.Net;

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

    // The host's FTP client: sends files to the FTP server that it was made for.
    public class FTPClient
    {
        public string FTPUploadsDir;
        private readonly string server;
        private readonly string port;
        private readonly NetworkCredential credential;

        public FTPClient(string server, string port, string user, string password, string uploadsDir)
        {
            this.server = server;
            this.port = port;
            credential = new NetworkCredential(user, password);
            FTPUploadsDir = uploadsDir;
        }

        public BasicRetStruct UploadFile(string localPath, string remoteDir, string remoteName)
        {
            return Upload(() => File.ReadAllBytes(localPath), remoteDir, remoteName);
        }

        public BasicRetStruct CompressAndUploadFile(string localPath, string remoteDir, string zipName)
        {
            return Upload(() => CompressFile(localPath), remoteDir, zipName);
        }

        // The bytes of a zip archive that holds the file.
        public static byte[] CompressFile(string path)
        {
            using (FileStream file = File.OpenRead(path))
            using (MemoryStream zip = new MemoryStream())
            {
                using (ZipArchive archive = new ZipArchive(zip, ZipArchiveMode.Create))
                using (Stream entry = archive.CreateEntry(Path.GetFileName(path)).Open())
                    file.CopyTo(entry);
                return zip.ToArray();
            }
        }

        private BasicRetStruct Upload(Func<byte[]> readBytes, string remoteDir, string remoteName)
        {
            BasicRetStruct result = new BasicRetStruct();
            try
            {
                byte[] bytes = readBytes();
                string path = (remoteDir.Trim('/') + "/" + remoteName).TrimStart('/');
                FtpWebRequest request = (FtpWebRequest)WebRequest.Create("ftp://" + server + ":" + port + "/" + path);
                request.Method = WebRequestMethods.Ftp.UploadFile;
                request.Credentials = credential;
                using (Stream stream = request.GetRequestStream())
                    stream.Write(bytes, 0, bytes.Length);
                request.GetResponse().Close();
                result.ReturnCode = true;
            }
            catch (Exception e)
            {
                result.Errors = e.Message;
            }
            return result;
        }
    }
}
