Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Encrypted TCP command channel. One instance serves either side of a link:
''' - listening side: Attach takes connections that a listener accepted and verified; each gets
'''   its own BaseCommanderState and a context number (1 to 32767) that SendCommand and Close
'''   name it by;
''' - outbound side: Connect dials a listener, sends the opening frame and keeps one link, whose
'''   context is 1; SendCommand then ignores the context it is given.
''' Opening frame (16 bytes, from the dialling side): byte 0 the link kind (1 = command link,
''' 3 = one function request), bytes 1 to 7 zero, bytes 8 to 15 a value in little-endian order
''' (the protocol number of SetConnectionParams for a command link).
''' Every command after it is one line: Base64 of the AES-CBC (PKCS7) encryption, with the key
''' and IV of SetConnectionParams, of the UTF-8 text StringHelper.SafeJoin(0, fields), ended by
''' a line feed. Field 0 is the sender's running message number on that link, field 1 the
''' level-1 list (SafeJoin(1, ...)) of the field numbers that are packed, and fields 2 onward
''' are the values the caller sent. A packed field is the Base64 of its deflated UTF-8 text.
''' The receiver unpacks the packed fields and raises Command with all fields, so values(2) is
''' the first value sent. A handler that sets valid to False ends that connection.
''' </summary>
Public Class BaseCommander

	Public Const OPENINGFRAMESIZE As Integer = 16
	Public Const LINKCOMMAND As Byte = 1
	Public Const LINKFUNCTION As Byte = 3
	Public Const HEADERFIELDS As Integer = 2

	''' <summary>
	''' Number of queued buffers a connection may hold when SendCommand is given no limit.
	''' </summary>
	Private Const DEFAULTQUEUELIMIT As Integer = 4096
	Private Const RECEIVESIZE As Integer = 16384
	Private Const LINEEND As Byte = 10

	''' <summary>
	''' One received command. values(0) and values(1) are the header fields; servercontext is the
	''' context of the connection it came on.
	''' </summary>
	Public Event Command(ByVal sender As BaseCommander, ByVal values() As String, ByVal state As BaseCommanderState, ByVal servercontext As Short, ByRef valid As Boolean)

	''' <summary>
	''' Outcome of Connect: result 0 when the link is up, below 0 when it failed (-1 the address
	''' does not resolve, -2 the connect or opening frame failed); address is the one dialled.
	''' </summary>
	Public Event Connected(ByVal sender As BaseCommander, ByVal result As Integer, ByVal address As String, ByVal servercontext As Short)

	''' <summary>
	''' A connection ended (by the peer, a failed send, an invalid command or Close(context, code));
	''' raised on a thread-pool thread. Close() ends all connections without raising it.
	''' </summary>
	Public Event Disconnected(ByVal sender As BaseCommander, ByVal state As BaseCommanderState, ByVal servercontext As Short)

	Private Class Connection
		Public socket As Socket
		Public sender As BaseSocketSender
		Public state As BaseCommanderState
		Public receivedata(RECEIVESIZE - 1) As Byte
		Public pending As New MemoryStream
		Public sendnumber As Long
		Public closed As Integer
	End Class

	Private ReadOnly connectionlock As New Object
	Private ReadOnly connections As New Dictionary(Of Short, Connection)
	Private lastcontext As Short
	Private outbound As Connection
	Private closed As Boolean

	Private linkprotocol As Integer
	Private linkkey() As Byte
	Private linkiv() As Byte

	''' <summary>
	''' Sets the protocol number sent in the opening frame and the AES key and IV of every
	''' command. Without a call the protocol is 0 and MainCrypt's built-in key and IV are used.
	''' </summary>
	Public Sub SetConnectionParams(ByVal protocol As Integer, ByVal key() As Byte, ByVal iv() As Byte)

		linkprotocol = protocol
		linkkey = key
		linkiv = iv

	End Sub

	Public ReadOnly Property Protocol As Integer
		Get
			Return linkprotocol
		End Get
	End Property

	''' <summary>
	''' True while the link that Connect opened is up.
	''' </summary>
	Public ReadOnly Property ServerConnected As Boolean
		Get
			Dim link As Connection = outbound
			Return link IsNot Nothing AndAlso link.closed = 0
		End Get
	End Property

	''' <summary>
	''' The local address of the outbound link (an IPv4-mapped address as plain IPv4), or of the
	''' newest connection on the listening side; "" when there is none.
	''' </summary>
	Public ReadOnly Property LocalAddress2 As String
		Get
			Dim link As Connection = outbound
			If link Is Nothing Then
				SyncLock connectionlock
					If connections.Count > 0 Then link = connections(lastcontext)
				End SyncLock
			End If
			If link Is Nothing Then Return ""
			Try
				Dim address As IPAddress = CType(link.socket.LocalEndPoint, IPEndPoint).Address
				If address.IsIPv4MappedToIPv6 Then address = address.MapToIPv4
				Return address.ToString
			Catch ex As Exception
				Return ""
			End Try
		End Get
	End Property

	''' <summary>
	''' Number of open connections.
	''' </summary>
	Public ReadOnly Property ConnectionCount As Integer
		Get
			SyncLock connectionlock
				Return connections.Count
			End SyncLock
		End Get
	End Property

#Region " listening side "

	''' <summary>
	''' Takes a connected, verified socket (its opening frame already read) and starts reading
	''' commands from it. Returns its state (connectionstatus 1, a new context), or Nothing when
	''' the commander is closed or all contexts are in use.
	''' </summary>
	Public Function Attach(ByVal socket As Socket) As BaseCommanderState

		Dim link As New Connection With {.socket = socket, .state = New BaseCommanderState}

		SyncLock connectionlock
			If closed OrElse connections.Count >= Short.MaxValue Then
				closesocket(socket)
				Return Nothing
			End If
			Dim context As Short = lastcontext
			Do
				context = If(context >= Short.MaxValue, CShort(1), CShort(context + 1))
			Loop While connections.ContainsKey(context)
			lastcontext = context
			link.state.context = context
			link.state.connectionstatus = 1
			link.state.commander = Me
			link.sender = New BaseSocketSender(socket, SocketType.Stream)
			connections.Add(context, link)
		End SyncLock

		receivenext(link)
		Return link.state

	End Function

