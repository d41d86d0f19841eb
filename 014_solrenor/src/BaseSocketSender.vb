Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Sends buffers over a connected socket, either at once (SendSync) or through a queue that one
''' BeginSend at a time works off (SendAsync). The socket stays the caller's: Close only stops
''' the queue.
''' </summary>
Public Class BaseSocketSender

	''' <summary>
	''' Raised once for every buffer SendAsync accepted, when it has been sent or has failed.
	''' </summary>
	Public Event AsyncResult(ByVal userdata As Integer)

	Private Class SendItem
		Public data() As Byte
		Public datasize As Integer
		Public datasent As Integer
		Public userdata As Integer
		Public flags As SocketFlags
	End Class

	Dim coresocket As Socket
	Dim coretype As SocketType
	Dim sendqueue As New Queue(Of SendItem)
	Dim sendlock As New Object
	Dim sending As Boolean
	Dim closed As Boolean
	Dim activitycounter As Integer

	Public Sub New(socket As Socket, type As SocketType)
		coresocket = socket
		coretype = type
	End Sub

	''' <summary>
	''' Number of buffers sent since the last read of this property; reading it starts a new
	''' count, so 0 means nothing went out since the last look.
	''' </summary>
	Public ReadOnly Property Activity As Integer
		Get
			Return Interlocked.Exchange(activitycounter, 0)
		End Get
	End Property

	''' <summary>
	''' Queues a copy of the first size bytes of data. Returns False when the sender is closed or
	''' queuelimit buffers are already waiting. A negative flags value sends with no socket flags.
	''' </summary>
	Public Function SendAsync(data() As Byte, size As Integer, queuelimit As Integer, userdata As Integer, flags As Integer) As Boolean

		Dim item As New SendItem With {.datasize = size, .userdata = userdata, .flags = If(flags < 0, SocketFlags.None, CType(flags, SocketFlags))}
		item.data = New Byte(size - 1) {}
		Buffer.BlockCopy(data, 0, item.data, 0, size)

		SyncLock sendlock
			If closed OrElse sendqueue.Count >= queuelimit Then Return False
			sendqueue.Enqueue(item)
			If sending Then Return True
			sending = True
		End SyncLock

		sendnext()
		Return True

	End Function

	''' <summary>
	''' Sends the first size bytes of data before returning, after the buffers SendAsync queued
	''' before it. Returns False when the socket fails.
	''' </summary>
	Public Function SendSync(data() As Byte, size As Integer) As Boolean

		SyncLock sendlock
			While sending
				Monitor.Wait(sendlock)
			End While
		End SyncLock
		Try
			Dim sent As Integer = 0
			While sent < size
				sent += coresocket.Send(data, sent, size - sent, SocketFlags.None)
			End While
		Catch ex As Exception
			Return False
		End Try

		Interlocked.Increment(activitycounter)
		Return True

	End Function

	''' <summary>
	''' Sends all segments in one call before returning. Returns False when the socket fails.
	''' </summary>
	Public Function SendSync(data As List(Of ArraySegment(Of Byte))) As Boolean

		Try
			' A blocking send returns once every segment has gone out.
			coresocket.Send(data, SocketFlags.None)
		Catch ex As Exception
			Return False
		End Try

		Interlocked.Increment(activitycounter)
		Return True

	End Function

	''' <summary>
	''' Stops sending: waiting buffers are dropped and later SendAsync calls return False.
	''' </summary>
	Public Sub Close()

		SyncLock sendlock
			closed = True
			sendqueue.Clear()
		End SyncLock

	End Sub

	Private Sub sendnext()

		Dim item As SendItem

		SyncLock sendlock
			If closed OrElse sendqueue.Count = 0 Then
				sending = False
				Monitor.PulseAll(sendlock)
				Return
			End If
			item = sendqueue.Peek
		End SyncLock

		Try
			coresocket.BeginSend(item.data, item.datasent, item.datasize - item.datasent, item.flags, AddressOf sendcallback, item)
		Catch ex As Exception
			failsend(item)
		End Try

	End Sub

	Private Sub sendcallback(ar As IAsyncResult)

		Dim item As SendItem = ar.AsyncState

		Try
			item.datasent += coresocket.EndSend(ar)
		Catch ex As Exception
			failsend(item)
			Return
		End Try

		' A short send goes on with the rest of the same buffer.
		If item.datasent < item.datasize Then
			sendnext()
			Return
		End If

		SyncLock sendlock
			If sendqueue.Count > 0 AndAlso sendqueue.Peek Is item Then sendqueue.Dequeue()
		End SyncLock

		Interlocked.Increment(activitycounter)
		RaiseEvent AsyncResult(item.userdata)
		sendnext()

	End Sub

	''' <summary>
	''' A failed send closes the sender; the failed buffer still reports its result.
	''' </summary>
	Private Sub failsend(item As SendItem)

		SyncLock sendlock
			closed = True
			sendqueue.Clear()
			sending = False
			Monitor.PulseAll(sendlock)
		End SyncLock

		RaiseEvent AsyncResult(item.userdata)

	End Sub

End Class
