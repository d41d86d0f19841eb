' Stand-in for the central administrator program, which is not in the repository. The service
' (019, class sServer) dials out to it: server.ini ADMIN (this machine, 127.0.0.1) and the SYSTEM
' value ADMINISTRATORPORT. This console program listens on that port over solrenor.BaseCommander
' (command link, protocol 21 and the key the service passes to SetConnectionParams), and:
' - answers "system identification" with the values of a file the user writes (identification.txt);
'   it always reports 0 licensed cameras and never sends a licence, so every licence, trial and
'   feature-level check of the service runs unchanged;
' - answers "dataset get administrator" with a MainAdministratorDataSet XML file the user writes
'   (users and rights, device types, event rules); the file is read into the typed dataset first,
'   so a wrong schema or namespace shows here;
' - prints every command the service sends up;
' - sends every line typed on standard input as one command: fields separated by "|", optionally
'   led by "@context " to pick a connection (default: the newest); a typed "system|identification"
'   or "system|license" is refused (printed, not sent). "quit" ends the program.
' Usage: administrator.exe -port 9000 [-listen 127.0.0.1] [-identification identification.txt]
'        [-dataset dataset.xml]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports solrenor
Imports belnotec

Public Class AdministratorStandIn

    ' Protocol number, key and IV the service passes to SetConnectionParams for this link.
    Private Const LINKPROTOCOL As Integer = 21
    Private Shared ReadOnly linkkey() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private Shared ReadOnly linkiv() As Byte = {&H31, &HA, &HD8, &H63, &H38, &H93, &H9B, &H2A, &H23, &H82, &H87, &HB2, &HA6, &H7D, &HB4, &HD6}

    ' Field order of the identification answer after "system", "identification" (the service's
    ' router reads them at indexes 4 to 24; index 10 it does not read).
    Private Shared ReadOnly identificationkeys() As String = {"result", "id", "devices", "name", "updatecode", "httpport", "", "sessionid", "aes128", "level", "webclient", "webforcetls", "centralizedata", "aes192", "aes256", "backup", "systemid", "edition", "certpolicy", "httpsport", "trialid"}

    Private Shared commander As BaseCommander
    Private Shared lastcontext As Short
    Private Shared identificationpath As String = "identification.txt"
    Private Shared datasetpath As String = "dataset.xml"
    Private Shared ReadOnly outputlock As New Object

    Public Shared Function Main(ByVal args() As String) As Integer
        Dim port As Integer = 0
        Dim listenaddress As String = "127.0.0.1"
        For index As Integer = 0 To args.Length - 2 Step 2
            Select Case args(index).ToLowerInvariant()
                Case "-port" : port = Integer.Parse(args(index + 1))
                Case "-listen" : listenaddress = args(index + 1)
                Case "-identification" : identificationpath = args(index + 1)
                Case "-dataset" : datasetpath = args(index + 1)
            End Select
        Next
        If port <= 0 Then
            Console.Error.WriteLine("usage: administrator.exe -port <ADMINISTRATORPORT> [-listen 127.0.0.1] [-identification identification.txt] [-dataset dataset.xml]")
            Return 2
        End If

        commander = New BaseCommander()
        commander.SetConnectionParams(LINKPROTOCOL, linkkey, linkiv)
        AddHandler commander.Command, AddressOf commandhandler
        AddHandler commander.Disconnected, AddressOf disconnectedhandler

        Dim listener As New TcpListener(IPAddress.Parse(listenaddress), port)
        listener.Start()
        print("listening on " & listenaddress & ":" & port.ToString())

        Dim acceptthread As New Thread(Sub() acceptloop(listener)) With {.IsBackground = True}
        acceptthread.Start()

        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing OrElse line.Trim() = "quit" Then Exit Do
            line = line.Trim()
            If line = "" Then Continue Do
            Dim context As Short = lastcontext
            If line.StartsWith("@") Then
                Dim space As Integer = line.IndexOf(" "c)
                If space < 0 Then Continue Do
                context = Short.Parse(line.Substring(1, space - 1))
                line = line.Substring(space + 1).Trim()
            End If
            Dim fields() As String = line.Split("|"c)
            If fields.Length >= 2 AndAlso fields(0) = "system" AndAlso (fields(1) = "identification" OrElse fields(1) = "license") Then
                print("not sent: this stand-in grants no licence, so it sends no typed system " & fields(1))
                Continue Do
            End If
            Dim sent As Boolean = commander.SendCommand(fields, context, 0, False, 0, Nothing)
            print(context.ToString() & " > " & String.Join(" | ", fields) & If(sent, "", "   (not sent: no such connection)"))
        Loop

        listener.Stop()
        commander.Close()
        Return 0
    End Function

    Private Shared Sub acceptloop(ByVal listener As TcpListener)
        Do
            Dim socket As Socket
            Try
                socket = listener.AcceptSocket()
            Catch ex As Exception
                Return
            End Try
            Dim remote As String = socket.RemoteEndPoint.ToString()
            Dim frame(BaseCommander.OPENINGFRAMESIZE - 1) As Byte
            Dim received As Integer = 0
            Try
                socket.ReceiveTimeout = 10000
                While received < frame.Length
                    Dim count As Integer = socket.Receive(frame, received, frame.Length - received, SocketFlags.None)
                    If count <= 0 Then Exit While
                    received += count
                End While
                socket.ReceiveTimeout = 0
            Catch ex As Exception
                received = 0
            End Try
            Dim kind As Byte
            Dim value As Long
            If received < frame.Length OrElse Not BaseCommander.ReadOpeningFrame(frame, kind, value) OrElse kind <> BaseCommander.LINKCOMMAND OrElse value <> LINKPROTOCOL Then
                print("refused " & remote & " (no command link of protocol " & LINKPROTOCOL.ToString() & ")")
                socket.Close()
                Continue Do
            End If
            Dim state As BaseCommanderState = commander.Attach(socket)
            If state Is Nothing Then
                print("refused " & remote)
                Continue Do
            End If
            ' The link counts as logged in, so SendCommandToAll reaches it too.
            state.userinternalid = 1
            lastcontext = state.context
            print("connected " & remote & " as context " & state.context.ToString())
        Loop
    End Sub

    Private Shared Sub disconnectedhandler(ByVal sender As BaseCommander, ByVal state As BaseCommanderState, ByVal servercontext As Short)
        print("disconnected context " & servercontext.ToString())
    End Sub

    Private Shared Sub commandhandler(ByVal sender As BaseCommander, ByVal values() As String, ByVal state As BaseCommanderState, ByVal servercontext As Short, ByRef valid As Boolean)
        valid = True
        Dim fields(values.Length - BaseCommander.HEADERFIELDS - 1) As String
        Array.Copy(values, BaseCommander.HEADERFIELDS, fields, 0, fields.Length)
        print(servercontext.ToString() & " < " & String.Join(" | ", shorten(fields)))

        If fields.Length >= 2 AndAlso fields(0) = "system" AndAlso fields(1) = "identification" Then
            sendidentification(servercontext)
        ElseIf fields.Length >= 3 AndAlso fields(0) = "dataset" AndAlso fields(1) = "get" AndAlso fields(2) = "administrator" Then
            senddataset(servercontext)
        End If
    End Sub

    ''' <summary>
    ''' "system identification" from the identification file ("key=value" lines, "#" comments).
    ''' devices is always 0: this stand-in licenses no camera.
    ''' </summary>
    Private Shared Sub sendidentification(ByVal context As Short)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            For Each line As String In File.ReadAllLines(identificationpath)
                Dim text As String = line.Trim()
                If text = "" OrElse text.StartsWith("#") Then Continue For
                Dim equal As Integer = text.IndexOf("="c)
                If equal <= 0 Then Continue For
                values(text.Substring(0, equal).Trim()) = text.Substring(equal + 1).Trim()
            Next
        Catch ex As Exception
            print("identification not sent: " & ex.Message)
            Return
        End Try
        If values.ContainsKey("devices") Then print("identification: the key devices is ignored; 0 licensed cameras are reported")
        values("devices") = "0"

        Dim command As New List(Of String) From {"system", "identification"}
        For Each key As String In identificationkeys
            Dim value As String = ""
            If key <> "" Then values.TryGetValue(key, value)
            command.Add(If(value, ""))
        Next
        commander.SendCommand(command.ToArray(), context, 0, False, 0, Nothing)
        print(context.ToString() & " > " & String.Join(" | ", command))
    End Sub

    ''' <summary>
    ''' "dataset get administrator" with the dataset file, read through MainAdministratorDataSet.
    ''' </summary>
    Private Shared Sub senddataset(ByVal context As Short)
        Dim dataset As New MainAdministratorDataSet
        Try
            dataset.ReadXml(datasetpath)
        Catch ex As Exception
            print("dataset not sent: " & ex.Message)
            Return
        End Try
        Dim command() As String = {"dataset", "get", "administrator", dataset.GetXml(), "0"}
        commander.SendCommand(command, context, 0, False, 0, New Integer() {3})
        print(context.ToString() & " > dataset | get | administrator | (" & dataset.GetXml().Length.ToString() & " characters) | 0")
    End Sub

    Private Shared Function shorten(ByVal fields() As String) As String()
        Dim result(fields.Length - 1) As String
        For index As Integer = 0 To fields.Length - 1
            Dim field As String = If(fields(index), "")
            result(index) = If(field.Length > 200, field.Substring(0, 200) & "... (" & field.Length.ToString() & " characters)", field)
        Next
        Return result
    End Function

    Private Shared Sub print(ByVal text As String)
        SyncLock outputlock
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & "  " & text)
        End SyncLock
    End Sub

End Class
