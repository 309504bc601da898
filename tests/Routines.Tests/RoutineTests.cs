/*
 * Runs each routine through the host command on files in a temporary folder made per test, and
 * checks exit codes, outputs and error text. Base64 outputs are decoded back into bytes, text, XML
 * or a zip archive. xUnit makes a new instance for each test, so each gets its own folder, removed
 * in Dispose. The last test starts each launcher program on its own and expects it to finish
 * silently.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Xunit;

public class RoutineTests : IDisposable
{
    private readonly string dir = Path.Combine(Path.GetTempPath(), "RoutineTests" + Guid.NewGuid().ToString("N"));

    public RoutineTests()
    {
        Directory.CreateDirectory(dir);
    }

    public void Dispose()
    {
        Directory.Delete(dir, true);
    }

    private string WriteFile(string name, byte[] bytes)
    {
        string path = Path.Combine(dir, name);
        // Creating the parent folders lets names with subfolders, such as "a/b/c/report2.log", be
        // written directly.
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        File.WriteAllBytes(path, bytes);
        return path;
    }

    private static string Decode(string base64)
    {
        return Encoding.UTF8.GetString(Convert.FromBase64String(base64));
    }

    [Theory]
    [InlineData("RenderFile")]
    [InlineData("EmailFile")]
    public void RendersFileNameAndBase64OfItsBytes(string routine)
    {
        byte[] bytes = { 0, 1, 2, 200, 255, 10 };
        HostRun run = HostRun.Routine(routine, WriteFile("data.bin", bytes));

        Assert.Equal(0, run.ExitCode);
        // The expected outputs are the bare file name, then the file's raw bytes in base64.
        Assert.Equal(new[] { "data.bin", Convert.ToBase64String(bytes) }, run.Outputs);
    }

    [Fact]
    public void TailFileReturnsTheLast512KBOfALargerFile()
    {
        // Each line is 12 characters: "line ", six digits and "\n". 60000 lines give 720000 bytes,
        // more than 512 * 1024 = 524288.
        string text = string.Concat(Enumerable.Range(0, 60000).Select(i => "line " + i.ToString("D6") + "\n"));
        HostRun run = HostRun.Routine("TailFile", WriteFile("big.log", Encoding.UTF8.GetBytes(text)));

        Assert.Equal(0, run.ExitCode);
        Assert.Equal("big.log", run.Outputs[0]);
        string tail = Decode(run.Outputs[1]);
        // The tail may fall short of 524288 characters by at most one 12-character line. Because
        // the text is ASCII, the character count equals the byte count.
        Assert.InRange(tail.Length, 512 * 1024 - 12, 512 * 1024);
        Assert.EndsWith("line 059999\n", tail);
        // 720000 - 524288 = 195712 leading bytes lie outside the tail, so the first line can't
        // appear in it.
        Assert.DoesNotContain("line 000000", tail);
    }

    [Fact]
    public void LogInputsLogsEachInputAndRequestOriginArgument()
    {
        HostRun run = HostRun.Routine("LogInputs", "first", "second arg");

        Assert.Equal(0, run.ExitCode);
        Assert.Contains("Logging input arguments, 2 total", run.Text);
        Assert.Contains("Input Arg 0 = first", run.Text);
        Assert.Contains("Input Arg 1 = second arg", run.Text);
        Assert.Contains("Logging request origin parameters, 2 total", run.Text);
        // The host adds the user name and the machine name as the two request-origin arguments.
        Assert.Contains("Request Origin Arg 0 = " + Environment.UserName, run.Text);
        Assert.Contains("Request Origin Arg 1 = " + Environment.MachineName, run.Text);
    }

    [Fact]
    public void ListProcessesRendersATableWithARowPerProcess()
    {
        HostRun run = HostRun.Routine("ListProcesses");

        Assert.Equal(0, run.ExitCode);
        Assert.Equal("ProcList.html", run.Outputs[0]);
        string html = Decode(run.Outputs[1]);
        Assert.StartsWith("<html><body><table border=1><tr><th>Process ID</th>", html);
        // The host process running the routine lists itself, so a row for its own ID must be
        // present.
        Assert.Contains("<tr><td>" + run.ProcessId + "</td>", html);
    }

    // The CPU share in the table's row for that process.
    private static double CpuUsage(string html, int processId)
    {
        // Matches the process's row, skips its second cell and captures the number before "%" in
        // the third.
        Match row = Regex.Match(html, "<tr><td>" + processId + "</td><td>[^<]*</td><td>([0-9.]+)%</td>");
        Assert.True(row.Success, "no row for process " + processId);
        return double.Parse(row.Groups[1].Value, CultureInfo.InvariantCulture);
    }

    [Fact]
    public void ListProcessesReadsEachOfTwoSameNamedProcessesFromItsOwnCounters()
    {
        // Both processes are python3, one spinning and one sleeping. The busy one only shows more
        // CPU if each row's figure comes from that process alone.
        using (Process busy = Process.Start("/usr/bin/python3", "-c \"while True: pass\""))
        using (Process idle = Process.Start("/usr/bin/python3", "-c \"import time; time.sleep(60)\""))
        {
            try
            {
                string html = Decode(HostRun.Routine("ListProcesses").Outputs[1]);

                Assert.True(CpuUsage(html, busy.Id) > CpuUsage(html, idle.Id), html);
            }
            finally
            {
                // The finally block kills both processes even when the assertion fails, since one
                // would otherwise spin forever.
                busy.Kill();
                idle.Kill();
            }
        }
    }

    [Fact]
    public void SearchFileNamesListsMatchingFilesAtAnyDepth()
    {
        string first = WriteFile("a/report1.txt", new byte[0]);
        string second = WriteFile("a/b/c/report2.log", new byte[0]);
        WriteFile("a/notes.txt", new byte[0]);

        // Two matching files at different depths and one that doesn't match. The list must hold
        // exactly the two full paths.
        HostRun run = HostRun.Routine("SearchFileNames", dir, "report");

        Assert.Equal(0, run.ExitCode);
        XElement list = XElement.Parse(run.Outputs.Single());
        Assert.Equal("l", list.Name.LocalName);
        // Both sides are sorted, because the order in which files are found isn't fixed.
        Assert.Equal(new[] { first, second }.OrderBy(path => path), list.Elements("f").Select(f => f.Value).OrderBy(path => path));
    }

    [Fact]
    public void GetDirectoryTreeXMLReturnsTrueAndTheTree()
    {
        WriteFile("sub/inner.txt", new byte[0]);

        // The second argument "true" asks for the tree, so the outputs are the return code as
        // "True", then the tree's XML.
        HostRun run = HostRun.Routine("GetDirectoryTreeXML", dir, "true");

        Assert.Equal(0, run.ExitCode);
        Assert.Equal("True", run.Outputs[0]);
        XElement tree = XElement.Parse(run.Outputs[1]);
        Assert.Equal("inner.txt", tree.Elements().Single(e => (string)e.Attribute("name") == "sub").Elements().Single().Attribute("name").Value);
    }

    [Fact]
    public void GetDirectoryTreeXMLFailureAndNoResponseBranches()
    {
        // A missing folder fails with exit code 1. The only output is "False", and the error text
        // names the missing path.
        HostRun unreadable = HostRun.Routine("GetDirectoryTreeXML", Path.Combine(dir, "missing"), "true");
        Assert.Equal(1, unreadable.ExitCode);
        Assert.Equal(new[] { "False" }, unreadable.Outputs);
        Assert.Contains("missing", unreadable.Errors.Single());

        // Only "true" in lower case asks for the tree.
        HostRun noResponse = HostRun.Routine("GetDirectoryTreeXML", dir, "True");
        Assert.Equal(0, noResponse.ExitCode);
        Assert.Equal(new[] { "True", "" }, noResponse.Outputs);
    }

    [Fact]
    public void ZipAndRenderFileReturnsAZipHoldingTheFile()
    {
        // Only the last extension is replaced: "report.v1.txt" is expected as "report.v1.zip",
        // while the entry inside keeps the full original name.
        HostRun run = HostRun.Routine("ZipAndRenderFile", WriteFile("report.v1.txt", Encoding.UTF8.GetBytes("zipped text")));

        Assert.Equal(0, run.ExitCode);
        Assert.Equal("report.v1.zip", run.Outputs[0]);
        using (ZipArchive zip = new ZipArchive(new MemoryStream(Convert.FromBase64String(run.Outputs[1]))))
        using (StreamReader entry = new StreamReader(zip.Entries.Single(e => e.Name == "report.v1.txt").Open()))
            Assert.Equal("zipped text", entry.ReadToEnd());
    }

    [Fact]
    public void ZipAndRenderFileReportsAFileThatCannotBeCompressed()
    {
        HostRun run = HostRun.Routine("ZipAndRenderFile", Path.Combine(dir, "missing.txt"));

        Assert.Empty(run.Outputs);
        Assert.Equal(new[] { "Compress file bytes operation failed" }, run.Errors);
    }

    /// <summary>
    /// Each case leaves out an argument or names a missing file. Only the start of the error is
    /// compared, so any text that follows the message doesn't matter.
    /// </summary>
    [Theory]
    [InlineData("No directory name provided", "RenderFile")]
    [InlineData("No directory name provided", "EmailFile")]
    [InlineData("Specified file path does not exist", "TailFile", "/no/such/file.log")]
    [InlineData("The directory name and search term are required", "SearchFileNames", "/tmp")]
    [InlineData("Index was out of range", "GetDirectoryTreeXML", "/tmp")]
    public void MissingInputFailsWithItsError(string error, string routine, params string[] args)
    {
        HostRun run = HostRun.Routine(routine, args);

        Assert.Equal(1, run.ExitCode);
        Assert.Empty(run.Outputs);
        Assert.StartsWith(error, run.Errors.Single());
    }

    [Theory]
    [InlineData("TailFile.exe")]
    [InlineData("FTPUpload.exe")]
    [InlineData("SearchFileNames.exe")]
    [InlineData("ListProcesses.exe")]
    [InlineData("GetDirectoryTreeXML.exe")]
    [InlineData("ZipAndRenderFile.exe")]
    public void LauncherStartsTheEngineAndImportsItsNamespaces(string launcher)
    {
        // With no arguments, each launcher is expected to start its engine, import its namespaces
        // and exit with code 0 and no output at all.
        HostRun run = HostRun.Run(launcher);

        Assert.Equal(0, run.ExitCode);
        Assert.Equal("", run.Text);
    }
}
