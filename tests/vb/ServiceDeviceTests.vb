Imports System.IO

' Service 4/7, devices: the service (019) run from its start with the camera stand-in
' (stubs/camera), the administrator stand-in (stubs/administrator, with the camera's dataset) and
' one logged-in client (stubs/client). The devices of stubs/camera/camera-devices.sql (file
' replay, fake MJPEG, Axis MJPEG at the camera stand-in) are written into data/server.db before
' the start; start2 attaches them once the administrator sent its dataset.
Public Class ServiceDeviceFixture
    Implements IDisposable

    ' Ports of this test class (helper range 10300-10399).
    Public Const ADMINISTRATORPORT As Integer = 10340
    Public Const SERVERPORT As Integer = 10341
    Public Const CAMERAPORT As Integer = 10350

    Public ReadOnly Service As ServiceRun
    Public ReadOnly Camera As StandInRun
    Public ReadOnly Administrator As StandInRun
    Public ReadOnly Client As StandInRun
    Public ReadOnly Media As String

    Public Sub New()
        Dim cameradir As String = Path.Combine(ServiceRun.RepoRoot(), "stubs", "camera")
        Camera = New StandInRun("stubs/camera", "camera.exe", "-port " & CAMERAPORT)
        Camera.WaitText("listening on", 10000)

        Service = New ServiceRun()
        Media = Path.Combine(Service.Folder, "media")
        Directory.CreateDirectory(Media)
        Directory.CreateDirectory(Path.Combine(Service.Folder, "data"))
        Directory.CreateDirectory(Path.Combine(Service.Folder, "fake"))
        File.Copy(Path.Combine(cameradir, "images", "frame1.jpg"), Path.Combine(Service.Folder, "fake", "2.jpg"))
        Service.Sql("server.db", File.ReadAllText(Path.Combine(Service.Folder, "schema", "server.sql")))
        Dim ports As New Dictionary(Of String, Integer) From {
            {"ADMINISTRATORPORT", ADMINISTRATORPORT}, {"SERVERPORT", SERVERPORT}, {"EVENTPORT", 10342}, {"VIRTUALPORT", 10343},
            {"CLOUDPORT", 10344}, {"SERVERWEBPORT", 10345}, {"DLNAPORT", 10346}, {"MULTICASTMEDIAPORT", 10347}}
        For Each port As KeyValuePair(Of String, Integer) In ports
            Service.Sql("server.db", "UPDATE SYSTEM SET value='" & port.Value & "' WHERE variable='" & port.Key & "';")
        Next
        Dim devices As String = File.ReadAllText(Path.Combine(cameradir, "camera-devices.sql"))
        devices = devices.Replace("file:///srv/camera/replay", "file://" & Path.Combine(ServiceRun.BuildFolder("stubs/camera"), "replay"))
        devices = devices.Replace("/srv/camera/media", Media).Replace("127.0.0.1:10310", "127.0.0.1:" & CAMERAPORT)
        Service.Sql("server.db", devices)
        Service.WriteIni("ADMIN=127.0.0.1")

        Administrator = New StandInRun("stubs/administrator", "administrator.exe",
                                       "-port " & ADMINISTRATORPORT & " -identification """ & Path.Combine(ServiceRun.RepoRoot(), "stubs", "administrator", "identification.txt") &
                                       """ -dataset """ & Path.Combine(cameradir, "camera-dataset.xml") & """")
        Administrator.WaitText("listening on", 10000)
        Service.Start()
        If Not Service.WaitLog("Devices attached - 3") Then Throw New Exception("devices not attached: " & Service.Log)
        ' The administrator confirms the user for this server; only then may it log in.
        Administrator.Send("user|confirm|1|en")
        Administrator.WaitText("> user | confirm", 10000)

        Client = New StandInRun("stubs/client", "client.exe", "-port " & SERVERPORT & " -user admin -password Secret-2026 -wait 1")
        If Not Client.WaitText("<< user loginresult ok", 20000) Then Throw New Exception("login failed: " & Client.Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Client?.Dispose()
        Service?.Stop()
        Service?.Dispose()
        Administrator?.Dispose()
        Camera?.Dispose()
    End Sub
End Class

Public Class ServiceDeviceTests
    Implements IClassFixture(Of ServiceDeviceFixture)

    Private ReadOnly run As ServiceDeviceFixture

    Public Sub New(ByVal fixture As ServiceDeviceFixture)
        run = fixture
    End Sub

    Private Function recorded(ByVal deviceid As Integer) As Boolean
        Dim file As String = Path.Combine(run.Media, deviceid.ToString(), "media.dat")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < 20000
            If IO.File.Exists(file) AndAlso New FileInfo(file).Length > 0 Then Return True
            Threading.Thread.Sleep(200)
        End While
        Return False
    End Function

    ' File replay (brand 202), fake MJPEG (fakevideo) and Axis MJPEG (brand 1, mediatypeid 1)
    ' attach from the database and their samples pass the matrix into the recorder.
    <Fact>
    Public Sub DevicesOfEachWiringPathAttachAndTheirSamplesReachTheMatrix()
        Assert.True(run.Camera.WaitText("GET /axis-cgi/mjpg/video.cgi?camera=1", 20000), run.Camera.Text)
        Assert.True(recorded(1), "file replay: " & run.Service.Log)
        Assert.True(recorded(2), "fake MJPEG: " & run.Service.Log)
        Assert.True(recorded(3), "Axis MJPEG: " & run.Service.Log)
    End Sub

    <Fact>
    Public Sub PanTiltOfAClientReachesTheCamera()
        run.Client.Send("ptz pantilt 3 10 5 1 1001 100")
        Assert.True(run.Camera.WaitText("ptz continuouspantiltmove=10,5", 10000), run.Camera.Text)
    End Sub

    ' An output pulse switches the camera's output on and off again; an input change the I/O
    ' parser polls raises the input's event, which reaches the administrator.
    <Fact>
    Public Sub OutputPulseReachesTheCameraAndAnInputChangeRaisesAnEventAtTheAdministrator()
        run.Client.Send("output pulse 3 2 1")
        Assert.True(run.Client.WaitText("<< output pulseresult 3 2 ok", 10000), run.Client.Text)
        Assert.True(run.Camera.WaitText("output 2 = 1", 10000), run.Camera.Text)
        Assert.True(run.Camera.WaitText("output 2 = 0", 10000), run.Camera.Text)

        Assert.True(run.Camera.WaitText("GET /axis-cgi/io/input.cgi?check=1", 10000), run.Camera.Text)
        run.Camera.Send("input 1 1")
        Assert.True(run.Administrator.WaitText("< event | 515 |", 10000), run.Administrator.Text)
    End Sub

    <Fact>
    Public Sub DetectionFindsTheCameraStandIn()
        run.Client.Send("device detect 127.0.0.1:" & ServiceDeviceFixture.CAMERAPORT & " root pass 5000 0 0 0 0")
        Assert.True(run.Client.WaitText("<< device detectresult 0 ", 20000), run.Client.Text)
        Assert.Contains("127.0.0.1:" & ServiceDeviceFixture.CAMERAPORT & " 999999 AXISP1365 1 ", run.Client.Text)
    End Sub

    ' The UPnP searcher ran at start2; the camera stand-in answered its SSDP search.
    <Fact>
    Public Sub DiscoveryListsTheCameraStandIn()
        run.Client.Send("discovery getall")
        Assert.True(run.Client.WaitText("<< discovery getall ", 10000), run.Client.Text)
        Assert.Contains("uuid:5ca1ab1e-0000-4000-8000-0000000" & ServiceDeviceFixture.CAMERAPORT & "~", run.Client.Text)
        Assert.Contains("~127.0.0.1:" & ServiceDeviceFixture.CAMERAPORT, run.Client.Text)
    End Sub

End Class
