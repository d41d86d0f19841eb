Imports System.IO

''' <summary>
''' Sends buffers over a stream (e.g. an SslStream) through a queue that one BeginWrite at a time
''' works off, since such a stream takes no second write while one is running.
''' </summary>
Public Class BaseStreamSender

	Dim corestream As Stream
	Dim sendqueue As New Queue(Of Byte())
	Dim sendlock As New Object
	Dim sending As Boolean
	Dim failed As Boolean

	Public Sub New(stream As Stream)
		corestream = stream
	End Sub

	''' <summary>
	''' Queues a copy of the first size bytes of data. Returns False after a failed write or when
	''' queuelimit buffers are already waiting.
	''' </summary>
	Public Function SendAsync(data() As Byte, size As Integer, queuelimit As Integer) As Boolean

		Dim item(size - 1) As Byte
		Buffer.BlockCopy(data, 0, item, 0, size)

		SyncLock sendlock
			If failed OrElse sendqueue.Count >= queuelimit Then Return False
			sendqueue.Enqueue(item)
			If sending Then Return True
			sending = True
		End SyncLock

		writenext()
		Return True

	End Function

	Private Sub writenext()

		Dim item() As Byte

		SyncLock sendlock
			If failed OrElse sendqueue.Count = 0 Then
				sending = False
				Return
			End If
			item = sendqueue.Peek
		End SyncLock

		Try
			corestream.BeginWrite(item, 0, item.Length, AddressOf writecallback, Nothing)
		Catch ex As Exception
			failwrite()
		End Try

	End Sub

	Private Sub writecallback(ar As IAsyncResult)

		Try
			corestream.EndWrite(ar)
		Catch ex As Exception
			failwrite()
			Return
		End Try

		SyncLock sendlock
			If sendqueue.Count > 0 Then sendqueue.Dequeue()
		End SyncLock

		writenext()

	End Sub

	Private Sub failwrite()

		SyncLock sendlock
			failed = True
			sendqueue.Clear()
			sending = False
		End SyncLock

	End Sub

End Class
