Imports System.IO
Imports System.Threading
Imports System.Linq

' The service's administrator link (019, sServer.AdministratorLink/.AdministratorCommands/
' .FacesAndIdentification/.StartupAndEvents/.AdministratorDevices) run from the program's start:
' the real service under mono-service dials the administrator stand-in (stubs/administrator), is
' identified, loads the administrator dataset and attaches the devices of its own database. Each
' test gives its service and stand-in their own ports (10200-10299).
Public Class ServiceAdministratorTests

    Private Shared ReadOnly portnames() As String = {"ADMINISTRATORPORT", "SERVERPORT", "EVENTPORT", "VIRTUALPORT", "CLOUDPORT", "SERVERWEBPORT", "DLNAPORT", "MULTICASTMEDIAPORT"}

    ' A blue 160x120 JPEG for the fake MJPEG device (fake\fake.jpg beside the program).
    Private Const FAKEJPEG As String = "/9j/4AAQSkZJRgABAgAAAQABAAD//gAQTGF2YzU5LjM3LjEwMAD/2wBDAAgEBAQEBAUFBQUFBQYGBgYGBgYGBgYGBgYHBwcICAgHBwcGBgcHCAgICAkJCQgICAgJCQoKCgwMCwsODg4RERT/xABNAAEBAAAAAAAAAAAAAAAAAAAABwEBAQEAAAAAAAAAAAAAAAAAAAUHEAEAAAAAAAAAAAAAAAAAAAAAEQEAAAAAAAAAAAAAAAAAAAAA/8AAEQgAeACgAwEiAAIRAAMRAP/aAAwDAQACEQMRAD8AjgDf0sAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAB/9k="

    Private Shared Function sampledir() As String
        Return Path.Combine(ServiceRun.RepoRoot(), "stubs", "administrator")
    End Function

    ''' <summary>
    ''' A service copy whose server.db is made from its schema before the first start, with the
    ''' eight ports from baseport on, SYSTEM values and extra SQL (e.g. the sample devices).
    ''' </summary>
    Private Shared Function newservice(ByVal baseport As Integer, ByVal systemvalues As String, ByVal ParamArray sql() As String) As ServiceRun
        Dim service As New ServiceRun()
        Directory.CreateDirectory(Path.Combine(service.Folder, "data"))
        Dim statements As New List(Of String)
        statements.Add(File.ReadAllText(Path.Combine(service.Folder, "schema", "server.sql")))
        For index As Integer = 0 To portnames.Length - 1
            statements.Add("INSERT OR REPLACE INTO SYSTEM(variable,value) VALUES('" & portnames(index) & "','" & (baseport + index).ToString() & "');")
        Next
        If systemvalues <> "" Then statements.Add(systemvalues)
        statements.AddRange(sql)
        service.Sql("server.db", String.Join(vbLf, statements))
        service.WriteIni("ADMIN=127.0.0.1", "HTTPPORT=" & (baseport + 8).ToString())
        Return service
    End Function

    ''' <summary>
    ''' The stand-in on the service's ADMINISTRATORPORT with the sample dataset and the sample
    ''' identification, some of whose lines replaced ("key=value").
    ''' </summary>
    Private Shared Function newadministrator(ByVal service As ServiceRun, ByVal baseport As Integer, ByVal ParamArray identification() As String) As StandInRun
        Dim lines As New List(Of String)(File.ReadAllLines(Path.Combine(sampledir(), "identification.txt")))
        For Each item As String In identification
            Dim key As String = item.Substring(0, item.IndexOf("="c) + 1)
            lines.RemoveAll(Function(line As String) line.StartsWith(key))
            lines.Add(item)
        Next
        Dim identificationfile As String = Path.Combine(service.Folder, "identification.txt")
        File.WriteAllLines(identificationfile, lines)
        Dim administrator As New StandInRun("stubs/administrator", "administrator.exe", "-port " & baseport.ToString() & " -identification """ & identificationfile & """ -dataset """ & Path.Combine(sampledir(), "dataset.xml") & """")
        Assert.True(administrator.WaitText("listening on"), administrator.Text)
        Return administrator
    End Function

    ''' <summary>Waits until the stand-in printed text after the first mark characters.</summary>
    Private Shared Function waitafter(ByVal administrator As StandInRun, ByVal mark As Integer, ByVal text As String, Optional ByVal timeoutms As Integer = 15000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < timeoutms
            If administrator.Text.Substring(mark).Contains(text) Then Return True
            Thread.Sleep(100)
        End While
        Return False
    End Function

    ''' <summary>
    ''' The administrator's web port as the update download asks it: the package at
    ''' /update/camserver_service_setup_64.msi, with its length, to every request.
    ''' </summary>
    Private Shared Function servepackage(ByVal port As Integer, ByVal package() As Byte) As Net.HttpListener
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port.ToString() & "/update/")
        listener.Start()
        Dim serve As AsyncCallback = Nothing
        serve = Sub(pending As IAsyncResult)
                    Try
                        Dim context As Net.HttpListenerContext = listener.EndGetContext(pending)
                        listener.BeginGetContext(serve, Nothing)
                        context.Response.ContentLength64 = package.Length
                        context.Response.OutputStream.Write(package, 0, package.Length)
                        context.Response.Close()
                    Catch ex As Exception
                    End Try
                End Sub
        listener.BeginGetContext(serve, Nothing)
        Return listener
    End Function

    <Fact>
    Public Sub IdentificationAcceptedLoadsDatasetAndReportsStatus()
        Using service As ServiceRun = newservice(10210, "")
            Using administrator As StandInRun = newadministrator(service, 10210)
                service.Start()
                Assert.True(administrator.WaitText("1 < system | identification | 1.0.0.0 | 127.0.0.1"), administrator.Text)
                Assert.True(administrator.WaitText("1 < dataset | get | administrator"), administrator.Text)
                Assert.True(service.WaitLog("Devices attached - 0"), service.Log)
                ' the dataset status goes up 2 s after the dataset, the heartbeat once asked for
                Assert.True(administrator.WaitText("1 < dataset | status | 1 | 0"), administrator.Text)
                administrator.Send("heartbeat|start|1")
                Assert.True(administrator.WaitText("1 < heartbeat | beat | 1"), administrator.Text)
                Assert.True(service.Stop())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub IdentificationRefusedDropsTheLink()
        ' SYSTEM TRIALID 5 against the administrator's trial 7; FEATURELEVEL 3 against level 1;
        ' server id 1000 up while a device id is above 128; a backup server that has devices
        Dim cases()() As String = {
            New String() {"UPDATE SYSTEM SET value='5' WHERE variable='TRIALID';", "trialid=7", "5|0"},
            New String() {"UPDATE SYSTEM SET value='3' WHERE variable='FEATURELEVEL';", "level=1", "0|3"},
            New String() {"INSERT INTO DEVICES(id,name,devicetypeid) VALUES(129,'Camera 129',9001);", "id=1000", "0|0"},
            New String() {"INSERT INTO DEVICES(id,name,devicetypeid) VALUES(1,'Camera 1',9001);", "backup=1", "0|0"}}
        For Each item() As String In cases
            Using service As ServiceRun = newservice(10220, item(0))
                Using administrator As StandInRun = newadministrator(service, 10220, item(1))
                    service.Start()
                    Assert.True(administrator.WaitText("1 > system | identification | ok"), administrator.Text)
                    Assert.True(administrator.WaitText("disconnected context 1"), administrator.Text)
                    Assert.DoesNotContain("dataset | get", administrator.Text)
                    Assert.DoesNotContain("Devices attached", service.Log)
                    Assert.True(service.Stop())
                    ' the refused values are not taken over
                    Assert.Equal(item(2), service.Sql("server.db", "SELECT (SELECT value FROM SYSTEM WHERE variable='TRIALID') || '|' || (SELECT value FROM SYSTEM WHERE variable='FEATURELEVEL');"))
                End Using
            End Using
        Next
    End Sub

    <Fact>
    Public Sub DatabaseDevicesAttachAfterDatasetAndRecord()
        Using service As ServiceRun = newservice(10230, "")
            Dim store As String = Path.Combine(service.Folder, "store")
            Dim replay As String = Path.Combine(service.Folder, "replay")
            Directory.CreateDirectory(replay)
            ' the file device replays an H.264 clip (baseline: the MP4 reader takes no B-frames)
            Using encoder As Process = Process.Start(New ProcessStartInfo("ffmpeg", "-loglevel error -f lavfi -i testsrc=size=160x120:rate=10 -t 10 -c:v libx264 -profile:v baseline -pix_fmt yuv420p -g 10 """ & Path.Combine(replay, "clip.mp4") & """") With {.UseShellExecute = False})
                encoder.WaitForExit()
            End Using
            ' the fake MJPEG camera sends fake\fake.jpg beside the program
            Directory.CreateDirectory(Path.Combine(service.Folder, "fake"))
            File.WriteAllBytes(Path.Combine(service.Folder, "fake", "fake.jpg"), Convert.FromBase64String(FAKEJPEG))
            ' both record all day (rule 1: type 3 in every quarter, 5 pictures a minute) into store
            Dim always As New String("3"c, 96)
            service.Sql("server.db", File.ReadAllText(Path.Combine(sampledir(), "sample-devices.sql")) & vbLf &
                        "UPDATE DEVICES SET address='file://" & replay & "' WHERE id=1;" & vbLf &
                        "INSERT INTO MEDIASTORES(id,recorderid,path,size,options) VALUES(1,0,'" & store & "',1000,0);" & vbLf &
                        "INSERT INTO RECORDINGRULES(id,name,low,average,high,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(1,'always',1,1,5,'" & String.Join("','", Enumerable.Repeat(always, 7)) & "');" & vbLf &
                        "UPDATE DEVICES SET recordingruleid=1;")

            Using administrator As StandInRun = newadministrator(service, 10230)
                service.Start()
                Assert.True(service.WaitLog("Devices attached - 2"), service.Log)
                Assert.True(administrator.WaitText("1 < recorder | states | 1 | 1:5:1,2:5:1"), administrator.Text)
                ' their matrix channels are open: the pictures of both parsers reach the recorder
                For Each deviceid As String In {"1", "2"}
                    Dim media As String = Path.Combine(store, deviceid, "media.dat")
                    Dim watch As Stopwatch = Stopwatch.StartNew()
                    While watch.ElapsedMilliseconds < 15000 AndAlso Not (File.Exists(media) AndAlso New FileInfo(media).Length > 0)
                        Thread.Sleep(200)
                    End While
                    Assert.True(File.Exists(media) AndAlso New FileInfo(media).Length > 0, "nothing recorded for device " & deviceid)
                Next
                Assert.True(service.Stop())
            End Using
            Assert.Equal("1|202" & vbLf & "2|9001", service.Sql("server.db", "SELECT id, devicetypeid FROM DEVICES ORDER BY id;"))
        End Using
    End Sub

    <Fact>
    Public Sub RouterRunsOneCommandOfEachFamily()
        Using service As ServiceRun = newservice(10240, "", File.ReadAllText(Path.Combine(sampledir(), "sample-devices.sql")))
            Using administrator As StandInRun = newadministrator(service, 10240)
                service.Start()
                Assert.True(administrator.WaitText("1 < dataset | status | 1"), administrator.Text)
                Dim mark As Integer = administrator.Text.Length

                ' a desktop client of user 1 (admin), let in once the administrator confirmed it
                administrator.Send("user|confirm|1|en")
                Assert.True(waitafter(administrator, mark, "1 > user | confirm | 1 | en"), administrator.Text)
                Using client As New StandInRun("stubs/client", "client.exe", "-port 10241 -user admin -password Admin1pass -wait 20 ""net ping""")
                    Assert.True(client.WaitText("<< user loginresult ok"), client.Text)
                    ' families the service passes on to the clients
                    administrator.Send("dynamicschedule|updateall|3,4")
                    administrator.Send("deviceeventsource|add|77|Door|1|")
                    administrator.Send("guard|table|1|g1")
                    administrator.Send("eventchannel|close|1")
                    Assert.True(client.WaitText("<< dynamicschedule updateall 3,4"), client.Text)
                    Assert.True(client.WaitText("<< deviceeventsource add 77 Door 1"), client.Text)
                    Assert.True(client.WaitText("<< guard table g1"), client.Text)
                    Assert.True(client.WaitText("<< eventchannel close"), client.Text)
                End Using

                ' families whose handlers only change the service's copy of the administrator dataset
                For Each command As String In {
                    "system|autobackup|3|2", "objectdata|target|5|1|0|0|AAAA", "device|add|7|1|Cam|127.0.0.1|p|2|1",
                    "eventex|confirm|none", "lpr|plate|1", "server|update2|1|0",
                    "object|remove|5", "objectelement|remove|5|1", "timesource|remove|1|99",
                    "custombutton|run|1|1|0|0", "system2|set|AUTOBACKUPDAYS|4", "smtp|delete|99",
                    "cert|delete|99", "policy|user|update|1|8|0|0|0|0|0|0|0", "adminemail|centralize|0|0|0",
                    "customobject|remove|99"}
                    administrator.Send(command)
                Next

                ' an event rule for a source of server 2 that records device 2 here, then that event:
                ' device 2 takes the record request and the recorder states go up again
                mark = administrator.Text.Length
                administrator.Send("eventdevice|add|255745|1|2|1|1||0")
                administrator.Send("event|255745|" & DateTime.UtcNow.ToBinary() & "|2|msg|10|0|srv|src|dev|p1|p2|0|d2|")
                Assert.True(waitafter(administrator, mark, "1 < recorder | states | 1 | 1:-1:0,2:-1:0"), administrator.Text)

                administrator.Send("heartbeat|start|1")
                administrator.Send("eventlist|1")
                administrator.Send("face|detect|1|1|50||jpg|1")
                administrator.Send("metadata|export|1|x.csv|||0|0|0|0|1")
                ' the member's device 9 attaches here; its device 2 collides with this server's own
                administrator.Send("cluster|failover|5|<MainServerDataSet xmlns=""http://surveillance.example/schema/mainserver.xsd"">" &
                                   "<DEVICES><id>2</id><name>Member 2</name><address>127.0.0.1</address><port>0</port><usessl>0</usessl><devicetypeid>9001</devicetypeid></DEVICES>" &
                                   "<DEVICES><id>9</id><name>Member 9</name><address>127.0.0.2</address><port>0</port><usessl>0</usessl><devicetypeid>9001</devicetypeid></DEVICES></MainServerDataSet>")
                administrator.Send("cluster|resume|5")
                administrator.Send("dataset|get|administrator|" & File.ReadAllText(Path.Combine(sampledir(), "dataset.xml")).Replace(vbCr, "").Replace(vbLf, " ").Replace("<?xml version=""1.0"" standalone=""yes""?>", "") & "|0")

                Assert.True(waitafter(administrator, mark, "1 < heartbeat | beat | 1"), administrator.Text)
                Assert.True(waitafter(administrator, mark, "1 < eventlist | 1"), administrator.Text)
                Assert.True(waitafter(administrator, mark, "1 < face | detect | 1 | 1"), administrator.Text)
                Assert.True(waitafter(administrator, mark, "1 < metadata | exportresult | 1 | x.csv"), administrator.Text)
                Assert.True(service.WaitLog("Cluster failover for server 5"), service.Log)
                Assert.True(service.WaitLog("Cluster resume for server 5"), service.Log)
                Assert.True(waitafter(administrator, mark, "1 < system | licensestatus | 1"), administrator.Text)

                ' system close ends the link; nothing above broke the service
                administrator.Send("system|close|1")
                Assert.True(waitafter(administrator, mark, "disconnected context 1"), administrator.Text)
                Assert.DoesNotContain("UNHANDLEDEX", service.Log)
                Assert.True(service.Stop())
            End Using
            ' the resume took the member's device 9 away again; this server's device 2 stays
            Assert.Equal("1|File replay" & vbLf & "2|Fake MJPEG", service.Sql("server.db", "SELECT id,name FROM DEVICES ORDER BY id;"))
        End Using
    End Sub

    <Fact>
    Public Sub OfferedUpdateWithAPackageLogsItsInstallResult()
        ' a compound document, as a Windows Installer package starts
        Dim package() As Byte = {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1, 0, 0, 0, 0}
        Using service As ServiceRun = newservice(10250, ""), web As Net.HttpListener = servepackage(10259, package)
            Using administrator As StandInRun = newadministrator(service, 10250)
                service.Start()
                Assert.True(administrator.WaitText("1 < dataset | status | 1"), administrator.Text)
                administrator.Send("server|update|1|linux|9.0.0.0|127.0.0.1|10259|0|0|10251|0|0|0|0")
                Assert.True(service.WaitLog("Software update: install result 0."), service.Log)
                Assert.True(service.Stop())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RefusedServerWithABrokenUpdateDialsAgain()
        Using service As ServiceRun = newservice(10260, ""), web As Net.HttpListener = servepackage(10269, Text.Encoding.ASCII.GetBytes("no package"))
            Using administrator As StandInRun = newadministrator(service, 10260, "id=0", "updatecode=2", "httpport=10269")
                service.Start()
                Assert.True(service.WaitLog("Software update: install result 1620."), service.Log)
                Assert.True(administrator.WaitText("2 < system | identification", 45000), administrator.Text)
                Assert.True(service.Stop())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FailedUpdateOnALiveLinkKeepsTheLink()
        Using service As ServiceRun = newservice(10270, ""), web As Net.HttpListener = servepackage(10279, Text.Encoding.ASCII.GetBytes("no package"))
            Using administrator As StandInRun = newadministrator(service, 10270)
                service.Start()
                Assert.True(administrator.WaitText("1 < dataset | status | 1"), administrator.Text)
                administrator.Send("server|update|1|linux|9.0.0.0|127.0.0.1|10279|0|0|10271|0|0|0|0")
                Assert.True(service.WaitLog("Software update: install result 1620."), service.Log)
                ' past the 30 s redial no second link, and the first one still answers
                Assert.False(administrator.WaitText("2 < system | identification", 35000), administrator.Text)
                administrator.Send("eventlist|1")
                Assert.True(administrator.WaitText("1 < eventlist | 1"), administrator.Text)
                Assert.True(service.Stop())
            End Using
        End Using
    End Sub

End Class
