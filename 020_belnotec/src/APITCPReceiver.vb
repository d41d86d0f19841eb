' Accepts TCP clients, checks each client's address through an event, and turns the bracketed text
' commands and JSON objects that clients send into typed events. Open binds the listener and
' starts an accept loop; acceptcallback places each client in a fixed table of slots and starts
' receivecallback, which re-arms itself after every chunk. When the receiver was opened two-way,
' received text goes to parsetextdata, then to parseateasmessage or parsejsonmessage, and then to
' the administrator or server command handler chosen by the context given to the constructor.
' SendAll and a per-connection keepalive timer write outbound bytes. closecore retires connections
' exactly once and marks their slot for reuse.
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports solrenor

Public Class APITCPReceiver

    ''' <summary>
    ''' A handler sets allow to True to accept the client. If no handler is attached, allow stays
    ''' False and every client is rejected.
    ''' </summary>
    Public Event IPFilter(ByVal address As String, ByRef allow As Boolean)
    Public Event APIAdministratorEvent(ByVal status As String, ByVal objectid As String, ByVal elementid As String)
    Public Event APIAdministratorVideoWall(ByVal monitor As String, ByVal submonitor As String, ByVal serverid As String, ByVal deviceid As String, ByVal wallid As String, ByVal meta As String)
    Public Event APIServerEvent(ByVal status As Integer, ByVal deviceid As Short, ByVal eventcode As String, ByVal eventdata As String)
    Public Event APIServerMeta(ByVal deviceid As Short, ByVal time As Long, ByVal eventcode As String, ByVal metadata As String)
    Public Event APIJsonObject(ByVal json As String)

    ''' <summary>
    ''' Holds the partial message for one connection between receives, so a command split across
    ''' several TCP chunks is still put back together.
    ''' </summary>
    Private Class TextReadState

        Public readtype As READTYPE
        ''' <summary>
        ''' Current bracket or brace nesting depth. The message ends when this returns to 0.
        ''' </summary>
        Public readopen As Integer
        Public readdata As StringBuilder

        Public Sub New()
            readdata = New StringBuilder()
        End Sub
        Public Sub Reset()
            readtype = READTYPE.NONE
            readopen = 0
            readdata.Clear()
        End Sub

    End Class

    Private Enum READTYPE
        NONE
        NORTEVIO
        JSON
    End Enum

    Private Class TCPState

        Const MAXQUEUESIZE As Integer = 64

        ''' <summary>
        ''' Slot position of this connection in tcpstates.
        ''' </summary>
        Public index As Integer
        Public mainsocket As Socket
        Public mainsender As BaseSocketSender
        ''' <summary>
        ''' Each receive fills at most these 1024 bytes, so longer messages arrive over several
        ''' callbacks.
        ''' </summary>
        Public buffer As Byte()
        ''' <summary>
        ''' Switched from 0 to 1 with Interlocked in closecore, so cleanup runs once even when a
        ''' failed receive and Close race.
        ''' </summary>
        Public closecounter As Integer
        Public keepalivetimer As System.Threading.Timer
        ''' <summary>
        ''' Set once the connection is closed. getfreestateindex then reuses the slot, and SendAll
        ''' and Close skip it.
        ''' </summary>
        Public reuseflag As Boolean
        Public readstate As TextReadState
        ''' <summary>
        ''' A decoder kept per connection carries partial multi-byte characters from one chunk to
        ''' the next, so a character split between receives still decodes correctly.
        ''' </summary>
        Public decoder As Decoder

        Public Sub New()
            buffer = New Byte(1024 - 1) {}
            readstate = New TextReadState()
        End Sub

        Public Sub AsyncSendData(ByVal data As Byte())

            ' Hands the bytes to BaseSocketSender together with MAXQUEUESIZE. The send is
            ' asynchronous, so this call does not wait for delivery.
            mainsender.SendAsync(data, data.Length, MAXQUEUESIZE, 0, 0)

        End Sub

        ''' <summary>
        ''' Timer callback that sends a single zero byte to keep the connection active.
        ''' </summary>
        Public Sub KeepAlive(ByVal state As Object)

            Dim data(0 To 0) As Byte

            AsyncSendData(data)

        End Sub

    End Class

    Private Const CONNECTIONSPENDING As Integer = 50
    Private Const MAXCONNECTIONS As Integer = 400
    Private Const KEEPALIVEINTERVAL As Integer = 60000
    ''' <summary>
    ''' Character limit for a buffered message. It is checked once at the start of each received
    ''' chunk.
    ''' </summary>
    Private Const MAXSIZE As Integer = 6 * 1024
    Private Const MAXCODELENGTH As Integer = 20

    ''' <summary>
    ''' FILETIME values, in 100-nanosecond intervals since 1601 UTC, for the start of the years 2000
    ''' and 3000. They bound absolute META timestamps.
    ''' </summary>
    Private MINABSOLUTETIMESTAMP As Long = New DateTime(2000, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()
    Private MAXABSOLUTETIMESTAMP As Long = New DateTime(3000, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()
    ''' <summary>
    ''' Thirty days in milliseconds, 30 × 86,400,000 = 2,592,000,000. This is the largest relative
    ''' META time offset accepted.
    ''' </summary>
    Private MAXTIMEOFFSET As Long = CLng(New TimeSpan(30, 0, 0, 0).TotalMilliseconds)

    Private apicontext As APISERVERCONTEXT
    Private apiport As Integer
    Private apicodepage As Integer
    Private apitwoway As Boolean
    Private eventencoding As Encoding
    Private listener As Socket
    ''' <summary>
    ''' Fixed table of connection slots. When all 400 are live, new clients are closed at once.
    ''' </summary>
    Private tcpstates(0 To MAXCONNECTIONS - 1) As TCPState

    Public Sub New(ByVal context As APISERVERCONTEXT)

        apicontext = context

    End Sub

    ''' <summary>
    ''' Returns -1 if binding or listening fails and 0 otherwise. Accepting starts on a thread pool
    ''' thread, so Open returns before any client connects.
    ''' </summary>
    Public Function Open(ByVal port As Integer, ByVal codepage As Integer, ByVal twoway As Boolean) As Integer

        apiport = port
        apicodepage = codepage
        apitwoway = twoway
        Try
            ' An unknown or invalid code page falls back to UTF-8 instead of failing Open.
            eventencoding = Encoding.GetEncoding(codepage)
        Catch ex As Exception
            eventencoding = Encoding.UTF8
        End Try
        ' IPv4 only, listening on every local address.
        listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            listener.Bind(New IPEndPoint(IPAddress.Any, port))
            listener.Listen(CONNECTIONSPENDING)
        Catch ex As Exception
            Return -1
        End Try
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf opencore), Nothing)

        Return 0

    End Function

    Public Sub Close()

        ' Closing the listener ends the accept loop, because the next EndAccept or BeginAccept
        ' call throws and is swallowed.
        listener.Close()
        For tcpindex = 0 To MAXCONNECTIONS - 1
            If tcpstates(tcpindex) IsNot Nothing AndAlso tcpstates(tcpindex).reuseflag = False Then
                closecore(tcpstates(tcpindex))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Encodes the text once with the configured code page and queues the same bytes to every live
    ''' connection.
    ''' </summary>
    Public Sub SendAll(ByVal textdata As String)

        Dim data As Byte() = eventencoding.GetBytes(textdata)

        For tcpindex = 0 To MAXCONNECTIONS - 1
            If tcpstates(tcpindex) IsNot Nothing AndAlso tcpstates(tcpindex).reuseflag = False Then
                tcpstates(tcpindex).AsyncSendData(data)
            End If
        Next

    End Sub

    Private Sub opencore(ByVal state As Object)

        Try
            listener.BeginAccept(New AsyncCallback(AddressOf acceptcallback), listener)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub acceptcallback(ByVal ar As IAsyncResult)

        Dim mainsocket As Socket

        Try
            mainsocket = listener.EndAccept(ar)
        Catch ex As Exception
            mainsocket = Nothing
        End Try
        If mainsocket IsNot Nothing Then
            Dim tcpindex As Integer = getfreestateindex()
            If tcpindex = -1 Then
                mainsocket.Close()
            Else
                Dim state As New TCPState() With _
                {.index = tcpindex, _
                 .mainsocket = mainsocket, _
                 .mainsender = New BaseSocketSender(mainsocket, SocketType.Stream), _
                 .decoder = eventencoding.GetDecoder()}
                ' The first keepalive fires 60 seconds after accept and then repeats every 60
                ' seconds until closecore stops the timer.
                state.keepalivetimer = New System.Threading.Timer(AddressOf state.KeepAlive, Nothing, KEEPALIVEINTERVAL, KEEPALIVEINTERVAL)
                Dim allow As Boolean
                Dim iptext As String
                Dim scopeid As Integer
                Try
                    iptext = CType(mainsocket.RemoteEndPoint, IPEndPoint).Address.ToString()
                Catch ex As Exception
                    closecore(state)
                    GoTo acceptagain
                End Try
                ' Removes any "%" scope suffix before filtering, e.g. "fe80::1%3" becomes
                ' "fe80::1".
                scopeid = iptext.IndexOf("%"c)
                If scopeid > -1 Then
                    iptext = iptext.Substring(0, scopeid)
                End If
                RaiseEvent IPFilter(iptext, allow)
                If allow = False Then
                    closecore(state)
                    GoTo acceptagain
                End If
                Try
                    mainsocket.BeginReceive(state.buffer, 0, state.buffer.Length, SocketFlags.None, New AsyncCallback(AddressOf receivecallback), state)
                Catch ex As Exception
                    closecore(state)
                    GoTo acceptagain
                End Try
                ' The slot is filled only after the client passes the filter and receiving has
                ' started. Rejected clients never occupy a slot.
                tcpstates(tcpindex) = state
            End If
        End If

