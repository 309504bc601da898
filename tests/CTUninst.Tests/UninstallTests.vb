''' <summary>
''' Runs the built CTUninst.exe under Mono, as its user does, on a product tree laid out in a
''' temporary folder: CTUninst.exe at its root, bin beside it and a data folder that
''' bin\CTGlobal.config names. The programs it starts are the stand-in in stubs/, which logs each
''' call.
''' </summary>
Public Class UninstallTests
    Implements IDisposable

    ''' <summary>
    ''' Found once for the class by walking up from the test output folder, so every test instance
    ''' shares the same stubs path.
    ''' </summary>
    Private Shared ReadOnly sStubsDir As String = FindStubsDir()

    Private ReadOnly sRootDir As String
    Private ReadOnly sBinDir As String
    Private ReadOnly sDataDir As String
    Private ReadOnly sLogFile As String

    Public Sub New()

        ' Format "N" gives the GUID as 32 hex digits with no hyphens, so each test instance gets
        ' its own root folder and runs cannot see one another's files.
        sRootDir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "CTUninstTest" & Guid.NewGuid().ToString("N"))
        sBinDir = System.IO.Path.Combine(sRootDir, "bin")
        sDataDir = System.IO.Path.Combine(sRootDir, "data")
        sLogFile = System.IO.Path.Combine(sRootDir, "calls.log")

        ' Twelve levels, deeper than the ten that the delete lists one by one.
        Dim sDir As String = sDataDir
        ' Each pass nests the new folder inside the previous one and puts one data.txt in it,
        ' which is why AssertNothingChanged counts exactly 12 files.
        For iLevel As Integer = 1 To 12
            sDir = System.IO.Path.Combine(sDir, "level" & iLevel)
            System.IO.Directory.CreateDirectory(sDir)
            System.IO.File.WriteAllText(System.IO.Path.Combine(sDir, "data.txt"), "data")
        Next

        ' The sub folder and its kept.txt let AssertUninstalled check that the bin cleanup leaves
        ' subfolders alone.
        System.IO.Directory.CreateDirectory(System.IO.Path.Combine(sBinDir, "sub"))
        System.IO.File.Copy(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CTUninst.exe"), System.IO.Path.Combine(sRootDir, "CTUninst.exe"))
        ' The same logging stub is copied under two names, and its log lines carry the name it was
        ' started as.
        System.IO.File.Copy(System.IO.Path.Combine(sStubsDir, "record-call"), System.IO.Path.Combine(sBinDir, "CTOutProcCOMInst1.exe"))
        System.IO.File.Copy(System.IO.Path.Combine(sStubsDir, "record-call"), System.IO.Path.Combine(sBinDir, "CTOutProcCOMInst2.exe"))
        ' CTUninst finds the data folder only through this config, so the data path is written
        ' into it as plain text.
        System.IO.File.WriteAllText(System.IO.Path.Combine(sBinDir, "CTGlobal.config"), "<CTGlobal><CogDataHome>" & sDataDir & "</CogDataHome></CTGlobal>")
        ' This is the one file AssertUninstalled expects to remain in bin.
        System.IO.File.WriteAllText(System.IO.Path.Combine(sBinDir, "CTUninstall.EXE"), "kept")
        System.IO.File.WriteAllText(System.IO.Path.Combine(sBinDir, "sub", "kept.txt"), "kept")

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recursive delete removes the whole tree, including anything the run left behind.
        System.IO.Directory.Delete(sRootDir, True)
    End Sub

    Private Shared Function FindStubsDir() As String

        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Each pass climbs one folder. TrimEnd is needed because BaseDirectory ends with a
        ' separator: for "/r/t/bin/" it gives "/r/t/bin", then the parent "/r/t".
        Do Until System.IO.Directory.Exists(System.IO.Path.Combine(sDir, "stubs"))
            sDir = System.IO.Path.GetDirectoryName(sDir.TrimEnd(System.IO.Path.DirectorySeparatorChar))
        Loop
        Return System.IO.Path.Combine(sDir, "stubs")

    End Function

    ''' <summary>
    ''' Starts CTUninst.exe with the arguments, types sAnswer at its prompt when given, and
    ''' returns what it printed.
    ''' </summary>
    Private Function RunUninst(ByVal sArgs As String, Optional ByVal sAnswer As String = Nothing, Optional ByVal bWindirSet As Boolean = True) As String

        ' The exe path is wrapped in quotes so that a temp path containing spaces stays one
        ' argument, and sArgs follows unquoted.
        Dim poStartInfo As New ProcessStartInfo("mono", Chr(34) & System.IO.Path.Combine(sRootDir, "CTUninst.exe") & Chr(34) & " " & sArgs)
        poStartInfo.UseShellExecute = False
        poStartInfo.RedirectStandardInput = True
        poStartInfo.RedirectStandardOutput = True
        ' The stub reads this variable to know where to append its log lines.
        poStartInfo.EnvironmentVariables("STUB_CALL_LOG") = sLogFile
        ' The inherited value is removed first, so with bWindirSet False the child process starts
        ' with no windir at all.
        poStartInfo.EnvironmentVariables.Remove("windir")
        If bWindirSet Then
            poStartInfo.EnvironmentVariables("windir") = System.IO.Path.Combine(sStubsDir, "windir")
        End If

        Using poProcess As Process = Process.Start(poStartInfo)
            ' The answer is written before any output is read; it waits in the pipe until the
            ' prompt reads it.
            If sAnswer IsNot Nothing Then
                poProcess.StandardInput.WriteLine(sAnswer)
            End If
            ' Output is read to the end before waiting, so a full output pipe cannot stall the
            ' child while the test waits for it to exit.
            Dim sOutput As String = poProcess.StandardOutput.ReadToEnd()
            poProcess.WaitForExit()
            Return sOutput
        End Using

    End Function

    Private Function LoggedCalls() As String()
        ' No log file means no stub was ever started, and the empty array lets Assert.Empty pass.
        If Not System.IO.File.Exists(sLogFile) Then
            Return New String() {}
        End If
        Return System.IO.File.ReadAllLines(sLogFile)
    End Function

    Private Sub AssertUninstalled()
        Assert.False(System.IO.Directory.Exists(sDataDir))
        ' GetFiles searches only the top level of bin. Exact equality requires the config and both
        ' stub copies to be gone.
        Assert.Equal(New String() {"CTUninstall.EXE"}, Array.ConvertAll(System.IO.Directory.GetFiles(sBinDir), AddressOf System.IO.Path.GetFileName))
        Assert.True(System.IO.File.Exists(System.IO.Path.Combine(sBinDir, "sub", "kept.txt")))
    End Sub

    Private Sub AssertNothingChanged()
        Assert.True(System.IO.File.Exists(System.IO.Path.Combine(sBinDir, "CTGlobal.config")))
        Assert.Equal(12, System.IO.Directory.GetFiles(sDataDir, "*", System.IO.SearchOption.AllDirectories).Length)
        Assert.Empty(LoggedCalls())
    End Sub

    <Fact>
    Public Sub DashYRunsEachStepAndRemovesDataAndBinFiles()

        Dim sOutput As String = RunUninst("-y")

        Assert.Contains("Attempting to remove custom environmental variable", sOutput)
        ' The comparison covers both order and content, so the logged calls must come in this
        ' exact sequence.
        Assert.Equal(New String() {
            "CTOutProcCOMInst1.exe /unregserver",
            "CTOutProcCOMInst2.exe /unregserver",
            "Schtasks.exe /delete /tn ""Start Obvezo CTDsktpInteract"" /f",
            "aspnet_regiis.exe -pz CTSIPCKeyContainer1",
            "net.exe localgroup CTSIPC_CliUsers /delete",
            "net.exe localgroup CTSIPC_Actors /delete",
            "net.exe localgroup CTSIPC_Admins /delete"}, LoggedCalls())
        AssertUninstalled()

    End Sub

    <Fact>
    Public Sub PromptAnsweredNoChangesNothing()

        Assert.Contains("Are you sure you want to proceed with the uninstall (y/n)?", RunUninst("", "n"))
        AssertNothingChanged()

    End Sub

    <Fact>
    Public Sub PromptAnsweredYesUninstalls()

        RunUninst("", "y")
        AssertUninstalled()

    End Sub

    <Fact>
    Public Sub QuestionMarkPrintsUsage()

        Assert.Contains("Usage: CTUninst [Option]", RunUninst("-?"))
        AssertNothingChanged()

    End Sub

    <Fact>
    Public Sub MissingDataFolderStillRemovesBinFiles()

        ' The data folder is removed before the run, so only the bin cleanup is left to check.
        System.IO.Directory.Delete(sDataDir, True)

        RunUninst("-y")

        AssertUninstalled()

    End Sub

    <Fact>
    Public Sub MissingWindirIsReportedAndLaterStepsStillRun()

        Dim sOutput As String = RunUninst("-y", bWindirSet:=False)

        Assert.Contains("Unable to read environmental variable", sOutput)
        ' With windir unset, no net.exe or Schtasks.exe call may appear in the log, yet the
        ' removal of files must still complete.
        Assert.DoesNotContain(LoggedCalls(), Function(sCall) sCall.StartsWith("net.exe") OrElse sCall.StartsWith("Schtasks.exe"))
        AssertUninstalled()

    End Sub

End Class
