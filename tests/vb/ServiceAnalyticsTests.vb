Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

' Service 6/7 from the service's start: server motion, counters, transactions, the external event
' API, notification mail, event mails and FTP uploads, and the plate engine. One service (ports
' 10540-10559) with the administrator and client stand-ins runs for the whole class; the programs it
' talks to here are small listeners of this file (an SMTP server, a TCP text source for transactions
' and an MJPEG camera) and Debian's pyftpdlib as the FTP server.
Public Class ServiceAnalyticsFixture
    Implements IDisposable

    Public Const ADMINPORT As Integer = 10540
    Public Const SERVERPORT As Integer = 10541
    Public Const EVENTPORT As Integer = 10542
    Public Const SMTPPORT As Integer = 10548
    Public Const TEXTPORT As Integer = 10549
    Public Const CAMERAPORT As Integer = 10550
    Public Const FTPPORT As Integer = 10551
    Public Const PASSWORD As String = "Admin1pass"

    ' Event source ids of server 1: (deviceid - 1) * 256 + source (custom 1 = 51, server motion = 40).
    Public Const APIEVENTSOURCE As Integer = 307
    Public Const MOTIONEVENTSOURCE As Integer = 552

    Public ReadOnly Service As ServiceRun
    Public ReadOnly Administrator As StandInRun
    Public Client As StandInRun
    Public ReadOnly Mail As New StringBuilder
    Public TextSource As Socket
    Public CameraRequest As String = ""
    Public ReadOnly FtpFolder As String
    Private ReadOnly ftp As Process

    Private ReadOnly listeners As New List(Of TcpListener)
    Private ReadOnly frames As New List(Of Byte())
    Private closing As Boolean

    Public Sub New()
        frames.Add(jpeg(Color.Black))
        frames.Add(jpeg(Color.White))
        listen(SMTPPORT, AddressOf smtpsession)
        listen(TEXTPORT, Sub(socket As Socket) TextSource = socket)
        listen(CAMERAPORT, AddressOf camerasession)

        Service = New ServiceRun()
        FtpFolder = Path.Combine(Service.Folder, "ftp")
        Directory.CreateDirectory(FtpFolder)
        ftp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & FTPPORT & " -u cam -P pa:ss -w -d """ & FtpFolder & """") With {.UseShellExecute = False, .RedirectStandardError = True})
        ftp.BeginErrorReadLine()
        Directory.CreateDirectory(Path.Combine(Service.Folder, "data"))
        Service.Sql("server.db", File.ReadAllText(Path.Combine(Service.Folder, "schema", "server.sql")))
        Dim schedule As String = New String("2"c, 96)
        Dim sql As New StringBuilder
        For Each setting As String() In {New String() {"ADMINISTRATORPORT", "10540"}, New String() {"SERVERPORT", "10541"}, New String() {"EVENTPORT", "10542"},
                                        New String() {"VIRTUALPORT", "10543"}, New String() {"CLOUDPORT", "10544"}, New String() {"SERVERWEBPORT", "10545"},
                                        New String() {"DLNAPORT", "10546"}, New String() {"MULTICASTMEDIAPORT", "10547"}}
            sql.AppendLine("UPDATE SYSTEM SET value='" & setting(1) & "' WHERE variable='" & setting(0) & "';")
        Next
        ' Device 2: fake MJPEG camera with a transaction source; device 3: MJPEG camera (type 1100, brand 1).
        For Each device As String() In {New String() {"2", "Fake MJPEG", "127.0.0.1", "9001"}, New String() {"3", "Camera", "127.0.0.1:" & CAMERAPORT, "1100"}}
            sql.AppendLine("INSERT INTO DEVICES(id,name,address,port,devicetypeid) VALUES(" & device(0) & ",'" & device(1) & "','" & device(2) & "',1," & device(3) & ");")
            sql.AppendLine("INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate,compression) VALUES(" & device(0) & ",0,1,10,10,5,50);")
        Next
        sql.AppendLine("INSERT INTO TRANSACT(id,connector,networkname,networkport,transactstart,transactend) VALUES(2,2,'127.0.0.1'," & TEXTPORT & ",'BEGIN','END');")
        sql.AppendLine("INSERT INTO ADMINEMAIL(id,server,addressfrom,addressto,notifications) VALUES(1,'127.0.0.1:" & SMTPPORT & "','service@localhost','admin@localhost',1);")
        For Each source As Integer In {APIEVENTSOURCE, MOTIONEVENTSOURCE}
            sql.AppendLine("INSERT INTO EVENTSOURCES(id,active,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(" & source & ",1,'" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "');")
        Next
        Service.Sql("server.db", sql.ToString())
        Service.WriteIni("ADMIN=127.0.0.1")

        ' The sample dataset (user "admin", password "Admin1pass", a profile on server 1) with the
        ' custom event code DOOR and the camera type.
        Dim stubs As String = Path.Combine(ServiceRun.RepoRoot(), "stubs", "administrator")
        Dim dataset As String = File.ReadAllText(Path.Combine(stubs, "dataset.xml"))
        dataset = dataset.Replace("</MainAdministratorDataSet>",
            "<DEVICEEVENTSOURCES><id>1</id><code>DOOR</code></DEVICEEVENTSOURCES>" &
            "<DEVICETYPES><id>1100</id><typename>MJPEG camera</typename><brandid>1</brandid><sharedtypeid>0</sharedtypeid><fakevideo>0</fakevideo></DEVICETYPES>" &
            "<DEVICETYPEMEDIATYPES><devicetypeid>1100</devicetypeid><mediatypeid>1</mediatypeid></DEVICETYPEMEDIATYPES></MainAdministratorDataSet>")
        Dim datasetfile As String = Path.Combine(Service.Folder, "dataset.xml")
        File.WriteAllText(datasetfile, dataset)

        ' A fixture whose start fails is never disposed: it ends what it started, so no service keeps these ports.
        Try
            Administrator = New StandInRun("stubs/administrator", "administrator.exe", "-port " & ADMINPORT & " -identification """ & Path.Combine(stubs, "identification.txt") & """ -dataset """ & datasetfile & """")
            Administrator.WaitText("listening")
            Service.Start()
            If Not Service.WaitLog("Devices attached", 60000) Then Throw New Exception("service did not attach its devices: " & Service.Log)
            Administrator.Send("user|confirm|1|en")
            Client = New StandInRun("stubs/client", "client.exe", "-port " & SERVERPORT & " -user admin -password " & PASSWORD & " -wait 300")
            If Not Client.WaitText("<< user loginresult ok") Then Throw New Exception("login failed: " & Client.Text)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Private Sub listen(ByVal port As Integer, ByVal session As Action(Of Socket))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        listeners.Add(listener)
        Dim accept As New Thread(Sub()
                                     Try
                                         Do
                                             Dim socket As Socket = listener.AcceptSocket()
                                             Dim worker As New Thread(Sub() session(socket)) With {.IsBackground = True}
                                             worker.Start()
                                         Loop
                                     Catch ex As Exception
                                     End Try
                                 End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    ' A minimal SMTP server: takes every message and keeps the whole dialogue.
    Private Sub smtpsession(ByVal socket As Socket)
        Try
            Using stream As New NetworkStream(socket, True), reader As New StreamReader(stream, Encoding.ASCII), writer As New StreamWriter(stream, Encoding.ASCII)
                writer.NewLine = vbCrLf
                writer.AutoFlush = True
                writer.WriteLine("220 localhost")
                Dim data As Boolean = False
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    SyncLock Mail
                        Mail.AppendLine(line)
                    End SyncLock
                    If data Then
                        If line = "." Then
                            data = False
                            writer.WriteLine("250 queued")
                        End If
                    ElseIf line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                        data = True
                        writer.WriteLine("354 go on")
                    ElseIf line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                        writer.WriteLine("221 bye")
                        Exit While
                    Else
                        writer.WriteLine("250 ok")
                    End If
                    line = reader.ReadLine()
                End While
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ' An MJPEG camera in the multipart layout of the brand-1 parser: black and white pictures in turn.
    Private Sub camerasession(ByVal socket As Socket)
        Try
            Dim request As New StringBuilder
            Dim buffer(4095) As Byte
            While Not request.ToString().Contains(vbCrLf & vbCrLf)
                Dim count As Integer = socket.Receive(buffer)
                If count <= 0 Then Return
                request.Append(Encoding.ASCII.GetString(buffer, 0, count))
            End While
            CameraRequest &= request.ToString()
            socket.Send(Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: multipart/x-mixed-replace; boundary=myboundary" & vbCrLf & vbCrLf))
            Dim index As Integer = 0
            While Not closing
                Dim frame() As Byte = frames(index Mod 2)
                socket.Send(Encoding.ASCII.GetBytes("--myboundary" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: " & frame.Length & vbCrLf & vbCrLf))
                socket.Send(frame)
                socket.Send(Encoding.ASCII.GetBytes(vbCrLf))
                index += 1
                Thread.Sleep(100)
            End While
        Catch ex As Exception
        Finally
            socket.Close()
        End Try
    End Sub

    Private Shared Function jpeg(ByVal fill As Color) As Byte()
        Using picture As New Bitmap(320, 240), graphics As Graphics = Graphics.FromImage(picture), stream As New MemoryStream
            graphics.Clear(fill)
            picture.Save(stream, ImageFormat.Jpeg)
            Return stream.ToArray()
        End Using
    End Function

    Public Function MailText() As String
        SyncLock Mail
            Return Mail.ToString()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        closing = True
        ftp?.Kill()
        Client?.Dispose()
        Service.Stop()
        Administrator?.Dispose()
        Service.Dispose()
        For Each listener As TcpListener In listeners
            listener.Stop()
        Next
        TextSource?.Close()
    End Sub
End Class

Public Class ServiceAnalyticsTests
    Implements IClassFixture(Of ServiceAnalyticsFixture)

    Private ReadOnly run As ServiceAnalyticsFixture

    Public Sub New(ByVal fixture As ServiceAnalyticsFixture)
        run = fixture
    End Sub

    Private Shared Function Stamp(ByVal offset As TimeSpan) As String
        Return DateTime.UtcNow.Add(offset).ToFileTimeUtc().ToString()
    End Function

    <Fact>
    Public Sub ServerMotionOnChangingPictureRaisesItsEvent()
        Assert.True(run.Administrator.WaitText("< event | " & ServiceAnalyticsFixture.MOTIONEVENTSOURCE & " |", 30000), run.CameraRequest & run.Administrator.Text & run.Service.Log)
    End Sub

    <Fact>
    Public Sub CounterIsSetLiveAndReadBack()
        run.Client.Send("counter open 0 11 2 1 " & Stamp(TimeSpan.Zero) & " 0")
        Assert.True(run.Client.WaitText("<< counter live 11 2 1 "), run.Client.Text)
        run.Client.Send("counter reset 2 1 7")
        Assert.True(run.Client.WaitText("<< counter resetresult 2 1 ok"), run.Client.Text)
        Assert.True(run.Client.WaitText("<< counter live 11 2 1 7"), run.Client.Text)
        Dim first As String = Stamp(TimeSpan.FromHours(-1))
        Dim last As String = Stamp(TimeSpan.FromHours(1))
        run.Client.Send("counter load 2 1 " & first & " " & last)
        Assert.True(run.Client.WaitText("<< counter loadresult 2 1 " & first & "  " & last & " 7"), run.Client.Text)
    End Sub

    <Fact>
    Public Sub ACounterValueSurvivesAStop()
        run.Client.Send("counter reset 2 1 9")
        Assert.True(run.Client.WaitText("<< counter resetresult 2 1 ok"), run.Client.Text)
        Assert.True(run.Service.Stop())
        run.Client.Dispose()
        Dim mark As Integer = run.Administrator.Text.Length
        run.Service.Start()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not run.Administrator.Text.Substring(mark).Contains("> dataset | get | administrator") AndAlso watch.ElapsedMilliseconds < 60000
            Thread.Sleep(100)
        End While
        run.Administrator.Send("user|confirm|1|en")
        run.Client = New StandInRun("stubs/client", "client.exe", "-port " & ServiceAnalyticsFixture.SERVERPORT & " -user admin -password " & ServiceAnalyticsFixture.PASSWORD & " -wait 300")
        Assert.True(run.Client.WaitText("<< user loginresult ok"), run.Client.Text)
        run.Client.Send("counter open 0 11 2 1 " & Stamp(TimeSpan.Zero) & " 0")
        Assert.True(run.Client.WaitText("<< counter live 11 2 1 9"), run.Client.Text)
    End Sub

    <Fact>
    Public Sub TransactionFromTextSourceIsRelayedStoredAndSearched()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While run.TextSource Is Nothing AndAlso watch.ElapsedMilliseconds < 30000
            Thread.Sleep(100)
        End While
        Assert.NotNull(run.TextSource)
        run.Client.Send("transact open 0 12 2 0 0")
        Assert.True(run.Client.WaitText("<< transact openresult 12 2 ok"), run.Client.Text)
        run.TextSource.Send(Encoding.ASCII.GetBytes("BEGIN" & vbCrLf & "bread 1.20" & vbCrLf & "milk 0.80" & vbCrLf & "END" & vbCrLf))
        Assert.True(run.Client.WaitText("<< transact live 12 LINE milk\ 0.80"), run.Client.Text)
        run.Client.Send("transact load 2 " & Stamp(TimeSpan.FromHours(-1)) & " " & Stamp(TimeSpan.FromHours(1)))
        Assert.True(run.Client.WaitText("<< transact loadresult 2 ok 2 "), run.Client.Text)
        Assert.Contains("milk", run.Client.Text.Substring(run.Client.Text.IndexOf("<< transact loadresult")))
    End Sub

    <Fact>
    Public Sub TextOnEventPortStartsAndStopsTheCustomEvent()
        Using sender As New TcpClient("127.0.0.1", ServiceAnalyticsFixture.EVENTPORT)
            Dim text() As Byte = Encoding.ASCII.GetBytes("[NORTEVIO EVENT START 2 DOOR front door open]")
            sender.GetStream().Write(text, 0, text.Length)
            Assert.True(run.Administrator.WaitText("< event | " & ServiceAnalyticsFixture.APIEVENTSOURCE & " |"), run.Administrator.Text)
            Assert.True(run.Client.WaitText("<< event " & ServiceAnalyticsFixture.APIEVENTSOURCE & " "), run.Client.Text)
            ' The source stays active until its STOP (significancy 0).
            text = Encoding.ASCII.GetBytes("[NORTEVIO EVENT STOP 2 DOOR]")
            sender.GetStream().Write(text, 0, text.Length)
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Dim stopped As New RegularExpressions.Regex("< event \| " & ServiceAnalyticsFixture.APIEVENTSOURCE & " \| [^|]* \| 0 \|")
            While Not stopped.IsMatch(run.Administrator.Text) AndAlso watch.ElapsedMilliseconds < 30000
                Thread.Sleep(100)
            End While
            Assert.Matches(stopped, run.Administrator.Text)
        End Using
    End Sub

    <Fact>
    Public Sub StartNotificationMailReachesTheSmtpServer()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not run.MailText().Contains(Environment.NewLine & "." & Environment.NewLine) AndAlso watch.ElapsedMilliseconds < 30000
            Thread.Sleep(100)
        End While
        Dim mail As String = run.MailText()
        Assert.Contains("RCPT TO:<admin@localhost>", mail)
        Assert.Contains("Subject: Local administrator - 2001", mail)
    End Sub

    ' The mail to address, from its RCPT TO to the end of its data; Nothing after 30 s.
    Private Function WaitMail(ByVal address As String) As String
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < 30000
            Dim mail As String = run.MailText()
            Dim first As Integer = mail.IndexOf("RCPT TO:<" & address & ">")
            Dim last As Integer = If(first < 0, -1, mail.IndexOf(Environment.NewLine & "." & Environment.NewLine, first))
            If last > 0 Then Return mail.Substring(first, last - first)
            Thread.Sleep(100)
        End While
        Return Nothing
    End Function

    <Fact>
    Public Sub EventMailsItsTextAndPicturesAtStartOrOnStop()
        ' Rules of server 2's source 255746 through SMTP account 7: with sendonstop a mail without
        ' pictures (were it sent at the start, it would come first), else two pictures of camera 3.
        run.Administrator.Send("smtp|add|7|127.0.0.1|Mail|||events@localhost|" & ServiceAnalyticsFixture.SMTPPORT)
        run.Administrator.Send("eventdevice|mail|255746|1|3|stop@localhost|0|0||||||1|0|7")
        run.Administrator.Send("eventdevice|mail|255746|1|3|start@localhost|2|0||||||0|0|7")
        run.Administrator.Send("event|255746|" & DateTime.UtcNow.ToBinary() & "|2|Front door open|0|0|Server 2|Door|||0|Input 1|")
        Dim mail As String = WaitMail("start@localhost")
        Assert.True(mail IsNot Nothing, run.MailText() & run.Service.Log)
        Assert.Contains("Subject: Server 2 - Door - Input 1", mail)
        ' the text (base64 after a UTF-8 byte order mark) and two pictures
        Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("Front door open")), mail)
        Assert.Equal(2, RegularExpressions.Regex.Matches(mail, "image/jpeg; name=").Count)
        Assert.DoesNotContain("stop@localhost", run.MailText())
        run.Administrator.Send("event|255746|" & DateTime.UtcNow.ToBinary() & "|0||0|0|||||0||")
        Assert.True(WaitMail("stop@localhost") IsNot Nothing, run.MailText())
    End Sub

    ' Waits until pattern matches the administrator's log more than count times.
    Private Function WaitCount(ByVal pattern As String, ByVal count As Integer) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While RegularExpressions.Regex.Matches(run.Administrator.Text, pattern).Count <= count AndAlso watch.ElapsedMilliseconds < 30000
            Thread.Sleep(100)
        End While
        Return RegularExpressions.Regex.Matches(run.Administrator.Text, pattern).Count > count
    End Function

    ' The custom event of camera 2 started and stopped on the event port, once the administrator's
    ' commands sent before it are handled (the eventlist answer after them).
    Private Sub DoorEvent()
        Dim source As String = ServiceAnalyticsFixture.APIEVENTSOURCE.ToString()
        Dim patterns() As String = {"< eventlist \| 1", "< event \| " & source & " \| [^|]* \| 2 \|", "< event \| " & source & " \| [^|]* \| 0 \|"}
        Dim counts() As Integer = Array.ConvertAll(patterns, Function(pattern) RegularExpressions.Regex.Matches(run.Administrator.Text, pattern).Count)
        run.Administrator.Send("eventlist|1")
        Assert.True(WaitCount(patterns(0), counts(0)), run.Administrator.Text)
        Using sender As New TcpClient("127.0.0.1", ServiceAnalyticsFixture.EVENTPORT)
            For Each index As Integer In {1, 2}
                Dim text() As Byte = Encoding.ASCII.GetBytes("[NORTEVIO EVENT " & If(index = 1, "START", "STOP") & " 2 DOOR]")
                sender.GetStream().Write(text, 0, text.Length)
                Assert.True(WaitCount(patterns(index), counts(index)), run.Administrator.Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AlarmDefinitionMailStandsUnderEachDeviceSourceAndGoesWithItsRemove()
        ' A definition for the custom source 1 of camera 2 whose server id field is 0: its row is
        ' filed under camera 2's own source of this server (307), as the remove looks for it.
        run.Administrator.Send("smtp|add|8|127.0.0.1|Mail|||events@localhost|" & ServiceAnalyticsFixture.SMTPPORT)
        run.Administrator.Send("eventdevice|mail|-" & ServiceAnalyticsFixture.APIEVENTSOURCE & "|0|0|alarm@localhost|0|0|||||2|0|0|8")
        DoorEvent()
        Assert.True(WaitMail("alarm@localhost") IsNot Nothing, run.MailText() & run.Service.Log)
        ' After the remove the next event mails only the rule added after it.
        run.Administrator.Send("eventdevice|remove|-" & ServiceAnalyticsFixture.APIEVENTSOURCE & "|2")
        run.Administrator.Send("eventdevice|mail|" & ServiceAnalyticsFixture.APIEVENTSOURCE & "|1|2|after@localhost|0|0||||||0|0|8")
        DoorEvent()
        Assert.True(WaitMail("after@localhost") IsNot Nothing, run.MailText())
        Assert.Equal(1, RegularExpressions.Regex.Matches(run.MailText(), "RCPT TO:<alarm@localhost>").Count)
    End Sub

    <Fact>
    Public Sub EventUploadsPicturesToEveryFtpUrlPastOneThatRefuses()
        ' ftpurl0 is no URL, ftpurl1 names a folder the FTP server does not have (550), ftpurl2 its
        ' root (a password with an escaped colon): two pictures of camera 3, named from ftpname.
        Dim server As String = "ftp://cam:pa%3Ass@127.0.0.1:" & ServiceAnalyticsFixture.FTPPORT
        run.Administrator.Send("eventdevice|url|255747|1|3|||||||||||nas-share|" & server & "/missing/|" & server & "/||2|0|door|")
        run.Administrator.Send("event|255747|" & DateTime.UtcNow.ToBinary() & "|2|Door|0|0|Server 2|Door|||0|Input 2|")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Directory.GetFiles(run.FtpFolder, "door-1-3-*.jpg").Length < 2 AndAlso watch.ElapsedMilliseconds < 30000
            Thread.Sleep(100)
        End While
        Assert.Equal(2, Directory.GetFiles(run.FtpFolder, "door-1-3-*.jpg").Length)
        Assert.Empty(Directory.GetDirectories(run.Service.Folder, "temp-*"))
        run.Client.Send("net ping")
        Assert.True(run.Client.WaitText("<< net pingresult"), run.Client.Text)
        Assert.DoesNotContain("UNHANDLEDEX", run.Service.Log)
    End Sub

    <Fact>
    Public Sub PlateEngineIsNotInstalledAndItsDemoLicenceRefused()
        ' threshold, code list, product id, key, version, demo digest, expiry, devices, attached, installed
        run.Client.Send("addon lpr configuration read")
        Assert.True(run.Client.WaitText("<< addon lpr configuration 80  0    0 0 0 0"), run.Client.Text)
        run.Client.Send("addon lpr demo 0123456789")
        Assert.True(run.Client.WaitText("<< addon lpr demoresult error"), run.Client.Text)
    End Sub
End Class
