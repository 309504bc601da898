/*
 * Starts a built program from the test output folder under mono, with each argument quoted and
 * with extra environment variables. It reads the program's whole standard output, then splits the
 * lines the host prints with "Output: " and "Error: " prefixes into Outputs and Errors, keeping
 * their order.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;

// Runs a built program of this folder under Mono, as its user does.
public class HostRun
{
    public int ExitCode;
    public int ProcessId;
    public string Text;

    // What the host stand-in printed as the routine's OutputArgs, in order.
    public string[] Outputs
    {
        get { return Lines("Output: "); }
    }

    public string[] Errors
    {
        get { return Lines("Error: "); }
    }

    private string[] Lines(string prefix)
    {
        // Only lines that begin with the prefix count; the prefix is cut off, and an empty
        // remainder gives an empty entry.
        return Text.Split('\n').Where(line => line.StartsWith(prefix)).Select(line => line.Substring(prefix.Length)).ToArray();
    }

    public static HostRun Run(string program, params string[] args)
    {
        return Run(new Dictionary<string, string>(), program, args);
    }

    public static HostRun Run(IDictionary<string, string> environment, string program, params string[] args)
    {
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program);
        // Each argument is wrapped in double quotes so one with spaces, such as "second arg",
        // arrives as a single argument.
        ProcessStartInfo startInfo = new ProcessStartInfo("mono", string.Join(" ", new[] { exe }.Concat(args).Select(arg => "\"" + arg + "\"")));
        startInfo.UseShellExecute = false;
        startInfo.RedirectStandardOutput = true;
        foreach (KeyValuePair<string, string> variable in environment)
            startInfo.EnvironmentVariables[variable.Key] = variable.Value;
        using (Process process = Process.Start(startInfo))
        {
            // Standard output is read to the end before WaitForExit, so a full pipe can't block
            // the child while the test waits. ProcessId is the mono process itself, which the
            // process-list test looks for in its own output.
            HostRun run = new HostRun { ProcessId = process.Id, Text = process.StandardOutput.ReadToEnd() };
            process.WaitForExit();
            run.ExitCode = process.ExitCode;
            return run;
        }
    }

    // The host stand-in's command: CTSHost.exe <RoutineClass> [args...].
    public static HostRun Routine(string routine, params string[] args)
    {
        return Run("CTSHost.exe", new[] { routine }.Concat(args).ToArray());
    }
}
