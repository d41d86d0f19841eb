' Wraps a UDP socket in a continuous receive loop: the constructor starts one asynchronous
' receive, and each completion raises Packet with the received bytes before starting the next, so
' one receive is outstanding at a time.
Imports System.Net.Sockets

Public Class cUDPReceiver

    Private Const PACKETSIZE As Integer = 10 * 1024

    Private udpsocket As Socket
    ''' <summary>
    ''' One buffer serves every receive, so Packet handlers see valid data only until they return;
    ''' the next BeginReceive reuses it.
    ''' </summary>
    Private receivebuffer(PACKETSIZE - 1) As Byte

    Public Event Packet(data() As Byte, datasize As Integer)

    Public Sub New(socket As Socket)
        udpsocket = socket
        Try
            ' If this first BeginReceive throws, the error is swallowed and no packets are ever
            ' delivered.
            udpsocket.BeginReceive(receivebuffer, 0, PACKETSIZE, SocketFlags.None, AddressOf receivecallback, udpsocket)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub receivecallback(ar As IAsyncResult)
        Dim socket As Socket
        Dim length As Integer
        socket = CType(ar.AsyncState, Socket)
        Try
            length = socket.EndReceive(ar)
        Catch ex As SocketException
            ' A socket error skips the datagram; receiving continues.
            length = 0
        Catch ex As Exception
            ' A failed EndReceive on a closed socket ends the receive loop for good.
            Exit Sub
        End Try
        ' Zero-length datagrams and skipped errors raise no event.
        If length > 0 Then
            RaiseEvent Packet(receivebuffer, length)
        End If
        Try
            socket.BeginReceive(receivebuffer, 0, PACKETSIZE, SocketFlags.None, AddressOf receivecallback, socket)
        Catch ex As Exception

        End Try
    End Sub

End Class
