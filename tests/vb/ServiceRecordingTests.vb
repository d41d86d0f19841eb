Imports System.IO
Imports System.Threading
Imports System.Net.WebSockets
Imports belnotec
Imports privaza

' Recording, replay, export, bookmarks and media stores of the running service (019): a "file"
' device (brand 202) replays a folder holding one small .ats recording, the service records it
' into the media store of its MEDIASTORES row under a recording rule of the server database, and
' a client (stubs/client) logged in over the command link works on the recorded time. One
' service serves the class; ports 10400-10499.
Public Class ServiceRecordingFixture
    Implements IDisposable

    Public Const ADMINPORT As Integer = 10400
    ''' <summary>
    ''' The command link port: written as SERVERPORT into SYSTEM and passed to every client that
    ''' NewClient starts.
    ''' </summary>
    Public Const SERVERPORT As Integer = 10401
    ''' <summary>
    ''' Written as SERVERWEBPORT. The replay test opens its /control and /replaymedia WebSockets on
    ''' this port.
    ''' </summary>
    Public Const WEBPORT As Integer = 10480
    ''' <summary>
    ''' The number of pictures in a.ats. Their marks run from 1 to PICTURES, and several tests wait
    ''' for multiples of this count.
    ''' </summary>
    Public Const PICTURES As Integer = 20

    Public ReadOnly Service As ServiceRun
    Public ReadOnly Administrator As StandInRun
    Public ReadOnly Work As String
    ''' <summary>
    ''' The path of MEDIASTORES row 1, for recorder 0. Devices 1, 3 and 4 are read back under
    ''' Store/&lt;device id&gt;.
    ''' </summary>
    Public ReadOnly Store As String
    ''' <summary>
    ''' Lies below the plain file "plainfile", so this path can never be a directory.
    ''' </summary>
    Public ReadOnly Unwritable As String
    ''' <summary>
    ''' Device 3's replay folder. It stays empty until the encrypted backup test copies files into
    ''' it.
    ''' </summary>
    Public ReadOnly BackupReplay As String

    ''' <summary>
    ''' The order matters. The files are written first. The service then runs once and is stopped,
    ''' and only after that are its tables edited through Sql while no service is running. The
    ''' second Start then picks up the devices, rules and stores.
    ''' </summary>
    Public Sub New()
        Work = Path.Combine(Path.GetTempPath(), "recording-" & Guid.NewGuid().ToString("N"))
        Dim replay As String = Path.Combine(Work, "replay")
        Directory.CreateDirectory(replay)
        Store = Path.Combine(Work, "store1")
        ' A store below a plain file can never be created.
        File.WriteAllText(Path.Combine(Work, "plainfile"), "")
        Unwritable = Path.Combine(Work, "plainfile", "store2")
        BackupReplay = Path.Combine(Work, "backupreplay")
        Directory.CreateDirectory(BackupReplay)
        WriteRecording(Path.Combine(replay, "a.ats"))

        Service = New ServiceRun()
        ' The result of WaitLog is ignored here, so a service that never logs its start still gets
        ' stopped after 30 s.
        Service.WriteIni("ADMIN=127.0.0.1", "HTTPPORT=10485")
        Service.Start()
        Service.WaitLog("Service started")
        Service.Stop()
        ' Pairs of a variable name followed by its value. The loop steps by 2, so n=0 writes
        ' ADMINISTRATORPORT=10400 and n=14 writes MULTICASTMEDIAPORT=10410.
        Dim ports() As String = {"ADMINISTRATORPORT", "10400", "SERVERPORT", "10401", "EVENTPORT", "10402", "VIRTUALPORT", "10403", "CLOUDPORT", "10404", "SERVERWEBPORT", "10480", "DLNAPORT", "10490", "MULTICASTMEDIAPORT", "10410"}
        Dim sql As New Text.StringBuilder
        For n As Integer = 0 To ports.Length - 1 Step 2
            sql.AppendLine("UPDATE SYSTEM SET value='" & ports(n + 1) & "' WHERE variable='" & ports(n) & "';")
        Next
        ' Rule 1 records every frame (type 3, high) in every quarter of every day.
        Dim schedule As String = New String("3"c, 96)
        sql.AppendLine("INSERT INTO RECORDINGRULES(id,name,low,average,high,speedup,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(1,'always',9999,9999,9999,0,'" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "');")
        sql.AppendLine("INSERT INTO DEVICES(id,name,address,devicetypeid,recordingruleid) VALUES(1,'File replay','file://" & replay & "',202,1);")
        sql.AppendLine("INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate,compression) VALUES(1,1,1,10,10,5,50);")
        ' Device 2 replays the same folder under rule 2, which records in no quarter.
        Dim never As String = New String("0"c, 96)
        sql.AppendLine("INSERT INTO RECORDINGRULES(id,name,low,average,high,speedup,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(2,'never',9999,9999,9999,0,'" & never & "','" & never & "','" & never & "','" & never & "','" & never & "','" & never & "','" & never & "');")
        sql.AppendLine("INSERT INTO DEVICES(id,name,address,devicetypeid,recordingruleid) VALUES(2,'File replay 2','file://" & replay & "',202,2);")
        sql.AppendLine("INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate,compression) VALUES(2,1,1,10,10,5,50);")
        ' Device 3 replays, with the password "secret", the folder that a test puts a backup in.
        sql.AppendLine("INSERT INTO DEVICES(id,name,address,password,devicetypeid,recordingruleid) VALUES(3,'Backup replay','file://" & BackupReplay & "','secret',202,1);")
        sql.AppendLine("INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate,compression) VALUES(3,1,1,10,10,5,50);")
        ' Device 4 replays the same folder under rule 3, which records only during an event (type 4).
        Dim onevent As String = New String("4"c, 96)
        sql.AppendLine("INSERT INTO RECORDINGRULES(id,name,low,average,high,speedup,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(3,'event',9999,9999,9999,0,'" & onevent & "','" & onevent & "','" & onevent & "','" & onevent & "','" & onevent & "','" & onevent & "','" & onevent & "');")
        sql.AppendLine("INSERT INTO DEVICES(id,name,address,devicetypeid,recordingruleid) VALUES(4,'File replay 4','file://" & replay & "',202,3);")
        sql.AppendLine("INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate,compression) VALUES(4,1,1,10,10,5,50);")
        ' Recorder ids here are one lower than in the service's log: recorderid 1 of row 2 is
        ' logged as "Recorder 2", which AnUnwritableStoreIsReported waits for.
        sql.AppendLine("INSERT INTO MEDIASTORES(id,recorderid,path,size,options) VALUES(1,0,'" & Store & "',1000000000,0);")
        sql.AppendLine("INSERT INTO MEDIASTORES(id,recorderid,path,size,options) VALUES(2,1,'" & Unwritable & "',1000000000,0);")
        ' Recorder context 1 (the client's recorder 2) records the device under rule 1 as well.
        sql.AppendLine("INSERT INTO DEVICERECORDINGRULE(deviceid,recordingruleid2) VALUES(1,1);")
        ' Every statement is sent in a single sqlite3 run.
        Service.Sql("server.db", sql.ToString())

        ' The sample dataset of the administrator stand-in: user "admin" with the password "Admin1pass"
        ' and a profile on this server.
        Dim stub As String = Path.Combine(ServiceRun.RepoRoot(), "stubs", "administrator")
        File.Copy(Path.Combine(stub, "dataset.xml"), Path.Combine(Work, "dataset.xml"))
        ' Its identification, with the web client server (HTTP + WebSockets on SERVERWEBPORT) on.
        File.WriteAllText(Path.Combine(Work, "identification.txt"), File.ReadAllText(Path.Combine(stub, "identification.txt")).Replace("webclient=0", "webclient=1"))
        ' The paths are quoted because the temporary folder may contain spaces.
        Administrator = New StandInRun("stubs/administrator", "administrator.exe", "-port " & ADMINPORT & " -identification """ & Path.Combine(Work, "identification.txt") & """ -dataset """ & Path.Combine(Work, "dataset.xml") & """")
        Service.Start()
        ' The administrator confirms its user 1 ("admin") for this server once the devices run.
        Service.WaitLog("Devices attached")
        ' Typed on the administrator's standard input as a pipe-separated command. The client
        ' logins of the tests rely on this user.
        Administrator.Send("user|confirm|1|en")
    End Sub

    ''' <summary>
    ''' PICTURES MJPEG pictures 100 ms apart, each marked with its number at byte 40.
    ''' </summary>
    Public Shared Sub WriteRecording(ByVal file As String)
        ' FileMode.Create replaces any earlier file of that name.
        Using stream As New FileStream(file, FileMode.Create)
            Dim header(15) As Byte
            header(0) = 10 : header(1) = 10 : header(2) = 10 : header(3) = 11
            ' The picture count goes into header bytes 4 to 7, after the four fixed bytes.
            Buffer.BlockCopy(BitConverter.GetBytes(PICTURES), 0, header, 4, 4)
            stream.Write(header, 0, 16)
            For i As Integer = 0 To PICTURES - 1
                ' Across the loop, the fifth argument runs from 1000000 to 20000000 in steps of
                ' 1000000 and the sixth from 0 to 1900 in steps of 100.
                Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, SAMPLEVIDEOSUBTYPE.MJPEG, 1, 64, 1000000L + i * 1000000L, 100L * i)
                ' The marks start at 1, so a 0 at byte 40 never comes from this file. The
                ' encrypted backup test depends on that.
                sample.samplebuffer(40) = CByte(i + 1)
                ' Only datasize bytes of the buffer are written per picture.
                stream.Write(sample.samplebuffer, 0, sample.datasize)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A logged-in client; commands are typed with Send, replies read with WaitText.
    ''' </summary>
    Public Function NewClient() As StandInRun
        ' The user and password come from the administrator's dataset. The caller owns the
        ' returned process and disposes it.
        Dim client As New StandInRun("stubs/client", "client.exe", "-port " & SERVERPORT & " -user admin -password Admin1pass -wait 1")
        Return client
    End Function

    ''' <summary>
    ''' Waits until the device has recorded at least count pictures into the store.
    ''' </summary>
    Public Function WaitRecorded(ByVal count As Integer, Optional ByVal deviceid As Integer = 1) As Boolean
        ' The store keeps one entry of MediaIndex.SIZE bytes per recorded picture, so waiting for
        ' 40 pictures means waiting for a file length of at least 40 × SIZE.
        Dim index As String = Path.Combine(Store, deviceid.ToString(), "index.dat")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' The timeout is fixed at 30 s, and the method returns False rather than throwing.
        While watch.ElapsedMilliseconds < 30000
            If File.Exists(index) AndAlso New FileInfo(index).Length >= count * MediaIndex.SIZE Then Return True
            Thread.Sleep(100)
        End While
        Return False
    End Function

    ''' <summary>
    ''' The fields of the nth line (1: the first) the client received that starts with the given
    ''' fields.
    ''' </summary>
    Public Shared Function Reply(ByVal client As StandInRun, ByVal start As String, Optional ByVal nth As Integer = 1) As String()
        ' The whole client output is scanned again on each pass, so earlier replies count too.
        ' That is why a second reply with the same start needs nth 2.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            Dim count As Integer = 0
            For Each line As String In client.Text.Split(ControlChars.Lf)
                If line.StartsWith("<< " & start) Then count += 1
                ' Trim drops a trailing carriage return and the spaces. Substring(3) drops "<< ".
                ' Splitting on single spaces keeps empty fields where the reply has two spaces in
                ' a row.
                If count = nth Then Return line.Trim().Substring(3).Split(" "c)
            Next
            ' Throws instead of returning Nothing, so the callers' NotNull checks always pass. A
            ' failure shows the whole client output.
            If watch.ElapsedMilliseconds > 15000 Then Throw New Xunit.Sdk.XunitException("no reply " & start & ":" & vbLf & client.Text)
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>
    ''' The service is stopped before the administrator, and the Work folder is deleted last; a
    ''' failed delete is ignored.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Dispose()
        Administrator.Dispose()
        Try
            Directory.Delete(Work, True)
        Catch ex As Exception
        End Try
    End Sub
End Class

''' <summary>
''' xUnit builds one fixture for the whole class. Every test shares the running service, its stores
''' and its devices, so indexes only grow, and the checks ask for "at least" counts.
''' </summary>
Public Class ServiceRecordingTests
    Implements IClassFixture(Of ServiceRecordingFixture)

    Private ReadOnly fixture As ServiceRecordingFixture

    Public Sub New(ByVal fixture As ServiceRecordingFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>
    ''' FILETIME ticks: 100 ns units since 1601 UTC. So 6000000000 is 10 minutes, 100000000 is 10 s
    ''' and 20000000 is 2 s.
    ''' </summary>
    Private Shared Function now() As Long
        Return DateTime.UtcNow.ToFileTimeUtc()
    End Function

    ''' <summary>
    ''' The pictures 1 to 20 of the file device one after another; the device replays its file
    ''' again and again and the recorder drops a picture that comes older than the last one
    ''' recorded, which may happen where a new round starts.
    ''' </summary>
    Private Shared Sub assertinorder(ByVal marks As List(Of Integer))
        ' Each mark must either follow the previous one by exactly 1 or fall below it. For
        ' example, 19,20,1,2 passes, while 3,5 or 4,4 fails.
        For n As Integer = 1 To marks.Count - 1
            Assert.True(marks(n) = marks(n - 1) + 1 OrElse marks(n) < marks(n - 1), String.Join(",", marks))
        Next
    End Sub

    <Fact>
    Public Sub ADeviceRecordsToItsMediaStoreWhenItsRuleSaysSo()
        ' Twice the picture count means at least two rounds of the file.
        Assert.True(fixture.WaitRecorded(2 * ServiceRecordingFixture.PICTURES), fixture.Service.Log)
        Assert.True(New FileInfo(Path.Combine(fixture.Store, "1", "media.dat")).Length > 0)
        ' device 2 sends the same pictures, but its rule records in no quarter
        Assert.True(fixture.Service.WaitLog("Devices attached - 4"))
        ' Checked only after all four devices are attached, so device 2 had its chance to record.
        Assert.False(File.Exists(Path.Combine(fixture.Store, "2", "index.dat")))
    End Sub

    <Fact>
    Public Sub AnExportIsReadBackInOrder()
        Assert.True(fixture.WaitRecorded(2 * ServiceRecordingFixture.PICTURES))
        Using client As StandInRun = fixture.NewClient()
            ' Exports the last 10 minutes of device 1, taking the time from now() twice.
            client.Send("media load -1 0 1 " & (now() - 6000000000L) & " " & now() & " 1 0 label note")
            Dim result() As String = ServiceRecordingFixture.Reply(client, "media loadresult")
            Assert.NotNull(result)
            ' Field 2 of the reply is the status, and field 3 is the export's file name under
            ' http/export.
            Assert.Equal("1", result(2))
            Dim file As String = Path.Combine(fixture.Service.Folder, "http", "export", result(3))
            Assert.True(IO.File.Exists(file), client.Text)

            Dim engine As New FileReplayEngine(Nothing, 1, "", False)
            ' ParseFileAsync returns a Boolean that the test checks directly.
            Assert.True(engine.ParseFileAsync(file))
            Dim marks As New List(Of Integer)
            Dim sample As MediaSample = engine.GetNextSample(False)
            While sample IsNot Nothing
                ' The same byte 40 that WriteRecording marked.
                marks.Add(sample.samplebuffer(40))
                sample = engine.GetNextSample(False)
            End While
            Assert.True(marks.Count >= ServiceRecordingFixture.PICTURES)
            ' the file device replays pictures 1 to 20 again and again
            assertinorder(marks)
        End Using
    End Sub

    <Fact>
    Public Sub ARecordEventIsFoundByLoadEvents()
        Assert.True(fixture.WaitRecorded(2))
        ' Taken before the event, and the search below starts 10 s earlier still.
        Dim start As Long = now()
        ' source 255745 (server 2, device 1, motion) records device 1 here
        fixture.Administrator.Send("eventdevice|add|255745|1|1|1|1||0")
        ' The fourth field here is 2. The next test sends the same message with 2 and later with 0
        ' to get a row with its stop.
        fixture.Administrator.Send("event|255745|" & DateTime.UtcNow.ToBinary() & "|2|msg|10|0|srv|src|dev|p1|p2|0|d2|")
        ' There is no log line to wait for, so a fixed pause gives the service time to record
        ' before the search.
        Thread.Sleep(3000)
        Using client As StandInRun = fixture.NewClient()
            ' The double space passes an empty field.
            client.Send("media loadevents 1 " & (start - 100000000L) & " " & now() & " 0  -1 0")
            Dim events As String = String.Join(" ", ServiceRecordingFixture.Reply(client, "media loadevents"))
            Assert.Contains("255745", events)
        End Using
    End Sub

    <Fact>
    Public Sub EachRecordEventOfAnEventOnlyDeviceGetsItsRowWithItsStop()
        ' Taken before the first round, so both events fall inside the search window.
        Dim start As Long = now()
        ' source 256513 (server 2, device 4, motion) records device 4, which records only in an event
        fixture.Administrator.Send("eventdevice|add|256513|1|4|1|1||0")
        Dim index As String = Path.Combine(fixture.Store, "4", "index.dat")
        For round As Integer = 1 To 2
            ' The number of entries already in device 4's index, because earlier rounds or tests
            ' may have recorded some.
            Dim recorded As Integer = If(File.Exists(index), CInt(New FileInfo(index).Length \ MediaIndex.SIZE), 0)
            fixture.Administrator.Send("event|256513|" & DateTime.UtcNow.ToBinary() & "|2|msg|60|0|srv|src|dev|p1|p2|0|d2|")
            ' Two new index entries show that the event started recording device 4.
            Assert.True(fixture.WaitRecorded(recorded + 2, 4), fixture.Service.Log)
            fixture.Administrator.Send("event|256513|" & DateTime.UtcNow.ToBinary() & "|0|msg|60|0|srv|src|dev|p1|p2|0|d2|")
            ' Lets the stop arrive before the next round or the search.
            Thread.Sleep(1000)
        Next
        Using client As StandInRun = fixture.NewClient()
            client.Send("media loadevents 4 " & (start - 100000000L) & " " & now() & " 0  -1 0")
            ' -1|<device> <time> <source> <type> <stop time>|…
            Dim rows() As String = String.Join(" ", ServiceRecordingFixture.Reply(client, "media loadevents")).Replace("\", "").Split("|"c)
            ' The header plus one row per round. The count would differ if either event were lost,
            ' merged or split.
            Assert.Equal(3, rows.Length)
            For Each row As String In {rows(1), rows(2)}
                Dim fields() As String = row.Split(" "c)
                Assert.Equal("256513", fields(2))
                ' fields(1) is the start and fields(4) is the stop, so each stop must be present
                ' and must not come before its start.
                Assert.True(fields(4) <> "" AndAlso CLng(fields(4)) >= CLng(fields(1)), row)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DecimalRecordStatesShowOnlyTheRecordedHour()
        ' three pictures of device 9 in hour 1 of a past day, recorded from the import folder
        Dim hour1 As Long = New DateTime(2020, 1, 2, 1, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()
        Using stream As New FileStream(Path.Combine(fixture.Service.Folder, "import", "hour1.dat"), FileMode.Create)
            For i As Integer = 0 To 2
                ' Device 9 has no DEVICES row. The three pictures lie at 0 s, 15 s and 30 s into
                ' the hour (150000000 ticks each).
                Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, SAMPLEVIDEOSUBTYPE.MJPEG, 9, 64, hour1 + i * 150000000L, 0)
                stream.Write(sample.samplebuffer, 0, sample.datasize)
            Next
        End Using
        Using client As StandInRun = fixture.NewClient()
            client.Send("media upload hour1.dat 5 0")
            ' Field 4 of the upload reply is the number of pictures taken from the file.
            Assert.Equal("3", ServiceRecordingFixture.Reply(client, "media uploadresult")(4))
            client.Send("media loadstatsm 9 0 0 0")
            Dim states As String = String.Join(" ", ServiceRecordingFixture.Reply(client, "media loadstatsm")).Replace("\", "")
            ' day, device, hours 0 to 23: the 15 s slots 0 to 2 of hour 1 fall into its first 112.5 s bit
            Assert.Contains((hour1 \ TimeSpan.TicksPerDay) & " 9 0 1" & Space(22).Replace(" ", " 0"), states)
        End Using
    End Sub

    <Fact>
    Public Sub ABookmarkIsSetAndFound()
        ' The bookmark covers the last 2 s.
        Dim start As Long = now() - 20000000L
        Using client As StandInRun = fixture.NewClient()
            client.Send("bookmark create 1 " & start & " " & now() & " door entrance 0")
            Dim created() As String = ServiceRecordingFixture.Reply(client, "bookmark createresult")
            Assert.Equal("ok", created(2))
            ' The search starts 1 s before the bookmark. The expected reply names device 1 and
            ' returns the bookmark's exact start.
            client.Send("media smart bookmark -1 1 1 " & (start - 10000000L))
            Dim found() As String = ServiceRecordingFixture.Reply(client, "media smart bookmark")
            Assert.Equal({"media", "smart", "bookmark", "1", start.ToString()}, found)
        End Using
    End Sub

    <Fact>
    Public Sub AMediaStoreIsCreatedAndRemoved()
        ' A new path under Work, because the stores of the fixture already exist.
        Dim store As String = Path.Combine(fixture.Work, "store3")
        Using client As StandInRun = fixture.NewClient()
            client.Send("mediastore create " & store & " 1000000 2 0 0")
            Dim created() As String = ServiceRecordingFixture.Reply(client, "mediastore createresult")
            Assert.Equal("ok", created(3))
            Assert.True(fixture.Service.WaitLog("Recorder 3 records to the media store " & store))
            Assert.True(Directory.Exists(store))
            client.Send("mediastore map " & store)
            Dim mapped() As String = ServiceRecordingFixture.Reply(client, "mediastore mapresult")
            ' created(4) is the new store's id. The map reply echoes it along with the recorder
            ' and size given to create. The log names recorder 2 as "Recorder 3", one higher, as
            ' with the fixture's rows.
            Assert.Equal({created(4), "2", "1000000"}, {mapped(3), mapped(4), mapped(5)})

            client.Send("mediastore remove " & created(4))
            Assert.Equal("ok", ServiceRecordingFixture.Reply(client, "mediastore removeresult")(3))
            ' An unsolicited line that follows the removal, waited for before checking the folder.
            Assert.NotNull(ServiceRecordingFixture.Reply(client, "mediastore deleted 3 " & store & " 1"))
            Assert.False(Directory.Exists(store))
            client.Send("mediastore map " & store)
            ' The first mapresult is still in the client's text, so the second is read. -1 means
            ' the path no longer maps to a store.
            Assert.Equal("-1", ServiceRecordingFixture.Reply(client, "mediastore mapresult", 2)(3))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnwritableStoreIsReported()
        ' recorder 2 records device 1 into a store below a plain file
        Assert.True(fixture.Service.WaitLog("Recorder 2 cannot write to the media store " & fixture.Unwritable), fixture.Service.Log)
        ' a store that cannot be created
        Dim store As String = Path.Combine(fixture.Work, "plainfile", "store4")
        Using client As StandInRun = fixture.NewClient()
            client.Send("mediastore create " & store & " 1000000 3 0 0")
            ' The creation is still announced with a line ending in 0, even though the folder
            ' cannot exist.
            Assert.NotNull(ServiceRecordingFixture.Reply(client, "mediastore created 4 " & store & " 0"))
            Assert.True(fixture.Service.WaitLog("The media store " & store & " could not be created"))
        End Using
    End Sub

    Private Shared Sub sendweb(ByVal socket As ClientWebSocket, ByVal ParamArray values() As String)
        ' Wraps the values between <web> and </web>, joined by "<|>" after two fixed leading
        ' fields. For example, "login","admin" gives "...<|>login<|>admin</web>".
        Dim data() As Byte = Text.Encoding.UTF8.GetBytes("<web>nortevio<|>observer<|>" & String.Join("<|>", values) & "</web>")
        ' Waits up to 5 s for the send but does not check the outcome.
        socket.SendAsync(New ArraySegment(Of Byte)(data), WebSocketMessageType.Text, True, CancellationToken.None).Wait(5000)
    End Sub

    ''' <summary>
    ''' The next whole message: its type and bytes.
    ''' </summary>
    Private Shared Function receiveweb(ByVal socket As ClientWebSocket, ByRef kind As WebSocketMessageType, Optional ByVal timeoutms As Integer = 10000) As Byte()
        ' Whole messages are rebuilt from fragments of up to 64 KiB each.
        Dim message As New MemoryStream
        Dim buffer(65535) As Byte
        ' When the timeout runs out, the token cancels the receive and .Result throws.
        Using cancel As New CancellationTokenSource(timeoutms)
            Do
                Dim result As WebSocketReceiveResult = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), cancel.Token).Result
                message.Write(buffer, 0, result.Count)
                ' The kind comes from the last fragment read.
                kind = result.MessageType
                If result.EndOfMessage Then Return message.ToArray()
            Loop
        End Using
    End Function

    <Fact>
    Public Sub AReplayOfARecordedTimeGivesItsPicturesInOrder()
        ' 25 entries guarantee that indexes 2 to 11 exist below.
        Assert.True(fixture.WaitRecorded(ServiceRecordingFixture.PICTURES + 5))
        ' the recorded times, from the store's index
        Dim times As New List(Of Long)
        Dim index() As Byte
        Using stream As New FileStream(Path.Combine(fixture.Store, "1", "index.dat"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ReDim index(CInt(stream.Length) - 1)
            stream.Read(index, 0, index.Length)
        End Using
        ' The first 8 bytes of each entry are read as the picture's time. The upper bound skips a
        ' partial entry at the end of a file still being written.
        For offset As Integer = 0 To index.Length - MediaIndex.SIZE Step MediaIndex.SIZE
            times.Add(BitConverter.ToInt64(index, offset))
        Next

        ' A login of a user already logged in closes the older login and is refused: the second
        ' one goes through.
        Dim control As ClientWebSocket = Nothing
        Dim kind As WebSocketMessageType
        For attempt As Integer = 1 To 2
            control = New ClientWebSocket
            ' the service takes WebSockets from browsers only: with an Origin
            control.Options.SetRequestHeader("Origin", "http://127.0.0.1")
            control.ConnectAsync(New Uri("ws://127.0.0.1:" & ServiceRecordingFixture.WEBPORT & "/control"), CancellationToken.None).Wait(10000)
            sendweb(control, "login", "admin", "Admin1pass", "1.0.0")
            Dim answer As String = Text.Encoding.UTF8.GetString(receiveweb(control, kind))
            If answer.Contains("<|>ok") Then Exit For
            control.Dispose()
            control = Nothing
        Next
        Assert.NotNull(control)
        Using replay As New ClientWebSocket
            replay.Options.SetRequestHeader("Origin", "http://127.0.0.1")
            replay.ConnectAsync(New Uri("ws://127.0.0.1:" & ServiceRecordingFixture.WEBPORT & "/replaymedia"), CancellationToken.None).Wait(10000)
            ' The first message on /replaymedia is the connection id that each loadsample names.
            Dim connectionid As String = Text.Encoding.UTF8.GetString(receiveweb(replay, kind))

            ' ten recorded pictures one after another, forward (direction 1); times in ms since 1970
            Dim javabase As Long = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()
            Dim marks As New List(Of Integer)
            For n As Integer = 2 To 11
                ' Converts ticks since 1601 into ms since 1970, rounding up. For example, 12345678
                ' ticks after the base give (12345678+9999)\10000 = 1235 ms, whereas truncating
                ' would ask for 1234 ms, before the picture.
                sendweb(control, "media", "loadsample", "1", ((times(n) - javabase + 9999) \ 10000).ToString(), connectionid, "1")
                Dim picture() As Byte = receiveweb(replay, kind)
                Assert.Equal(WebSocketMessageType.Binary, kind)
                ' The binary message starts after the sample header, so the mark sits HEADERSIZE
                ' bytes earlier.
                marks.Add(picture(40 - MediaSample.HEADERSIZE))
            Next
            assertinorder(marks)
        End Using
        ' control is created in the loop, outside any Using, so it is disposed explicitly.
        control.Dispose()
    End Sub

    <Fact>
    Public Sub ABackupTaskWritesABackupThatIsReadBack()
        Assert.True(fixture.WaitRecorded(2 * ServiceRecordingFixture.PICTURES))
        Dim target As String = Path.Combine(fixture.Work, "backup")
        ' the last 30 s, dates as the client sends them (Date.ToBinary), times in seconds of the day
        Dim last As Date = DateTime.Now.AddSeconds(-1)
        Dim first As Date = last.AddSeconds(-30)
        Using client As StandInRun = fixture.NewClient()
            client.Send("backuptask create nightly " & target & " user  0 " & first.Date.ToBinary() & " " & CInt(first.TimeOfDay.TotalSeconds) & " " & last.Date.ToBinary() & " " & CInt(last.TimeOfDay.TotalSeconds) & " 0 7 0 1")
            Dim created() As String = ServiceRecordingFixture.Reply(client, "backuptask createresult")
            Assert.Equal("ok", created(3))
            ' created(4) is the task id that the service's log line names.
            Assert.True(fixture.Service.WaitLog("Backup task " & created(4) & " wrote device 1 to " & target), fixture.Service.Log)
        End Using

        ' Backup files are searched recursively and sorted, so they are read in name order.
        Dim files() As String = Directory.GetFiles(target, "*.galvefen", SearchOption.AllDirectories)
        Assert.NotEmpty(files)
        Array.Sort(files)
        Dim marks As New List(Of Integer)
        For Each file As String In files
            Dim engine As New FileReplayEngine(Nothing, 1, "", False)
            Assert.True(engine.ParseFileAsync(file))
            Dim sample As MediaSample = engine.GetNextSample(False)
            While sample IsNot Nothing
                marks.Add(sample.samplebuffer(40))
                sample = engine.GetNextSample(False)
            End While
        Next
        Assert.True(marks.Count >= ServiceRecordingFixture.PICTURES)
        assertinorder(marks)
    End Sub

    <Fact>
    Public Sub AnEncryptedBackupIsReplayedByADeviceOfAnotherId()
        Assert.True(fixture.WaitRecorded(2 * ServiceRecordingFixture.PICTURES))
        Dim target As String = Path.Combine(fixture.Work, "backup2")
        Dim last As Date = DateTime.Now.AddSeconds(-1)
        Dim first As Date = last.AddSeconds(-30)
        ' the password as the client sends it
        Dim password As String = solrenor.MainCrypt.EncryptStringToString("secret")
        Using client As StandInRun = fixture.NewClient()
            client.Send("backuptask create secured " & target & " user " & password & " 0 " & first.Date.ToBinary() & " " & CInt(first.TimeOfDay.TotalSeconds) & " " & last.Date.ToBinary() & " " & CInt(last.TimeOfDay.TotalSeconds) & " 0 7 0 1")
            Dim created() As String = ServiceRecordingFixture.Reply(client, "backuptask createresult")
            Assert.True(fixture.Service.WaitLog("Backup task " & created(4) & " wrote device 1 to " & target), fixture.Service.Log)
        End Using
        ' device 3 replays the backup files and records what it decrypts
        Dim files() As String = Directory.GetFiles(target, "*.galvefen", SearchOption.AllDirectories)
        Array.Sort(files)
        For n As Integer = 0 To files.Length - 1
            ' Named 0.ats, 1.ats and so on in sorted order. Device 3's row carries "secret", the
            ' same clear text that was encrypted for the task.
            File.Copy(files(n), Path.Combine(fixture.BackupReplay, n & ".ats"))
        Next
        ' Waits for device 3's own store folder, not device 1's.
        Assert.True(fixture.WaitRecorded(ServiceRecordingFixture.PICTURES, 3), fixture.Service.Log)
        Dim marks As New List(Of Integer)
        Using stream As New FileStream(Path.Combine(fixture.Store, "3", "media.dat"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim header(MediaSample.HEADERSIZE - 1) As Byte
            ' Each record is a header followed by the rest of its encryptsize bytes. FromHeader
            ' sizes the buffer, and the rest is read right after the header.
            While stream.Read(header, 0, header.Length) = header.Length
                Dim sample As MediaSample = MediaSample.FromHeader(header, SAMPLEMEDIATYPE.ANY)
                stream.Read(sample.samplebuffer, MediaSample.HEADERSIZE, sample.encryptsize - MediaSample.HEADERSIZE)
                marks.Add(sample.samplebuffer(40))
            End While
        End Using
        Assert.True(marks.Count >= ServiceRecordingFixture.PICTURES)
        ' WriteRecording never marks 0, so a 0 means a picture whose byte 40 does not carry the
        ' original mark.
        Assert.DoesNotContain(0, marks)
        assertinorder(marks)
    End Sub

End Class
