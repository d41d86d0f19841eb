Imports System.IO
Imports belnotec

Public Class FentabexTests

    ''' <summary>
    ''' Runs fentabex.exe from the test output folder through mono, with the given folder as working
    ''' directory and the path and the command passed as two quoted arguments. The test fails if the
    ''' process has not exited within 30 seconds; otherwise the exit code is returned.
    ''' </summary>
    Private Shared Function RunFentabex(folder As String, command As String) As Integer
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "fentabex.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ """ & command & """")
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        Using p As Process = Process.Start(info)
            Assert.True(p.WaitForExit(30000))
            Return p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub WriteIniFileAdminSetsTheHttpPortAndKeepsTheOtherEntries()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "fentabex-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim ini As String = Path.Combine(folder, "iadministrator.ini")
        ' HTTPPORT carries a trailing comment, so the command has to replace the value on that
        ' line while LANGUAGE survives untouched.
        File.WriteAllText(ini, "HTTPPORT=80 ; web" & vbCrLf & "LANGUAGE=en" & vbCrLf)

        Assert.Equal(0, RunFentabex(folder, "WRITEINIFILE|ADMIN|8080"))

        Dim reread As New IniFile(ini)
        Assert.Equal(8080, reread.GetInt("HTTPPORT", 0))
        Assert.Equal("en", reread.GetString("LANGUAGE", ""))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub WriteIniFileServerSetsAdminAndMetadataPathOnlyWhereTheyExist()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "fentabex-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim ini As String = Path.Combine(folder, "iserver.ini")
        File.WriteAllText(ini, "ADMIN=" & vbCrLf & "PORT=4000" & vbCrLf)

        ' The file has ADMIN but no METADATAPATH. The address fills ADMIN, the path given for the
        ' metadata must not add a new key, and PORT stays at 4000.
        Assert.Equal(0, RunFentabex(folder, "WRITEINIFILE|SERVER|192.168.0.5|/srv/meta"))

        Dim reread As New IniFile(ini)
        Assert.Equal("192.168.0.5", reread.GetString("ADMIN", ""))
        Assert.False(reread.HasString("METADATAPATH"))
        Assert.Equal(4000, reread.GetInt("PORT", 0))
        Directory.Delete(folder, True)
    End Sub

End Class