' Every path, whether accepted, rejected or failed, re-arms the accept so the listener keeps
' taking clients.
acceptagain:

        Try
            listener.BeginAccept(New AsyncCallback(AddressOf acceptcallback), listener)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub receivecallback(ByVal ar As IAsyncResult)

        Dim state As TCPState = ar.AsyncState
        Dim readlength As Integer

        Try
            readlength = state.mainsocket.EndReceive(ar)
        Catch ex As Exception
            closecore(state)
            Exit Sub
        End Try
        ' Zero bytes means the remote side closed the connection gracefully.
        If readlength = 0 Then
            closecore(state)
            Exit Sub
        End If
        ' In one-way mode received data is discarded, but receiving continues so a disconnect is
        ' still detected.
        If apitwoway = True Then
            ' GetCharCount is called before GetChars so the array fits exactly the characters this
            ' chunk completes. Bytes of an unfinished character stay inside the decoder.
            Dim chars As Char() = New Char(state.decoder.GetCharCount(state.buffer, 0, readlength) - 1) {}
            Dim result As String = New String(chars, 0, state.decoder.GetChars(state.buffer, 0, readlength, chars, 0))
            parsetextdata(state.readstate, result)
        End If
        Try
            state.mainsocket.BeginReceive(state.buffer, 0, state.buffer.Length, SocketFlags.None, New AsyncCallback(AddressOf receivecallback), state)
        Catch ex As Exception
            closecore(state)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first slot that is empty or was released by closecore, or -1 when all 400 are in
    ''' use.
    ''' </summary>
    Private Function getfreestateindex() As Integer

        For tcpindex As Integer = 0 To MAXCONNECTIONS - 1
            If tcpstates(tcpindex) Is Nothing Then
                Return tcpindex
            Else
                If tcpstates(tcpindex).reuseflag = True Then
                    Return tcpindex
                End If
            End If
        Next
        Return -1

    End Function

    Private Sub closecore(ByVal state As TCPState)

        ' Only the first caller swaps 0 to 1 and continues. Later callers see 1 and return.
        If Interlocked.CompareExchange(state.closecounter, 1, 0) = 1 Then
            Exit Sub
        End If
        Try
            ' Shutdown can throw on a socket that is already disconnected. Closing still proceeds.
            state.mainsocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception

        End Try
        state.mainsocket.Close()
        state.mainsender.Close()
        state.keepalivetimer.Change(Timeout.Infinite, Timeout.Infinite)
        state.keepalivetimer.Dispose()
        state.reuseflag = True

    End Sub

    ''' <summary>
    ''' Scans character by character, so several messages in one chunk, or one message split over
    ''' several chunks, are handled alike. Text outside a message is skipped. For example,
    ''' "xx[NORTEVIO [a] b]" ignores "xx", tracks depth 1, 2, 1, 0 and dispatches "[NORTEVIO [a]
    ''' b]".
    ''' </summary>
    Private Sub parsetextdata(ByVal state As TextReadState, ByVal newdata As String)

        ' If the buffered partial message has grown past MAXSIZE, it is dropped and this whole
        ' chunk is ignored.
        If state.readdata.Length > MAXSIZE Then
            state.Reset()
            Exit Sub
        End If
        For stringindex = 0 To newdata.Length() - 1
            Select Case state.readtype
                Case READTYPE.NONE
                    Select Case newdata(stringindex)
                        Case "["c
                            ' Only "[" and "]" change the depth here. Braces inside a bracketed
                            ' message are treated as plain text.
                            state.readtype = READTYPE.NORTEVIO
                            state.readopen = 1
                            state.readdata.Append(newdata(stringindex))
                        Case "{"c
                            ' Only "{" and "}" change the depth here. Brackets inside a JSON
                            ' object are treated as plain text.
                            state.readtype = READTYPE.JSON
                            state.readopen = 1
                            state.readdata.Append(newdata(stringindex))
                    End Select
                Case READTYPE.NORTEVIO
                    state.readdata.Append(newdata(stringindex))
                    Select Case newdata(stringindex)
                        Case "["c
                            state.readopen += 1
                        Case "]"c
                            state.readopen -= 1
                            If state.readopen = 0 Then
                                parseateasmessage(state.readdata.ToString())
                                state.Reset()
                            End If
                    End Select
                Case READTYPE.JSON
                    state.readdata.Append(newdata(stringindex))
                    Select Case newdata(stringindex)
                        Case "{"c
                            state.readopen += 1
                        Case "}"c
                            state.readopen -= 1
                            If state.readopen = 0 Then
                                parsejsonmessage(state.readdata.ToString())
                                state.Reset()
                            End If
                    End Select
            End Select
        Next

    End Sub

    Private Sub parseateasmessage(ByVal message As String)

        Dim values As String()

        ' Strips the outer brackets, e.g. "[NORTEVIO EVENT START 5 DOOR open]" becomes "NORTEVIO EVENT
        ' START 5 DOOR open".
        message = message.Substring(1, message.Length() - 2).Trim()
        ' An empty message such as "[ ]" is ignored.
        If message = "" Then
            Exit Sub
        End If
        values = message.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If values.Length < 2 Then
            Exit Sub
        End If
        ' The first token must be NORTEVIO, in any letter case. The second token picks the
        ' command.
        If values(0).ToUpperInvariant() <> "NORTEVIO" Then
            Exit Sub
        End If
        ' Contexts other than ADMINISTRATOR and SERVER ignore all bracketed commands.
        Select Case apicontext
            Case APISERVERCONTEXT.ADMINISTRATOR
                administratorapicommand(values)
            Case APISERVERCONTEXT.SERVER
                serverapicommand(values)
        End Select

    End Sub

    Private Sub parsejsonmessage(ByVal message As String)

        ' Drops objects of fewer than three characters, such as "{}". The JSON text is passed on
        ' without being parsed here.
        If message.Length() < 3 Then
            Exit Sub
        End If
        RaiseEvent APIJsonObject(message)

    End Sub

    Private Sub administratorapicommand(ByVal values As String())

        Select Case values(1).ToUpperInvariant()
            Case "EVENT"
                ' Exactly five tokens: NORTEVIO EVENT status objectid elementid.
                If UBound(values) = 4 Then
                    RaiseEvent APIAdministratorEvent(values(2), values(3), values(4))
                End If
            Case "VIDEOWALL"
                ' Accepts 5 to 8 tokens. With 6 tokens, e.g. "NORTEVIO VIDEOWALL 2 3 7 15",
                ' submonitor is 3, server 7, device 15, and wall and meta default to 1 and 0.
                If UBound(values) >= 4 AndAlso UBound(values) <= 7 Then
                    Dim monitor As String = values(2)
                    Dim submonitor As String
                    Dim serverid As String
                    Dim deviceid As String
                    Dim wallid As String
                    Dim meta As String
                    ' With five tokens there is no submonitor, e.g. "NORTEVIO VIDEOWALL 2 7 15" gives
                    ' monitor 2, submonitor 0, server 7, device 15, wall 1, meta 0.
                    If UBound(values) = 4 Then
                        submonitor = "0"
                        serverid = values(3)
                        deviceid = values(4)
                        wallid = "1"
                        meta = "0"
                    Else
                        submonitor = values(3)
                        serverid = values(4)
                        deviceid = values(5)
                        wallid = "1"
                        meta = "0"
                        If UBound(values) >= 6 Then
                            wallid = values(6)
                        End If
                        If UBound(values) >= 7 Then
                            meta = values(7)
                        End If
                    End If
                    RaiseEvent APIAdministratorVideoWall(monitor, submonitor, serverid, deviceid, wallid, meta)
                End If
        End Select

    End Sub

    Private Sub serverapicommand(ByVal values As String())

        Select Case values(1).ToUpperInvariant()
            Case "EVENT"
                ' Needs at least 5 tokens. Tokens after the fifth are joined with single spaces as
                ' data, e.g. "NORTEVIO EVENT start 5 door open now" gives action 1, device 5, code
                ' "DOOR" and data "open now".
                If UBound(values) >= 4 Then
                    Dim data As String = ""
                    For valueindex = 5 To values.Length() - 1
                        data += values(valueindex) + " "
                    Next
                    data = data.TrimEnd()
                    ' Only START (action 1) and STOP (action 0) are accepted, in any letter case.
                    If values(2).ToUpperInvariant() <> "START" AndAlso values(2).ToUpperInvariant() <> "STOP" Then
                        Exit Sub
                    End If
                    Dim action As Integer = If(values(2).ToUpperInvariant() = "START", 1, 0)
                    Dim deviceid As Short
                    Dim code As String
                    ' The device must pass CommonShared.ParseValue, be nonzero and be at most 999.
                    ' The code is limited to 20 characters.
                    If CommonShared.ParseValue(values(3), deviceid) = False OrElse deviceid = 0 OrElse deviceid > 999 OrElse values(4).Length() > MAXCODELENGTH Then
                        Exit Sub
                    End If
                    code = values(4).ToUpperInvariant()
                    ' Data longer than 1000 characters is cut to its first 1000.
                    If data.Length() > 1000 Then
                        data = data.Substring(0, 1000)
                    End If
                    RaiseEvent APIServerEvent(action, deviceid, code, data)
                End If
            Case "META"
                ' Layout is NORTEVIO META device time code data…, where data is optional, as for
                ' EVENT.
                If UBound(values) >= 4 Then
                    Dim data As String = ""
                    For valueindex = 5 To values.Length() - 1
                        data += values(valueindex) + " "
                    Next
                    data = data.TrimEnd()
                    Dim deviceid As Short
                    Dim absolute As Boolean
                    Dim time As Long
                    Dim code As String
                    If CommonShared.ParseValue(values(2), deviceid) = False OrElse deviceid = 0 OrElse deviceid > 999 Then
                        Exit Sub
                    End If
                    ' A leading "-" marks the time as a relative offset. A lone "-" is rejected.
                    If values(3).StartsWith("-") Then
                        absolute = True
                        values(3) = values(3).Substring(1)
                        If values(3).Length() = 0 Then
                            Exit Sub
                        End If
                    End If
                    If CommonShared.ParseValue(values(3), time) = False Then
                        Exit Sub
                    End If
                    ' A time of 0 is always treated as a relative offset, giving an offset of 0.
                    If time = 0 Then
                        absolute = True
                    End If
                    ' Without "-", the time must be a FILETIME between the years 2000 and 3000.
                    ' For example, 5000 is far below the minimum and is rejected.
                    If absolute = False Then
                        If time < MINABSOLUTETIMESTAMP Then
                            Exit Sub
                        End If
                        If time > MAXABSOLUTETIMESTAMP Then
                            Exit Sub
                        End If
                    Else
                        ' Offsets up to 2,592,000,000 are kept and negated, so "-5000" reaches the
                        ' event as -5000. A negative time therefore means relative and a positive
                        ' one absolute.
                        If time > MAXTIMEOFFSET Then
                            Exit Sub
                        End If
                        time = -time
                    End If
                    If values(4).Length > MAXCODELENGTH Then
                        Exit Sub
                    End If
                    code = values(4).ToUpperInvariant()
                    If data.Length() > 1000 Then
                        data = data.Substring(0, 1000)
                    End If
                    RaiseEvent APIServerMeta(deviceid, time, code, data)
                End If
        End Select

    End Sub

End Class
