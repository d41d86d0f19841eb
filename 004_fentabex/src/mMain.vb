Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Text


''' <summary>
''' Entry module of a helper executable that performs one installation task per run, chosen by a
''' pipe-delimited command line.
''' </summary>
Module mMain

  Public Sub Main()

    Dim packageexecutablepath As String = Assembly.GetExecutingAssembly().Location
    ' Cuts at the last backslash and keeps it, so "C:\pkg\setup.exe" gives "C:\pkg\", and file
    ' names can be appended directly.
    Dim packagepath As String = packageexecutablepath.Substring(0, packageexecutablepath.LastIndexOf("\"c) + 1)
    Dim systemdrivepath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    If Not systemdrivepath.EndsWith("\") Then systemdrivepath &= "\"

    ' When running under this file name, the helper only launches the copy under Program Files and
    ' exits, ignoring any command line.
    If (packageexecutablepath.EndsWith("\observer.exe")) Then

      ' This is legacy part of old smooth upgrade code before resigning packages

      Dim programstorepath As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
      If Not programstorepath.EndsWith("\") Then programstorepath &= "\"
      programstorepath &= "NORTEVIO\Observer\observer.exe"

      Dim process As Process = Nothing

      ' A missing target makes Start throw; the failure is ignored and the method still returns.
      Try
        process = System.Diagnostics.Process.Start(programstorepath)
      Catch ex As Exception
      End Try

      If (process IsNot Nothing) Then
        ' Close releases only this handle; the launched program keeps running.
        process.Close()
      End If

      Return
    End If

    If Not Command() = "" Then
      ' Arguments take the form "VERB|SUB|arg…", for example "SERVICE|START|MySvc", where
      ' parsed(2) is the service name.
      Dim parsed As String() = Command().Split("|"c)

      If parsed.Length < 2 Then Return

      Select Case parsed(0)
        Case "SERVICE"
          Select Case parsed(1)
            Case "START"
              handleservicestart(parsed(2))
            Case "STOP"
              handleservicestop(parsed(2))
            Case "RESTART"
              handleservicerestart(parsed(2))
          End Select
        Case "DIRECTORY"
          Select Case parsed(1)
            Case "OBSERVER"
              handledirectory(systemdrivepath & "NORTEVIO\Observer\")
            Case "RECORDER"
              handledirectory(systemdrivepath & "NORTEVIO\Recorder\")
          End Select
        Case "EXECUTEW"
          ' The W and R variants differ only in whether the helper blocks until the launched
          ' program exits.
          If isinpackage(packagepath, parsed(1)) Then handleexecute(packagepath & parsed(1), parsed(2), True)
        Case "EXECUTER"
          If isinpackage(packagepath, parsed(1)) Then handleexecute(packagepath & parsed(1), parsed(2), False)
        Case "EXECUTEIF"
          If isinpackage(packagepath, parsed(1)) Then handleexecuteif(packagepath & parsed(1), parsed(2))
        Case "WRITEINIFILE"
          Select Case parsed(1)
            Case "ADMIN"
              handlewriteinifileadmin(New IniFile(packagepath & "iadministrator.ini"), parsed)
            Case "SERVER"
              handlewriteinifileserver(New IniFile(packagepath & "iserver.ini"), parsed)
            Case "RECORDER"
              ' The directory is appended in place here, so systemdrivepath is no longer the bare
              ' data folder after this line.
              systemdrivepath &= "NORTEVIO\Recorder\"
              handlewriteinifilescreen(New IniFile(systemdrivepath & "iscreenrecorder.ini"), parsed)
          End Select
      End Select
    End If

  End Sub

  ''' <summary>
  ''' Resolves both paths to absolute form and requires the target to lie inside the package folder.
  ''' For example, "C:\pkg\" with "..\x.exe" resolves to "C:\x.exe" and is rejected. Malformed paths
  ''' also return False.
  ''' </summary>
  Private Function isinpackage(ByVal packagepath As String, ByVal name As String) As Boolean
    Dim basepath As String
    Dim fullpath As String
    Try
      basepath = Path.GetFullPath(packagepath)
      fullpath = Path.GetFullPath(packagepath & name)
    Catch ex As Exception
      Return False
    End Try
    ' The trailing separator stops a sibling folder such as "C:\pkg2\" from passing the prefix
    ' test for "C:\pkg".
    If Not basepath.EndsWith("\") Then basepath &= "\"
    Return fullpath.StartsWith(basepath, StringComparison.OrdinalIgnoreCase)
  End Function

  Private Sub handleservicestart(ByVal name As String)
    Dim service As New ServiceController
    Try
      ' Assigning the name throws for an empty or malformed name, and the method then gives up
      ' quietly.
      service.ServiceName = name
    Catch ex As Exception
      service.Dispose()
      Return
    End Try
    Try
      service.Start()
    Catch ex As Exception

    End Try
    service.Dispose()
  End Sub

  Private Sub handleservicestop(ByVal name As String)
    Dim service As New ServiceController
    Try
      service.ServiceName = name
    Catch ex As Exception
      service.Dispose()
      Return
    End Try
    Try
      service.Stop()
    Catch ex As Exception

    End Try
    Try
      ' Without a timeout this blocks until the service reports Stopped. A service that never
      ' stops keeps the helper waiting.
      service.WaitForStatus(ServiceControllerStatus.Stopped)
    Catch ex As Exception

    End Try
    service.Dispose()
  End Sub

  Private Sub handleservicerestart(ByVal name As String)
    Dim service As New ServiceController
    Dim servicetype As ServiceType
    Try
      service.ServiceName = name
    Catch ex As Exception
      service.Close()
      Return
    End Try
    Try
      ' Reading ServiceType queries the service, so a name that does not exist fails here. The
      ' restart is then skipped before anything is stopped.
      servicetype = service.ServiceType
    Catch ex As Exception
      service.Close()
      Return
    End Try
    Try
      service.Stop()
    Catch ex As Exception
    End Try
    Try
      ' A timeout after 90 seconds throws. It is swallowed, and Start is still attempted below.
      service.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(90))
    Catch ex As Exception

    End Try
    Try
      service.Start()
    Catch ex As Exception

    End Try
    service.Close()
  End Sub

  Private Sub handledirectory(ByVal path As String)
    Dim directoryinfo As DirectoryInfo
    Try
      directoryinfo = New DirectoryInfo(path)
    Catch ex As Exception
      Return
    End Try
    Dim directorysecurity As DirectorySecurity
    Try
      directorysecurity = directoryinfo.GetAccessControl
    Catch ex As Exception
      ' GetAccessControl throws when the directory does not exist, so a missing folder is left
      ' untouched.
      Return
    End Try
    ' The SID resolves to the local Users group whatever the system language.
    Dim usersidentity As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
    ' ContainerInherit and ObjectInherit with PropagationFlags.None make the rule apply to the
    ' folder, its subfolders and its files.
    Dim accessrule As New FileSystemAccessRule(usersidentity, FileSystemRights.Modify Or FileSystemRights.Synchronize, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow)
    directorysecurity.AddAccessRule(accessrule)
    Try
      directoryinfo.SetAccessControl(directorysecurity)
    Catch ex As Exception

    End Try
  End Sub

  Private Sub handleexecute(ByVal program As String, ByVal arguments As String, ByVal wait As Boolean)
    Dim pr As Process = Nothing
    Try
      pr = Process.Start(program, arguments)
    Catch ex As Exception

    End Try
    If wait Then
      Try
        If pr IsNot Nothing Then pr.WaitForExit()
      Catch ex As Exception

      End Try
    End If
    If pr IsNot Nothing Then pr.Close()
  End Sub

  Private Sub handlewriteinifileadmin(ByVal configfile As IniFile, ByVal parsed As String())
    configfile.SetString("HTTPPORT", parsed(2))
    configfile.Write()
  End Sub

  Private Sub handlewriteinifileserver(ByVal configfile As IniFile, ByVal parsed As String())
    configfile.SetString("ADMIN", parsed(2))
    configfile.SetString("METADATAPATH", parsed(3))
    configfile.Write()
  End Sub

  Private Sub handlewriteinifilescreen(ByVal configfile As IniFile, ByVal parsed As String())
    configfile.SetString("HTTPPORT", parsed(2))
    Dim password As String = ""
    ' An empty password is stored as an empty PASSWORDHASH. Otherwise the stored value is the
    ' Base64 text of a 16-byte digest, which is always 24 characters ending in "==".
    If Not parsed(3) = "" Then password = Convert.ToBase64String(doublehashstring(parsed(3)))
    configfile.SetString("PASSWORDHASH", password)
    configfile.Write()
  End Sub

  ''' <summary>
  ''' Hashes the UTF-8 bytes with SHA-1 to get 20 bytes, then hashes those bytes with MD5. The
  ''' 16-byte MD5 result is what gets returned.
  ''' </summary>
  Private Function doublehashstring(ByVal input As String) As Byte()
    Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
    Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
    Dim inputbytes As Byte() = Encoding.UTF8.GetBytes(input)
    inputbytes = sha1.ComputeHash(inputbytes)
    inputbytes = md5.ComputeHash(inputbytes)
    sha1.Clear()
    md5.Clear()
    Return inputbytes
  End Function

  Private Sub handleexecuteif(ByVal program As String, ByVal arguments As String)
    Dim processes As Process()
    Try
      processes = Process.GetProcessesByName("update-gui")
    Catch ex As Exception
      Return
    End Try
    ' The copy is made only when exactly one process has this name. With none, or with several,
    ' nothing happens.
    If processes.Length = 1 Then
      Dim version As FileVersionInfo
      Dim filename As String
      Try
        ' Reading MainModule can be refused, for example for lack of access or a bitness mismatch.
        ' In that case the method returns without copying.
        version = processes(0).MainModule.FileVersionInfo
        filename = processes(0).MainModule.FileName
      Catch ex As Exception
        Return
      End Try
      ' The path comparison is case-insensitive because the file name is lowered first. The check
      ' requires both a product major version below 26 and this exact install location.
      If version.ProductMajorPart < 26 AndAlso filename.ToLowerInvariant = "c:\nortevio security\observer\updatebin\update-gui.exe" Then
        Try
          ' Passing True overwrites an existing file. A copy that fails, for example because the
          ' target is locked, is ignored.
          System.IO.File.Copy(program, "c:\NORTEVIO Security\Observer\observer.exe", True)
        Catch ex As Exception

        End Try
      End If
    End If
  End Sub

End Module
