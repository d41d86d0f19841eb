' Accepts TCP connections on a local port and relays bytes both ways between each one and a new
' outbound connection to a fixed remote host and port. Forward starts the listener and the first
' asynchronous accept. acceptcallback resolves the remote address, connects, registers a
' per-connection state and posts the next accept when it is done. Two receive handlers, one per
' direction, send each received chunk to the opposite socket and then post the next receive, so
' each direction has at most one read in flight. The dictionary of states is shared by the accept
' path and Close and guarded by an AutoResetEvent used as a lock. Closing a connection only flags
' its state, and the state is dropped on a later accept.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class cTCPPortForwarder

    'state for one connection
    Private Class cForwardState
        Public Const BUFFERSIZE As Integer = 20480

        Public id As Long
        Public inbuffer() As Byte = New Byte(BUFFERSIZE - 1) {}
        Public outbuffer() As Byte = New Byte(BUFFERSIZE - 1) {}
        Public insocket As Socket
        Public outsocket As Socket
        ''' <summary>
        ''' Set to 1 by closecore; acceptcallback drops states with this flag from the dictionary on
        ''' its next run.
        ''' </summary>
        Public remove As Integer

        ''' <summary>
        ''' Gate for closecore: the first caller swaps it from 0 to 1 and later callers return at
        ''' once, so both handlers and Close can all close the same state.
        ''' </summary>
        Public closecounter As Integer
    End Class

    ''' <summary>
    ''' Backlog passed to Listen.
    ''' </summary>
    Private Const PENDING As Integer = 50
    ''' <summary>
    ''' Upper bound on live entries in forwardstates, checked only after flagged states have been
    ''' purged.
    ''' </summary>
    Private Const MAXCONNECTIONS As Integer = 100

    Private forwardstates As New Dictionary(Of Long, cForwardState)(5)
    ''' <summary>
    ''' Starts signalled, so the first WaitOne passes. Each WaitOne must be paired with a Set on
    ''' every path, or later accepts and Close will block.
    ''' </summary>
    Private forwardhandle As New AutoResetEvent(True)

    Private remotehost As String
    Private remoteport As Integer
    ''' <summary>
    ''' Incremented only while forwardhandle is held, which gives each state a distinct dictionary
    ''' key.
    ''' </summary>
    Private conncounter As Long

    Private listener As Socket

    Public Sub Forward(localport As Integer, remotehost As String, remoteport As Integer)
        listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Me.remotehost = remotehost
        Me.remoteport = remoteport

        Try
            listener.Bind(New IPEndPoint(IPAddress.Any, localport))
            listener.Listen(PENDING)
            ' Only one accept is outstanding at a time; acceptcallback posts the next one when it
            ' finishes.
            listener.BeginAccept(AddressOf acceptcallback, listener)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub [Close]()
        If listener IsNot Nothing Then
            listener.Close()
            ' A cleared field tells an acceptcallback that is still connecting not to register its
            ' new connection.
            listener = Nothing

            forwardhandle.WaitOne()
            ' Any connection that arrives after this point is refused, because listener is already
            ' Nothing.
            For Each [each] In forwardstates
                closecore([each].Value)
            Next
            forwardstates.Clear()
            forwardhandle.Set()
        End If
    End Sub

    Private Sub acceptcallback(ar As IAsyncResult)
        Dim insocket As Socket = Nothing

        Try
            ' EndAccept throws once the listener is closed, which leaves insocket Nothing so only
            ' the re-arm below runs.
            insocket = listener.EndAccept(ar)
        Catch ex As Exception
        End Try

        If insocket IsNot Nothing Then
            Try
                insocket.SendTimeout = 60000
            Catch ex As Exception
            End Try

            forwardhandle.WaitOne()
            'remove forwardstate objects that timed out
            Dim removes As New List(Of Long)
            For Each [each] In forwardstates
                ' CompareExchange with an equal comparand and value only reads the flag
                ' atomically: it returns the current value and leaves it unchanged.
                If Interlocked.CompareExchange([each].Value.remove, 1, 1) = 1 Then
                    removes.Add([each].Key)
                End If
            Next
            For ctr As Integer = 0 To removes.Count - 1
                forwardstates.Remove(removes(ctr))
            Next

            ' Example: with 100 live entries and none flagged, the lock is released and the new
            ' socket is closed at once.
            If forwardstates.Count = MAXCONNECTIONS Then
                'we cant take the connection now
                forwardhandle.Set()
                insocket.Close()
            Else
                'we checked the max connections first before resolving remote connection because 
                'Dns.GetHostEntry(remotehost) might take some time to timeout

                forwardhandle.Set()

                Dim hasremoteaddr As Boolean
                Dim remoteaddress As IPAddress = Nothing
                ' A literal IPv4 address skips DNS; a host name goes through Dns.GetHostEntry,
                ' which runs outside the lock.
                If Not IPAddress.TryParse(remotehost, remoteaddress) Then
                    'remotehost is not an ip address, need to resolve
                    Dim hostentry As IPHostEntry
                    Try
                        hostentry = Dns.GetHostEntry(remotehost)
                    Catch ex As Exception
                        'hostentry not found
                        insocket.Close()
                        GoTo acceptnext
                    End Try

                    If hostentry.AddressList Is Nothing OrElse UBound(hostentry.AddressList) = -1 Then
                        insocket.Close()
                        GoTo acceptnext
                    Else
                        'pick the first remoteaddress with InterNetwork AddressFamily
                        For Each [each] In hostentry.AddressList
                            remoteaddress = [each]
                            If remoteaddress.AddressFamily = AddressFamily.InterNetwork Then
                                hasremoteaddr = True
                                Exit For
                            End If
                        Next

                        If Not hasremoteaddr Then
                            insocket.Close()
                            GoTo acceptnext
                        End If
                    End If
                End If

                Dim outsocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                Try
                    outsocket.SendTimeout = 60000
                Catch ex As Exception
                End Try

                Try
                    ' The connect is synchronous and runs on the accept callback thread, so no
                    ' further accept is posted until it finishes or fails.
                    outsocket.Connect(New IPEndPoint(remoteaddress, remoteport))
                Catch ex As Exception
                    outsocket.Close()
                    insocket.Close()
                    GoTo acceptnext
                End Try

                forwardhandle.WaitOne()
                ' Close may have run during resolution or connect. This check under the lock stops
                ' a late connection from being added after Close cleared the dictionary.
                If listener Is Nothing Then
                    forwardhandle.Set()
                    outsocket.Close()
                    insocket.Close()
                    GoTo acceptnext
                End If
                conncounter += 1
                Dim state As New cForwardState With {.id = conncounter,
                                                     .insocket = insocket,
                                                     .outsocket = outsocket}

                Try
                    ' If starting either receive fails, both sockets are closed and the state is
                    ' never added.
                    insocket.BeginReceive(state.inbuffer, 0, cForwardState.BUFFERSIZE, SocketFlags.None, AddressOf inreceivehandler, state)
                Catch ex As Exception
                    insocket.Close()
                    outsocket.Close()
                    forwardhandle.Set()
                    GoTo acceptnext
                End Try

                Try
                    outsocket.BeginReceive(state.outbuffer, 0, cForwardState.BUFFERSIZE, SocketFlags.None, AddressOf outreceivehandler, state)
                Catch ex As Exception
                    insocket.Close()
                    outsocket.Close()
                    forwardhandle.Set()
                    GoTo acceptnext
                End Try

                ' If a handler has already closed this state, remove is already 1 and the entry is
                ' purged on the next accept.
                forwardstates.Add(conncounter, state)
                forwardhandle.Set()
            End If
        End If

' Every path through the method, refusals included, reaches this label so the listener keeps
' accepting. After Close, BeginAccept fails on the Nothing field and the exception is swallowed.
acceptnext:
        Try
            listener.BeginAccept(AddressOf acceptcallback, listener)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Relays client to remote: each chunk goes out with a blocking Send, bounded by the 60-second
    ''' SendTimeout, before the next receive is posted. This keeps bytes in order and lets a slow
    ''' remote hold back reads from the client.
    ''' </summary>
    Private Sub inreceivehandler(ar As IAsyncResult)
        Dim state As cForwardState = ar.AsyncState
        Dim bytes As Integer
        Try
            bytes = state.insocket.EndReceive(ar)
        Catch ex As Exception
            closecore(state)
            Return
        End Try

        ' Zero bytes means the client has shut down its side, and then the whole pair is closed.
        If bytes > 0 Then
            Try
                state.outsocket.Send(state.inbuffer, bytes, SocketFlags.None)
            Catch ex As Exception
                closecore(state)
                Return
            End Try
        Else
            closecore(state)
            Return
        End If

        Try
            state.insocket.BeginReceive(state.inbuffer, 0, cForwardState.BUFFERSIZE, SocketFlags.None, AddressOf inreceivehandler, state)
        Catch ex As Exception
            closecore(state)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of inreceivehandler for the remote-to-client direction, using outbuffer and writing
    ''' to insocket.
    ''' </summary>
    Private Sub outreceivehandler(ar As IAsyncResult)
        Dim state As cForwardState = ar.AsyncState
        Dim bytes As Integer
        Try
            bytes = state.outsocket.EndReceive(ar)
        Catch ex As Exception
            closecore(state)
            Return
        End Try

        If bytes > 0 Then
            Try
                state.insocket.Send(state.outbuffer, bytes, SocketFlags.None)
            Catch ex As Exception
                closecore(state)
                Return
            End Try
        Else
            closecore(state)
            Return
        End If

        Try
            state.outsocket.BeginReceive(state.outbuffer, 0, cForwardState.BUFFERSIZE, SocketFlags.None, AddressOf outreceivehandler, state)
        Catch ex As Exception
            closecore(state)
        End Try
    End Sub

    Private Sub closecore(state As cForwardState)
        ' Only the first call proceeds; errors from both handlers for the same connection end up
        ' here.
        If Interlocked.CompareExchange(state.closecounter, 1, 0) = 1 Then Return

        If state.insocket IsNot Nothing Then
            Try
                ' Shutdown may throw on a socket that is already reset, so it is kept apart from
                ' Close.
                state.insocket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            state.insocket.Close()
        End If
        If state.outsocket IsNot Nothing Then
            Try
                state.outsocket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            state.outsocket.Close()
        End If

        ' Set last, after both sockets are closed, so a state is purged only once its sockets are
        ' released.
        Interlocked.Exchange(state.remove, 1)
    End Sub
End Class
