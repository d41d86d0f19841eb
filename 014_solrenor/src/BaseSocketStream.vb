' Wraps a connected Socket in a Stream so that stream-based code can read and write over it. Reads
' and synchronous writes pass straight to the socket's Receive, BeginReceive, EndReceive and Send.
' Asynchronous writes run through BeginWrite and the private sendcallback. BeginWrite stores the
' caller's callback and a SendAsyncResult holding the buffer range, then sendcallback reissues
' BeginSend for the unsent remainder until the whole count has gone out or an error occurs. It
' then marks the result complete and invokes the callback. A stored error is rethrown by EndWrite.
Imports System.IO
Imports System.Net.Sockets

Public Class BaseSocketStream
	Inherits Stream

	Dim coresocket As Socket
	''' <summary>
	''' These three fields hold the state of a single write; each BeginWrite replaces all of them.
	''' </summary>
	Dim writecallback As AsyncCallback
	Dim asyncresult As SendAsyncResult
	Dim asyncexception As Exception

	''' <summary>
	''' Tracks one asynchronous write across as many BeginSend calls as the socket needs to accept
	''' the caller's full byte range.
	''' </summary>
	Private Class SendAsyncResult
		Implements IAsyncResult


		'requeust data
		Public data() As Byte
		''' <summary>
		''' The caller's range within data; sendcallback uses it to find where the unsent remainder
		''' starts.
		''' </summary>
		Public dataoffset As Integer
		Public datasize As Integer
		'completed
		Public datasent As Integer

		''' <summary>
		''' Backing values for the IAsyncResult members, fixed when Complete is called.
		''' </summary>
		Private asyncstateproperty As Object
		Private completedsynchronouslyproperty As Boolean
		Private iscompletedproperty As Boolean


		Public Sub New(state As Object)
			asyncstateproperty = state
		End Sub

		''' <summary>
		''' Copies the final socket operation's flags onto this result just before the caller's
		''' callback is invoked.
		''' </summary>
		Public Sub Complete(wassynchronous As Boolean, hascompleted As Boolean)

			completedsynchronouslyproperty = wassynchronous
			iscompletedproperty = hascompleted

		End Sub

		Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
			Get
				Return asyncstateproperty
			End Get
		End Property

		Public ReadOnly Property AsyncWaitHandle As Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
			Get
				Return Nothing
			End Get
		End Property

		Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
			Get
				Return completedsynchronouslyproperty
			End Get
		End Property

		Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
			Get
				Return iscompletedproperty
			End Get
		End Property

	End Class

	Public Sub New(socket As Socket)
		coresocket = socket
	End Sub

	Public Overrides ReadOnly Property CanRead As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property CanSeek As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overrides ReadOnly Property CanWrite As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property Length As Long
		Get
			Return 0
		End Get
	End Property

	Public Overrides Property Position As Long
		Get
			Return 0
		End Get
		Set(value As Long)

		End Set
	End Property

	Public Overrides Sub Flush()

	End Sub

	Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
		Return 0
	End Function

	Public Overrides Sub SetLength(value As Long)

	End Sub

	Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer

		' Returns the number of bytes actually received, which may be less than count;
		' Socket.Receive returns 0 once the remote side has shut down its sending side.
		Return coresocket.Receive(buffer, offset, count, SocketFlags.None)

	End Function

	Public Overrides Function BeginRead(buffer() As Byte, offset As Integer, count As Integer, callback As AsyncCallback, state As Object) As IAsyncResult

		Return coresocket.BeginReceive(buffer, offset, count, SocketFlags.None, callback, state)

	End Function

	Public Overrides Function EndRead(ar As IAsyncResult) As Integer

		Return coresocket.EndReceive(ar)

	End Function

	Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)

		coresocket.Send(buffer, offset, count, SocketFlags.None)

	End Sub

	Public Overrides Function BeginWrite(buffer() As Byte, offset As Integer, count As Integer, callback As AsyncCallback, state As Object) As IAsyncResult

		' Reset for every write, so that an error from an earlier write is not rethrown by
		' EndWrite for this one.
		writecallback = callback
		asyncresult = New SendAsyncResult(state) With {.data = buffer, .dataoffset = offset, .datasize = count}
		asyncexception = Nothing

		' The socket is passed as the async state so that sendcallback can recover it from
		' ar.AsyncState and call EndSend on it.
		coresocket.BeginSend(buffer, offset, count, SocketFlags.None, AddressOf sendcallback, coresocket)

		Return asyncresult

	End Function

	Public Overrides Sub EndWrite(ar As IAsyncResult)

		' Surfaces an error that sendcallback stored, either from EndSend or from reissuing
		' BeginSend.
		If asyncexception IsNot Nothing Then Throw asyncexception

	End Sub

	Private Sub sendcallback(ar As IAsyncResult)

		Dim sock As Socket = ar.AsyncState

		'try to end send
		Try

			' EndSend may report fewer bytes than were requested, so the counts are added up
			' across every send of this write.
			asyncresult.datasent += sock.EndSend(ar)

		Catch ex As Exception

			asyncexception = ex
			asyncresult.Complete(ar.CompletedSynchronously, ar.IsCompleted)
			writecallback?.Invoke(asyncresult)
			Return

		End Try

		'check if data remains unsent and sent remaining data
		If asyncresult.datasent < asyncresult.datasize Then

			Try
				' Sends from the first unsent byte, for example offset 10, size 100 and 40 already
				' sent gives a send of 60 bytes starting at 50.
				coresocket.BeginSend(asyncresult.data, asyncresult.dataoffset + asyncresult.datasent, asyncresult.datasize - asyncresult.datasent, SocketFlags.None,
									 AddressOf sendcallback, coresocket)
			Catch ex As Exception
				asyncexception = ex
				asyncresult.Complete(ar.CompletedSynchronously, ar.IsCompleted)
				writecallback?.Invoke(asyncresult)
			End Try

		Else
			' Every byte is accounted for, so the write is finished and the caller is notified.
			asyncresult.Complete(ar.CompletedSynchronously, ar.IsCompleted)
			writecallback?.Invoke(asyncresult)
		End If

	End Sub

End Class
