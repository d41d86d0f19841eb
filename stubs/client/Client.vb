' Stand-in for the desktop client, a program that is not in the repository. It speaks the client
' command link of the service (solrenor.BaseCommander): it connects to SERVERPORT, logs in with
' "user login", sends the commands it is given and prints every reply and every command the
' service pushes. It does nothing more.
'
' client [-host 127.0.0.1] -port N -user NAME -password PASS [-version 1.0.0] [-platform 0]
'        [-key HEX -iv HEX] [-wait SECONDS] [COMMAND ...]
'
' Each COMMAND (one argument, or one line of standard input when no COMMAND is given) is one
' command as the level-0 fields of the wire format: separated by spaces, a space or "\" inside a
' field written as "\ " or "\\", e.g. "dataset get server" or "net ping". Output lines:
' "<< fields" for every command received, ">> fields" for every command sent. The exit code is 0
' after a login with "ok", 1 when the connection fails, 2 when the login is refused.
Imports System.IO
Imports System.Threading
Imports solrenor

Public Class Client

    ' The service's defaults for the link: protocol number and AES key and IV.
    Private Const LINKPROTOCOL As Integer = 21
    Private Shared ReadOnly defaultkey() As Byte = New Byte(15) {}
    Private Shared ReadOnly defaultiv() As Byte = {&H31, &HA, &HD8, &H63, &H38, &H93, &H9B, &H2A, &H23, &H82, &H87, &HB2, &HA6, &H7D, &HB4, &HD6}

    Private Shared WithEvents commander As BaseCommander
    Private Shared ReadOnly connecteddone As New ManualResetEvent(False)
    Private Shared ReadOnly logindone As New ManualResetEvent(False)
    Private Shared ReadOnly linkdone As New ManualResetEvent(False)
    Private Shared connectresult As Integer = -1
    Private Shared loginresult As String = ""
    Private Shared ReadOnly outputlock As New Object

    Public Shared Function Main(ByVal args() As String) As Integer

        Dim host As String = "127.0.0.1"
        Dim port As Integer = 0
        Dim user As String = ""
        Dim password As String = ""
        Dim version As String = "1.0.0"
        Dim platform As Integer = 0
        Dim key() As Byte = defaultkey
        Dim iv() As Byte = defaultiv
        Dim wait As Integer = 2
        Dim commands As New List(Of String)

        Dim i As Integer = 0
        While i < args.Length
            Dim value As String = If(i + 1 < args.Length, args(i + 1), "")
            Select Case args(i)
                Case "-host" : host = value : i += 1
                Case "-port" : port = CInt(value) : i += 1
                Case "-user" : user = value : i += 1
                Case "-password" : password = value : i += 1
                Case "-version" : version = value : i += 1
                Case "-platform" : platform = CInt(value) : i += 1
                Case "-key" : key = fromhex(value) : i += 1
                Case "-iv" : iv = fromhex(value) : i += 1
                Case "-wait" : wait = CInt(value) : i += 1
                Case Else : commands.Add(args(i))
            End Select
            i += 1
        End While

        If port <= 0 OrElse user = "" Then
            Console.Error.WriteLine("usage: client [-host H] -port N -user NAME -password PASS [-version V] [-platform N] [-key HEX -iv HEX] [-wait S] [COMMAND ...]")
            Return 1
        End If

        commander = New BaseCommander
        commander.SetConnectionParams(LINKPROTOCOL, key, iv)
        commander.Connect(host, port, "")

        connecteddone.WaitOne()
        If connectresult < 0 Then
            Console.Error.WriteLine("connection to " & host & ":" & port & " failed (" & connectresult & ")")
            Return 1
        End If

        send(New String() {"user", "login", user, password, version, Converter.ToString(platform)})
        If WaitHandle.WaitAny(New WaitHandle() {logindone, linkdone}, 15000) <> 0 OrElse loginresult <> "ok" Then
            Console.Error.WriteLine("login refused" & If(loginresult <> "", " (" & loginresult & ")", ""))
            commander.Close()
            Return 2
        End If

        If commands.Count > 0 Then
            For Each line As String In commands
                send(StringHelper.SafeSplit(0, line))
            Next
        Else
            Dim line As String = Console.In.ReadLine()
            While line IsNot Nothing AndAlso Not linkdone.WaitOne(0)
                If line.Trim <> "" Then send(StringHelper.SafeSplit(0, line))
                line = Console.In.ReadLine()
            End While
        End If

        linkdone.WaitOne(wait * 1000)
        commander.Close()
        Return 0

    End Function

    Private Shared Sub send(ByVal values() As String)

        print(">> ", values, 0)
        commander.SendCommand(values)

    End Sub

    Private Shared Sub print(ByVal prefix As String, ByVal values() As String, ByVal first As Integer)

        Dim fields(values.Length - first - 1) As String
        Array.Copy(values, first, fields, 0, fields.Length)
        SyncLock outputlock
            Console.WriteLine(prefix & StringHelper.SafeJoin(0, fields))
        End SyncLock

    End Sub

    Private Shared Sub commander_Connected(ByVal sender As BaseCommander, ByVal result As Integer, ByVal address As String, ByVal servercontext As Short) Handles commander.Connected

        connectresult = result
        connecteddone.Set()

    End Sub

    Private Shared Sub commander_Command(ByVal sender As BaseCommander, ByVal values() As String, ByVal state As BaseCommanderState, ByVal servercontext As Short, ByRef valid As Boolean) Handles commander.Command

        print("<< ", values, BaseCommander.HEADERFIELDS)
        If values.Length > 4 AndAlso values(2) = "user" AndAlso values(3) = "loginresult" Then
            loginresult = values(4)
            logindone.Set()
        End If

    End Sub

    Private Shared Sub commander_Disconnected(ByVal sender As BaseCommander, ByVal state As BaseCommanderState, ByVal servercontext As Short) Handles commander.Disconnected

        SyncLock outputlock
            Console.WriteLine("-- connection closed")
        End SyncLock
        linkdone.Set()

    End Sub

    Private Shared Function fromhex(ByVal text As String) As Byte()

        Dim data(text.Length \ 2 - 1) As Byte
        For n As Integer = 0 To data.Length - 1
            data(n) = Convert.ToByte(text.Substring(n * 2, 2), 16)
        Next
        Return data

    End Function

End Class
