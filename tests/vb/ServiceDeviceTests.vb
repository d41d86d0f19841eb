Imports System.IO

' Service 4/7, devices: the service (019) run from its start with the camera stand-in
' (stubs/camera), the administrator stand-in (stubs/administrator, with the camera's dataset) and
' one logged-in client (stubs/client). The devices of stubs/camera/camera-devices.sql (file
' replay, fake MJPEG, Axis MJPEG, plain RTSP and ONVIF at the camera stand-in) are written into
' data/server.db before the start, and a Sanyo camera (device 7, type 401, PTZ) at the camera
' stand-in; completestartup attaches them once the administrator sent its dataset.
Public Class ServiceDeviceFixture
    Implements IDisposable

    ' Ports of this test class (helper range 10300-10399).
    Public Const ADMINISTRATORPORT As Integer = 10340
    Public Const SERVERPORT As Integer = 10341
    Public Const CAMERAPORT As Integer = 10350
    Public Const CAMERARTSPPORT As Integer = 10351

    Public ReadOnly Service As ServiceRun
    Public ReadOnly Camera As StandInRun
    Public ReadOnly Administrator As StandInRun
    Public ReadOnly Client As StandInRun
    Public ReadOnly Media As String

    Public Sub New()
        Camera = New StandInRun("stubs/camera", "camera.exe", "-port " & CAMERAPORT & " -rtspport " & CAMERARTSPPORT)
        Camera.WaitText("rtsp on", 10000)

        Service = PrepareService(ADMINISTRATORPORT, "")
        Service.Sql("server.db", "INSERT INTO DEVICES(id,name,address,port,devicetypeid,ptz,recordingruleid) VALUES(7,'Sanyo camera','127.0.0.1:" & CAMERAPORT & "',0,401,1,1);" &
                    "INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate) VALUES(7,1,1,5,300,300);" &
                    "INSERT INTO SECONDSTREAM(deviceid) VALUES(7);")
        Media = Path.Combine(Service.Folder, "media")
        Administrator = StartAdministrator(ADMINISTRATORPORT)
        Service.Start()
        If Not Service.WaitLog("Devices attached - 6") Then Throw New Exception("devices not attached: " & Service.Log)
        ' The administrator confirms the user for this server; only then may it log in.
        Administrator.Send("user|confirm|1|en")
        Administrator.WaitText("> user | confirm", 10000)

        Client = New StandInRun("stubs/client", "client.exe", "-port " & SERVERPORT & " -user admin -password Secret-2026 -wait 1")
        If Not Client.WaitText("<< user loginresult ok", 20000) Then Throw New Exception("login failed: " & Client.Text)
    End Sub

    ''' <summary>
    ''' A copy of the service with its own ports from administratorport on, the rows of
    ''' camera-devices.sql pointed at this class's camera stand-in (only the devices of the comma
    ''' list onlydevices when one is given) and fake/2.jpg; not started.
    ''' </summary>
    Public Shared Function PrepareService(ByVal administratorport As Integer, ByVal onlydevices As String) As ServiceRun
        Dim cameradir As String = Path.Combine(ServiceRun.RepoRoot(), "stubs", "camera")
        Dim service As New ServiceRun()
        Dim media As String = Path.Combine(service.Folder, "media")
        Directory.CreateDirectory(media)
        Directory.CreateDirectory(Path.Combine(service.Folder, "data"))
        Directory.CreateDirectory(Path.Combine(service.Folder, "fake"))
        File.Copy(Path.Combine(cameradir, "images", "frame1.jpg"), Path.Combine(service.Folder, "fake", "2.jpg"))
        service.Sql("server.db", File.ReadAllText(Path.Combine(service.Folder, "schema", "server.sql")))
        Dim names() As String = {"ADMINISTRATORPORT", "SERVERPORT", "EVENTPORT", "VIRTUALPORT", "CLOUDPORT", "SERVERWEBPORT", "DLNAPORT", "MULTICASTMEDIAPORT"}
        For index As Integer = 0 To names.Length - 1
            service.Sql("server.db", "UPDATE SYSTEM SET value='" & (administratorport + index).ToString() & "' WHERE variable='" & names(index) & "';")
        Next
        Dim devices As String = File.ReadAllText(Path.Combine(cameradir, "camera-devices.sql"))
        devices = devices.Replace("file:///srv/camera/replay", "file://" & Path.Combine(ServiceRun.BuildFolder("stubs/camera"), "replay"))
        devices = devices.Replace("/srv/camera/media", media).Replace("127.0.0.1:10310", "127.0.0.1:" & CAMERAPORT).Replace("127.0.0.1:10311", "127.0.0.1:" & CAMERARTSPPORT)
        service.Sql("server.db", devices)
        If onlydevices <> "" Then service.Sql("server.db", "DELETE FROM DEVICES WHERE id NOT IN (" & onlydevices & ");")
        service.WriteIni("ADMIN=127.0.0.1")
        Return service
    End Function

    Public Shared Function StartAdministrator(ByVal port As Integer) As StandInRun
        Dim root As String = ServiceRun.RepoRoot()
        Dim administrator As New StandInRun("stubs/administrator", "administrator.exe",
                                            "-port " & port & " -identification """ & Path.Combine(root, "stubs", "administrator", "identification.txt") &
                                            """ -dataset """ & Path.Combine(root, "stubs", "camera", "camera-dataset.xml") & """")
        administrator.WaitText("listening on", 10000)
        Return administrator
    End Function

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

    Friend Shared Function Recorded(ByVal media As String, ByVal deviceid As Integer) As Boolean
        Dim file As String = Path.Combine(media, deviceid.ToString(), "media.dat")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < 20000
            If IO.File.Exists(file) AndAlso New FileInfo(file).Length > 0 Then Return True
            Threading.Thread.Sleep(200)
        End While
        Return False
    End Function

    ' Whether the recording of the device holds an audio sample (the samples as received, one
    ' after the other: byte 3 the media type, bytes 14-17 the sample's size).
    Private Shared Function RecordedAudio(ByVal media As String, ByVal deviceid As Integer) As Boolean
        Dim file As String = Path.Combine(media, deviceid.ToString(), "media.dat")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < 20000
            Dim data() As Byte
            Using stream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ReDim data(CInt(stream.Length) - 1)
                stream.Read(data, 0, data.Length)
            End Using
            Dim position As Integer = 0
            While position + 28 <= data.Length
                If data(position + 3) = belnotec.SAMPLEMEDIATYPE.AUDIO Then Return True
                Dim size As Integer = BitConverter.ToInt32(data, position + 14)
                If size <= 0 Then Exit While
                position += size
            End While
            Threading.Thread.Sleep(200)
        End While
        Return False
    End Function

    ' File replay (brand 202), fake MJPEG (fakevideo), Axis MJPEG (brand 1, mediatypeid 1), plain
    ' RTSP (type 1000000: H.264 and PCMU) and ONVIF (brand 0, mediatypeid 0: the stream URI from
    ' the media service) attach from the database and their samples, the audio of the RTSP ones
    ' too, pass the matrix into the recorder.
    <Fact>
    Public Sub DevicesOfEachWiringPathAttachAndTheirSamplesReachTheMatrix()
        Assert.True(run.Camera.WaitText("GET /axis-cgi/mjpg/video.cgi?camera=1", 20000), run.Camera.Text)
        Assert.True(run.Camera.WaitText("PLAY rtsp://127.0.0.1/stream", 20000), run.Camera.Text)
        Assert.True(Recorded(run.Media, 1), "file replay: " & run.Service.Log)
        Assert.True(Recorded(run.Media, 2), "fake MJPEG: " & run.Service.Log)
        Assert.True(Recorded(run.Media, 3), "Axis MJPEG: " & run.Service.Log)
        Assert.True(Recorded(run.Media, 4), "RTSP: " & run.Service.Log)
        Assert.True(run.Camera.WaitText("PLAY rtsp://127.0.0.1/onvif", 20000), run.Camera.Text)
        Assert.True(Recorded(run.Media, 5), "ONVIF: " & run.Service.Log)
        Assert.True(RecordedAudio(run.Media, 4), "RTSP audio")
        Assert.True(RecordedAudio(run.Media, 5), "ONVIF audio")
    End Sub

    ' The Axis device's tour (TOURS 1: presets 1 and 2) runs from the start; a client's pan and
    ' tilt reach the camera through the Axis and the ONVIF driver.
    <Fact>
    Public Sub TourAndPanTiltOfAClientReachTheCamera()
        Assert.True(run.Camera.WaitText("ptz gotoserverpresetno=1&speed=50", 10000), run.Camera.Text)
        Assert.True(run.Camera.WaitText("ptz gotoserverpresetno=2&speed=50", 10000), run.Camera.Text)
        run.Client.Send("ptz pantilt 3 10 5 1 1001 100")
        Assert.True(run.Camera.WaitText("ptz continuouspantiltmove=10,5", 10000), run.Camera.Text)
        ' the ONVIF driver moves once it read the profile's PTZ configuration and its options;
        ' it asks for the focus move options right after it took them
        Assert.True(run.Camera.WaitText("onvif GetMoveOptions", 10000), run.Camera.Text)
        run.Client.Send("ptz pantilt 5 10 5 1 1001 100")
        Assert.True(run.Camera.WaitText("onvif ContinuousMove x=0.1 y=0.05", 10000), run.Camera.Text)
    End Sub

    ' A pan or a tilt alone moves the Sanyo camera straight along that axis (cmd 5 right, 4 left,
    ' 2 up, 7 down); both together move it diagonally (cmd 3 right and up).
    <Fact>
    Public Sub PanOrTiltAloneMovesTheSanyoCameraAlongOneAxis()
        Dim moves(,) As String = {{"50 0", "cmd=5&p_speed=4&t_speed=0"}, {"-50 0", "cmd=4&p_speed=4&t_speed=0"},
                                  {"0 50", "cmd=2&p_speed=0&t_speed=4"}, {"0 -50", "cmd=7&p_speed=0&t_speed=4"},
                                  {"50 50", "cmd=3&p_speed=4&t_speed=4"}}
        For index As Integer = 0 To moves.GetLength(0) - 1
            run.Client.Send("ptz pantilt 7 " & moves(index, 0) & " 1 1001 100")
            Assert.True(run.Camera.WaitText("GET /cgi-bin/opecmd.cgi?ope=51&" & moves(index, 1), 10000), moves(index, 0) & ": " & run.Camera.Text)
        Next
    End Sub

    ' An output pulse switches the camera's output on and off again; an input change raises the
    ' input's event (the Axis I/O parser polls it) and the ONVIF topic's dynamic event (the
    ' ONVIF event parser pulls it), which reach the administrator.
    <Fact>
    Public Sub OutputPulseReachesTheCameraAndAnInputChangeRaisesAnEventAtTheAdministrator()
        run.Client.Send("output pulse 3 2 1")
        Assert.True(run.Client.WaitText("<< output pulseresult 3 2 ok", 10000), run.Client.Text)
        Assert.True(run.Camera.WaitText("output 2 = 1", 10000), run.Camera.Text)
        Assert.True(run.Camera.WaitText("output 2 = 0", 10000), run.Camera.Text)

        Assert.True(run.Camera.WaitText("GET /axis-cgi/io/input.cgi?check=1", 10000), run.Camera.Text)
        run.Camera.Send("input 1 1")
        Assert.True(run.Administrator.WaitText("< event | 515 |", 10000), run.Administrator.Text)
        ' the same change as ONVIF event (pull point) of device 5: its dynamic event 1
        Assert.True(run.Administrator.WaitText("< event | 1135 |", 10000), run.Administrator.Text)
    End Sub

    ' Detection over ONVIF finds the stand-in; adding it with the detection's id is refused and
    ' writes no row, as the administrator licenses no camera.
    <Fact>
    Public Sub DetectionFindsTheCameraStandInAndItsAddIsRefusedWithoutLicence()
        Dim rows As String = "SELECT (SELECT count(*) FROM DEVICES) || '|' || (SELECT count(*) FROM STREAMS) || '|' || (SELECT count(*) FROM SECONDSTREAM) || '|' || (SELECT count(*) FROM DYNAMICTYPES);"
        Dim before As String = run.Service.Sql("server.db", rows)
        run.Client.Send("device detect 127.0.0.1:" & ServiceDeviceFixture.CAMERAPORT & " root pass 5000 1 0 0 0")
        Assert.True(run.Client.WaitText("<< device detectresult 0 ", 20000), run.Client.Text)
        Dim dynamicid As String = Text.RegularExpressions.Regex.Match(run.Client.Text, "<< device detectresult 0 (\d+) ").Groups(1).Value
        ' address, type 0, no name, brand 0, ONVIF 1
        Assert.Contains(" " & dynamicid & " 127.0.0.1:" & ServiceDeviceFixture.CAMERAPORT & " 0  0 1 ", run.Client.Text)

        run.Client.Send("device add 6 Dome 0 127.0.0.1:" & ServiceDeviceFixture.CAMERAPORT & " 1 root pass " & dynamicid & " 0")
        Assert.True(run.Client.WaitText("<< device addresult error 0", 10000), run.Client.Text)
        Assert.Equal(before, run.Service.Sql("server.db", rows))
    End Sub

    ' Special dates from the client: the schedules of every device are worked out again, its
    ' DEVICES, STREAMS and SECONDSTREAM rows (one each in the sample) paired by position.
    <Fact>
    Public Sub RecordingRuleExceptionsAreAnsweredOnTheSampleDevices()
        run.Client.Send("recordingrule exceptions 2026,12,24,0 0")
        Assert.True(run.Client.WaitText("<< recordingrule exceptionsresult ok", 10000), run.Client.Text)
    End Sub

    ' The searchers ran at completestartup; the camera stand-in answered the UPnP (SSDP) search and the
    ' ONVIF (WS-Discovery) probe.
    <Fact>
    Public Sub DiscoveryListsTheCameraStandIn()
        run.Client.Send("discovery getall")
        Assert.True(run.Client.WaitText("<< discovery getall ", 10000), run.Client.Text)
        Dim uuid As String = "uuid:5ca1ab1e-0000-4000-8000-0000000" & ServiceDeviceFixture.CAMERAPORT
        Assert.Contains(uuid & "~Camera\ stand-in\ " & ServiceDeviceFixture.CAMERAPORT & "~127.0.0.1:" & ServiceDeviceFixture.CAMERAPORT, run.Client.Text)
        Assert.Contains("urn:" & uuid & "~Camera\ stand-in\ " & ServiceDeviceFixture.CAMERAPORT & "\ ONVIF~127.0.0.1:" & ServiceDeviceFixture.CAMERAPORT, run.Client.Text)
    End Sub

    ' A web service "Front Door" advertised over multicast DNS (a responder on UDP 5353 that announces
    ' it on every interface and answers the queries for it) is found by the DNS-SD searcher. The
    ' searcher browses on interfaces that are up: a network namespace with only lo has none.
    <Fact>
    Public Sub DiscoveryListsAServiceAdvertisedOverMulticastDns()
        Dim responder As Process = Process.Start(New ProcessStartInfo("python3", "-") With {.UseShellExecute = False, .RedirectStandardInput = True})
        responder.StandardInput.Write("import socket, struct
def name(n): return b''.join(bytes([len(p)]) + p.encode() for p in n.split('.')) + b'\0'
def rr(n, t, d): return name(n) + struct.pack('>HHIH', t, 1, 120, len(d)) + d
inst = 'Front Door._http._tcp.local'
answer = struct.pack('>6H', 0, 0x8400, 0, 4, 0, 0) + rr('_http._tcp.local', 12, name(inst)) + rr(inst, 33, struct.pack('>HHH', 0, 0, 10399) + name('webcam.local')) + rr(inst, 16, b'\0') + rr('webcam.local', 1, socket.inet_aton('127.0.0.1'))
s = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
s.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
s.bind(('', 5353))
nics = [struct.pack('4s4si', bytes(4), bytes(4), i) for i, _ in socket.if_nameindex()]
def send(option, value, target):
    try:
        s.setsockopt(socket.IPPROTO_IP, option, value)
        if target: s.sendto(answer, target)
    except OSError: pass
for nic in nics: send(socket.IP_ADD_MEMBERSHIP, socket.inet_aton('224.0.0.251') + nic[4:], None)
while True:
    for nic in nics: send(socket.IP_MULTICAST_IF, nic, ('224.0.0.251', 5353))
    query = s.recv(9000)
    while query[2] & 0x80 or not (b'\x05_http' in query or b'\x06webcam' in query): query = s.recv(9000)
")
        responder.StandardInput.Close()
        Try
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Do
                run.Client.Send("discovery getall")
                Threading.Thread.Sleep(1000)
            Loop Until run.Client.Text.Contains("webcam.local:10399~Front\ Door~127.0.0.1:10399") OrElse watch.ElapsedMilliseconds > 20000
            Assert.Contains("webcam.local:10399~Front\ Door~127.0.0.1:10399", run.Client.Text)
        Finally
            responder.Kill()
        End Try
    End Sub

End Class

' The stop with a device attached (the file parser's thread kept the process) and with one that
' does not attach: the service process ends.
Public Class ServiceDeviceStopTests

    <Fact>
    Public Sub ServiceWithAFileDeviceEndsAtStop()
        Using administrator As StandInRun = ServiceDeviceFixture.StartAdministrator(10370)
            Using service As ServiceRun = ServiceDeviceFixture.PrepareService(10370, "1")
                service.Start()
                Assert.True(service.WaitLog("Devices attached - 1"), service.Log)
                Assert.True(ServiceDeviceTests.Recorded(Path.Combine(service.Folder, "media"), 1), service.Log)
                Assert.True(service.Stop(10000), "still running after the stop: " & service.Log)
            End Using
        End Using
    End Sub

    ' A device of type 0 without a DYNAMICADDRESS row (as device add writes it for a detection id
    ' that does not match) does not attach; the service records the others, answers the client
    ' and ends at the stop.
    <Fact>
    Public Sub ServiceWithADeviceThatDoesNotAttachAnswersAndEndsAtStop()
        Using administrator As StandInRun = ServiceDeviceFixture.StartAdministrator(10380)
            Using service As ServiceRun = ServiceDeviceFixture.PrepareService(10380, "1")
                service.Sql("server.db", "INSERT INTO DEVICES(id,name,address,port,devicetypeid,ptz,recordingruleid) VALUES(6,'Dome','127.0.0.1:10389',1,0,0,1);" &
                            "INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate) VALUES(6,1,0,5,300,300);" &
                            "INSERT INTO SECONDSTREAM(deviceid) VALUES(6);")
                service.Start()
                Assert.True(service.WaitLog("Devices attached - 2"), service.Log)
                Assert.Contains("Device 6 not attached - ", service.Log)
                Assert.True(ServiceDeviceTests.Recorded(Path.Combine(service.Folder, "media"), 1), service.Log)
                administrator.Send("user|confirm|1|en")
                Using client As New StandInRun("stubs/client", "client.exe", "-port 10381 -user admin -password Secret-2026 -wait 30")
                    Assert.True(client.WaitText("<< user loginresult ok", 20000), client.Text)
                    client.Send("recordingrule exceptions 2026,12,24,0 0")
                    Assert.True(client.WaitText("<< recordingrule exceptionsresult ok", 10000), client.Text & service.Log)
                End Using
                Assert.True(service.Stop(10000), "still running after the stop: " & service.Log)
            End Using
        End Using
    End Sub

End Class
