' Runs an endless asynchronous receive loop on a supplied socket: the constructor posts the first
' receive, and each completion raises Packet and then posts the next.
Option Strict On
Option Explicit On

Imports System.Net.Sockets

Public Class RTPUDPReceiver
	Public Event Packet(ByVal data() As Byte, ByVal datasize As Integer)

	Const PACKETSIZE As Integer = 10240

	Private udpsocket As Socket
	Private receivebuffer(PACKETSIZE - 1) As Byte

	Public Sub New(ByVal socket As Socket)
		udpsocket = socket

		Try
			udpsocket.BeginReceive(receivebuffer, 0, PACKETSIZE, SocketFlags.None, AddressOf receivecallback, udpsocket)
		Catch ex As Exception

		End Try
	End Sub

	Private Sub receivecallback(ByVal ar As IAsyncResult)
		Dim socket As Socket = CType(ar.AsyncState, Socket)
		Dim s As Integer = 0

		Try
			s = socket.EndReceive(ar)
		Catch ex As Exception
			' A failed EndReceive ends the loop, because no new receive is posted.
			Exit Sub
		End Try

		If (s > 0) Then
			' The next receive reuses this buffer, so handlers must copy datasize bytes before
			' returning.
			RaiseEvent Packet(receivebuffer, s)
		End If

		Try
			socket.BeginReceive(receivebuffer, 0, PACKETSIZE, SocketFlags.None, AddressOf receivecallback, socket)
		Catch ex As Exception

		End Try
	End Sub
End Class
