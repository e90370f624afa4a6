' Each test starts the built helper as the POS application does, as a separate process on folders of
' its own. The tests stay in one class so that two helpers never close programs by name at once.
Public Class UpdaterHelperTests
    Implements IDisposable

    ''' <summary>
    ''' Every test instance gets its own root folder under the temp path through a fresh GUID, so
    ''' staging, target and desktop folders never overlap between tests.
    ''' </summary>
    Private ReadOnly RootFolder As String = Path.Combine(Path.GetTempPath(), "updaterhelper_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly StagingFolder As String = Path.Combine(RootFolder, "staging")
    Private ReadOnly TargetFolder As String = Path.Combine(RootFolder, "target")
    ''' <summary>
    ''' The desktop sits under a home folder so RunHelper can set HOME to that parent, and the
    ''' helper's shortcut then lands in DesktopFolder.
    ''' </summary>
    Private ReadOnly DesktopFolder As String = Path.Combine(RootFolder, "home", "Desktop")

    ''' <summary>
    ''' The errorlog folder is not created here, so ReadLogs only finds logs that the helper itself
    ''' wrote.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(StagingFolder)
        Directory.CreateDirectory(TargetFolder)
        Directory.CreateDirectory(DesktopFolder)
    End Sub

    ''' <summary>
    ''' The recursive delete also removes logs, the marker, symbolic links and any staging the
    ''' helper left behind.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(RootFolder, True)
    End Sub

    <Fact>
    Public Sub WholeUpdateAppliesFilesMakesShortcutAndRestarts()
        ' The asserts below expect the staged OPOS.exe to replace the old one while the existing
        ' settings.ini keeps its old text, and a file in a new subfolder to be added.
        File.WriteAllText(Path.Combine(StagingFolder, "OPOS.exe"), "new")
        File.WriteAllText(Path.Combine(TargetFolder, "OPOS.exe"), "old")
        File.WriteAllText(Path.Combine(StagingFolder, "settings.ini"), "new")
        File.WriteAllText(Path.Combine(TargetFolder, "settings.ini"), "old")
        Directory.CreateDirectory(Path.Combine(StagingFolder, "reports"))
        File.WriteAllText(Path.Combine(StagingFolder, "reports", "daily.txt"), "added")
        ' The script writes its marker into its working directory, and the final assert looks for
        ' it in TargetFolder.
        File.WriteAllText(Path.Combine(StagingFolder, "restart.sh"), "#!/bin/sh" & vbLf & "echo restarted > marker" & vbLf)
        RunToEnd("chmod", "+x", Path.Combine(StagingFolder, "restart.sh"))

        ' An id of a process that has already exited means no parent is still running.
        RunHelper(ExitedProcessId(), StagingFolder, TargetFolder, "restart.sh")

        Assert.Equal("new", File.ReadAllText(Path.Combine(TargetFolder, "OPOS.exe")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(TargetFolder, "settings.ini")))
        Assert.Equal("added", File.ReadAllText(Path.Combine(TargetFolder, "reports", "daily.txt")))
        Assert.Contains("Update completed successfully", ReadLogs())
        Assert.False(Directory.Exists(StagingFolder))
        Dim executablePath = Path.Combine(TargetFolder, "OPOS.exe")
        ' These are the Name=value lines WshShortcut.Save writes, with the icon taken from index 0
        ' of the executable.
        Assert.Equal({"TargetPath=" & executablePath, "WorkingDirectory=" & TargetFolder, "Description=OPOS System", "IconLocation=" & executablePath & ",0"},
                     File.ReadAllLines(Path.Combine(DesktopFolder, "OPOS.lnk")))
        Assert.False(File.Exists(Path.Combine(DesktopFolder, "OPOSPlus.lnk")))
        ' The restarted program runs on after the helper has ended.
        Dim markerPath = Path.Combine(TargetFolder, "marker")
        ' The restarted script is not awaited by the helper, so the test polls every 100 ms for up
        ' to 10 seconds.
        Dim deadline = DateTime.Now.AddSeconds(10)
        While Not File.Exists(markerPath) AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.True(File.Exists(markerPath))
    End Sub

    <Fact>
    Public Sub WrongArgumentsEndTheHelperWithoutLogOrCleanup()
        ' The first call passes only three arguments and the second a process id that is not a
        ' number; neither may create errorlog or remove staging.
        RunHelper(ExitedProcessId(), StagingFolder, TargetFolder)
        RunHelper("not-a-number", StagingFolder, TargetFolder, "restart.sh")

        Assert.False(Directory.Exists(Path.Combine(TargetFolder, "errorlog")))
        Assert.True(Directory.Exists(StagingFolder))
    End Sub

    <Fact>
    Public Sub MissingStagingFolderIsLogged()
        ' A plain delete works because the constructor left staging empty.
        Directory.Delete(StagingFolder)

        RunHelper(ExitedProcessId(), StagingFolder, TargetFolder, "restart.sh")

        Assert.Contains("Staging folder not found", ReadLogs())
    End Sub

    <Fact>
    Public Sub MissingRestartFileIsLoggedAfterFilesAreApplied()
        File.WriteAllText(Path.Combine(StagingFolder, "OPOS.exe"), "new")

        ' The restart file is missing, yet the assertions expect the files to be copied and
        ' staging removed before that is logged.
        RunHelper(ExitedProcessId(), StagingFolder, TargetFolder, "missing.sh")

        Assert.Contains("Restart executable not found", ReadLogs())
        Assert.Equal("new", File.ReadAllText(Path.Combine(TargetFolder, "OPOS.exe")))
        Assert.False(Directory.Exists(StagingFolder))
    End Sub

    <Fact>
    Public Sub RunningListedProgramIsClosed()
        ' A copy of sleep under the name oregister lets the helper find and close it by process
        ' name.
        Dim programPath = Path.Combine(RootFolder, "oregister")
        File.Copy("/bin/sleep", programPath)
        RunToEnd("chmod", "+x", programPath)
        Using runningProgram = Process.Start(programPath, "30")
            RunHelper(ExitedProcessId(), StagingFolder, TargetFolder, "restart.sh")

            ' Sleep would run for 30 seconds, so an exit within one second means the helper ended
            ' it.
            Assert.True(runningProgram.WaitForExit(1000))
        End Using
    End Sub

    <Fact>
    Public Sub RunningParentIsEndedBeforeFilesAreApplied()
        File.WriteAllText(Path.Combine(StagingFolder, "OPOS.exe"), "new")
        ' A live sleep process serves as the parent that the helper must end before copying.
        Using parentProcess = Process.Start("sleep", "30")
            RunHelper(parentProcess.Id, StagingFolder, TargetFolder, "restart.sh")

            Assert.True(parentProcess.WaitForExit(1000))
        End Using
        Assert.Equal("new", File.ReadAllText(Path.Combine(TargetFolder, "OPOS.exe")))
    End Sub

    <Fact>
    Public Sub CopyThatKeepsFailingIsRetriedThenLogged()
        File.WriteAllText(Path.Combine(StagingFolder, "OPOS.exe"), "new")
        ' A dangling symbolic link in a missing folder makes every copy onto OPOS.exe throw, so
        ' CopyWithRetry uses all its tries and lets the last error reach the log.
        RunToEnd("ln", "-s", Path.Combine(TargetFolder, "missing", "OPOS.exe"), Path.Combine(TargetFolder, "OPOS.exe"))

        Dim startTime = DateTime.Now
        RunHelper(ExitedProcessId(), StagingFolder, TargetFolder, "restart.sh")

        ' Four waits of half a second lie between the five tries.
        Assert.True(DateTime.Now - startTime >= TimeSpan.FromSeconds(2))
        Assert.Contains("Update helper error: System.IO.FileNotFoundException", ReadLogs())
        Assert.False(Directory.Exists(StagingFolder))
    End Sub

    Private Sub RunHelper(ParamArray arguments() As Object)
        Dim helperPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OposUpdaterHelper.exe")
        ' Each argument is wrapped in quotes so paths stay single arguments, and the helper runs
        ' under mono.
        Dim startInfo As New ProcessStartInfo("mono", """" & helperPath & """ " & String.Join(" ", arguments.Select(Function(argument) """" & argument & """"))) With {
            .UseShellExecute = False
        }
        startInfo.EnvironmentVariables("HOME") = Path.GetDirectoryName(DesktopFolder)
        Using helperProcess = Process.Start(startInfo)
            ' If the helper hangs, the test fails after two minutes instead of blocking.
            Assert.True(helperProcess.WaitForExit(120000))
        End Using
    End Sub

    Private Function ExitedProcessId() As Integer
        ' The true command exits at once, giving an id with no running process behind it.
        Using exitedProcess = Process.Start("true")
            exitedProcess.WaitForExit()
            Return exitedProcess.Id
        End Using
    End Function

    Private Sub RunToEnd(fileName As String, ParamArray arguments() As String)
        Using toolProcess = Process.Start(fileName, String.Join(" ", arguments))
            toolProcess.WaitForExit()
        End Using
    End Sub

    Private Function ReadLogs() As String
        ' All helper log files are joined; if the helper never created errorlog, GetFiles throws
        ' and the test fails.
        Return String.Join(vbLf, Directory.GetFiles(Path.Combine(TargetFolder, "errorlog"), "updaterhelper_*.txt").Select(AddressOf File.ReadAllText))
    End Function

End Class
