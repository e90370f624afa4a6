' Finishes an application update out of process. It waits for the launching process to exit, stops
' the listed application processes, copies staged files into the install folder, recreates the
' desktop shortcuts, logs the outcome and starts the chosen executable. Main runs these steps in a
' fixed order, because files can only be replaced once every process holding them has ended. Any
' exception stops the remaining steps and is logged to the target folder. The staging folder is
' deleted whether or not the update succeeded.
Imports System.IO
Imports System.Reflection

Partial Friend Module Program

    ''' <summary>
    ''' File names, compared case-insensitively, that ApplyStagedFiles always replaces. Every other
    ''' staged file is copied only when its destination does not exist yet, so files already in the
    ''' target folder are left as they are.
    ''' </summary>
    Private ReadOnly AlwaysOverwriteFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "OPOS.exe",
        "OPOSPlus.exe",
        "update.exe",
        "OposOnlineService.exe",
        "OposRealtime.exe",
        "upload_pos_upload_image_vps.exe",
        "oregister.exe",
        "ufiledownload.exe",
        "OposUpdaterHelper.exe"
    }

    <STAThread>
    Public Sub Main()
        Dim args = Environment.GetCommandLineArgs()
        ' Expects four arguments after the executable path: the parent process id, the staging
        ' folder, the target folder and the file name to start afterwards. With fewer arguments,
        ' or a non-numeric id, the helper exits without touching anything.
        If args.Length < 5 Then Return

        Dim parentProcessId As Integer
        If Not Integer.TryParse(args(1), parentProcessId) Then Return

        Dim stagingFolder = Path.GetFullPath(args(2))
        Dim targetFolder = Path.GetFullPath(args(3))
        Dim restartFileName = args(4)

        ' Shortcuts, the success log and the restart run only after every staged file was applied,
        ' so a failed copy leaves the app unstarted and logs the error instead.
        Try
            WaitForParentToExit(parentProcessId)
            CloseRunningApplications()
            ApplyStagedFiles(stagingFolder, targetFolder)
            CreateShortcuts(targetFolder)
            WriteLog(targetFolder, "Update completed successfully")
            StartUpdatedApplication(targetFolder, restartFileName)
        Catch ex As Exception
            WriteLog(targetFolder, "Update helper error: " & ex.ToString())
        Finally
            ' Cleanup failures are swallowed so they cannot replace the result already logged.
            Try
                If Directory.Exists(stagingFolder) Then
                    Directory.Delete(stagingFolder, True)
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Gives the parent 60 seconds to exit, then kills it and waits up to 10 more seconds. An
    ''' ArgumentException from GetProcessById means no process with that id is running, so there is
    ''' nothing to wait for.
    ''' </summary>
    Private Sub WaitForParentToExit(processId As Integer)
        Try
            Using parentProcess = Process.GetProcessById(processId)
                If parentProcess.HasExited Then Return
                If Not parentProcess.WaitForExit(60000) Then
                    parentProcess.Kill()
                    parentProcess.WaitForExit(10000)
                End If
            End Using
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Asks each matching process to close through its main window and allows it 4 seconds, then
    ''' kills it and waits up to 5 seconds. The names match AlwaysOverwriteFiles without extensions,
    ''' minus the helper's own entry, and the helper's own process id is skipped too. Errors are
    ''' ignored per process, so one process that won't stop does not block the others.
    ''' </summary>
    Private Sub CloseRunningApplications()
        Dim processNames() As String = {"OPOS", "OPOSPlus", "update", "OposOnlineService", "OposRealtime", "upload_pos_upload_image_vps", "oregister", "ufiledownload"}
        Dim helperProcessId = Process.GetCurrentProcess().Id

        For Each processName In processNames
            For Each runningProcess In Process.GetProcessesByName(processName)
                Try
                    If runningProcess.Id = helperProcessId OrElse runningProcess.HasExited Then Continue For
                    runningProcess.CloseMainWindow()
                    If Not runningProcess.WaitForExit(4000) Then
                        runningProcess.Kill()
                        runningProcess.WaitForExit(5000)
                    End If
                Catch
                Finally
                    runningProcess.Dispose()
                End Try
            Next
        Next
    End Sub

    Private Sub ApplyStagedFiles(stagingFolder As String, targetFolder As String)
        If Not Directory.Exists(stagingFolder) Then
            Throw New DirectoryNotFoundException("Staging folder not found: " & stagingFolder)
        End If

        ' Trailing separators make the prefix checks exact. Without one, a root like C:\App would
        ' also match C:\AppOld\file.
        Dim stagingRoot = EnsureTrailingSeparator(Path.GetFullPath(stagingFolder))
        Dim targetRoot = EnsureTrailingSeparator(Path.GetFullPath(targetFolder))

        For Each sourceFilePath In Directory.GetFiles(stagingFolder, "*", SearchOption.AllDirectories)
            Dim sourceFullPath = Path.GetFullPath(sourceFilePath)
            If Not sourceFullPath.StartsWith(stagingRoot, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Unsafe staging path: " & sourceFullPath)
            End If

            ' For example, root C:\Stage\ and source C:\Stage\bin\a.dll give bin\a.dll, which
            ' lands at target\bin\a.dll. The StartsWith checks reject any path that resolves
            ' outside either root.
            Dim relativePath = sourceFullPath.Substring(stagingRoot.Length)
            Dim destinationFullPath = Path.GetFullPath(Path.Combine(targetFolder, relativePath))
            If Not destinationFullPath.StartsWith(targetRoot, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Unsafe destination path: " & destinationFullPath)
            End If

            Dim destinationFolder = Path.GetDirectoryName(destinationFullPath)
            If Not Directory.Exists(destinationFolder) Then
                Directory.CreateDirectory(destinationFolder)
            End If

            ' shouldOverwrite is passed on, so only the listed executables replace existing files.
            Dim shouldOverwrite = AlwaysOverwriteFiles.Contains(Path.GetFileName(destinationFullPath))
            If shouldOverwrite OrElse Not File.Exists(destinationFullPath) Then
                CopyWithRetry(sourceFullPath, destinationFullPath, shouldOverwrite)
            End If
        Next
    End Sub

    Private Sub CreateShortcuts(targetFolder As String)
        Try
            ' WScript.Shell is late-bound, so the shortcut members are invoked by name through
            ' reflection. Any failure here skips shortcut creation without failing the update.
            Dim shell As Object = CreateObject("WScript.Shell")
            Dim desktopFolder = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

            CreateShortcut(shell, desktopFolder, targetFolder, "OPOS.exe", "OPOS.lnk", "OPOS System")
            CreateShortcut(shell, desktopFolder, targetFolder, "OPOSPlus.exe", "OPOSPlus.lnk", "OPOS Plus System")
        Catch
        End Try
    End Sub

    Private Sub CreateShortcut(shell As Object, desktopFolder As String, targetFolder As String, executableName As String, shortcutName As String, description As String)
        Dim executablePath = Path.Combine(targetFolder, executableName)
        ' A missing executable means no shortcut. An existing shortcut is deleted first so it is
        ' rebuilt with current values, and ",0" selects the executable's first icon.
        If Not File.Exists(executablePath) Then Return

        Dim shortcutPath = Path.Combine(desktopFolder, shortcutName)
        If File.Exists(shortcutPath) Then
            File.Delete(shortcutPath)
        End If

        Dim shortcut = shell.GetType().InvokeMember("CreateShortcut", BindingFlags.InvokeMethod, Nothing, shell, New Object() {shortcutPath})
        Dim shortcutType = shortcut.GetType()
        shortcutType.InvokeMember("TargetPath", BindingFlags.SetProperty, Nothing, shortcut, New Object() {executablePath})
        shortcutType.InvokeMember("WorkingDirectory", BindingFlags.SetProperty, Nothing, shortcut, New Object() {targetFolder})
        shortcutType.InvokeMember("Description", BindingFlags.SetProperty, Nothing, shortcut, New Object() {description})
        shortcutType.InvokeMember("IconLocation", BindingFlags.SetProperty, Nothing, shortcut, New Object() {executablePath & ",0"})
        shortcutType.InvokeMember("Save", BindingFlags.InvokeMethod, Nothing, shortcut, Nothing)
    End Sub

    Private Sub StartUpdatedApplication(targetFolder As String, restartFileName As String)
        Dim restartPath = Path.Combine(targetFolder, restartFileName)
        If Not File.Exists(restartPath) Then
            Throw New FileNotFoundException("Restart executable not found", restartPath)
        End If

        ' UseShellExecute launches the app through the shell, with the install folder as its
        ' working directory.
        Dim startInfo As New ProcessStartInfo(restartPath) With {
            .WorkingDirectory = targetFolder,
            .UseShellExecute = True
        }
        Process.Start(startInfo)
    End Sub

    ''' <summary>
    ''' Each call writes its own file, named by local time to the second. Errors are swallowed so
    ''' logging never throws out of Main's Catch block.
    ''' </summary>
    Private Sub WriteLog(targetFolder As String, message As String)
        Try
            Dim errorLogFolder = Path.Combine(targetFolder, "errorlog")
            Directory.CreateDirectory(errorLogFolder)
            Dim logFile = Path.Combine(errorLogFolder, "updaterhelper_" & DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss") & ".txt")
            File.WriteAllText(logFile, message)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Trims any trailing separators and appends exactly one, so C:\App\\ and C:\App both become
    ''' C:\App\.
    ''' </summary>
    Private Function EnsureTrailingSeparator(folderPath As String) As String
        Return folderPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function

End Module
