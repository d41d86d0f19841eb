' Sends datagrams asynchronously over a supplied socket: SendPacket posts the first datasize bytes
' of data, and the callback completes the send. Errors from either step are discarded.
Option Strict On
Option Explicit On

Imports System.Net.Sockets

Public Class RTPUDPSender
	Private udpsocket As Socket

	Public Sub New(ByVal socket As Socket)
		udpsocket = socket
	End Sub

	Public Sub SendPacket(ByVal data() As Byte, ByVal datasize As Integer)
		Try
			udpsocket.BeginSend(data, 0, datasize, SocketFlags.None, AddressOf sendcallback, udpsocket)
		Catch ex As Exception

		End Try
	End Sub

	Private Sub sendcallback(ByVal ar As IAsyncResult)
		Dim socket As Socket = CType(ar.AsyncState, Socket)

		Try
			socket.EndSend(ar)
		Catch ex As Exception

		End Try
	End Sub
End Class
