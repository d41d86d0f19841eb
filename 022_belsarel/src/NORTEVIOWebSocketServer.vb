' Turns an HTTP upgrade request into a WebSocket session that runs on asynchronous callbacks.
' AddRequest builds the StateWebSocket, starts the first read over the raw socket or the
' SslStream, and sends the 101 handshake; each read callback then hands bytes to ParseMessage and
' re-arms itself. Parsed text frames reach websockettextmessagehandler, which unwraps the
' <web>...</web> envelope into values and raises Command, while QueueCommand builds the same
' envelope for outgoing messages. A per-connection timer pings every 30 seconds and closes
' sessions whose pongs stop. Error paths end in CloseSocket, which runs its teardown once per
' connection and raises Status2.
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Net.Security
Imports System.Net.Mail
Imports System.Threading
Imports belnotec.toolbox
Imports solrenor
Imports System.Security.Cryptography
Imports belnotec

Public Class NORTEVIOWebSocketServer
    ''' <summary>
    ''' Raised once the whole 101 handshake response has been written, from sendcallback or
    ''' writecallback.
    ''' </summary>
    Public Event Status1(ByVal websocket As StateWebSocket)
    ''' <summary>
    ''' Raised at the end of CloseSocket, at most once per connection because of the closecounter
    ''' guard.
    ''' </summary>
    Public Event Status2(ByVal websocket As StateWebSocket)
    ''' <summary>
    ''' Carries the unescaped envelope values: values(0) and values(1) are always "nortevio" and
    ''' "observer", and values(2) is the command name.
    ''' </summary>
    Public Event Command(ByVal websocket As StateWebSocket, ByVal values() As String)

    Const PENDING As Integer = 2048

    ''' <summary>
    ''' Read only by AddRequest, so turning it off refuses new sessions but leaves open ones
    ''' running.
    ''' </summary>
    Private acceptsconnections As Boolean = True

    ''' <summary>
    ''' Milliseconds since system start as a 64-bit count, used to stamp pongs and measure their
    ''' age.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Kernel32.dll")>
    Private Shared Function GetTickCount64() As ULong
    End Function

    ''' <summary>
    ''' Due time and period of each connection's keepalive timer, in milliseconds.
    ''' </summary>
    Const KEEPALIVEINTERVAL = 30000

    ''' <summary>
    ''' A text message is &lt;web&gt;, then values joined by &lt;|&gt;, then &lt;/web&gt;; the two
    ''' escape markers let values contain these sequences.
    ''' </summary>
    Const ACPFIRSTMARKER As String = "<web>"
    Const ACPLASTMARKER As String = "</web>"
    Const ACPDELIMITER As String = "<|>"
    Const ACPESCAPE As String = "<webesc>"
    Const ACPESCAPE2 As String = "<webesc2>"

    ''' <summary>
    ''' Returns False only when new connections are refused; once a session is built it returns
    ''' True, even if the first read fails and the socket is already closed.
    ''' </summary>
    Public Function AddRequest(ByVal request As HTTPState) As Boolean
        If Not acceptsconnections Then
            Return False
        End If

        Dim websocket As New StateWebSocket
        websocket.service = WEBSOCKETSERVICE.ATEASWEBSOCKETSERVICE
        websocket.isencrypted = request.isencrypted
        websocket.socket = request.socket
        websocket.socketstream = request.socketstream
        websocket.sslstream = request.sslstream
        websocket.path = request.requestpath
        websocket.query = request.requestquery
        websocket.host = request.requesthost
        websocket.useragent = request.requestuseragent
        websocket.origin = request.websocketorigin
        websocket.secwebsocketkey = request.websocketkey

        ' Only the path /api-counter changes the service; any other path keeps
        ' ATEASWEBSOCKETSERVICE.
        Select Case request.requestpath
            Case "/api-counter"
                websocket.service = WEBSOCKETSERVICE.ATEASCOUNTERSERVICE
        End Select

        ' The first command the client must send; while it stays set, any other non-ping command
        ' makes websockettextmessagehandler close the connection.
        websocket.expectedcommand = "login"

        ' The timer gets the session as its state object and is stopped and disposed in
        ' CloseSocket.
        websocket.keepalivetimer = New System.Threading.Timer(AddressOf keepalivetimercallback, websocket, KEEPALIVEINTERVAL, KEEPALIVEINTERVAL)
        websocket.CreateSender(websocket.isencrypted)

        ' Removed again in CloseSocket, so a closed session raises no further events into this
        ' class.
        AddHandler websocket.TextMessage, AddressOf websockettextmessagehandler
        AddHandler websocket.BinaryMessage, AddressOf websocketbinarymessagehandler
        AddHandler websocket.ControlMessage, AddressOf websocketcontrolmessagehandler

        ' Encrypted sessions must read through the SslStream. If starting the read fails, the
        ' socket closes without a close frame and no handshake is sent.
        If websocket.isencrypted = False Then
            Try
                websocket.socket.BeginReceive(websocket.receivedata, 0, StateWebSocket.MAXRECEIVE, SocketFlags.None, AddressOf receivecallback, websocket)
            Catch ex As Exception
                CloseSocket(websocket, False)
                Return True
            End Try
        Else
            Try
                websocket.sslstream.BeginRead(websocket.receivedata, 0, StateWebSocket.MAXRECEIVE / 5, AddressOf readcallback, websocket)
            Catch ex As Exception
                CloseSocket(websocket, False)
                Return True
            End Try
        End If

        sendhttphandshake(websocket)
        Return True
    End Function

    Public Sub AcceptConnections(ByVal accept As Boolean)
        acceptsconnections = accept
    End Sub

    ''' <summary>
    ''' A failed queue is treated as a dead connection and closed with a close frame.
    ''' </summary>
    Public Sub QueueRawText(ByVal websocket As StateWebSocket, ByVal value As String)
        If websocket.QueueTextMessage(value) Then
        Else
            CloseSocket(websocket, True)
        End If
    End Sub

    Public Sub QueueCommand(ByVal websocket As StateWebSocket, ByVal values() As String)
        Dim message As String = getcontrolstringcore(values)
        If websocket.QueueTextMessage(message) Then
        Else
            CloseSocket(websocket, True)
        End If
    End Sub

    Private Function getcontrolstringcore(ByVal values As String()) As String
        ' For values {"a", "b"} this builds "<web>nortevio<|>observer<|>a<|>b</web>", the layout
        ' websockettextmessagehandler expects.
        Dim message As String = "nortevio" & ACPDELIMITER & "observer"

        For i As Integer = 0 To values.Length - 1
            ' Each value is escaped on its own so a delimiter or marker inside it cannot split or
            ' end the envelope.
            Dim value As String = escapevalue(values(i))
            message = message & ACPDELIMITER & value
        Next

        message = ACPFIRSTMARKER & message & ACPLASTMARKER
        Return message
    End Function

    ''' <summary>
    ''' The CompareExchange lets only the first call move closecounter from 0 to 1 and run the
    ''' teardown; every later call from a callback, timer or handler returns at once.
    ''' </summary>
    Public Sub CloseSocket(ByVal websocket As StateWebSocket, ByVal sendclose As Boolean)
        If Interlocked.CompareExchange(websocket.closecounter, 1, 0) = 1 Then
            Return
        End If

        ' Stopping the timer first means no further pings are scheduled for a session being torn
        ' down.
        websocket.keepalivetimer.Change(-1, -1)
        websocket.keepalivetimer.Dispose()

        RemoveHandler websocket.TextMessage, AddressOf websockettextmessagehandler
        RemoveHandler websocket.BinaryMessage, AddressOf websocketbinarymessagehandler
        RemoveHandler websocket.ControlMessage, AddressOf websocketcontrolmessagehandler

        If sendclose Then
            websocket.SendControlMessage(WEBSOCKETOPCODE.WEBSOCKETOPCODECLOSE)
        End If

        If websocket.sslstream IsNot Nothing Then
            websocket.sslstream.Close()
        End If

        ' Shutdown can throw when the peer is already gone; that is ignored so Close and
        ' CloseSender still run.
        Try
            websocket.socket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        websocket.socket.Close()


        websocket.CloseSender()


        RaiseEvent Status2(websocket)
    End Sub

    ''' <summary>
    ''' Zero bytes means the peer closed, and a negative ParseMessage result ends the session.
    ''' Otherwise the read is re-armed on the same buffer, so one connection's reads run one after
    ''' another.
    ''' </summary>
    Private Sub receivecallback(ByVal ar As IAsyncResult)
        Dim websocket As StateWebSocket = CType(ar.AsyncState, StateWebSocket)

        Dim nrRead As Integer

        Try
            nrRead = websocket.socket.EndReceive(ar)
        Catch ex As Exception
            CloseSocket(websocket, False)
            Return
        End Try

        If nrRead > 0 Then
            If websocket.ParseMessage(nrRead) < 0 Then
                CloseSocket(websocket, False)
                Return
            End If
        Else
            'reading 0 bytes means error
            CloseSocket(websocket, False)
            Return
        End If

        Try
            websocket.socket.BeginReceive(websocket.receivedata, 0, websocket.MAXRECEIVE, SocketFlags.None, AddressOf receivecallback, websocket)
        Catch ex As Exception
            CloseSocket(websocket, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same cycle as receivecallback, for encrypted sessions reading through the SslStream.
    ''' </summary>
    Private Sub readcallback(ByVal ar As IAsyncResult)
        Dim websocket As StateWebSocket = CType(ar.AsyncState, StateWebSocket)

        Dim nrRead As Integer

        Try
            nrRead = websocket.sslstream.EndRead(ar)
        Catch ex As Exception
            CloseSocket(websocket, False)
            Return
        End Try

        If nrRead > 0 Then
            If websocket.ParseMessage(nrRead) < 0 Then
                CloseSocket(websocket, False)
                Return
            End If
        Else
            'reading 0 bytes means error
            CloseSocket(websocket, False)
            Return
        End If

        Try
            websocket.sslstream.BeginRead(websocket.receivedata, 0, belnotec.StateWebSocket.MAXRECEIVE, AddressOf readcallback, websocket)
        Catch ex As Exception
            CloseSocket(websocket, False)
        End Try
    End Sub

    ''' <summary>
    ''' Send errors are swallowed here, leaving a broken connection to be noticed by the read
    ''' callbacks or the keepalive check.
    ''' </summary>
    Private Sub sendhttphandshake(ByVal websocket As StateWebSocket)
        Dim responsestring As String = "HTTP/1.1 101 Switching Protocols" & vbCrLf & _
                                        "Upgrade: websocket" & vbCrLf & _
                                        "Connection: Upgrade" & vbCrLf & _
                                        "Sec-WebSocket-Accept: " & getacceptvalue(websocket) & vbCrLf & _
                                        vbCrLf
        websocket.responsedata = ASCIIEncoding.ASCII.GetBytes(responsestring)

        If websocket.isencrypted = False Then
            Try
                websocket.socket.BeginSend(websocket.responsedata, 0, websocket.responsedata.Length, SocketFlags.None, AddressOf sendcallback, websocket)
            Catch ex As Exception
            End Try
        Else
            Try
                websocket.sslstream.BeginWrite(websocket.responsedata, 0, websocket.responsedata.Length, AddressOf writecallback, websocket)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' BeginSend may complete with fewer bytes than asked, so responsedatasent accumulates and the
    ''' remainder is resent from that offset; Status1 is raised only once all bytes are out, and
    ''' never after a failure.
    ''' </summary>
    Private Sub sendcallback(ByVal ar As IAsyncResult)
        Dim websocket As StateWebSocket = CType(ar.AsyncState, StateWebSocket)

        Try
            websocket.responsedatasent += websocket.socket.EndSend(ar)
        Catch ex As Exception
            Return
        End Try

        If websocket.responsedatasent < websocket.responsedata.Length Then
            Try
                websocket.socket.BeginSend(websocket.responsedata, websocket.responsedatasent, websocket.responsedata.Length - websocket.responsedatasent, SocketFlags.None, AddressOf sendcallback, websocket)
            Catch ex As Exception
            End Try
        Else
            RaiseEvent Status1(websocket)
        End If
    End Sub

    ''' <summary>
    ''' EndWrite on the SslStream finishes the whole buffer, so the sent count is set to the full
    ''' length in one step.
    ''' </summary>
    Private Sub writecallback(ByVal ar As IAsyncResult)
        Dim websocket As StateWebSocket = CType(ar.AsyncState, StateWebSocket)

        Try
            websocket.sslstream.EndWrite(ar)
        Catch ex As Exception
            Return
        End Try

        websocket.responsedatasent = websocket.responsedata.Length

        RaiseEvent Status1(websocket)
    End Sub

    ''' <summary>
    ''' Follows the WebSocket handshake rule: Base64 of the SHA-1 of the client's key joined with
    ''' the fixed protocol GUID; a client rejects the upgrade if this differs.
    ''' </summary>
    Private Function getacceptvalue(ByVal websocket As StateWebSocket) As String
        Dim sha As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim key As String = websocket.secwebsocketkey & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"
        Dim bytekey() As Byte = System.Text.Encoding.ASCII.GetBytes(key)
        Dim acceptvalue As String
        acceptvalue = System.Convert.ToBase64String(sha.ComputeHash(bytekey))

        sha.Clear()

        Return acceptvalue
    End Function

    ''' <summary>
    ''' Messages without both markers are ignored. Splitting on &lt;|&gt; happens before unescaping,
    ''' so an escaped delimiter stays inside its value:
    ''' "&lt;web&gt;nortevio&lt;|&gt;observer&lt;|&gt;login&lt;|&gt;a&lt;webesc&gt;|&gt;b&lt;/web&gt;"
    ''' gives {"nortevio","observer","login","a&lt;|&gt;b"}.
    ''' </summary>
    Private Sub websockettextmessagehandler(ByVal websocket As StateWebSocket, ByVal message As String)
        ' Text from any service whose enum value is above ATEASWEBSOCKETSERVICE is dropped here.
        If websocket.service > WEBSOCKETSERVICE.ATEASWEBSOCKETSERVICE Then
            Return
        End If

        If message.StartsWith(ACPFIRSTMARKER, StringComparison.Ordinal) AndAlso message.EndsWith(ACPLASTMARKER, StringComparison.Ordinal) Then
            message = message.Substring(ACPFIRSTMARKER.Length, message.Length - ACPFIRSTMARKER.Length - ACPLASTMARKER.Length)

            Dim values() As String = message.Split({ACPDELIMITER}, StringSplitOptions.None)
            For i As Integer = 0 To values.Length - 1
                values(i) = unescapevalue(values(i))
            Next

            ' Fewer than three values or a wrong header drops the message without closing.
            If values.Length < 3 OrElse values(0) <> "nortevio" OrElse values(1) <> "observer" Then
                Return
            End If

            ' Pings always pass; any other command must match expectedcommand when one is set, or
            ' the session is marked for closing and Command is not raised.
            If websocket.expectedcommand <> "" AndAlso values(2) <> "ping" AndAlso websocket.expectedcommand <> values(2) Then
                websocket.closeconnection = True
            End If

            If websocket.closeconnection = False Then
                RaiseEvent Command(websocket, values)
            End If

            ' Checked again after the event, so a Command handler that sets closeconnection gets
            ' the connection closed with a close frame.
            If websocket.closeconnection Then
                CloseSocket(websocket, True)
            End If
        End If
    End Sub

    Private Sub websocketbinarymessagehandler(ByVal websocket As StateWebSocket, ByVal message() As Byte)
    End Sub

    ''' <summary>
    ''' Pings are answered with pongs, pongs refresh the timestamp read by keepalivetimercallback,
    ''' and a client close frame is answered with a close before teardown.
    ''' </summary>
    Private Sub websocketcontrolmessagehandler(ByVal websocket As StateWebSocket, ByVal opcode As WEBSOCKETOPCODE)
        Select Case opcode
            Case WEBSOCKETOPCODE.WEBSOCKETOPCODEPING
                websocket.SendControlMessage(WEBSOCKETOPCODE.WEBSOCKETOPCODEPONG)
            Case WEBSOCKETOPCODE.WEBSOCKETOPCODEPONG
                websocket.keepalivetickcount = GetTickCount64()
            Case WEBSOCKETOPCODE.WEBSOCKETOPCODECLOSE
                CloseSocket(websocket, True)
        End Select
    End Sub

    ''' <summary>
    ''' Runs every 30 seconds: sends a ping, then closes the session if the last pong is more than
    ''' 70000 ms old.
    ''' </summary>
    Private Sub keepalivetimercallback(ByVal state As Object)
        Dim websocket As StateWebSocket = CType(state, StateWebSocket)
        websocket.SendControlMessage(WEBSOCKETOPCODE.WEBSOCKETOPCODEPING)

        Dim lastpong As ULong = websocket.keepalivetickcount
        Dim now As ULong = GetTickCount64()

        ' A session that never ponged gets three grace ticks with an age of zero. On the fourth
        ' tick lastpong stays 0, so delta is the whole system uptime and the session closes about
        ' 120 s after connecting.
        If lastpong = 0 AndAlso websocket.keepalivezerocount < 3 Then
            lastpong = now
            websocket.keepalivezerocount += 1
        End If

        Dim delta As ULong
        ' Guards the unsigned subtraction, which would overflow if lastpong were later than now.
        If now >= lastpong Then
            delta = now - lastpong
        Else
            delta = 0
        End If

        If delta > 70000 Then
            CloseSocket(websocket, True)
        End If
    End Sub

    ''' <summary>
    ''' Existing "&lt;webesc" text first becomes "&lt;webesc2&gt;", then the "&lt;" opening each
    ''' marker or delimiter becomes "&lt;webesc&gt;". Example: "a&lt;|&gt;b" becomes
    ''' "a&lt;webesc&gt;|&gt;b".
    ''' </summary>
    Private Function escapevalue(ByVal value As String) As String
        If value = "" Then
            Return ""
        Else
            Return StringHelper.SafeReplace( _
                    StringHelper.SafeReplace( _
                        StringHelper.SafeReplace( _
                                StringHelper.SafeReplace(value, "<webesc", ACPESCAPE2, False, False),
                        ACPFIRSTMARKER, ACPESCAPE & "web>", False, False),
                    ACPLASTMARKER, ACPESCAPE & "/web>", False, False),
                ACPDELIMITER, ACPESCAPE & "|>", False, False)
        End If
    End Function

    ''' <summary>
    ''' "&lt;webesc&gt;" must be replaced before "&lt;webesc2&gt;": a literal "&lt;webesc&gt;" was
    ''' escaped to "&lt;webesc2&gt;&gt;", which the first step leaves alone and the second turns
    ''' back into "&lt;webesc&gt;"; in the other order it would end up as "&lt;".
    ''' </summary>
    Private Function unescapevalue(ByVal value As String) As String
        Return StringHelper.SafeReplace(StringHelper.SafeReplace(value, ACPESCAPE, "<", False, False), ACPESCAPE2, "<webesc", False, False)
    End Function
End Class
