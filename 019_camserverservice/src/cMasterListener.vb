Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports solrenor

''' <summary>
''' Listener of the client command link (SERVERPORT). Each accepted socket must first send the
''' 16-byte opening frame of BaseCommander:
''' - a command link (kind 1) whose value is the protocol number given here is verified and
'''   raised as VerifiedConnection; the receiver hands it to a BaseCommander;
''' - a function request (kind 3) carries one command line (BaseCommander.EncodeCommand with the
'''   key and IV given here) holding session id, function code and parameters; it is raised as
'''   FunctionExecute and the socket is closed;
''' - a media request (kind 0, value 0: the 16 zero bytes of a media receiver) is followed by
'''   its connection group byte; it is raised as MediaConnection and the socket kept;
''' anything else, or no frame within ten seconds, closes the socket.
''' CloudConnect dials a relay instead, sends it a command-link frame carrying the relay id and
''' then verifies the socket like an accepted one.
''' </summary>
Public Class cMasterListener

    Public Event VerifiedConnection(ByVal sender As cMasterListener, ByVal socket As Socket)
    Public Event FunctionExecute(ByVal sender As Object, ByVal e As FunctionEventArgs)
    Public Event MediaConnection(ByVal sender As cMasterListener, ByVal socket As Socket, ByVal group As Integer)

    Private Const VERIFYTIMEOUT As Integer = 10000
    Private Const READSIZE As Integer = 4096

    Private Class VerifyState
        Public socket As Socket
        Public frame(BaseCommander.OPENINGFRAMESIZE - 1) As Byte
        Public framecount As Integer
        Public kind As Byte
        Public readdata(READSIZE - 1) As Byte
        Public line As New MemoryStream
        Public timeout As Timer
        Public finished As Integer
    End Class

    Private ReadOnly linkprotocol As Integer
    Private ReadOnly linkkey() As Byte
    Private ReadOnly linkiv() As Byte
    Private listensocket As Socket
    Private closed As Boolean

    Public Sub New(ByVal protocol As Integer, ByVal key() As Byte, ByVal iv() As Byte)

        linkprotocol = protocol
        linkkey = key
        linkiv = iv

    End Sub

    ''' <summary>
    ''' Listens on port of every address (IPv6 and IPv4, or IPv4 alone). False when the port
    ''' cannot be bound.
    ''' </summary>
    Public Function Open(ByVal port As Integer) As Boolean

        Dim socket As Socket = SocketHelper.CreateSocket(True, ProtocolType.Tcp)

        Try
            If socket.AddressFamily = AddressFamily.InterNetworkV6 Then
                socket.Bind(New IPEndPoint(IPAddress.IPv6Any, port))
            Else
                socket.Bind(New IPEndPoint(IPAddress.Any, port))
            End If
            socket.Listen(100)
        Catch ex As Exception
            socket.Close()
            Return False
        End Try

        listensocket = socket
        acceptnext()
        Return True

    End Function

    Public Sub Close()

        closed = True
        If listensocket IsNot Nothing Then
            listensocket.Close()
            listensocket = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Opens the reverse connection to the relay at name:port for the relay connection id.
    ''' </summary>
    Public Sub CloudConnect(ByVal name As String, ByVal port As Integer, ByVal id As Long)

        ThreadPool.QueueUserWorkItem(Sub()
                                         Dim socket As Socket = Nothing
                                         Try
                                             Dim target As IPAddress = Nothing
                                             If Not IPAddress.TryParse(name, target) Then target = Dns.GetHostAddresses(name)(0)
                                             socket = New Socket(target.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                                             socket.Connect(New IPEndPoint(target, port))
                                             Dim frame() As Byte = BaseCommander.CreateOpeningFrame(BaseCommander.LINKCOMMAND, id)
                                             socket.Send(frame, 0, frame.Length, SocketFlags.None)
                                         Catch ex As Exception
                                             If socket IsNot Nothing Then socket.Close()
                                             Return
                                         End Try
                                         verify(socket)
                                     End Sub)

    End Sub

    Private Sub acceptnext()

        Dim socket As Socket = listensocket
        If closed OrElse socket Is Nothing Then Return

        Try
            socket.BeginAccept(AddressOf acceptcallback, socket)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub acceptcallback(ByVal ar As IAsyncResult)

        Dim accepted As Socket = Nothing

        Try
            accepted = CType(ar.AsyncState, Socket).EndAccept(ar)
        Catch ex As Exception
            accepted = Nothing
        End Try

        If closed Then
            If accepted IsNot Nothing Then accepted.Close()
            Return
        End If

        acceptnext()
        If accepted IsNot Nothing Then verify(accepted)

    End Sub

    Private Sub verify(ByVal socket As Socket)

        Dim state As New VerifyState With {.socket = socket}
        state.timeout = New Timer(Sub() finish(state, False), Nothing, VERIFYTIMEOUT, Timeout.Infinite)
        receivenext(state)

    End Sub

    Private Sub receivenext(ByVal state As VerifyState)

        Try
            If state.framecount < BaseCommander.OPENINGFRAMESIZE Then
                state.socket.BeginReceive(state.frame, state.framecount, BaseCommander.OPENINGFRAMESIZE - state.framecount, SocketFlags.None, AddressOf receivecallback, state)
            Else
                state.socket.BeginReceive(state.readdata, 0, If(state.kind = 0, 1, READSIZE), SocketFlags.None, AddressOf receivecallback, state)
            End If
        Catch ex As Exception
            finish(state, False)
        End Try

    End Sub

    Private Sub receivecallback(ByVal ar As IAsyncResult)

        Dim state As VerifyState = CType(ar.AsyncState, VerifyState)
        Dim size As Integer

        Try
            size = state.socket.EndReceive(ar)
        Catch ex As Exception
            size = 0
        End Try

        If size <= 0 Then
            finish(state, False)
            Return
        End If

        If state.framecount < BaseCommander.OPENINGFRAMESIZE Then
            state.framecount += size
            If state.framecount < BaseCommander.OPENINGFRAMESIZE Then
                receivenext(state)
                Return
            End If
            Dim value As Long
            If Not BaseCommander.ReadOpeningFrame(state.frame, state.kind, value) Then
                finish(state, False)
            ElseIf state.kind = BaseCommander.LINKCOMMAND AndAlso value = linkprotocol Then
                finish(state, True)
            ElseIf state.kind = BaseCommander.LINKFUNCTION OrElse (state.kind = 0 AndAlso value = 0) Then
                receivenext(state)
            Else
                finish(state, False)
            End If
            Return
        End If

        If state.kind = 0 Then
            If Interlocked.Exchange(state.finished, 1) <> 0 Then Return
            state.timeout.Dispose()
            RaiseEvent MediaConnection(Me, state.socket, state.readdata(0))
            Return
        End If

        ' A function request: one line, then the socket is closed.
        Dim lineend As Integer = Array.IndexOf(state.readdata, CByte(10), 0, size)
        If lineend < 0 Then
            state.line.Write(state.readdata, 0, size)
            receivenext(state)
            Return
        End If
        state.line.Write(state.readdata, 0, lineend)

        Dim values() As String = BaseCommander.DecodeCommand(Encoding.ASCII.GetString(state.line.ToArray).TrimEnd(ChrW(13)), linkkey, linkiv)
        finish(state, False)

        If values Is Nothing OrElse values.Length < BaseCommander.HEADERFIELDS + 3 Then Return
        Dim convertok As Boolean = True
        Dim sessionid As Integer = Converter.ToInteger(values(2), convertok)
        Dim functioncode As Integer = Converter.ToInteger(values(3), convertok)
        If Not convertok Then Return
        RaiseEvent FunctionExecute(Me, New FunctionEventArgs(sessionid, functioncode, values(4)))

    End Sub

    ''' <summary>
    ''' Ends the verification once: a verified command link is raised, anything else closed.
    ''' </summary>
    Private Sub finish(ByVal state As VerifyState, ByVal verified As Boolean)

        If Interlocked.Exchange(state.finished, 1) <> 0 Then Return
        state.timeout.Dispose()

        If verified AndAlso Not closed Then
            RaiseEvent VerifiedConnection(Me, state.socket)
        Else
            state.socket.Close()
        End If

    End Sub

End Class
