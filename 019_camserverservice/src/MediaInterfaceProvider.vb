Imports System.Threading
Imports belnotec
Imports belsarel
Imports privaza

''' <summary>
''' The replay connections of the web client. Each /replaymedia WebSocket gets a
''' MediaReplayContext under a connection id, which is sent to the socket as its first text
''' message; the client names that id in "media loadsample", and the recorders send the samples
''' through the context to the socket.
''' </summary>
Public Class MediaInterfaceProvider

    ''' <summary>
    ''' Must be set before the first AddWebSocket, because the connection id is sent through it.
    ''' </summary>
    Public websocketserver As NORTEVIOWebSocketServer

    Private providerhandle As New AutoResetEvent(True)
    Private providercontexts As New Dictionary(Of Long, MediaReplayContext)
    Private providerconnectionid As Long
    Private providerclosed As Boolean

    Public Sub AddWebSocket(ByVal websocket As StateWebSocket)

        Dim context As New MediaReplayContext(websocket)
        Dim id As Long

        providerhandle.WaitOne()
        If providerclosed Then
            providerhandle.Set()
            Return
        End If
        ' Ids start from a time-based seed, as the matrix does for live connections, so an id
        ' of an earlier run is not reused.
        If providerconnectionid = 0 Then
            providerconnectionid = CommonShared.GetInitialValue(100)
        Else
            providerconnectionid += 1
        End If
        id = providerconnectionid
        providercontexts.Add(id, context)
        providerhandle.Set()

        websocketserver.QueueRawText(websocket, Converter.ToString(id))

    End Sub

    Public Sub RemoveWebSocket(ByVal websocket As StateWebSocket)

        providerhandle.WaitOne()
        For Each kvp As KeyValuePair(Of Long, MediaReplayContext) In providercontexts
            If kvp.Value.websocket Is websocket Then
                providercontexts.Remove(kvp.Key)
                Exit For
            End If
        Next
        providerhandle.Set()

    End Sub

    ''' <summary>
    ''' Nothing when the id is unknown or its socket has gone.
    ''' </summary>
    Public Function ResolveWebSocketConnection(ByVal connectionid As Long) As MediaReplayContext

        Dim context As MediaReplayContext = Nothing
        providerhandle.WaitOne()
        providercontexts.TryGetValue(connectionid, context)
        providerhandle.Set()
        Return context

    End Function

    ''' <summary>
    ''' Closes every replay socket. The sockets are closed outside the lock, because closing
    ''' raises the disconnect that calls RemoveWebSocket.
    ''' </summary>
    Public Sub Close()

        Dim contexts As List(Of MediaReplayContext)
        providerhandle.WaitOne()
        providerclosed = True
        contexts = New List(Of MediaReplayContext)(providercontexts.Values)
        providercontexts.Clear()
        providerhandle.Set()

        For Each context As MediaReplayContext In contexts
            websocketserver.CloseSocket(context.websocket, True)
        Next

    End Sub

End Class
