' Sends datagrams on an existing socket without waiting: SendPacket starts an asynchronous send of
' the first datasize bytes and sendcallback completes it; errors at either step are swallowed, so
' the caller never learns of a failure.
Imports System.Net.Sockets

Public Class cUDPSender

    Private udpsocket As Socket

    Public Sub New(socket As Socket)
        udpsocket = socket
    End Sub

    Public Sub SendPacket(data() As Byte, datasize As Integer)
        Try
            ' The array is read asynchronously, so the caller must leave it unchanged until the
            ' send completes.
            udpsocket.BeginSend(data, 0, datasize, SocketFlags.None, AddressOf sendcallback, udpsocket)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub sendcallback(ar As IAsyncResult)
        Dim socket As Socket
        Dim length As Integer
        socket = CType(ar.AsyncState, Socket)
        Try
            length = socket.EndSend(ar)
        Catch ex As Exception
        End Try
    End Sub

End Class
