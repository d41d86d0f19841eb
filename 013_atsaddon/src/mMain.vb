Imports System.IO
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' This module is rund during MSI - Installation. It is used to perform complex tasks after deployment.
''' </summary>
Module mMain

''' <summary>
''' rundll32 argument prefix; installdriver appends the INF path under basepath and the trailing
''' ",,,4" section arguments.
''' </summary>
Private Const INSTALLDRIVERCALL As String = "advpack.dll,LaunchINFSectionEx "
Private Const SERVICEINTERVAL As Integer = 90

''' <summary>
''' exepath, basepath and clientpath are filled at the start of Main before any command runs, and
''' every helper below builds its paths from them.
''' </summary>
Private exepath As String
Private basepath As String

    Private clientpath As String

Public Sub Main()
    ' The command line is one string of "|"-separated fields, e.g. "EXECUTE|tool.exe|/q" gives
    ' parts {"EXECUTE", "tool.exe", "/q"}.
    Dim entry As String = Command()

    Dim parts() As String
    parts = entry.Split("|"c)

    'get DLL-Path:
    exepath = System.Reflection.Assembly.GetExecutingAssembly().Location
    ' Keeps the trailing backslash, e.g. "C:\app\setup.exe" gives "C:\app\", so folder names can
    ' be appended directly.
    basepath = exepath.Substring(0, exepath.LastIndexOf("\"c) + 1)
        clientpath = basepath & "client\"

    ' At least a command and one argument are required, so parts(1) is safe in every case below;
    ' parts(2) is not checked.
    If UBound(parts) < 1 Then Exit Sub

    Select Case parts(0)
        Case "DRIVER"
            installdriver(parts(1))

        Case "DIRECTORY"
            Call enabledirectorycore(basepath & "data")
            Call enabledirectorycore(basepath & "record")
            Call enabledirectorycore(basepath & "shots")
            Call enabledirectorycore(basepath & "temp")
            Call enabledirectorycore(basepath & "maps")
                Call enabledirectorycore(basepath & "updatebin")
                Call enabledirectorycore(basepath & "updateo")
            Call enabledirectorycore(basepath & "client")
            Call enabledirectorycore(basepath & "updatea")

        Case "EXECUTE"
            Dim P As Process = Nothing
            ' A missing third field makes parts(2) throw inside the Try, so nothing is started and
            ' the error is swallowed.
            Dim exe As String = basepath & parts(1)
            Try
                P = System.Diagnostics.Process.Start(exe, parts(2))
                P.WaitForExit()
            Catch ex As Exception

            End Try
            If P IsNot Nothing Then P.Close()

        Case "EXECUTE2"
            ' Same as EXECUTE but does not wait; Close only releases the handle and leaves the
            ' started program running.
            Dim P As Process = Nothing
            Dim exe As String = basepath & parts(1)
            Try
                P = System.Diagnostics.Process.Start(exe, parts(2))
            Catch ex As Exception

            End Try
            If P IsNot Nothing Then P.Close()


        Case "RUNINSTALLER"
            Try
                ' Runs the installer components of the assembly at basepath & parts(1); a failure
                ' sets exit code 1 so the calling setup can detect it.
                ManagedInstallerClass.InstallHelper(New String() {"/LogFile", (basepath & parts(1))})
            Catch ex As Exception
                Environment.ExitCode = 1
            End Try

        Case "REMOVEINSTALLER"
            Try
                ' Uninstall counterpart; failures are ignored and the exit code stays 0.
                ManagedInstallerClass.InstallHelper(New String() {"/u", "/LogFile", (basepath & parts(1))})
            Catch ex As Exception

            End Try

        Case "RESTART"
            restartservice(parts(1))

            Case "DELETECLIENT"

                ' Removes the 32-bit and 64-bit client setup files; missing files are skipped.
                safefiledelete(clientpath & "observer_setup.tmp")
                safefiledelete(clientpath & "observer_setup.msi")

                safefiledelete(clientpath & "observer_setup_64.tmp")
                safefiledelete(clientpath & "observer_setup_64.msi")

    End Select

End Sub


Private Sub installdriver(ByVal driver As String)
    Dim info As ProcessStartInfo
    Dim P As Process = Nothing
    info = New ProcessStartInfo()
    info.FileName = "rundll32.exe"
    info.Arguments = (INSTALLDRIVERCALL & basepath & driver & ",,,4")

    Try
        P = System.Diagnostics.Process.Start(info)
        P.WaitForExit()
    Catch ex As Exception

    End Try
    If P IsNot Nothing Then P.Close()
End Sub


''' <summary>
''' Activates full permissions to the given folder; update and client folders get read and execute only
''' </summary>
Private Sub enabledirectorycore(ByVal path As String)
    Dim di As DirectoryInfo
    Try
        di = New DirectoryInfo(path)
    Catch ex As Exception

        Exit Sub
    End Try

    Dim acl As DirectorySecurity
    Try
        acl = di.GetAccessControl
    Catch ex As Exception

        Exit Sub
    End Try


    ' WorldSid is the Everyone group, so the rules below apply to all users.
    Dim sid As SecurityIdentifier = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)


    Dim disabledrights As FileSystemRights = FileSystemRights.ReadData Or FileSystemRights.WriteData Or FileSystemRights.AppendData Or FileSystemRights.ReadExtendedAttributes Or FileSystemRights.WriteExtendedAttributes Or FileSystemRights.ExecuteFile Or FileSystemRights.DeleteSubdirectoriesAndFiles Or FileSystemRights.ReadAttributes Or FileSystemRights.WriteAttributes Or FileSystemRights.Delete Or FileSystemRights.ReadPermissions


    ' Matches updatebin, updateo and updatea by prefix, and the client folder by exact name,
    ' because Main passes it without a trailing backslash; these get only ReadAndExecute instead
    ' of the wider set.
    If path.StartsWith(basepath & "update", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(path, clientpath.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then disabledrights = FileSystemRights.ReadAndExecute

    ' The three rules cover files inside the folder, subfolders, and the folder itself; the first
    ' two are InheritOnly and do not affect the folder.
    Dim accessrule As FileSystemAccessRule = New FileSystemAccessRule(sid, disabledrights, InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)
    acl.AddAccessRule(accessrule)

    accessrule = New FileSystemAccessRule(sid, disabledrights, InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)
    acl.AddAccessRule(accessrule)

    accessrule = New FileSystemAccessRule(sid, disabledrights, AccessControlType.Allow)
    acl.AddAccessRule(accessrule)

    Try
        ' Changes are only applied here; if writing the ACL fails the folder keeps its old
        ' permissions silently.
        di.SetAccessControl(acl)
    Catch ex As Exception

    End Try

End Sub


Private Sub restartservice(ByVal service As String)

    Dim name As String

    ' Only the two known codes map to fixed service names; any other value does nothing.
    Select Case service
        Case "ADMIN"
            name = "NORTEVIO Administrator"
        Case "SERVER"
            name = "NORTEVIO Server"
        Case Else
            Exit Sub
    End Select


    Dim MyService As ServiceController = New ServiceController()

    Try
        MyService.ServiceName = name
    Catch ex As Exception
        MyService.Close()
        Return
    End Try


    Dim svcType As ServiceType

    Try
        ' Reading ServiceType forces a lookup of the service, so a name that is not installed
        ' throws here and the restart is abandoned.
        svcType = MyService.ServiceType
    Catch ex As Exception
        MyService.Close()
        Return
    End Try

    Try
        ' Stop errors, such as the service already being stopped, are ignored so the start is
        ' still attempted.
        MyService.Stop()

    Catch ex As Exception

    End Try

    Try
        ' Waits at most SERVICEINTERVAL (90) seconds; a timeout is ignored and Start is tried
        ' anyway.
        MyService.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(SERVICEINTERVAL))

    Catch ex As Exception

    End Try

    Try
        MyService.Start()

    Catch ex As Exception

    End Try
    MyService.Close()


End Sub

Private Sub safefiledelete(ByVal filename As String)
    ' Absent files return early, and delete errors such as a locked file are swallowed.
    If Not File.Exists(filename) Then Exit Sub
    Try
        File.Delete(filename)
    Catch ex As Exception

    End Try
End Sub


End Module
