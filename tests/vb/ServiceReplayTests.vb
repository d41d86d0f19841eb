Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Threading
Imports belnotec
Imports pelbera
Imports privaza

' Replay of recorded time over the desktop client's media connection (019): a "file" device
' (brand 202) replays one small .ats recording, the service records it, and a media receiver of
' 011 (cNetManager.CreateTCPReceiver, as the desktop client opens it) connects to SERVERPORT
' while a client (stubs/client) opens replay on it and loads recorded times. Ports 10800-10899.
Public Class ServiceReplayTests

    ''' <summary>
    ''' The administrator process listens on ADMINPORT, and both the receiver and the client process
    ''' connect to SERVERPORT; both values are also written as the ADMINISTRATORPORT and SERVERPORT
    ''' rows further down.
    ''' </summary>
    Private Const ADMINPORT As Integer = 10800
    Private Const SERVERPORT As Integer = 10801

    <Fact>
    Public Sub AReplayOverTheDesktopMediaConnectionGivesTheRecordedPicturesInOrder()
        ' A fresh folder under the temp path for each run keeps runs apart: replay holds the
        ' recording that the file device reads, and store is where the service writes what it
        ' records.
        Dim work As String = Path.Combine(Path.GetTempPath(), "replay-" & Guid.NewGuid().ToString("N"))
        Dim replay As String = Path.Combine(work, "replay")
        Dim store As String = Path.Combine(work, "store1")
        Directory.CreateDirectory(replay)
        ' Only the replay folder is created here; the store folder is left to the service, which
        ' gets its path from the MEDIASTORES row.
        ServiceRecordingFixture.WriteRecording(Path.Combine(replay, "a.ats"))

        ' receiver is declared outside the Using blocks so that it can still be closed after the
        ' service and the processes have been disposed.
        Dim netmanager As New cNetManager
        netmanager.Open(Nothing)
        Dim receiver As cMediaReceiver = Nothing
        Using service As New ServiceRun()
            ' This first start-and-stop lets the service build its databases, so that the SQL
            ' below has SYSTEM rows to update and tables to insert into.
            service.WriteIni("ADMIN=127.0.0.1", "HTTPPORT=10885")
            service.Start()
            service.WaitLog("Service started")
            service.Stop()
            ' The array holds name and value pairs, and the loop steps by 2; for example
            ' ("SERVERPORT","10801") becomes UPDATE SYSTEM SET value='10801' WHERE
            ' variable='SERVERPORT'.
            Dim ports() As String = {"ADMINISTRATORPORT", "10800", "SERVERPORT", "10801", "EVENTPORT", "10802", "VIRTUALPORT", "10803", "CLOUDPORT", "10804", "SERVERWEBPORT", "10880", "DLNAPORT", "10890", "MULTICASTMEDIAPORT", "10810"}
            Dim sql As New Text.StringBuilder
            For n As Integer = 0 To ports.Length - 1 Step 2
                sql.AppendLine("UPDATE SYSTEM SET value='" & ports(n + 1) & "' WHERE variable='" & ports(n) & "';")
            Next
            ' rule 1 records every frame (type 3, high) in every quarter of every day
            Dim schedule As String = New String("3"c, 96)
            sql.AppendLine("INSERT INTO RECORDINGRULES(id,name,low,average,high,speedup,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(1,'always',9999,9999,9999,0,'" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "','" & schedule & "');")
            sql.AppendLine("INSERT INTO DEVICES(id,name,address,devicetypeid,recordingruleid) VALUES(1,'File replay','file://" & replay & "',202,1);")
            sql.AppendLine("INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate,compression) VALUES(1,1,1,10,10,5,50);")
            sql.AppendLine("INSERT INTO MEDIASTORES(id,recorderid,path,size,options) VALUES(1,0,'" & store & "',1000000000,0);")
            ' All the statements go to server.db in one call, while the service is stopped.
            service.Sql("server.db", sql.ToString())

            Dim stub As String = Path.Combine(ServiceRun.RepoRoot(), "stubs", "administrator")
            ' The administrator process starts before the second service start, so it is already
            ' listening on ADMINPORT when the service comes up.
            Using administrator As New StandInRun("stubs/administrator", "administrator.exe", "-port " & ADMINPORT & " -identification """ & Path.Combine(stub, "identification.txt") & """ -dataset """ & Path.Combine(stub, "dataset.xml") & """")
                service.Start()
                Assert.True(service.WaitLog("Devices attached"), service.Log)
                administrator.Send("user|confirm|1|en")

                ' the recorded times, from the store's index
                Dim indexfile As String = Path.Combine(store, "1", "index.dat")
                Dim watch As Stopwatch = Stopwatch.StartNew()
                ' The loop polls every 100 ms for up to 30 s, until the index holds PICTURES+5
                ' entries of MediaIndex.SIZE bytes each; if time runs out the loop just ends, and
                ' the assert below fails.
                While Not (File.Exists(indexfile) AndAlso New FileInfo(indexfile).Length >= (ServiceRecordingFixture.PICTURES + 5) * MediaIndex.SIZE) AndAlso watch.ElapsedMilliseconds < 30000
                    Thread.Sleep(100)
                End While
                Dim index() As Byte
                ' FileShare.ReadWrite lets the file open while the service still holds the index
                ' for writing; the buffer size is the length at open time.
                Using stream As New FileStream(indexfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    ReDim index(CInt(stream.Length) - 1)
                    stream.Read(index, 0, index.Length)
                End Using
                Assert.True(index.Length >= (ServiceRecordingFixture.PICTURES + 5) * MediaIndex.SIZE, service.Log)
                Dim times As New List(Of Long)
                ' Each entry starts with its time as an Int64. The bound index.Length-SIZE skips
                ' any partial last entry; with a length of 100 and a SIZE of 24, the offsets are
                ' 0, 24, 48 and 72.
                For offset As Integer = 0 To index.Length - MediaIndex.SIZE Step MediaIndex.SIZE
                    times.Add(BitConverter.ToInt64(index, offset))
                Next

                ' the media connection: its connection id comes in the service's reply
                Dim connectionid As Long = 0
                ' The connect handler stores the connection id and sets connected. The sample
                ' handler queues only video samples, which the test loop takes from another
                ' thread.
                Dim connected As New ManualResetEvent(False)
                Dim received As New BlockingCollection(Of MediaSample)
                receiver = netmanager.CreateTCPReceiver(IPAddress.Loopback, SERVERPORT, 0)
                receiver.RegisterEventHandlers(Sub(id As Long, userdata As Object)
                                                   connectionid = id
                                                   connected.Set()
                                               End Sub,
                                               Sub(sample As MediaSample, userdata As Object)
                                                   If sample.mediatype = SAMPLEMEDIATYPE.VIDEO Then received.Add(sample)
                                               End Sub, Nothing, Nothing)
                ' The connection id caught by the handler goes into the client's media open and
                ' loadsample commands, which ties the replay to this receiver.
                receiver.Connect(0)
                Assert.True(connected.WaitOne(10000))

                Using client As New StandInRun("stubs/client", "client.exe", "-port " & SERVERPORT & " -user admin -password Admin1pass -wait 1")
                    ' recorder 0, camera 7, device 1, forward (session 1, direction 1)
                    client.Send("media open 0 7 1 " & connectionid & " 1 1")
                    Assert.True(client.WaitText("<< media openresult 7 1 " & connectionid & " ok", 15000), client.Text)

                    ' ten recorded pictures one after another
                    Dim marks As New List(Of Integer)
                    ' Each loadsample asks for the picture at one index time, times(2) to
                    ' times(11). One video sample must then arrive within 10 s, and byte 40 of its
                    ' buffer is kept as its mark.
                    For n As Integer = 2 To 11
                        client.Send("media loadsample 1 " & times(n) & " " & connectionid & " 0 0 0")
                        Dim picture As MediaSample = Nothing
                        Assert.True(received.TryTake(picture, 10000), client.Text & service.Log)
                        marks.Add(picture.samplebuffer(40))
                    Next
                    ' pictures 1 to 20 again and again; the recorder drops one that comes older
                    ' than the last recorded, which may happen where a new round starts
                    For n As Integer = 1 To marks.Count - 1
                        ' A mark passes if it is the previous mark plus one, or lower than it: 5→6
                        ' passes, 20→1 passes, 5→7 fails and 6→6 fails.
                        Assert.True(marks(n) = marks(n - 1) + 1 OrElse marks(n) < marks(n - 1), String.Join(",", marks))
                    Next
                End Using
            End Using
        End Using
        ' Errors from the folder delete are swallowed, so a file that is still held does not fail
        ' the test.
        If receiver IsNot Nothing Then receiver.Close()
        Try
            Directory.Delete(work, True)
        Catch ex As Exception
        End Try
    End Sub

End Class
