Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports solrenor
Imports belnotec

' The service (019) from its start: a fresh data folder, a second start on the same folder, the stop,
' a start that fails, and the configuration backup and restore a client asks for. Each service runs
' on its own ports (10000-10099): the SYSTEM rows of data/server.db are written before the start.
Public Class ServiceStartTests

    ' Log lines that tell of a fault: an unhandled or unobserved exception, a failed periodic,
    ' quarter-hour or shutdown step, or any error.
    Private Shared ReadOnly faultlines As New Regex("UNHANDLEDEX|UNOBSERVEDEX|PERIODIC|QUARTER|SHUTDOWN| ERROR ")

    ''' <summary>A copy of the service whose server database (from the shipped schema) names ports from baseport on.</summary>
    Private Shared Function newservice(ByVal baseport As Integer) As ServiceRun
        ' The data folder is created first, then the shipped server.sql gets one UPDATE per port
        ' appended to it, so a single Sql call builds the database and sets its ports.
        Dim run As New ServiceRun()
        Directory.CreateDirectory(Path.Combine(run.Folder, "data"))
        Dim ports() As String = {"ADMINISTRATORPORT", "SERVERPORT", "EVENTPORT", "VIRTUALPORT", "CLOUDPORT", "SERVERWEBPORT", "DLNAPORT", "MULTICASTMEDIAPORT"}
        Dim script As String = File.ReadAllText(Path.Combine(run.Folder, "schema", "server.sql"))
        For i As Integer = 0 To ports.Length - 1
            ' Ports are numbered in array order: with baseport 10000, ADMINISTRATORPORT is 10000
            ' and SERVERPORT 10001, up to MULTICASTMEDIAPORT at 10007, and HTTPPORT is 10008. That
            ' is why the tests space their bases 10 apart.
            script &= vbLf & "UPDATE SYSTEM SET value='" & (baseport + i).ToString() & "' WHERE variable='" & ports(i) & "';"
        Next
        run.Sql("server.db", script)
        run.WriteIni("ADMIN=127.0.0.1", "HTTPPORT=" & (baseport + 8).ToString())
        Return run
    End Function

    Private Shared Function listening(ByVal port As Integer) As Boolean
        ' A completed TCP connect to loopback counts as listening, and a SocketException counts as
        ' not listening; the socket is closed at End Using.
        Using client As New TcpClient()
            Try
                client.Connect("127.0.0.1", port)
                Return True
            Catch ex As SocketException
                Return False
            End Try
        End Using
    End Function

    Private Shared Function count(ByVal text As String, ByVal value As String) As Integer
        ' Regex.Escape makes the value match literally, so the dots in "1.0.0." match only dots.
        ' The count is of non-overlapping matches: count("a.b a.b", "a.b") is 2.
        Return Regex.Matches(text, Regex.Escape(value)).Count
    End Function

    <Fact>
    Public Sub FreshFolderStartCreatesDatabasesAndRuns()
        Using run As ServiceRun = newservice(10000)
            run.Start()
            Assert.True(run.WaitLog("Service started - 1.0.0."), run.Log)

            For Each database As String In {"control.db", "metadata.db", "recordindex0.db", "recordindex4.db"}
                Assert.True(File.Exists(Path.Combine(run.Folder, "data", database)), database)
            Next
            ' Sql returns the query result as text, so "1" means the protection table exists in
            ' control.db.
            Assert.Equal("1", run.Sql("control.db", "SELECT count(*) FROM sqlite_master WHERE name='protection';"))
            Assert.True(File.Exists(Path.Combine(run.Folder, "meta", "scene", "scene.db")))
            Assert.Equal("1", run.Sql("server.db", "SELECT value FROM SYSTEM WHERE variable='RUNNING';"))
            ' With base 10000, port 10001 is the SERVERPORT row, which the started service must
            ' accept connections on.
            Assert.True(listening(10001), "client port")
            ' faultlines runs over the whole log, so any fault line from the start fails the test.
            Assert.False(faultlines.IsMatch(run.Log), run.Log)
        End Using
    End Sub

    <Fact>
    Public Sub SecondStartKeepsRowsAndClearsTemporaryFiles()
        Using run As ServiceRun = newservice(10010)
            run.Start()
            Assert.True(run.WaitLog("Service started - 1.0.0."), run.Log)
            ' The rows and files below are changed while the service is stopped, so the second
            ' start must find them.
            Assert.True(run.Stop())

            run.Sql("server.db", "INSERT INTO SPECIALDATES(id,specialdate,treatasday) VALUES(7,20261224,6);")
            run.Sql("control.db", "INSERT INTO protection(id,lockdata) VALUES(3,'x');")
            ' temporary files go at each start; other folders keep theirs
            Dim exported As String = Path.Combine(run.Folder, "http", "export", "old.jpg")
            Dim kept As String = Path.Combine(run.Folder, "fake", "keep.jpg")
            ' WriteAllText does not create folders, so http/export and fake must already exist in
            ' the service copy.
            File.WriteAllText(exported, "x")
            File.WriteAllText(kept, "x")
            run.Start()
            Dim watch As Stopwatch = Stopwatch.StartNew()
            ' The log holds both runs, so the wait lasts until a second "Service started" appears
            ' or 30 s pass, and the assert then wants exactly two versioned lines.
            While count(run.Log, "Service started") < 2 AndAlso watch.ElapsedMilliseconds < 30000
                Thread.Sleep(100)
            End While
            Assert.Equal(2, count(run.Log, "Service started - 1.0.0."))

            ' Sql joins the columns of a row with '|'.
            Assert.Equal("7|20261224|6", run.Sql("server.db", "SELECT id,specialdate,treatasday FROM SPECIALDATES;"))
            Assert.Equal("3|x", run.Sql("control.db", "SELECT id,lockdata FROM protection;"))
            ' The file in the export folder is gone after the restart, while the file in the other
            ' folder is still there.
            Assert.False(File.Exists(exported))
            Assert.True(File.Exists(kept))
            Assert.Equal("1", run.Sql("server.db", "SELECT value FROM SYSTEM WHERE variable='RUNNING';"))
            Assert.False(faultlines.IsMatch(run.Log), run.Log)
        End Using
    End Sub

    <Fact>
    Public Sub StopEndsCleanly()
        Using run As ServiceRun = newservice(10020)
            run.Start()
            Assert.True(run.WaitLog("Service started - 1.0.0."), run.Log)
            Assert.True(run.Stop(), "process still running")

            Dim log As String = run.Log
            ' IndexOf returns -1 for a missing line, so a missing "stopped" line fails this
            ' ordering check.
            Assert.True(log.IndexOf("Service stopping - 1.0.0.") < log.IndexOf("Service stopped - 1.0.0."), log)
            Assert.Equal("0", run.Sql("server.db", "SELECT value FROM SYSTEM WHERE variable='RUNNING';"))
            ' 10021 is the SERVERPORT row for base 10020, and after the stop it must refuse
            ' connections.
            Assert.False(listening(10021), "client port")
            Assert.False(faultlines.IsMatch(log), log)
        End Using
    End Sub

    ' A schema file missing: the server database is made, the control database cannot be, the start
    ' stops before the service runs, and the process still ends on request (the mail thread).
    <Fact>
    Public Sub StartWithoutSchemaStopsAndEnds()
        ' A plain ServiceRun skips newservice, so no data folder or port rows are prepared and the
        ' service has to build server.db itself.
        Using run As New ServiceRun()
            File.Delete(Path.Combine(run.Folder, "schema", "control.sql"))
            run.Start()
            Assert.True(run.WaitLog("Service stopped."), run.Log)
            Assert.Contains("Check data failure.", run.Log)

            ' The number of CREATE TABLE statements in server.sql must equal the table count in
            ' server.db, so the server database was built completely before the control schema
            ' failed.
            Dim tables As Integer = count(File.ReadAllText(Path.Combine(run.Folder, "schema", "server.sql")), "CREATE TABLE")
            Assert.Equal(tables.ToString(), run.Sql("server.db", "SELECT count(*) FROM sqlite_master WHERE type='table';"))
            Assert.Equal("0", run.Sql("server.db", "SELECT value FROM SYSTEM WHERE variable='RUNNING';"))
            Assert.False(File.Exists(Path.Combine(run.Folder, "data", "control.db")))
            ' Stop gets 10000 here and must return True, meaning the process ended.
            Assert.True(run.Stop(10000), "process still running")
        End Using
    End Sub

    ' The client link: a BaseCommander as the desktop client, logged in as the user of the dataset
    ' that the administrator stand-in sends.
    Private Class ClientLink
        Implements IDisposable

        ''' <summary>
        ''' WithEvents lets the Handles clauses below receive the commander's events, and received
        ''' collects the fields of every command that arrives.
        ''' </summary>
        Private WithEvents commander As New BaseCommander
        Private ReadOnly connected As New ManualResetEvent(False)
        Private ReadOnly received As New List(Of String())

        Public Sub New(ByVal port As Integer)
            ' The parameters are set before Connect, and the constructor then blocks for up to 10
            ' s waiting for a successful Connected event.
            commander.SetConnectionParams(21, New Byte(15) {}, New Byte() {&H31, &HA, &HD8, &H63, &H38, &H93, &H9B, &H2A, &H23, &H82, &H87, &HB2, &HA6, &H7D, &HB4, &HD6})
            commander.Connect("127.0.0.1", port, "")
            Assert.True(connected.WaitOne(10000), "no connection")
        End Sub

        Private Sub commander_Connected(ByVal sender As BaseCommander, ByVal result As Integer, ByVal address As String, ByVal servercontext As Short) Handles commander.Connected
            ' A negative result leaves connected unset, so the constructor's assert fails when its
            ' wait runs out.
            If result >= 0 Then connected.Set()
        End Sub

        Private Sub commander_Command(ByVal sender As BaseCommander, ByVal values() As String, ByVal state As BaseCommanderState, ByVal servercontext As Short, ByRef valid As Boolean) Handles commander.Command
            ' Every command is accepted. The first HEADERFIELDS values are dropped, so a message
            ' of HEADERFIELDS+4 values is stored as 4 fields, and a message with no body is stored
            ' as an empty array.
            valid = True
            Dim fields(values.Length - BaseCommander.HEADERFIELDS - 1) As String
            Array.Copy(values, BaseCommander.HEADERFIELDS, fields, 0, fields.Length)
            ' The lock is needed because events arrive on the commander's side while Ask scans the
            ' same list.
            SyncLock received
                received.Add(fields)
            End SyncLock
        End Sub

        ''' <summary>Sends a command and waits for the reply that starts with category and action.</summary>
        Public Function Ask(ByVal command() As String, ByVal category As String, ByVal action As String) As String()
            SyncLock received
                ' The list is cleared before sending, so a reply left over from an earlier Ask
                ' cannot match.
                received.Clear()
            End SyncLock
            commander.SendCommand(command)
            Dim watch As Stopwatch = Stopwatch.StartNew()
            ' The list is scanned every 50 ms for up to 15 s and the first match is returned, for
            ' example {"user","loginresult","ok",...}, where index 2 is the result. A
            ' TimeoutException names the reply that never came.
            While watch.ElapsedMilliseconds < 15000
                SyncLock received
                    For Each fields As String() In received
                        If fields.Length > 1 AndAlso fields(0) = category AndAlso fields(1) = action Then Return fields
                    Next
                End SyncLock
                Thread.Sleep(50)
            End While
            Throw New TimeoutException(category & " " & action)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            commander.Close()
        End Sub
    End Class

    <Fact>
    Public Sub BackupAndRestoreRoundTrip()
        ' With base 10030, the administrator process gets 10030 and the client link 10031. The
        ' device, stream and store rows are written before the first start.
        Using run As ServiceRun = newservice(10030)
            run.Sql("server.db", "INSERT INTO DEVICES(id,name,address,devicetypeid) VALUES(1,'Gate','" & run.Folder & "/replay',202);" &
                    "INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate) VALUES(1,0,1,10);" &
                    "INSERT INTO MEDIASTORES(id,recorderid,path,size,options) VALUES(1,0,'" & run.Folder & "/store',1000,0);")
            ' the sample dataset: user "admin", password "Admin1pass", a profile on server 1
            Dim datasetfile As String = Path.Combine(ServiceRun.RepoRoot(), "stubs", "administrator", "dataset.xml")
            Dim identification As String = Path.Combine(ServiceRun.RepoRoot(), "stubs", "administrator", "identification.txt")

            ' The test waits for "listening on" before starting the service, so the administrator
            ' is ready when the service asks it for the dataset.
            Using admin As New StandInRun("stubs/administrator", "administrator.exe", "-port 10030 -identification """ & identification & """ -dataset """ & datasetfile & """")
                Assert.True(admin.WaitText("listening on"), admin.Text)
                run.Start()
                ' The service's dataset get request comes first, and only then is user 1
                ' confirmed.
                Assert.True(admin.WaitText("dataset | get | administrator | ("), admin.Text)
                admin.Send("user|confirm|1|en")
                Assert.True(admin.WaitText("> user | confirm"), admin.Text)

                Using client As New ClientLink(10031)
                    Assert.Equal("ok", client.Ask({"user", "login", "admin", "Admin1pass", "1.0.0", "0"}, "user", "loginresult")(2))

                    ' the device's map place (DEVICEGEO) is stored and carried by the backup
                    Assert.Equal("ok", client.Ask({"device", "update", "geolocation", "1", "2", "48.5", "9.25"}, "device", "updateresult")(4))
                    Assert.Equal("1|2|48.5|9.25|", run.Sql("server.db", "SELECT * FROM DEVICEGEO;"))
                    ' Index 3 of backupresult holds the backup as XML.
                    Dim backup As String = client.Ask({"system", "backup"}, "system", "backupresult")(3)
                    Assert.Contains("<name>Gate</name>", backup)
                    Assert.Contains("<DEVICEGEO>", backup)

                    ' all tables: the edited backup replaces the rows, in the database and in the service,
                    ' which loads them as at its start (a removed special date stays in the database only)
                    Dim dates As String = "<SPECIALDATES><id>5</id><specialdate>1</specialdate><removed>0</removed></SPECIALDATES>" &
                                          "<SPECIALDATES><id>6</id><specialdate>2</specialdate><removed>1</removed></SPECIALDATES></MainServerDataSet>"
                    ' The closing tag is replaced by two SPECIALDATES rows followed by the same
                    ' tag, which appends both rows. The empty last argument restores every table,
                    ' unlike the "SYSTEM2" argument used below.
                    Assert.Equal("ok", client.Ask({"system", "restore", backup.Replace("<name>Gate</name>", "<name>Yard</name>").Replace("</MainServerDataSet>", dates), ""}, "system", "restoreresult")(2))
                    Assert.Equal("1|Yard|202", run.Sql("server.db", "SELECT id,name,devicetypeid FROM DEVICES;"))
                    Assert.Equal("1|0|1|10", run.Sql("server.db", "SELECT deviceid,streamid,mediatypeid,framerate FROM STREAMS;"))
                    Assert.Equal("1|0|" & run.Folder & "/store|1000|0", run.Sql("server.db", "SELECT * FROM MEDIASTORES;"))
                    Assert.Equal("5|0" & vbLf & "6|1", run.Sql("server.db", "SELECT id,removed FROM SPECIALDATES ORDER BY id;"))
                    Assert.Equal("1|2|48.5|9.25|", run.Sql("server.db", "SELECT * FROM DEVICEGEO;"))
                    ' This second backup comes from the service after the restore, so it shows
                    ' Yard and special date 5, but not the removed date 6.
                    Dim restored As String = client.Ask({"system", "backup"}, "system", "backupresult")(3)
                    Assert.Contains("<name>Yard</name>", restored)
                    Assert.Contains("<id>5</id>", restored)
                    Assert.DoesNotContain("<id>6</id>", restored)

                    ' one table: only SYSTEM2 takes the backup's rows; the devices stay
                    Dim edited As String = backup.Replace("<name>Gate</name>", "<name>Other</name>").Replace("<variable>GPUMAP</variable>" & vbLf & "    <value />", "<variable>GPUMAP</variable><value>1,2</value>")
                    Assert.Contains("<value>1,2</value>", edited)
                    Assert.Equal("ok", client.Ask({"system", "restore", edited, "SYSTEM2"}, "system", "restoreresult")(2))
                    Assert.Equal("1,2", run.Sql("server.db", "SELECT value FROM SYSTEM2 WHERE variable='GPUMAP';"))
                    ' The edited backup also names the device Other, but only SYSTEM2 was
                    ' restored, so the device is still Yard.
                    Assert.Equal("Yard", run.Sql("server.db", "SELECT name FROM DEVICES;"))

                    ' not a backup: refused, nothing changes
                    Assert.Equal("fail", client.Ask({"system", "restore", "<MainServerDataSet", ""}, "system", "restoreresult")(2))
                    Assert.Equal("Yard", run.Sql("server.db", "SELECT name FROM DEVICES;"))
                End Using
            End Using
            ' The log is checked after the client and the administrator have closed, so it covers
            ' the whole session.
            Assert.Contains("Configuration restored by a client.", run.Log)
            Assert.False(faultlines.IsMatch(run.Log), run.Log)
        End Using
    End Sub

End Class
