/*
 * Runs the FTPUpload and ZipAndFTPUpload routines through the host command against a real FTP
 * server process. xUnit builds one FtpServer for the whole test class through IClassFixture, so
 * every test shares its root folder and port. Each test gets a new FtpUploadTests instance, which
 * writes a fresh local file and deletes it afterwards. The routines reach the server only through
 * the environment variables from Settings, which the host's GetFTPClient reads.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;

// A real FTP server, Debian's pyftpdlib, on a free port of 127.0.0.1, serving a folder of its own.
public class FtpServer : IDisposable
{
    /// <summary>
    /// A GUID in the folder name keeps concurrent fixtures from sharing or deleting each other's
    /// files.
    /// </summary>
    public readonly string Root = Path.Combine(Path.GetTempPath(), "FtpServer" + Guid.NewGuid().ToString("N"));
    public readonly int Port = FreePort();
    private readonly Process server;

    public FtpServer()
    {
        // The uploads folder must exist, because Settings names "uploads" as the upload folder and
        // the routines write into it.
        Directory.CreateDirectory(Path.Combine(Root, "uploads"));
        // Standard error is redirected and drained by BeginErrorReadLine. No handler is attached,
        // so the output is dropped, but the pipe can't fill and stall the server.
        server = Process.Start(new ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " + Port + " -w -d \"" + Root + "\"") { UseShellExecute = false, RedirectStandardError = true });
        server.BeginErrorReadLine();
        // The server is polled until it accepts a connection, 100 ms apart. When tries reaches 50,
        // the filter no longer matches, so after about 5 seconds the SocketException escapes and
        // the fixture fails.
        for (int tries = 0; ; tries++)
        {
            try
            {
                new TcpClient("127.0.0.1", Port).Close();
                return;
            }
            catch (SocketException) when (tries < 50)
            {
                Thread.Sleep(100);
            }
        }
    }

    /// <summary>
    /// Port 0 lets the system pick a free port. The listener is stopped at once, so the port is
    /// free but not reserved. That also makes it a port where nothing listens, for the no-server
    /// case.
    /// </summary>
    public static int FreePort()
    {
        TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    // The host stand-in's settings that point the routines at this server, or at a port where none listens.
    public static Dictionary<string, string> Settings(int port)
    {
        return new Dictionary<string, string>
        {
            { "CTS_FTP_SERVER", "127.0.0.1" }, { "CTS_FTP_PORT", port.ToString() },
            { "CTS_FTP_USER", "anonymous" }, { "CTS_FTP_PASSWORD", "guest" }, { "CTS_FTP_UPLOADS_DIR", "uploads" }
        };
    }

    public void Dispose()
    {
        // Waiting for exit lets the server let go of its files before the folder is deleted
        // recursively.
        server.Kill();
        server.WaitForExit();
        Directory.Delete(Root, true);
    }
}

public class FtpUploadTests : IClassFixture<FtpServer>, IDisposable
{
    private readonly FtpServer server;
    /// <summary>
    /// The name ends in ".data.bin", so GetFileNameWithoutExtension drops only ".bin". For example,
    /// "FtpUploadTests1a2b.data.bin" is expected upstream as "FtpUploadTests1a2b.data.zip".
    /// </summary>
    private readonly string file = Path.Combine(Path.GetTempPath(), "FtpUploadTests" + Guid.NewGuid().ToString("N") + ".data.bin");
    private readonly byte[] bytes = { 0, 1, 2, 200, 255, 10, 13 };

    public FtpUploadTests(FtpServer server)
    {
        this.server = server;
        File.WriteAllBytes(file, bytes);
    }

    public void Dispose()
    {
        File.Delete(file);
    }

    // The host stand-in's command, pointed at the FTP server on that port.
    private static HostRun Routine(int port, string routine, params string[] args)
    {
        return HostRun.Run(FtpServer.Settings(port), "CTSHost.exe", new[] { routine }.Concat(args).ToArray());
    }

    private string Uploaded(string name)
    {
        return Path.Combine(server.Root, "uploads", name);
    }

    [Fact]
    public void FTPUploadSendsTheFileByteForByte()
    {
        // The local path is passed whole, but the file is expected under its bare file name in the
        // server's uploads folder.
        HostRun run = Routine(server.Port, "FTPUpload", file);

        Assert.Equal(0, run.ExitCode);
        Assert.Equal(bytes, File.ReadAllBytes(Uploaded(Path.GetFileName(file))));
    }

    [Fact]
    public void ZipAndFTPUploadSendsAZipHoldingTheFile()
    {
        HostRun run = Routine(server.Port, "ZipAndFTPUpload", file);

        Assert.Equal(0, run.ExitCode);
        using (ZipArchive zip = ZipFile.OpenRead(Uploaded(Path.GetFileNameWithoutExtension(file) + ".zip")))
        using (MemoryStream entry = new MemoryStream())
        {
            zip.Entries.Single(e => e.Name == Path.GetFileName(file)).Open().CopyTo(entry);
            Assert.Equal(bytes, entry.ToArray());
        }
    }

    [Theory]
    [InlineData("FTPUpload")]
    [InlineData("ZipAndFTPUpload")]
    public void FailedUploadsAreReported(string routine)
    {
        // Three failures, each giving exit code 1 from the host. With no argument, the routine
        // reports the missing path. With a missing local file, the read throws inside Upload. With
        // a port where nothing listens, the connection fails. Each of the last two leaves
        // ReturnCode false, which the routine reports as an upload failure.
        HostRun noPath = Routine(server.Port, routine);
        Assert.Equal(1, noPath.ExitCode);
        Assert.Equal(new[] { "No file path provided" }, noPath.Errors);

        HostRun missingFile = Routine(server.Port, routine, file + ".missing");
        Assert.Equal(1, missingFile.ExitCode);
        Assert.Equal(new[] { "Upload operation failed" }, missingFile.Errors);

        HostRun noServer = Routine(FtpServer.FreePort(), routine, file);
        Assert.Equal(1, noServer.ExitCode);
        Assert.Equal(new[] { "Upload operation failed" }, noServer.Errors);
    }
}
