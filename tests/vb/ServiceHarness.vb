Imports System.IO
Imports System.Text
Imports System.Threading

' Runs the built service (019) the way the README starts it: a copy of its program folder in a new
' temporary folder (the service keeps its data beside the program), started under mono-service with
' MONO_IOMAP=all and stopped with SIGTERM. The stand-ins under stubs/ run as their own processes.
Public Class ServiceRun
    Implements IDisposable

    ''' <summary>
    ''' The copy of the service program that this instance runs. Log reads Folder/log/service.log
    ''' and Sql edits the databases under Folder/data, so every member works on this copy and never
    ''' on the build folder.
    ''' </summary>
    Public ReadOnly Folder As String
    ''' <summary>
    ''' Stays Nothing until Start, and becomes Nothing again once Stop has seen the process end.
    ''' Stop and Dispose test it.
    ''' </summary>
    Private service As Process
    ''' <summary>
    ''' The path that Start hands to mono-service with -l. It sits inside Folder, so each instance
    ''' has its own.
    ''' </summary>
    Private ReadOnly lockfile As String

    ''' <summary>
    ''' Climbs one parent at a time from the folder of the test assembly until it finds a folder
    ''' holding camserver.sln. Build folders and the stubs folder are resolved from that root.
    ''' </summary>
    Public Shared Function RepoRoot() As String
        Dim folder As String = Path.GetDirectoryName(GetType(ServiceRun).Assembly.Location)
        While Not File.Exists(Path.Combine(folder, "camserver.sln"))
            folder = Path.GetDirectoryName(folder)
        End While
        Return folder
    End Function

    ''' <summary>
    ''' For example, "stubs/camera" gives &lt;root&gt;/stubs/camera/bin/Debug. ServiceRun and
    ''' StandInRun both find their programs through this.
    ''' </summary>
    Public Shared Function BuildFolder(ByVal project As String) As String
        Return Path.Combine(RepoRoot(), project, "bin", "Debug")
    End Function

    Public Sub New()
        ' The GUID in "N" format is 32 hex digits with no dashes, so several fixtures running at
        ' once never share a folder.
        Folder = Path.Combine(Path.GetTempPath(), "service-" & Guid.NewGuid().ToString("N"))
        ' Copies the whole build output, subfolders included, so the service keeps its data beside
        ' this copy of the program.
        copyfolder(BuildFolder("019_camserverservice/src"), Folder)
        lockfile = Path.Combine(Folder, "service.lock")
    End Sub

    ''' <summary>
    ''' Works recursively. File.Copy is called without overwrite, which works here only because the
    ''' target folder is brand new.
    ''' </summary>
    Private Shared Sub copyfolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each file As String In Directory.GetFiles(source)
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
        For Each subfolder As String In Directory.GetDirectories(source)
            copyfolder(subfolder, Path.Combine(target, Path.GetFileName(subfolder)))
        Next
    End Sub

    ''' <summary>Writes server.ini (one KEY=value a line, CRLF as the service's own files).</summary>
    Public Sub WriteIni(ByVal ParamArray lines() As String)
        IO.File.WriteAllText(Path.Combine(Folder, "server.ini"), String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Public Sub Start()
        ' A lock file left by an earlier Start is removed first. ServiceRecordingFixture calls
        ' Start, Stop and Start on the same instance, which reuses the same lock path.
        If File.Exists(lockfile) Then File.Delete(lockfile)
        ' --no-daemon keeps the service as a direct child process. That lets Process track it and
        ' lets Stop send SIGTERM to its id. -d sets the service's directory to the copy.
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & lockfile & " -d:" & Folder & " camserverservice.exe")
        info.WorkingDirectory = Folder
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        ' MONO_IOMAP=all makes Mono tolerate Windows-style paths: backslashes and differences in
        ' letter case.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        service = Process.Start(info)
        ' a fixture whose set-up throws is never disposed: the service ends with the test run
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Dispose()
        ' No handler is attached, but the asynchronous reads keep draining both pipes, so a chatty
        ' service never blocks on a full pipe.
        service.BeginOutputReadLine()
        service.BeginErrorReadLine()
    End Sub

    ''' <summary>
    ''' Read afresh on every access and empty until the service creates the file. The sharing flags
    ''' let the service keep writing to the file, or delete it, while it is being read.
    ''' </summary>
    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(Folder, "log", "service.log")
            If Not IO.File.Exists(file) Then Return ""
            Using stream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using reader As New StreamReader(stream)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Get
    End Property

    ''' <summary>Waits until the service's log holds text; False after timeout.</summary>
    Public Function WaitLog(ByVal text As String, Optional ByVal timeoutms As Integer = 30000) As Boolean
        ' Polls every 100 ms. Text already in the log before the call counts at once, because the
        ' whole file is searched each time.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < timeoutms
            If Log.Contains(text) Then Return True
            Thread.Sleep(100)
        End While
        Return False
    End Function

    ''' <summary>SIGTERM, as mono-service stops a service; True when the process ended in time.</summary>
    Public Function [Stop](Optional ByVal timeoutms As Integer = 30000) As Boolean
        ' If nothing was started, or an earlier Stop already saw the exit, this counts as ended.
        If service Is Nothing Then Return True
        ' Waits only for the kill command to finish. The service's own exit is waited for on the
        ' next line.
        Process.Start("kill", "-TERM " & service.Id).WaitForExit()
        Dim ended As Boolean = service.WaitForExit(timeoutms)
        ' The process is forgotten only when it really ended, so Dispose can still kill a service
        ' that ignored SIGTERM.
        If ended Then service = Nothing
        Return ended
    End Function

    ''' <summary>Runs SQL on a database of the data folder with Debian's sqlite3; returns its output.</summary>
    Public Function Sql(ByVal database As String, ByVal statement As String) As String
        ' The database name is relative to Folder/data. The statement goes in on standard input,
        ' so quotes inside the SQL need no shell escaping, and one call can run many
        ' semicolon-separated statements.
        Dim info As New ProcessStartInfo("sqlite3", "-batch """ & Path.Combine(Folder, "data", database) & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Using sqlite As Process = Process.Start(info)
            sqlite.StandardInput.WriteLine(statement)
            ' Closing standard input ends sqlite3's input so it exits. Reading all output before
            ' WaitForExit keeps a full pipe from stalling both processes.
            sqlite.StandardInput.Close()
            Dim output As String = sqlite.StandardOutput.ReadToEnd()
            sqlite.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Uses Kill rather than SIGTERM. This also runs from DomainUnload, so it can run twice; a
    ''' second Kill on an exited process or a second delete of the folder throws, and the empty
    ''' Catch blocks swallow it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If service IsNot Nothing Then
            Try
                service.Kill()
                service.WaitForExit(5000)
            Catch ex As Exception
            End Try
        End If
        Try
            Directory.Delete(Folder, True)
        Catch ex As Exception
        End Try
    End Sub
End Class

' A stand-in program of stubs/ (administrator, client, camera) run as a process: lines typed on its
' standard input, everything it prints collected.
Public Class StandInRun
    Implements IDisposable

    ''' <summary>
    ''' Started once in the constructor and never replaced. Send, WaitText and WaitExit all act on
    ''' this process.
    ''' </summary>
    Private ReadOnly program As Process
    ''' <summary>
    ''' Standard output and standard error are collected here in arrival order. The handlers run on
    ''' pool threads, so every access goes through SyncLock.
    ''' </summary>
    Private ReadOnly output As New StringBuilder

    ''' <summary>
    ''' project is a path relative to the repository root, for example "stubs/client". The exe is
    ''' run through mono with its path quoted. The working folder defaults to the program's build
    ''' folder.
    ''' </summary>
    Public Sub New(ByVal project As String, ByVal exe As String, ByVal arguments As String, Optional ByVal workingfolder As String = Nothing)
        Dim folder As String = ServiceRun.BuildFolder(project)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(folder, exe) & """ " & arguments)
        info.WorkingDirectory = If(workingfolder, folder)
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        program = New Process With {.StartInfo = info}
        ' Both streams are wired to the same handler before Start, so no line is lost between
        ' starting the process and beginning the reads.
        AddHandler program.OutputDataReceived, AddressOf received
        AddHandler program.ErrorDataReceived, AddressOf received
        program.Start()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Dispose()
        program.BeginOutputReadLine()
        program.BeginErrorReadLine()
    End Sub

    Private Sub received(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        ' A Nothing line marks the end of that stream, not an empty line.
        If e.Data Is Nothing Then Return
        SyncLock output
            output.AppendLine(e.Data)
        End SyncLock
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock output
                Return output.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub Send(ByVal line As String)
        program.StandardInput.WriteLine(line)
        program.StandardInput.Flush()
    End Sub

    ''' <summary>
    ''' Unlike WaitLog, this gives up early once the program has exited. It checks the text once
    ''' more after the exit because lines can still arrive in the meantime.
    ''' </summary>
    Public Function WaitText(ByVal value As String, Optional ByVal timeoutms As Integer = 30000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < timeoutms
            If Text.Contains(value) Then Return True
            If program.HasExited Then Return Text.Contains(value)
            Thread.Sleep(100)
        End While
        Return False
    End Function

    ''' <summary>
    ''' Returns -1 on timeout. The second, parameterless WaitForExit waits until the asynchronous
    ''' output handlers have finished, so Text is complete when ExitCode is read.
    ''' </summary>
    Public Function WaitExit(Optional ByVal timeoutms As Integer = 30000) As Integer
        If Not program.WaitForExit(timeoutms) Then Return -1
        program.WaitForExit()
        Return program.ExitCode
    End Function

    ''' <summary>
    ''' Kills the program if it is still running. Errors are swallowed because this also runs from
    ''' DomainUnload, possibly after the program is gone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not program.HasExited Then program.Kill()
            program.WaitForExit(5000)
        Catch ex As Exception
        End Try
    End Sub
End Class
