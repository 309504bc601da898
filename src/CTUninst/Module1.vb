''' <summary>
''' Console uninstaller that undoes installer changes on Windows. It unregisters two out-of-process
''' COM servers and removes a scheduled task, an ASP.NET RSA key container and three local groups.
''' It then deletes the data folder and the files in the product's bin folder, and finally removes
''' the machine-level CTSIPC_HOME variable. Main uses the first command-line argument, or a y/n
''' prompt, to decide whether CustomUnInstall runs, and CustomUnInstall calls the helpers in a fixed
''' order. Every helper that locates files goes through GetRootDir, which reads CTSIPC_HOME, so that
''' variable is cleared last. Helpers report through ByRef output and error strings instead of
''' throwing, and each external step in CustomUnInstall sits in its own Try, so one failure does not
''' stop the rest.
''' </summary>
Module Module1

    Sub Main()

        ' Holds the answer typed at the prompt, and is used only when no argument was given.
        Dim sOptionArg As String
        Dim sArgs() As String

        Try

            sOptionArg = String.Empty

            'a proper array is returned from GetCommandLineArgs but the 0th element is the path to the executable; add one so the rest of the logic works
            sArgs = Environment.GetCommandLineArgs

            ' Either case is replaced by a one-element array, so the Length test below reads it as
            ' "no arguments" instead of failing on Nothing.
            If sArgs Is Nothing Then
                ReDim sArgs(0)
                sArgs(0) = ""
            ElseIf sArgs.Length = 0 Then
                ReDim sArgs(0)
                sArgs(0) = ""
            End If

            'no args - prompt
            If sArgs.Length < 2 Then

                Console.WriteLine("Are you sure you want to proceed with the uninstall (y/n)?")
                sOptionArg = Console.ReadLine()

                ' Only an exact "y" or "Y" runs the uninstall, so " y" or "yes" do nothing. If
                ' input has ended, ReadLine returns Nothing and ToUpper throws, and the outer
                ' Catch prints the message.
                Select Case sOptionArg.ToUpper
                    Case "Y"
                        CustomUnInstall()
                    Case Else
                        'do nothing
                End Select

            Else

                ' Only the first argument is checked, after trimming and upper-casing. So "-y",
                ' "/Y", "\y" and "y" all proceed, while any other value, "-?" included, prints
                ' usage. Extra arguments are ignored.
                Select Case (sArgs(1).ToUpper.Trim = "-Y" _
                   Or sArgs(1).ToUpper.Trim = "/Y" _
                   Or sArgs(1).ToUpper.Trim = "\Y" _
                   Or sArgs(1).ToUpper.Trim = "Y")
                    Case True
                        'uninstall
                        CustomUnInstall()
                    Case Else
                        WriteUsage()
                End Select

            End If

        Catch ex As Exception

            ' Only the message is printed and Main returns normally, so the process exit code does
            ' not reflect the failure.
            Console.WriteLine(ex.Message)

        End Try

    End Sub

    Private Sub WriteUsage()

        Console.WriteLine("Usage: CTUninst [Option]")
        Console.WriteLine("Options:")
        Console.WriteLine("-y     Proceed with custom uninstallation actions")
        Console.WriteLine("-?       Print this help message")

    End Sub

    ''' <summary>
    ''' Runs the removal steps in a fixed order. sOutput and sErrors are reused as scratch channels
    ''' between helpers, and their contents are never printed, so only exceptions caught here reach
    ''' the console.
    ''' </summary>
    Private Sub CustomUnInstall()

        Dim bSuccess As Boolean
        Dim sStep As String
        Dim sOutput As String
        Dim sErrors As String
        Dim sTempOutput As String

        Dim sRootDir As String
        Dim sRootDataDir As String
        Dim sTempFileName As String

        sStep = String.Empty
        sOutput = String.Empty
        sErrors = String.Empty

        sTempOutput = String.Empty

        sRootDir = String.Empty
        sRootDataDir = String.Empty

        sTempFileName = String.Empty

        Try

            sStep = "Attempting to uninstall COM objects"
            Console.WriteLine(sStep)

            sOutput = String.Empty
            sErrors = String.Empty
            ' UnRegisterCOMObj catches its own failures and returns False, so the second server is
            ' still tried when the first is missing. The return values are not checked.
            UnRegisterCOMObj(1, sErrors, sOutput)

            sOutput = String.Empty
            sErrors = String.Empty
            UnRegisterCOMObj(2, sErrors, sOutput)

        Catch ex As Exception

            Console.WriteLine(ex.Message)

        End Try

        Try

            sStep = "Attempting to remove custom scheduled task"
            Console.WriteLine(sStep)

            RemoveSchedTask()

        Catch ex As Exception

            Console.WriteLine(ex.Message)

        End Try

        Try

            sStep = "Attempting to remove custom encryption key container"
            Console.WriteLine(sStep)

            ' The key container is removed through aspnet_regiis; a failure there ends in the
            ' helper's error string, not in this Catch.
            DeleteKeyContainer(sErrors, sOutput)

        Catch ex As Exception

            Console.WriteLine(ex.Message)

        End Try

        Try

            sStep = "Attempting to remove custom user groups created by the installer"
            Console.WriteLine(sStep)

            ' Deletes the three local groups in turn, and stops at the first one whose process
            ' cannot be started.
            DeleteOrigCTGroups(sErrors, sOutput)

        Catch ex As Exception

            Console.WriteLine(ex.Message)

        End Try

        sStep = "Attempting to identify root directory"
        ' This runs after the COM, task, key and group steps and before any file is deleted. The
        ' COM servers that UnRegisterCOMObj runs live in bin and must still exist to run
        ' /unregserver. CTGlobal.config, which GetGlobalConfigSetting reads, also lives in bin.
        GetRootDir(sRootDir, sOutput)

        sStep = "Attempting to remove custom files"
        Console.WriteLine(sStep)

        'find data location from config file
        sRootDataDir = GetGlobalConfigSetting("CogDataHome", sOutput)

        If sRootDataDir.Length = 0 Then
            GetAssumedRootDataDir(sRootDir, sRootDataDir, sOutput)
        End If

        ' Removes the data folder together with its root. The result is ignored, and any listing
        ' error only lands in sOutput.
        bSuccess = RecursiveDeleteFolder(sRootDataDir, sOutput)

        Try

            ' Only the files directly in bin are deleted, so its subfolders and bin itself remain.
            ' If bin does not exist, GetFiles throws and the message is printed.
            For Each sTempFileName In System.IO.Directory.GetFiles(sRootDir & System.IO.Path.DirectorySeparatorChar & "bin")

                Try
                    ' The name is lower-cased before comparing, so a file named ctuninstall.exe is
                    ' kept whatever its casing.
                    If System.IO.Path.GetFileName(sTempFileName).ToLower <> "ctuninstall.exe" Then
                        System.IO.File.Delete(sTempFileName)
                    End If
                Catch exInner As Exception
                    ' One retry after 2 ms covers a file that is briefly locked. A second failure
                    ' is ignored so the loop moves on to the next file.
                    Try
                        System.Threading.Thread.Sleep(2)
                        System.IO.File.Delete(sTempFileName)
                    Catch exRetry As Exception
                        'do nothing
                    End Try
                End Try

            Next

        Catch ex As Exception

            Console.WriteLine(ex.Message)

        End Try

        Try

            sStep = "Attempting to remove custom environmental variable"
            Console.WriteLine(sStep)

            ' Passing Nothing with the Machine target deletes the variable. This step comes last
            ' because GetRootDir, used by the earlier steps, reads it. Writing machine-level
            ' variables needs administrative rights, and without them the exception message is
            ' printed.
            Environment.SetEnvironmentVariable("CTSIPC_HOME", Nothing, EnvironmentVariableTarget.Machine)

        Catch ex As Exception

            Console.WriteLine(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Runs one of the two COM server executables in bin with /unregserver. Note that the caller
    ''' passes its error string first and its output string second.
    ''' </summary>
    Private Function UnRegisterCOMObj(ByVal iInstance As Integer, _
                                      ByRef sOutput As String, _
                                      ByRef sErrors As String) As Boolean

        Dim bSuccess As Boolean
        Dim sStep As String = String.Empty

        Try

            sOutput = String.Empty

            Dim sRootDir As String = String.Empty
            Dim poStartInfo As ProcessStartInfo
            Dim poProcess As Process
            Dim sEXE As String
            Dim sTempErrors As String = String.Empty

            ' The root is resolved again on each call, and any error text from GetRootDir is
            ' discarded.
            GetRootDir(sRootDir, sTempErrors)
            sEXE = sRootDir & System.IO.Path.DirectorySeparatorChar & "bin" & System.IO.Path.DirectorySeparatorChar
            ' Any value other than 1 selects the second server.
            If iInstance = 1 Then
                sEXE &= "CTOutProcCOMInst1.exe"
            Else
                sEXE &= "CTOutProcCOMInst2.exe"
            End If

            sStep = "Starting new process to unregister COM object"

            poStartInfo = New ProcessStartInfo()
            poStartInfo.CreateNoWindow = True
            poStartInfo.UseShellExecute = False
            poStartInfo.FileName = sEXE
            poStartInfo.Arguments = "/unregserver"
            ' Redirecting output needs UseShellExecute set to False. CreateNoWindow keeps the
            ' server from opening a console.
            poStartInfo.RedirectStandardOutput = True

            poProcess = System.Diagnostics.Process.Start(poStartInfo)
            sOutput = poProcess.StandardOutput.ReadToEnd()
            ' The server is waited on before the next step, so it is unregistered before its exe
            ' is deleted. Its output is read first, so a full pipe can't hold it from exiting.
            poProcess.WaitForExit()

            ' True means the process started and exited, not that unregistration worked, because
            ' the exit code is never read.
            bSuccess = True

        Catch ex As Exception

            'update output params
            sErrors = sStep & "; " & ex.Message

        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Collects subfolders up to ten levels below sRootFolder, level by level. It then deletes them
    ''' deepest level first, removing each folder's files before the folder itself, and finishes
    ''' with the root's own files and the root.
    ''' </summary>
    Private Function RecursiveDeleteFolder(ByVal sRootFolder As String, _
                                        ByRef sErrors As String) As Boolean

        sErrors = String.Empty
        Dim bSuccess As Boolean

        Try

            Dim colArray As ArrayList
            Dim colDirsLvl1 As List(Of String)
            Dim colDirsLvl2 As List(Of String)
            Dim colDirsLvl3 As List(Of String)
            Dim colDirsLvl4 As List(Of String)
            Dim colDirsLvl5 As List(Of String)
            Dim colDirsLvl6 As List(Of String)
            Dim colDirsLvl7 As List(Of String)
            Dim colDirsLvl8 As List(Of String)
            Dim colDirsLvl9 As List(Of String)
            Dim colDirsLvl10 As List(Of String)

            Dim sAnActiveDir As String
            Dim sAnActiveFile As String
            Dim sValueParentDir As String
            Dim colActiveDirs As List(Of String)

            sAnActiveDir = String.Empty
            sValueParentDir = String.Empty

            colDirsLvl1 = New List(Of String)
            colDirsLvl2 = New List(Of String)
            colDirsLvl3 = New List(Of String)
            colDirsLvl4 = New List(Of String)
            colDirsLvl5 = New List(Of String)
            colDirsLvl6 = New List(Of String)
            colDirsLvl7 = New List(Of String)
            colDirsLvl8 = New List(Of String)
            colDirsLvl9 = New List(Of String)
            colDirsLvl10 = New List(Of String)

            sAnActiveFile = String.Empty
            colArray = New ArrayList

            ' Level 1 holds the root's immediate subfolders, and each later loop lists the
            ' children of the level before it. For example, root\a\b\c puts a in level 1, b in
            ' level 2 and c in level 3.
            For Each sAnActiveDir In System.IO.Directory.GetDirectories(sRootFolder)
                colDirsLvl1.Add(sAnActiveDir)
            Next

            For Each sValueParentDir In colDirsLvl1

                For Each sAnActiveDir In System.IO.Directory.GetDirectories(sValueParentDir)
                    colDirsLvl2.Add(sAnActiveDir)
                Next

            Next

            For Each sValueParentDir In colDirsLvl2

                For Each sAnActiveDir In System.IO.Directory.GetDirectories(sValueParentDir)
                    colDirsLvl3.Add(sAnActiveDir)
                Next

            Next

            For Each sValueParentDir In colDirsLvl3

                For Each sAnActiveDir In System.IO.Directory.GetDirectories(sValueParentDir)
                    colDirsLvl4.Add(sAnActiveDir)
                Next

            Next

            For Each sValueParentDir In colDirsLvl4

                For Each sAnActiveDir In System.IO.Directory.GetDirectories(sValueParentDir)
                    colDirsLvl5.Add(sAnActiveDir)
                Next

            Next

            For Each sValueParentDir In colDirsLvl5

                For Each sAnActiveDir In System.IO.Directory.GetDirectories(sValueParentDir)
                    colDirsLvl6.Add(sAnActiveDir)
                Next

            Next

            For Each sValueParentDir In colDirsLvl6

                For Each sAnActiveDir In System.IO.Directory.GetDirectories(sValueParentDir)
                    colDirsLvl7.Add(sAnActiveDir)
                Next

            Next

            For Each sValueParentDir In colDirsLvl7

                For Each sAnActiveDir In System.IO.Directory.GetDirectories(sValueParentDir)
                    colDirsLvl8.Add(sAnActiveDir)
                Next

            Next

            For Each sValueParentDir In colDirsLvl8

                For Each sAnActiveDir In System.IO.Directory.GetDirectories(sValueParentDir)
                    colDirsLvl9.Add(sAnActiveDir)
                Next

            Next

            For Each sValueParentDir In colDirsLvl9

                For Each sAnActiveDir In System.IO.Directory.GetDirectories(sValueParentDir)
                    colDirsLvl10.Add(sAnActiveDir)
                Next

            Next

            ' Levels are added deepest first because the GetFiles call below is not inside a Try.
            ' If a parent were deleted recursively first, GetFiles on its already removed child
            ' would throw and abort the whole pass into the outer Catch.
            colArray.Add(colDirsLvl10)
            colArray.Add(colDirsLvl9)
            colArray.Add(colDirsLvl8)
            colArray.Add(colDirsLvl7)
            colArray.Add(colDirsLvl6)
            colArray.Add(colDirsLvl5)
            colArray.Add(colDirsLvl4)
            colArray.Add(colDirsLvl3)
            colArray.Add(colDirsLvl2)
            colArray.Add(colDirsLvl1)

            For Each colActiveDirs In colArray

                For Each sAnActiveDir In colActiveDirs

                    For Each sAnActiveFile In System.IO.Directory.GetFiles(sAnActiveDir)
                        Try
                            System.IO.File.Delete(sAnActiveFile)
                        Catch exInner As Exception
                            Try
                                System.Threading.Thread.Sleep(2)
                                System.IO.File.Delete(sAnActiveFile)
                            Catch exRetry As Exception
                                'do nothing
                            End Try
                        End Try
                    Next

                    Try
                        ' The recursive flag also removes anything deeper than the ten collected
                        ' levels. If deletion fails, the folder simply stays.
                        System.IO.Directory.Delete(sAnActiveDir, True)
                    Catch exDir As Exception
                        'do nothing
                    End Try

                Next

            Next

            For Each sAnActiveFile In System.IO.Directory.GetFiles(sRootFolder)
                Try
                    System.IO.File.Delete(sAnActiveFile)
                Catch exInner As Exception
                    Try
                        System.Threading.Thread.Sleep(2)
                        System.IO.File.Delete(sAnActiveFile)
                    Catch exRetry As Exception
                        'do nothing
                    End Try
                End Try
            Next

            Try
                System.IO.Directory.Delete(sRootFolder, True)
            Catch exDir As Exception
                'do nothing
            End Try

            ' True means every listing finished; individual file and folder failures are
            ' swallowed, so items may remain. False arises only when a listing throws, for example
            ' when sRootFolder does not exist.
            bSuccess = True

        Catch ex As Exception

            sErrors = ex.Message

        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Loads CTGlobal.config from the bin folder under the root and returns the text of the named
    ''' element. On any failure it returns an empty string and sets sErrors.
    ''' </summary>
    Private Function GetGlobalConfigSetting(ByVal sSetting As String, _
                                             ByRef sErrors As String) As String

        Dim poElements As System.Xml.XmlNodeList
        Dim poDoc As System.Xml.XmlDocument
        Dim sFileName As String
        Dim sTemp As String
        Dim sStep As String
        Dim sRootDir As String
        Dim sResult As String

        sResult = String.Empty
        sStep = String.Empty

        '*****************************************
        'EXAMPLE CONFIG FILE
        ' 
        ' <CTGlobal>
        '  <Version>13.1.0.0</Version>
        '  <IPCPipelineTimeoutSec>40000</IPCPipelineTimeoutSec>
        '  <AllowRemotelyInitiatedOperations>0</AllowRemotelyInitiatedOperations>
        '  <VersionGovedScriptMinVer>1</VersionGovedScriptMinVer>
        '  <VersionGovedScriptMaxVer>1</VersionGovedScriptMaxVer>
        '  <WarnOnCatastrophic>2</WarnOnCatastrophic>
        '  <ProcessingTolerance_ms>101</ProcessingTolerance_ms>
        '  <CogDataHome>C:\ProgramData\Obvezo</CogDataHome>
        '  <RegexTimeoutSec>300</RegexTimeoutSec>
        ' </CTGlobal>

        Try

            sTemp = String.Empty
            sRootDir = String.Empty
            GetRootDir(sRootDir, sTemp)
            sFileName = sRootDir & System.IO.Path.DirectorySeparatorChar & "bin" & System.IO.Path.DirectorySeparatorChar & _
                                   "CTGlobal.config"
            'create the XMLDoc object
            poDoc = New System.Xml.XmlDocument
            poDoc.PreserveWhitespace = False
            ' With no resolver, loading cannot fetch external DTDs or entities that the file
            ' references.
            poDoc.XmlResolver = Nothing

            'load the config file
            poDoc.Load(sFileName)

            'find the element & make sure 1 (and only 1) is found
            sStep = "Finding " & sSetting & " node in XML doc"
            ' GetElementsByTagName matches at any depth and is case-sensitive. The first match's
            ' InnerText is returned and later duplicates are ignored, and an empty element yields
            ' an empty string.
            poElements = poDoc.GetElementsByTagName(sSetting)
            If poElements.Count = 0 Then
                ' The throw routes a missing element to the same Catch as a missing or malformed
                ' file. All of these give an empty result and "Unable to identify" plus the
                ' setting name in sErrors.
                Throw New Exception("XML doc not in the expected format")
            Else
                sResult = poElements(0).InnerText
            End If

        Catch ex As Exception

            'update output params
            sErrors = "Unable to identify " & sSetting

        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Deletes a named scheduled task with Schtasks.exe from the system32 folder under windir. Any
    ''' failure, including an unset windir, is printed and not returned.
    ''' </summary>
    Private Sub RemoveSchedTask()

        Dim sStep As String = String.Empty

        Try

            Dim iStatus As Integer
            Dim poStartInfo As ProcessStartInfo
            Dim poProcess As Process
            Dim sTemp As String = String.Empty
            Dim sOutput As String
            Dim sEXE As String = String.Empty

            poStartInfo = New ProcessStartInfo

            sOutput = String.Empty

            sStep = "Getting windows directory"
            sTemp = Environment.GetEnvironmentVariable("windir")

            If sTemp Is Nothing Then
                sTemp = String.Empty
            End If

            If sTemp.Length = 0 Then
                Throw New Exception("Unable to read environmental variable")
            End If

            ' Adds the separator only when absent, so "C:\Windows" becomes
            ' "C:\Windows\system32\Schtasks.exe".
            If Not sTemp.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sTemp &= System.IO.Path.DirectorySeparatorChar
            End If

            sEXE = sTemp & "system32\Schtasks.exe"

            sStep = "Creating process to delete scheduled task"

            With poStartInfo
                .CreateNoWindow = True
                .UseShellExecute = False
                .FileName = sEXE
                ' Chr(34) quotes the task name because it contains spaces. /f forces deletion
                ' without a confirmation prompt.
                .Arguments = "/delete /tn " & Chr(34) & "Start Obvezo CTDsktpInteract" & Chr(34) & " /f"
                .RedirectStandardOutput = True
            End With 'poStartInfo

            poProcess = Process.Start(poStartInfo)

            ' Output is read before waiting. The exit code is not checked, so a task that does not
            ' exist raises no exception here.
            sOutput = poProcess.StandardOutput.ReadToEnd()
            poProcess.WaitForExit()

            iStatus = 1

        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs aspnet_regiis from the running runtime's folder with -pz to delete a named RSA key
    ''' container. Output goes to sOutput, and on failure the step text and message go to sErrors.
    ''' </summary>
    Private Function DeleteKeyContainer(ByRef sOutput As String, _
                                        ByRef sErrors As String) As Boolean

        Dim bSuccess As Boolean
        Dim sStep As String = String.Empty

        Try

            'init output params
            sOutput = String.Empty

            'have to find the the .NET home dir to find the exe to delete the key container
            Dim sDotNetRootDir As String
            Dim sTempErrors As String = String.Empty

            sStep = "Getting home directory for .NET Framework"
            ' This is the folder of the CLR hosting this program, so aspnet_regiis comes from that
            ' same framework version.
            sDotNetRootDir = System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory

            If sDotNetRootDir Is Nothing Then
                sDotNetRootDir = String.Empty
            End If

            If sDotNetRootDir.Length = 0 Then
                Throw New Exception("Unable to determine home directory for .NET Framework: " & sTempErrors)
            End If

            If Not sDotNetRootDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sDotNetRootDir &= System.IO.Path.DirectorySeparatorChar
            End If

            sStep = "Starting new process to create key container via aspnet_regiis"

            Dim poStartInfo As New ProcessStartInfo()
            poStartInfo.CreateNoWindow = True
            poStartInfo.UseShellExecute = False
            poStartInfo.FileName = sDotNetRootDir & "aspnet_regiis.exe"
            poStartInfo.Arguments = "-pz " & Chr(34) & "CTSIPCKeyContainer1" & Chr(34)
            poStartInfo.RedirectStandardOutput = True

            Dim poProcess As Process = System.Diagnostics.Process.Start(poStartInfo)

            sOutput = poProcess.StandardOutput.ReadToEnd()
            poProcess.WaitForExit()

            ' As with the other helpers, True means the tool ran to exit, and its own result is
            ' not inspected.
            bSuccess = True

        Catch ex As Exception

            sErrors = sStep & "; " & ex.Message

        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Deletes three local groups one after another with net localgroup /delete. The first
    ''' exception skips the remaining groups, and sStep names the group being handled.
    ''' </summary>
    Private Function DeleteOrigCTGroups(ByRef sOutput As String, _
                                    ByRef sErrors As String) As Boolean

        Dim bSuccess As Boolean
        Dim sStep As String = String.Empty

        Try

            'init output params
            sOutput = String.Empty

            Dim sTempErrors As String = String.Empty
            Dim sNetPath As String

            sStep = "Getting location of net.exe"
            sNetPath = GetNetEXEPath(sTempErrors)

            If sNetPath Is Nothing Then
                sNetPath = String.Empty
            End If

            If sNetPath.Length = 0 Then
                Throw New Exception("Unable to determine location of net.exe: " & sTempErrors)
            End If

            ' One ProcessStartInfo serves all three commands, and only Arguments changes between
            ' them.
            Dim poStartInfo As New ProcessStartInfo()
            poStartInfo.CreateNoWindow = True
            poStartInfo.UseShellExecute = False
            poStartInfo.FileName = sNetPath
            poStartInfo.RedirectStandardOutput = True

            '#1
            sStep = "Starting new process to delete CTSIPC_CliUsers group via net.exe"
            ' The exit code is never inspected, so a group that does not exist does not prevent
            ' the next deletion.
            poStartInfo.Arguments = "localgroup " & Chr(34) & "CTSIPC_CliUsers" & Chr(34) & " /delete"
            Dim poProcess As Process = System.Diagnostics.Process.Start(poStartInfo)
            ' Each command overwrites sOutput, so after the method it holds only the third
            ' command's output.
            sOutput = poProcess.StandardOutput.ReadToEnd()
            poProcess.WaitForExit()

            '#2
            sStep = "Starting new process to delete CTSIPC_Actors group via net.exe"
            poStartInfo.Arguments = "localgroup " & Chr(34) & "CTSIPC_Actors" & Chr(34) & " /delete"
            poProcess = System.Diagnostics.Process.Start(poStartInfo)
            sOutput = poProcess.StandardOutput.ReadToEnd()
            poProcess.WaitForExit()

            '#3
            sStep = "Starting new process to delete CTSIPC_Admins group via net.exe"
            poStartInfo.Arguments = "localgroup " & Chr(34) & "CTSIPC_Admins" & Chr(34) & " /delete"
            poProcess = System.Diagnostics.Process.Start(poStartInfo)
            sOutput = poProcess.StandardOutput.ReadToEnd()
            poProcess.WaitForExit()

            bSuccess = True

        Catch ex As Exception

            sErrors = sStep & "; " & ex.Message

        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds windir\system32\net.exe without checking that it exists. It returns an empty string,
    ''' with sErrors set, when windir is unset or empty, and the caller tests for that.
    ''' </summary>
    Private Function GetNetEXEPath(ByRef sErrors As String) As String

        Dim sPath As String = String.Empty
        Dim sStep As String = String.Empty

        Try

            sStep = "Getting windows directory"
            Dim sTempPath As String

            sTempPath = Environment.GetEnvironmentVariable("windir")
            If sTempPath Is Nothing Then
                sTempPath = String.Empty
            End If

            If sTempPath.Length = 0 Then
                Throw New Exception("Unable to read environmental variable")
            End If


            If Not sTempPath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sTempPath &= System.IO.Path.DirectorySeparatorChar
            End If

            sPath = sTempPath & "system32\net.exe"

        Catch ex As Exception

            sErrors = sStep & "; " & ex.Message

        End Try

        Return sPath

    End Function


    ''' <summary>
    ''' Uses the machine-level CTSIPC_HOME value, or else this assembly's file path, and drops
    ''' everything from the last separator on. For example, "C:\A\B" gives "C:\A", while "C:\A\B\"
    ''' gives "C:\A\B". It always returns True and sets sErrors only when the assembly location
    ''' cannot be read.
    ''' </summary>
    Private Function GetRootDir(ByRef sRootDir As String, _
                                ByRef sErrors As String) As Boolean

        Dim bSuccess As Boolean
        Dim sError As String = String.Empty
        Dim iLocOfLastPathDelim As Integer

        Try
            ' A failure to read the machine variable is ignored and leads to the fallback below.
            sRootDir = Environment.GetEnvironmentVariable("CTSIPC_HOME", EnvironmentVariableTarget.Machine)
        Catch ex As Exception
            'proceed
        End Try

        If sRootDir Is Nothing Then
            sRootDir = String.Empty
        End If

        If sRootDir.Length = 0 Then

            Try
                ' Location is the full path of this assembly's file, so the step below reduces it
                ' to the folder that holds it.
                sRootDir = System.Reflection.Assembly.GetExecutingAssembly().Location
            Catch ex As Exception
                sErrors = "Unable to identify product home directory"
            End Try

        End If

        iLocOfLastPathDelim = sRootDir.LastIndexOf(System.IO.Path.DirectorySeparatorChar)

        ' Testing for a value above 0 leaves a value with no separator, or with only a leading
        ' one, unchanged.
        If iLocOfLastPathDelim > 0 Then
            sRootDir = sRootDir.Substring(0, iLocOfLastPathDelim)
        End If

        bSuccess = True

        Return bSuccess

    End Function

    ''' <summary>
    ''' Used when the config gives no data folder. It returns the common application data folder
    ''' plus a fixed folder name, and sets sErrors and returns False on an exception.
    ''' </summary>
    Private Function GetAssumedRootDataDir(ByVal sRootDir As String, _
                                 ByRef sRootDataDir As String, _
                                         ByRef sErrors As String) As Boolean

        Dim bSuccess As Boolean

        Try

            'init output param
            sRootDataDir = String.Empty

            Dim sCommonDataDir As String = String.Empty
            Dim sBaseDriveDir As String

            sBaseDriveDir = String.Empty

            Try
                sCommonDataDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Catch ex As Exception
                'proceed
            End Try

            ' If the common application data folder can't be resolved, ProgramData is assumed on
            ' the same drive as the product. For example, "D:\Apps\CT" gives "D:\ProgramData\",
            ' and the product's data folder name is added after it below.
            If sCommonDataDir.Length = 0 Then

                sBaseDriveDir = System.IO.Path.GetPathRoot(sRootDir)

                If Not sBaseDriveDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                    sBaseDriveDir &= System.IO.Path.DirectorySeparatorChar
                End If

                sCommonDataDir = sBaseDriveDir & "ProgramData"

            End If

            ' Adds the separator so the folder name is joined correctly, for example
            ' "C:\ProgramData" becomes "C:\ProgramData\" followed by the name.
            If Not sCommonDataDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sCommonDataDir &= System.IO.Path.DirectorySeparatorChar
            End If

            sRootDataDir = sCommonDataDir & "Obvezo"

            bSuccess = True

        Catch ex As Exception

            'update output params
            sErrors = ex.Message

        End Try

        Return bSuccess

    End Function


End Module
