Imports System.IO

Public Class AtsaddonTests

    <Fact>
    Public Sub ExecuteCommandRunsTheNamedProgram()
        ' Each run gets its own empty temporary folder, so the marker can only come from this run
        ' and is removed with the folder afterwards.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "atsaddon-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "atsaddon.exe")
        ' The program runs under mono with one quoted argument; the working directory makes the
        ' relative marker.txt land in the folder.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ ""EXECUTE|touch|marker.txt""")
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        Using p As Process = Process.Start(info)
            Assert.True(p.WaitForExit(30000))
            Assert.Equal(0, p.ExitCode)
        End Using
        Assert.True(File.Exists(Path.Combine(folder, "marker.txt")))
        Directory.Delete(folder, True)
    End Sub

End Class
