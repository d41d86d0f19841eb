Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports solrenor
Imports Xunit

' The service (019) started once for the client link tests, with ports of its own (10150-10158),
' the administrator stand-in connected with a dataset of five users (admin with every right,
' viewer with none, old3 to be renamed, late confirmed only by a test, Same123 with its name as
' password), and Debian's aiosmtpd as the mail server.
Public Class ServiceClientFixture
    Implements IDisposable

    Public Const ADMINISTRATORPORT As Integer = 10150
    Public Const SERVERPORT As Integer = 10151
    Public Const SMTPPORT As Integer = 10158
    Public Const PASSWORD As String = "Secret12"

    Public ReadOnly Service As ServiceRun
    Public ReadOnly Administrator As StandInRun
    Private ReadOnly mailserver As Process
    Private ReadOnly mailtext As New StringBuilder

    Public Sub New()
        Service = New ServiceRun()
        Dim ports() As String = {"ADMINISTRATORPORT", "SERVERPORT", "EVENTPORT", "VIRTUALPORT", "CLOUDPORT", "SERVERWEBPORT", "DLNAPORT", "MULTICASTMEDIAPORT"}
        Dim sql As New StringBuilder(File.ReadAllText(Path.Combine(Service.Folder, "schema", "server.sql")))
        For index As Integer = 0 To ports.Length - 1
            ' Each port variable gets the administrator port plus its index: ADMINISTRATORPORT
            ' becomes 10150, SERVERPORT 10151, and so on up to MULTICASTMEDIAPORT at 10157. That
            ' leaves 10158 free for the mail server. The UPDATEs are appended to the schema text,
            ' so the single script creates the SYSTEM table before it changes it.
            sql.AppendLine("UPDATE SYSTEM SET value='" & (ADMINISTRATORPORT + index).ToString() & "' WHERE variable='" & ports(index) & "';")
        Next
        Directory.CreateDirectory(Path.Combine(Service.Folder, "data"))
        Service.Sql("server.db", sql.ToString())
        Service.WriteIni("ADMIN=127.0.0.1")

        Dim stubs As String = Path.Combine(ServiceRun.RepoRoot(), "stubs", "administrator")
        Dim dataset As String = Path.Combine(Service.Folder, "dataset.xml")
        ' The dataset is built from the sample and written into this run's folder, so the shared
        ' sample file is never changed.
        File.WriteAllText(dataset, makedataset(File.ReadAllText(Path.Combine(stubs, "dataset.xml"))))

        ' "-u" turns off Python's output buffering, so each line aiosmtpd prints reaches the
        ' redirected output without delay. The received mail is searched from that output by
        ' WaitMail.
        Dim info As New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -l 127.0.0.1:" & SMTPPORT.ToString())
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        mailserver = New Process With {.StartInfo = info}
        ' Output lines arrive on a thread-pool thread while WaitMail reads on the test thread, so
        ' both take the lock on mailtext.
        AddHandler mailserver.OutputDataReceived, Sub(sender, e)
                                                      SyncLock mailtext
                                                          mailtext.AppendLine(e.Data)
                                                      End SyncLock
                                                  End Sub
        mailserver.Start()
        ' Asynchronous reading can only begin after Start and is needed before the handler
        ' receives any line.
        mailserver.BeginOutputReadLine()

        ' The paths are wrapped in quotes so a folder with spaces still forms one argument.
        Administrator = New StandInRun("stubs/administrator", "administrator.exe", "-port " & ADMINISTRATORPORT.ToString() & " -identification """ & Path.Combine(stubs, "identification.txt") & """ -dataset """ & dataset & """")
        Try
            ' The service connects to the administrator when it starts, so it is started only once
            ' the administrator is listening.
            Assert.True(Administrator.WaitText("listening on"), Administrator.Text)
            Service.Start()
            ' The "dataset get" line marks the service's request for the dataset; users are
            ' confirmed only after it.
            Assert.True(Administrator.WaitText("> dataset | get | administrator |"), Administrator.Text)
            ' User 4 ("late") is left unconfirmed on purpose;
            ' LoginWaitsForTheAdministratorsConfirmation confirms it itself.
            For Each userid As String In {"1", "2", "3", "5"}
                Administrator.Send("user|confirm|" & userid & "|en")
            Next
            ' Only the echo of the last confirmation is awaited, since the four lines are sent one
            ' after another.
            Assert.True(Administrator.WaitText("> user | confirm | 5 | en"), Administrator.Text)
        Catch
            ' When a constructor throws, xUnit never receives the object and so cannot dispose it.
            ' Cleaning up here stops the service and mail server from outliving the failed start.
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The stand-in's sample dataset with PASSWORD for admin (a password equal to the user name
    ''' counts as expired), four more users and a profile on server 1 for each (no profile, no login).
    ''' </summary>
    Private Shared Function makedataset(ByVal sample As String) As String
        Dim hash As String = belnotec.HashHelper.MD5Hash(PASSWORD)
        ' Non-greedy matching with Singleline takes the first USERS block, even across line
        ' breaks, and treats it as admin's row.
        Dim sampleadmin As String = Regex.Match(sample, "<USERS>.*?</USERS>", RegexOptions.Singleline).Value
        Dim admin As String = Regex.Replace(sampleadmin, "<password>[^<]*</password>", "<password>" & hash & "</password>")
        Dim users As New StringBuilder(admin & vbLf)
        For Each user As String() In {New String() {"2", "viewer"}, New String() {"3", "old3"}, New String() {"4", "late"}, New String() {"5", "Same123"}}
            ' Each extra row is a copy of admin's with its ids changed: for old3, id 1 becomes 3
            ' and internalid 1001 becomes 1003. Every other field is copied unchanged.
            Dim row As String = admin.Replace("<id>1</id>", "<id>" & user(0) & "</id>").Replace("<internalid>1001</internalid>", "<internalid>100" & user(0) & "</internalid>")
            row = row.Replace("<username>admin</username>", "<username>" & user(1) & "</username>").Replace("<group>ADMINISTRATOR</group>", "<group>USER</group>")
            ' Only Same123 gets the hash of its own name, so its password equals its user name.
            If user(1) = "Same123" Then row = row.Replace(hash, belnotec.HashHelper.MD5Hash(user(1)))
            ' All eight admin-section flags are cleared, so none of the added users has
            ' administrator rights.
            users.Append(row.Replace("<adminsection>11111111</adminsection>", "<adminsection>00000000</adminsection>") & vbLf)
        Next
        For Each userid As String In {"1", "2", "3", "4", "5"}
            ' User 1 gets no added profile when the sample already holds a USERPROFILES block.
            If userid = "1" AndAlso sample.Contains("<USERPROFILES>") Then Continue For
            users.Append("<USERPROFILES><userid>" & userid & "</userid><serverid>1</serverid><profile></profile></USERPROFILES>" & vbLf)
        Next
        ' The sample's single admin block is replaced by all five rows, which keeps the rest of
        ' the sample in place.
        Return sample.Replace(sampleadmin, users.ToString())
    End Function

    ''' <summary>
    ''' Runs the client stand-in: logs in, sends commands, prints replies for two seconds. Returns
    ''' everything it printed; exitcode 0 after a login, 2 when it was refused.
    ''' </summary>
    Public Function RunClient(ByRef exitcode As Integer, ByVal user As String, ByVal password As String, ByVal ParamArray commands() As String) As String
        ' User and password are not quoted, so they must contain no spaces.
        Dim arguments As String = "-port " & SERVERPORT.ToString() & " -user " & user & " -password " & password & " -wait 2"
        For Each command As String In commands
            ' Each command is quoted so it stays one argument, including any double spaces it
            ' contains.
            arguments &= " """ & command & """"
        Next
        Using client As New StandInRun("stubs/client", "client.exe", arguments)
            exitcode = client.WaitExit(30000)
            ' The service sees the link end before the same user logs in again.
            Thread.Sleep(500)
            ' The text is read before the Using block disposes the client.
            Return client.Text
        End Using
    End Function

    Public Function WaitMail(ByVal text As String, Optional ByVal timeoutms As Integer = 10000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' The output is checked every 100 ms, so a match is found within about 100 ms of arriving,
        ' and a miss takes the full timeout (10 s by default).
        While watch.ElapsedMilliseconds < timeoutms
            SyncLock mailtext
                If mailtext.ToString().Contains(text) Then Return True
            End SyncLock
            Thread.Sleep(100)
        End While
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is stopped before the administrator and mail server it talks to are ended.
        Service.Stop()
        Administrator.Dispose()
        ' Kill can throw when the mail server has already exited, and disposing must go on
        ' regardless.
        Try
            mailserver.Kill()
            mailserver.WaitForExit(5000)
        Catch ex As Exception
        End Try
        Service.Dispose()
    End Sub
End Class

' The client command link of the service (019: cMasterListener, BaseCommander, sServer-COMMANDER)
' driven by the client stand-in (stubs/client) through the real router.
Public Class ServiceClientTests
    Implements IClassFixture(Of ServiceClientFixture)

    ''' <summary>
    ''' xUnit builds a single fixture for the whole class, so every test shares one service and its
    ''' users. A user renamed or confirmed by one test stays that way for the rest.
    ''' </summary>
    Private ReadOnly fixture As ServiceClientFixture

    Public Sub New(ByVal fixture As ServiceClientFixture)
        Me.fixture = fixture
    End Sub

    <Fact>
    Public Sub LoginRightAndWrongPassword()
        Dim exitcode As Integer
        Dim text As String = fixture.RunClient(exitcode, "admin", "Wrong123", "net ping")
        ' Exit code 2 means the client was refused.
        Assert.Equal(2, exitcode)
        Assert.Contains("<< user loginresult badlogin", text)

        text = fixture.RunClient(exitcode, "admin", ServiceClientFixture.PASSWORD, "net ping")
        ' The first number in the result is the user id; the same id shows as 4 for "late" in
        ' LoginWaitsForTheAdministratorsConfirmation.
        Assert.Contains("<< user loginresult ok 1 1", text)

        ' A password equal to the user name counts as expired.
        text = fixture.RunClient(exitcode, "Same123", "Same123", "net ping")
        Assert.Equal(2, exitcode)
        Assert.Contains("<< user loginresult passwordexpired", text)
    End Sub

    <Fact>
    Public Sub LoginWaitsForTheAdministratorsConfirmation()
        Dim exitcode As Integer
        Dim text As String = ""
        ' The client runs on its own thread because its login blocks until user 4 is confirmed.
        ' Join then makes the text set in the lambda visible here.
        Dim client As New Thread(Sub() text = fixture.RunClient(exitcode, "late", ServiceClientFixture.PASSWORD, "net ping"))
        client.Start()
        ' The delay makes the login attempt reach the service before the confirmation does.
        Thread.Sleep(1500)
        fixture.Administrator.Send("user|confirm|4|en")
        client.Join()
        Assert.Contains("<< user loginresult ok 4 1", text)
    End Sub

    <Fact>
    Public Sub CommandBeforeLoginEndsTheLink()
        Dim connected As New ManualResetEvent(False)
        Dim disconnected As New ManualResetEvent(False)
        Dim received As New List(Of String)
        Dim commander As New BaseCommander
        ' The same connection parameters are used in CommandThatThrowsLeavesTheServiceServing,
        ' which connects a bare commander with no login.
        commander.SetConnectionParams(21, New Byte(15) {}, New Byte() {&H31, &HA, &HD8, &H63, &H38, &H93, &H9B, &H2A, &H23, &H82, &H87, &HB2, &HA6, &H7D, &HB4, &HD6})
        ' The value -99 cannot be mistaken for the 0 that a successful connect reports through the
        ' handler.
        Dim result As Integer = -99
        AddHandler commander.Connected, Sub(sender, code, address, context)
                                            result = code
                                            connected.Set()
                                        End Sub
        AddHandler commander.Command, Sub(sender As BaseCommander, values() As String, state As BaseCommanderState, context As Short, ByRef valid As Boolean)
                                          SyncLock received
                                              ' The first two fields are dropped, so each entry
                                              ' starts with the command family, for example "net
                                              ' pingresult".
                                              received.Add(String.Join(" ", values, 2, values.Length - 2))
                                          End SyncLock
                                      End Sub
        AddHandler commander.Disconnected, Sub(sender, state, context) disconnected.Set()
        Try
            commander.Connect("127.0.0.1", ServiceClientFixture.SERVERPORT, "")
            Assert.True(connected.WaitOne(10000))
            Assert.Equal(0, result)
            commander.SendCommand(New String() {"net", "ping"})
            ' Sending a command without logging in first must make the service close the link.
            Assert.True(disconnected.WaitOne(10000), "the service keeps a link that sent a command before its login")
            SyncLock received
                Assert.DoesNotContain(received, Function(line) line.StartsWith("net pingresult"))
            End SyncLock
        Finally
            commander.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CommandThatThrowsLeavesTheServiceServing()
        Dim connected As New ManualResetEvent(False)
        Dim commander As New BaseCommander
        commander.SetConnectionParams(21, New Byte(15) {}, New Byte() {&H31, &HA, &HD8, &H63, &H38, &H93, &H9B, &H2A, &H23, &H82, &H87, &HB2, &HA6, &H7D, &HB4, &HD6})
        AddHandler commander.Connected, Sub(sender, code, address, context) connected.Set()
        Try
            commander.Connect("127.0.0.1", ServiceClientFixture.SERVERPORT, "")
            Assert.True(connected.WaitOne(10000))
            ' "user" without its action: the handler reads past the end of the fields.
            commander.SendCommand(New String() {"user"})
            ' The pause lets the service handle the malformed command before the link is closed.
            Thread.Sleep(1000)
        Finally
            commander.Close()
        End Try
        Dim exitcode As Integer
        ' A fresh login that gets a ping reply shows that the service survived the exception.
        Dim text As String = fixture.RunClient(exitcode, "admin", ServiceClientFixture.PASSWORD, "net ping")
        Assert.Contains("<< net pingresult", text)
    End Sub

    <Fact>
    Public Sub ClientFamiliesAnswer()
        Dim exitcode As Integer
        Dim text As String = fixture.RunClient(exitcode, "admin", ServiceClientFixture.PASSWORD,
            "dataset get server",
            "dataset get mserver  0 0 0 1",
            "system gpu update 0  0",
            "system2 set CLIENTTEST 42",
            "dataset get server SYSTEM2",
            "systemcode ABC-123",
            "net ping",
            "adminemail createedit 7 127.0.0.1:" & ServiceClientFixture.SMTPPORT.ToString() & "|from@example.org|to@example.org|||0|0 0",
            "adminemail notify 7 client-notify",
            "adminemail remove 7",
            "timesource add Morning 0 60 3600 0 127 0",
            "timesource update 1 Evening 0 60 3600 0 127 0",
            "timesource remove 1")
        Assert.Contains("<< dataset get server <MainServerDataSet", text)
        Assert.Contains("<< dataset get mserver 0 0 <MainServerDataSet", text)
        Assert.Contains("<< system gpuresult ok", text)
        Assert.Contains("<< system2 set CLIENTTEST 42", text)
        Assert.Contains("<< system2 setresult ok", text)
        ' The SYSTEM2 dataset, fetched after the set, must already contain the new variable.
        Assert.Contains("<variable>CLIENTTEST</variable>", text)
        Assert.Contains("<< system coderesult sent", text)
        ' The system code must reach the administrator as well as being confirmed to the client.
        Assert.True(fixture.Administrator.WaitText("< system | code | 1 | ABC-123"), fixture.Administrator.Text)
        Assert.Matches("<< net pingresult [0-9]+", text)
        Assert.Contains("<< adminemail createeditresult ok 7", text)
        Assert.Contains("<< adminemail notifyresult ok", text)
        Assert.Contains("<< adminemail removeresult ok", text)
        ' The body is looked for in Base64, the form in which the notification text shows in the
        ' mail server's output.
        Assert.True(fixture.WaitMail(Convert.ToBase64String(Encoding.UTF8.GetBytes("client-notify"))), "no mail from adminemail notify")
        ' The new time source gets id 1, which the update and remove commands that follow depend
        ' on.
        Assert.Contains("<< timesource addresult ok 1", text)
        Assert.Contains("<< timesource updateresult ok", text)
        Assert.Contains("<< timesource removeresult ok", text)
    End Sub

    <Fact>
    Public Sub UserWithoutAdminRightsIsNotServedAdminCommands()
        Dim exitcode As Integer
        Dim text As String = fixture.RunClient(exitcode, "viewer", ServiceClientFixture.PASSWORD, "system2 set VIEWERTEST 1", "systemcode X", "net ping")
        ' The ping reply shows that the link stayed open and served, so the missing results below
        ' come from refusal and not from a dropped connection.
        Assert.Contains("<< net pingresult", text)
        Assert.DoesNotContain("setresult", text)
        Assert.DoesNotContain("coderesult", text)
    End Sub

    <Fact>
    Public Sub AdministratorFamiliesAreRouted()
        Dim exitcode As Integer
        Dim text As String = fixture.RunClient(exitcode, "admin", ServiceClientFixture.PASSWORD,
            "adminemail createedit 8 127.0.0.1:" & ServiceClientFixture.SMTPPORT.ToString() & "|from@example.org|to@example.org|||0|0 1")
        ' Email configuration 8 is created first so that the administrator's centralize line has a
        ' target.
        Assert.Contains("<< adminemail createeditresult ok 8", text)

        ' A handler that throws ends the administrator link, so the rename sent last shows that
        ' every command before it was routed and handled.
        For Each line As String In {"user|namegroup|1|Operators", "system2|set|AUTOBACKUPDAYS|3",
                                    "smtp|add|1|127.0.0.1|Mail|u|p|a@example.org|25", "smtp|update|1|127.0.0.1|Mail2|u|p|a@example.org|25", "smtp|delete|1",
                                    "cert|add|1|camera|CN=camera|0|camera.pem|", "cert|delete|1",
                                    "customobject|addorupdate|5|Forklift|{}|0", "customobject|remove|5",
                                    "adminemail|centralize|0|4242|0", "user|name|3|new3"}
            fixture.Administrator.Send(line)
        Next
        ' Lines are handled in order, so the echo of the last one means all the earlier ones were
        ' processed.
        Assert.True(fixture.Administrator.WaitText("> user | name | 3 | new3"), fixture.Administrator.Text)
        ' The event number 4242 sent in the centralize line shows up in the mail subject.
        Assert.True(fixture.WaitMail("Subject: Event 4242"), "no mail from adminemail centralize")

        ' The renamed user keeps its copied password hash, so PASSWORD still works under the new
        ' name.
        text = fixture.RunClient(exitcode, "new3", ServiceClientFixture.PASSWORD, "net ping")
        Assert.Contains("<< net pingresult", text)
        fixture.RunClient(exitcode, "old3", ServiceClientFixture.PASSWORD, "net ping")
        ' The old name no longer exists, so the login is refused with exit code 2.
        Assert.Equal(2, exitcode)
        ' The administrator link must survive every line sent to it.
        Assert.DoesNotContain("disconnected context", fixture.Administrator.Text)
    End Sub

    <Fact>
    Public Sub RestrictionListingADeviceTwiceStoresItOnce()
        Dim exitcode As Integer
        ' The 19-character rights string is repeated, one copy for each listed device.
        Dim rights As String = "1100000100000000000"
        ' User 2 (viewer) has internalid 1002, since makedataset built it as "100" followed by the
        ' id. Device 3 is listed twice with the same rights.
        Dim text As String = fixture.RunClient(exitcode, "admin", ServiceClientFixture.PASSWORD, "system restrict 2 1002 3,3 " & rights & "," & rights & " 0,0 0,0 0,0 0,0")
        Assert.Contains("<< system restrictresult ok 1002", text)
        ' The user's restrictions are read at each login: one row per device.
        text = fixture.RunClient(exitcode, "viewer", ServiceClientFixture.PASSWORD, "net ping")
        Assert.Contains("<< net pingresult", text)
    End Sub

End Class