#End Region

#Region " outbound side "

	''' <summary>
	''' Dials address:port (from localip when one is given), sends the opening frame of a command
	''' link and raises Connected with the outcome. Returns at once.
	''' </summary>
	Public Sub Connect(ByVal address As String, ByVal port As Integer, ByVal localip As String)

		ThreadPool.QueueUserWorkItem(Sub() connectcore(address, port, localip))

	End Sub

	Private Sub connectcore(ByVal address As String, ByVal port As Integer, ByVal localip As String)

		Dim target As IPAddress = Nothing
		If Not IPAddress.TryParse(address, target) Then
			Try
				Dim found() As IPAddress = Dns.GetHostAddresses(address)
				If found.Length > 0 Then target = found(0)
			Catch ex As Exception
				target = Nothing
			End Try
		End If

		If target Is Nothing Then
			RaiseEvent Connected(Me, -1, address, 0)
			Return
		End If

		Dim socket As New Socket(target.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

		Try
			Dim local As IPAddress = Nothing
			If localip <> "" AndAlso IPAddress.TryParse(localip, local) AndAlso local.AddressFamily = target.AddressFamily Then
				socket.Bind(New IPEndPoint(local, 0))
			End If
			socket.Connect(New IPEndPoint(target, port))
			Dim frame() As Byte = CreateOpeningFrame(LINKCOMMAND, linkprotocol)
			socket.Send(frame, 0, frame.Length, SocketFlags.None)
		Catch ex As Exception
			closesocket(socket)
			RaiseEvent Connected(Me, -2, address, 0)
			Return
		End Try

		Dim link As New Connection With {.socket = socket, .state = New BaseCommanderState}
		link.state.context = 1
		link.state.connectionstatus = 1
		link.state.commander = Me
		link.sender = New BaseSocketSender(socket, SocketType.Stream)

		Dim taken As Boolean
		SyncLock connectionlock
			' A commander keeps one outbound link; a closed commander takes none.
			If Not closed AndAlso (outbound Is Nothing OrElse outbound.closed <> 0) Then
				outbound = link
				connections(1) = link
				lastcontext = 1
				taken = True
			End If
		End SyncLock

		If Not taken Then
			closesocket(socket)
			RaiseEvent Connected(Me, -2, address, 0)
			Return
		End If

		RaiseEvent Connected(Me, 0, address, 1)
		receivenext(link)

	End Sub

#End Region

#Region " sending "

	''' <summary>
	''' Sends values to the connection of the given context (on the outbound side to its link,
	''' whatever the context). queuelimit bounds the buffers waiting on that connection (0 = the
	''' default); synchronous sends before returning; flags are socket flags of the send;
	''' packedfields lists indexes of values to deflate on the wire. Returns False when there is
	''' no such connection or the send fails; a failed send ends the connection.
	''' </summary>
	Public Function SendCommand(ByVal values() As String, Optional ByVal context As Short = 0, Optional ByVal queuelimit As Integer = 0, Optional ByVal synchronous As Boolean = False, Optional ByVal flags As Integer = 0, Optional ByVal packedfields() As Integer = Nothing) As Boolean

		Dim link As Connection = Nothing

		SyncLock connectionlock
			If outbound IsNot Nothing Then
				link = outbound
			Else
				connections.TryGetValue(context, link)
			End If
		End SyncLock

		If link Is Nothing Then Return False
		Return sendcore(link, values, queuelimit, synchronous, flags, packedfields)

	End Function

	''' <summary>
	''' Sends values to every connection whose user has logged in (state.userinternalid above 0).
	''' Returns the number of connections it went to.
	''' </summary>
	Public Function SendCommandToAll(ByVal values() As String, Optional ByVal packedfields() As Integer = Nothing) As Integer

		Dim targets As New List(Of Connection)

		SyncLock connectionlock
			For Each link As Connection In connections.Values
				If link.state.userinternalid > 0 Then targets.Add(link)
			Next
		End SyncLock

		Dim count As Integer = 0
		For Each link As Connection In targets
			If sendcore(link, values, 0, False, 0, packedfields) Then count += 1
		Next
		Return count

	End Function

	Private Function sendcore(ByVal link As Connection, ByVal values() As String, ByVal queuelimit As Integer, ByVal synchronous As Boolean, ByVal flags As Integer, ByVal packedfields() As Integer) As Boolean

		If link.closed <> 0 Then Return False

		Dim number As Long = Interlocked.Increment(link.sendnumber)
		Dim data() As Byte = Encoding.ASCII.GetBytes(EncodeCommand(values, number, packedfields, linkkey, linkiv) & ChrW(LINEEND))

		Dim sent As Boolean
		If synchronous Then
			sent = link.sender.SendSync(data, data.Length)
		Else
			sent = link.sender.SendAsync(data, data.Length, If(queuelimit > 0, queuelimit, DEFAULTQUEUELIMIT), 0, flags)
		End If

		If Not sent Then endconnection(link, True)
		Return sent

	End Function

#End Region

#Region " closing "

	''' <summary>
	''' Ends every connection, raising no Disconnected, and takes no new ones.
	''' </summary>
	Public Sub Close()

		Dim links As List(Of Connection)

		SyncLock connectionlock
			closed = True
			links = New List(Of Connection)(connections.Values)
		End SyncLock

		For Each link As Connection In links
			endconnection(link, False)
		Next

	End Sub

	''' <summary>
	''' Tells the connection of the given context why it is closed (the command
	''' "connection close code"), then ends it.
	''' </summary>
	Public Sub Close(ByVal context As Short, ByVal code As Integer)

		Dim link As Connection = Nothing

		SyncLock connectionlock
			connections.TryGetValue(context, link)
		End SyncLock

		If link Is Nothing Then Return
		sendcore(link, New String() {"connection", "close", Converter.ToString(code)}, 0, True, 0, Nothing)
		endconnection(link, True)

	End Sub

	Private Sub endconnection(ByVal link As Connection, ByVal notify As Boolean)

		If Interlocked.Exchange(link.closed, 1) <> 0 Then Return

		SyncLock connectionlock
			Dim current As Connection = Nothing
			If connections.TryGetValue(link.state.context, current) AndAlso current Is link Then connections.Remove(link.state.context)
		End SyncLock

		link.state.connectionstatus = 0
		link.sender.Close()
		closesocket(link.socket)

		' Raised on a pool thread: a connection may end inside a caller's lock (a send, Close).
		If notify Then ThreadPool.QueueUserWorkItem(Sub() RaiseEvent Disconnected(Me, link.state, link.state.context))

	End Sub

	Private Shared Sub closesocket(ByVal socket As Socket)

		Try
			socket.Shutdown(SocketShutdown.Both)
		Catch ex As Exception
		End Try
		socket.Close()

	End Sub

#End Region

#Region " receiving "

	Private Sub receivenext(ByVal link As Connection)

		Try
			link.socket.BeginReceive(link.receivedata, 0, RECEIVESIZE, SocketFlags.None, AddressOf receivecallback, link)
		Catch ex As Exception
			endconnection(link, True)
		End Try

	End Sub

	Private Sub receivecallback(ByVal ar As IAsyncResult)

		Dim link As Connection = CType(ar.AsyncState, Connection)
		Dim size As Integer

		Try
			size = link.socket.EndReceive(ar)
		Catch ex As Exception
			size = 0
		End Try

		If size <= 0 Then
			endconnection(link, True)
			Return
		End If

		' Every complete line is one command; the rest waits for the next read.
		Dim start As Integer = 0
		For i As Integer = 0 To size - 1
			If link.receivedata(i) <> LINEEND Then Continue For
			link.pending.Write(link.receivedata, start, i - start)
			start = i + 1
			Dim line As String = Encoding.ASCII.GetString(link.pending.GetBuffer, 0, CInt(link.pending.Length)).TrimEnd(ChrW(13))
			link.pending.SetLength(0)
			If Not handleline(link, line) Then
				endconnection(link, True)
				Return
			End If
			If link.closed <> 0 Then Return
		Next
		link.pending.Write(link.receivedata, start, size - start)

		receivenext(link)

	End Sub

	''' <summary>
	''' Decodes one line and raises Command. False when the line does not decode or the handler
	''' found the command invalid.
	''' </summary>
	Private Function handleline(ByVal link As Connection, ByVal line As String) As Boolean

		If line = "" Then Return True

		Dim values() As String = DecodeCommand(line, linkkey, linkiv)
		If values Is Nothing Then Return False

		Dim valid As Boolean = True
		RaiseEvent Command(Me, values, link.state, link.state.context, valid)
		Return valid

	End Function

#End Region

#Region " wire format "

	''' <summary>
	''' The 16-byte opening frame: kind in byte 0, value in bytes 8 to 15 (little-endian).
	''' </summary>
	Public Shared Function CreateOpeningFrame(ByVal kind As Byte, ByVal value As Long) As Byte()

		Dim frame(OPENINGFRAMESIZE - 1) As Byte
		frame(0) = kind
		For i As Integer = 0 To 7
			frame(8 + i) = CByte((value >> (8 * i)) And &HFF)
		Next
		Return frame

	End Function

	''' <summary>
	''' Reads kind and value of an opening frame; False when bytes 1 to 7 are not zero.
	''' </summary>
	Public Shared Function ReadOpeningFrame(ByVal frame() As Byte, ByRef kind As Byte, ByRef value As Long) As Boolean

		If frame Is Nothing OrElse frame.Length < OPENINGFRAMESIZE Then Return False
		For i As Integer = 1 To 7
			If frame(i) <> 0 Then Return False
		Next
		kind = frame(0)
		value = 0
		For i As Integer = 7 To 0 Step -1
			value = (value << 8) Or frame(8 + i)
		Next
		Return True

	End Function

	''' <summary>
	''' One command line without its line feed: the header fields (number, packed list) and the
	''' values, joined at level 0, encrypted and Base64 encoded.
	''' </summary>
	Public Shared Function EncodeCommand(ByVal values() As String, ByVal number As Long, ByVal packedfields() As Integer, ByVal key() As Byte, ByVal iv() As Byte) As String

		Dim fields(values.Length + HEADERFIELDS - 1) As String
		Dim packed As New List(Of String)

		fields(0) = Converter.ToString(number)
		For i As Integer = 0 To values.Length - 1
			fields(i + HEADERFIELDS) = values(i)
		Next

		If packedfields IsNot Nothing Then
			For Each index As Integer In packedfields
				If index < 0 OrElse index >= values.Length Then Continue For
				Dim wireindex As Integer = index + HEADERFIELDS
				If packed.Contains(Converter.ToString(wireindex)) Then Continue For
				fields(wireindex) = packtext(values(index))
				packed.Add(Converter.ToString(wireindex))
			Next
		End If
		fields(1) = StringHelper.SafeJoin(1, packed.ToArray)

		Return MainCrypt.EncryptStringToString(StringHelper.SafeJoin(0, fields), key, iv)

	End Function

	''' <summary>
	''' Reverses EncodeCommand: all fields with the packed ones unpacked, or Nothing when the
	''' line does not decrypt or lacks the header.
	''' </summary>
	Public Shared Function DecodeCommand(ByVal line As String, ByVal key() As Byte, ByVal iv() As Byte) As String()

		Dim text As String = MainCrypt.DecryptStringToString(line, key, iv)
		If text = "" Then Return Nothing

		Dim values() As String = StringHelper.SafeSplit(0, text)
		If values.Length < HEADERFIELDS Then Return Nothing

		Try
			For Each item As String In StringHelper.SafeSplit(1, values(1))
				Dim index As Integer = Integer.Parse(item, Globalization.CultureInfo.InvariantCulture)
				If index < HEADERFIELDS OrElse index >= values.Length Then Return Nothing
				values(index) = unpacktext(values(index))
			Next
		Catch ex As Exception
			Return Nothing
		End Try

		Return values

	End Function

	Private Shared Function packtext(ByVal text As String) As String

		Dim plain() As Byte = Encoding.UTF8.GetBytes(If(text, ""))
		Using target As New MemoryStream
			Using deflater As New DeflateStream(target, CompressionMode.Compress, True)
				deflater.Write(plain, 0, plain.Length)
			End Using
			Return Convert.ToBase64String(target.ToArray)
		End Using

	End Function

	Private Shared Function unpacktext(ByVal text As String) As String

		Using source As New MemoryStream(Convert.FromBase64String(text))
			Using inflater As New DeflateStream(source, CompressionMode.Decompress)
				Using reader As New StreamReader(inflater, Encoding.UTF8)
					Return reader.ReadToEnd
				End Using
			End Using
		End Using

	End Function

#End Region

End Class
