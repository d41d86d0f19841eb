''' <summary>
''' Frame opcodes of the WebSocket protocol. 8 and above are control frames.
''' </summary>
Public Enum WEBSOCKETOPCODE
    ''' <summary>
    ''' Data frame opcodes: 0 continues a fragmented message, whose type the first fragment set with
    ''' 1 (UTF-8 text) or 2 (binary).
    ''' </summary>
    CONTINUATION = 0
    TEXT = 1
    BINARY = 2
    ''' <summary>
    ''' Close, ping and pong carry no message data of their own here; ParseMessage hands only their
    ''' opcode to the ControlMessage event.
    ''' </summary>
    WEBSOCKETOPCODECLOSE = 8
    WEBSOCKETOPCODEPING = 9
    WEBSOCKETOPCODEPONG = 10
End Enum

''' <summary>
''' What a WebSocket connection serves. Only ATEASWEBSOCKETSERVICE parses text commands; the
''' services ranked above it ignore text frames.
''' </summary>
Public Enum WEBSOCKETSERVICE
    ATEASWEBSOCKETSERVICE = 0
    ATEASCOUNTERSERVICE = 1
End Enum

''' <summary>
''' State of one WebSocket connection. Bytes read from the socket go through ParseMessage, which
''' raises TextMessage, BinaryMessage or ControlMessage. Outgoing frames are built by preparemessage
''' and handed to the sender that CreateSender made, either the plain socket sender or the TLS
''' stream sender.
''' </summary>
Public Class StateWebSocket

    ''' <summary>
    ''' Size of receivedata. A caller fills this buffer from the connection and passes the byte
    ''' count to ParseMessage, so no single read may exceed 20480 bytes.
    ''' </summary>
    Public Const MAXRECEIVE As Integer = 20480
    ''' <summary>
    ''' Upper bound for both the 64-bit length of one frame and the summed payload of a fragmented
    ''' message. Either one over it makes ParseMessage return -1.
    ''' </summary>
    Public Const MAXPAYLOADSIZE As Integer = 1024 * 1024 * 50 '50 MB

    ''' <summary>
    ''' Passed as the limit argument of every SendAsync call for text frames, and for control frames
    ''' over TLS. SetMessageLimits can replace it.
    ''' </summary>
    Public Const DEFAULTTEXTMESSAGELIMIT As Integer = 1024
    Public Const DEFAULTBINARYMESSAGELIMIT As Integer = 8

    Public service As WEBSOCKETSERVICE
    Public isencrypted As Boolean

    Public socket As Net.Sockets.Socket
    ''' <summary>
    ''' ParseMessage reads this buffer from index 0 on each call. Any part of a frame left
    ''' unfinished stays in the receivemessage fields until the next call.
    ''' </summary>
    Public receivedata As Byte() = New Byte(MAXRECEIVE - 1) {}
    Public receivestring As String

    Public responsedata As Byte()
    Public responsedatasent As Integer

    Public closeconnection As Boolean
    Public closecounter As Integer
    Public path As String
    Public query As String
    Public host As String
    Public useragent As String
    Public origin As String

    Public secwebsocketkey As String

    Public keepalivetimer As Threading.Timer
    ''' <summary>
    ''' Tick count (ms) of the last pong; 0 until the first one arrives.
    ''' </summary>
    Public keepalivetickcount As ULong
    Public keepalivezerocount As Integer

    Public userinternalid As Long
    Public userdatastatus As Boolean
    Public expectedcommand As String
    Public refusecommand As Boolean
    Public userobject As Object

    Public socketstream As solrenor.BaseSocketStream
    Public sslstream As Net.Security.SslStream

    ''' <summary>
    ''' Only one of the two senders is created, chosen by the flag passed to CreateSender. The send
    ''' methods pick one by the isencrypted field, so both must hold the same value before anything
    ''' is sent.
    ''' </summary>
    Private socketsender As solrenor.BaseSocketSender
    Private streamsender As solrenor.BaseStreamSender

    ''' <summary>
    ''' Parser state: 0 reads the 2 header bytes, 1 the 2- or 8-byte extended length, 2 the 4-byte
    ''' mask, 3 the payload. Accumulated counts the bytes of the current part gathered so far, and
    ''' receivemessagedata is sized to that part.
    ''' </summary>
    Private receivemessagereadtype As Integer
    Private receivemessageaccumulated As Integer
    Private receivemessagedata As Byte() = New Byte(1) {}
    Private receivemessageheader As cWebSocketHeader
    Private receivemessagepayloadsize As Integer
    Private receivemessagepayloadextended As Integer
    Private receivemessagemask As Byte()

    ''' <summary>
    ''' Message-level state across fragments: the opcode of the first fragment, the unmasked payload
    ''' of each fragment in order, and their total size.
    ''' </summary>
    Private receivemessageacccode As WEBSOCKETOPCODE
    Private receivemessageaccdata As New List(Of Byte())
    Private receivemessageaccpayloadsize As Integer

    Private textmessagelimit As Integer = DEFAULTTEXTMESSAGELIMIT
    Private binarymessagelimit As Integer = DEFAULTBINARYMESSAGELIMIT


    Public Event TextMessage(websocket As StateWebSocket, message As String)
    Public Event BinaryMessage(websocket As StateWebSocket, message As Byte())
    Public Event ControlMessage(websocket As StateWebSocket, opcode As WEBSOCKETOPCODE)

    ''' <summary>
    ''' Returns "" when there is no socket or its remote end point can't be read.
    ''' </summary>
    Public Function GetRemoteAddress() As String

        If ((socket Is Nothing)) Then
            Return ""
        End If

        'Returns the "Remote" ip number
        Dim endpoint As Net.IPEndPoint
        Dim a As String

        Try
            endpoint = socket.RemoteEndPoint
        Catch ex As Exception
            Return ""
            'something is wrong with the socket
        End Try

        a = endpoint.Address.ToString

        ' An IPv4 peer on a dual-mode socket shows up as an IPv4-mapped IPv6 address. Cutting the
        ' 7-character "::ffff:" prefix leaves the plain dotted IPv4 text.
        If (a.StartsWith("::ffff:", StringComparison.OrdinalIgnoreCase)) Then
            a = a.Substring(7)
        End If

        Return a

    End Function

    ''' <summary>
    ''' Encodes the message as UTF-8 and sends it as one final TEXT frame. Returns what the sender's
    ''' SendAsync returns.
    ''' </summary>
    Public Overloads Function QueueTextMessage(message As String) As Boolean

        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(message)
        Dim data As Byte() = preparemessage(WEBSOCKETOPCODE.TEXT, New WebDataChunk(bytes, bytes.Length, 0))

        If (Not Me.isencrypted) Then
            Return socketsender.SendAsync(data, data.Length, textmessagelimit, 0, -1)
        Else
            Return streamsender.SendAsync(data, data.Length, textmessagelimit)
        End If

    End Function

    Public Overloads Function QueueBinaryMessage(data As Byte()) As Boolean

        Dim newdata As Byte() = preparemessage(WEBSOCKETOPCODE.BINARY, New WebDataChunk(data, data.Length, 0))

        If (Not Me.isencrypted) Then
            Return socketsender.SendAsync(newdata, newdata.Length, binarymessagelimit, 0, -1)
        Else
            Return streamsender.SendAsync(newdata, newdata.Length, binarymessagelimit)
        End If

    End Function

    ''' <summary>
    ''' Frames only size bytes of data starting at offset, not the whole array.
    ''' </summary>
    Public Overloads Function QueueBinaryMessage(data As Byte(), size As Integer, offset As Integer) As Boolean

        Dim newdata As Byte() = preparemessage(WEBSOCKETOPCODE.BINARY, New WebDataChunk(data, size, offset))

        If (Not Me.isencrypted) Then
            Return socketsender.SendAsync(newdata, newdata.Length, binarymessagelimit, 0, -1)
        Else
            Return streamsender.SendAsync(newdata, newdata.Length, binarymessagelimit)
        End If

    End Function

    ''' <summary>
    ''' The chunks are copied one after another, in order, into the payload of a single BINARY
    ''' frame.
    ''' </summary>
    Public Overloads Function QueueBinaryMessage(ParamArray datachunks As WebDataChunk()) As Boolean

        Dim data As Byte() = preparemessage(WEBSOCKETOPCODE.BINARY, datachunks)

        If (Not Me.isencrypted) Then
            Return socketsender.SendAsync(data, data.Length, binarymessagelimit, 0, -1)
        Else
            Return streamsender.SendAsync(data, data.Length, binarymessagelimit)
        End If

    End Function

    ''' <summary>
    ''' Sends a frame with this opcode and an empty payload, so a ping is just the two bytes 137 and
    ''' 0. On a plain socket it is sent at once with SendSync, skipping the queue; over TLS it is
    ''' queued under the text limit.
    ''' </summary>
    Public Function SendControlMessage(opcode As WEBSOCKETOPCODE) As Boolean

        Dim data As Byte() = preparemessage(opcode, New WebDataChunk() {})

        If (Not Me.isencrypted) Then
            Return socketsender.SendSync(data, data.Length)
        Else
            Return streamsender.SendAsync(data, data.Length, textmessagelimit)
        End If

    End Function

    Public Sub CreateSender(isencrypted As Boolean)

        If (Not isencrypted) Then
            socketsender = New solrenor.BaseSocketSender(socket, Net.Sockets.SocketType.Stream)
        Else
            streamsender = New solrenor.BaseStreamSender(sslstream)
        End If

    End Sub

    Public Sub CloseSender()

        If (Not socketsender Is Nothing) Then
            socketsender.Close()
        End If

    End Sub

    ''' <summary>
    ''' A value of zero or less leaves that limit unchanged.
    ''' </summary>
    Public Sub SetMessageLimits(textlimit As Integer, binarylimit As Integer)

        If (textlimit > 0) Then Me.textmessagelimit = textlimit
        If (binarylimit > 0) Then Me.binarymessagelimit = binarylimit

    End Sub

    ''' <summary>
    ''' Consumes exactly bytesread bytes of receivedata. A read can end inside a frame or hold
    ''' several frames, and each frame is finished as its last byte arrives. Returns -1 for a header
    ''' that cWebSocketHeader rejects or for a size over MAXPAYLOADSIZE, and 0 otherwise. A
    ''' bytesread of 0 changes nothing.
    ''' </summary>
    Public Function ParseMessage(bytesread As Integer) As Integer

        Dim a, b, c As Integer
        Dim messagebuffer As Byte()
        Dim offset As Integer

        Do

            Select Case Me.receivemessagereadtype

                Case 0

                    'Reading the first 2 bytes
                    a = 2 - Me.receivemessageaccumulated
                    b = bytesread - offset

                    ' Copies the smaller of what this part still needs and what the read still
                    ' holds. This is how a part split across two reads resumes where it stopped.
                    c = If(a > b, b, a)

                    Buffer.BlockCopy(Me.receivedata, offset, Me.receivemessagedata, Me.receivemessageaccumulated, c)
                    offset += c
                    Me.receivemessageaccumulated += c

                    If (Me.receivemessageaccumulated = 2) Then

                        Me.receivemessageheader = cWebSocketHeader.FromBytes(Me.receivemessagedata)

                        If ((Me.receivemessageheader Is Nothing)) Then
                            Return -1
                        End If

                        ' Only the first fragment of a message carries a nonzero data opcode.
                        ' Continuation frames (opcode 0) and control frames that arrive between
                        ' fragments leave the stored message opcode alone.
                        If (Not Me.receivemessageheader.iscontrol AndAlso Me.receivemessageheader.opcode <> 0) Then
                            Me.receivemessageacccode = Me.receivemessageheader.opcode
                        End If

                        ' The 7-bit length field: 0 to 125 is the length itself, 126 means a
                        ' 2-byte length follows, and 127 means an 8-byte one follows. Every frame
                        ' is read as carrying a 4-byte mask, as client frames do.
                        If (Me.receivemessageheader.payloadsize <= 125) Then

                            Me.receivemessagepayloadsize = Me.receivemessageheader.payloadsize
                            Me.receivemessagereadtype = 2
                            Me.receivemessageaccumulated = 0
                            Me.receivemessagedata = New Byte(3) {}

                        ElseIf (Me.receivemessageheader.payloadsize = 126) Then

                            Me.receivemessagereadtype = 1
                            Me.receivemessageaccumulated = 0
                            Me.receivemessagepayloadextended = 2
                            Me.receivemessagedata = New Byte(1) {}

                        ElseIf (Me.receivemessageheader.payloadsize = 127) Then

                            Me.receivemessagereadtype = 1
                            Me.receivemessageaccumulated = 0
                            Me.receivemessagepayloadextended = 8
                            Me.receivemessagedata = New Byte(7) {}

                        End If

                    End If

                Case 1

                    'Reading the extended bytes (payload size)
                    a = Me.receivemessagepayloadextended - Me.receivemessageaccumulated
                    b = bytesread - offset

                    c = If(a > b, b, a)

                    Buffer.BlockCopy(Me.receivedata, offset, Me.receivemessagedata, Me.receivemessageaccumulated, c)
                    offset += c
                    Me.receivemessageaccumulated += c

                    If (Me.receivemessageaccumulated = Me.receivemessagepayloadextended) Then

                        If (Me.receivemessagepayloadextended = 2) Then
                            Me.receivemessagepayloadsize = BitHelper.Convert2(Me.receivemessagedata, 0)
                        Else

                            Dim l As Long = BitHelper.Convert8(Me.receivemessagedata, 0)

                            ' A negative or over-50 MB length is refused, which also keeps the
                            ' conversion to Integer below from overflowing.
                            If (l < 0 OrElse l > MAXPAYLOADSIZE) Then
                                Return -1
                            End If

                            Me.receivemessagepayloadsize = CType(l, Integer)

                        End If

                        Me.receivemessagereadtype = 2
                        Me.receivemessageaccumulated = 0
                        Me.receivemessagedata = New Byte(3) {}

                    End If

                Case 2

                    'Reading the mask
                    a = 4 - Me.receivemessageaccumulated
                    b = bytesread - offset

                    c = If(a > b, b, a)

                    Buffer.BlockCopy(Me.receivedata, offset, Me.receivemessagedata, Me.receivemessageaccumulated, c)
                    offset += c
                    Me.receivemessageaccumulated += c

                    If (Me.receivemessageaccumulated = 4) Then

                        ' The filled 4-byte array becomes the mask, and a fresh array is made for
                        ' the payload, so the mask is never overwritten.
                        Me.receivemessagemask = Me.receivemessagedata
                        Me.receivemessagereadtype = 3
                        Me.receivemessageaccumulated = 0
                        Me.receivemessagedata = New Byte(Me.receivemessagepayloadsize - 1) {}

                        ' With an empty payload the frame is complete right now. Without this jump
                        ' the loop could end here, and a close or ping with no data would wait for
                        ' the next read before being handled.
                        If (Me.receivemessagepayloadsize = 0) Then
                            GoTo PayloadRead
                        End If

                    End If

                Case 3

PayloadRead:


                    'Reading the payload

                    a = Me.receivemessagepayloadsize - Me.receivemessageaccumulated
                    b = bytesread - offset

                    c = If(a > b, b, a)

                    Buffer.BlockCopy(Me.receivedata, offset, Me.receivemessagedata, Me.receivemessageaccumulated, c)
                    offset += c
                    Me.receivemessageaccumulated += c

                    If (Me.receivemessageaccumulated = Me.receivemessagepayloadsize) Then

                        Dim i As Integer

                        For i = 0 To Me.receivemessagepayloadsize - 1
                            ' Payload byte i is XORed with mask byte i mod 4; for example, byte 6
                            ' uses mask byte 2.
                            Me.receivemessagedata(i) = Me.receivemessagedata(i) Xor Me.receivemessagemask(i Mod 4)
                        Next

                        If (Not Me.receivemessageheader.iscontrol) Then

                            Me.receivemessageaccdata.Add(Me.receivemessagedata)
                            Me.receivemessageaccpayloadsize += Me.receivemessagepayloadsize

                            ' The limit applies to the whole message, so many small fragments
                            ' can't together exceed 50 MB.
                            If (Me.receivemessageaccpayloadsize > MAXPAYLOADSIZE) Then
                                Return -1
                            End If

                            If (Me.receivemessageheader.isfinal) Then

                                ' Only TEXT and BINARY messages raise an event. A message of any
                                ' other opcode is dropped, but its fragments are still cleared
                                ' below.
                                Select Case Me.receivemessageacccode

                                    Case WEBSOCKETOPCODE.TEXT

                                        Dim s As String = ""
                                        ' All fragments are joined before decoding, so a UTF-8
                                        ' character split between two fragments still decodes
                                        ' correctly.
                                        Dim t As Byte() = New Byte(Me.receivemessageaccpayloadsize - 1) {}
                                        Dim j As Integer, d As Integer = 0

                                        For j = 0 To Me.receivemessageaccdata.Count - 1
                                            Buffer.BlockCopy(Me.receivemessageaccdata(j), 0, t, d, Me.receivemessageaccdata(j).Length)
                                            d += Me.receivemessageaccdata(j).Length
                                        Next

                                        s = Text.Encoding.UTF8.GetString(t)

                                        RaiseEvent TextMessage(Me, s)

                                    Case WEBSOCKETOPCODE.BINARY

                                        Dim v As Byte() = New Byte(Me.receivemessageaccpayloadsize - 1) {}
                                        Dim j As Integer, d As Integer = 0

                                        For j = 0 To Me.receivemessageaccdata.Count - 1
                                            Buffer.BlockCopy(Me.receivemessageaccdata(j), 0, v, d, Me.receivemessageaccdata(j).Length)
                                            d += Me.receivemessageaccdata(j).Length
                                        Next

                                        RaiseEvent BinaryMessage(Me, v)


                                End Select

                                Me.receivemessageaccdata.Clear()
                                Me.receivemessageaccpayloadsize = 0

                            End If

                        Else

                            ' The control frame's payload is not passed on. Any fragments already
                            ' gathered are kept, so a ping in the middle of a fragmented message
                            ' doesn't break it.
                            RaiseEvent ControlMessage(Me, Me.receivemessageheader.opcode)

                        End If

                        ' Back to reading a 2-byte header for the next frame, which may already be
                        ' in this same read.
                        Me.receivemessagereadtype = 0
                        Me.receivemessageaccumulated = 0
                        Me.receivemessagedata = New Byte(1) {}

                    End If

            End Select


        Loop Until offset = bytesread

        Return 0

    End Function

    ''' <summary>
    ''' Builds one unmasked, final frame. Its header is 2, 4 or 10 bytes: a 300-byte payload gives
    ''' second byte 126, the length 300 in bytes 2 and 3, and 304 bytes in all; a 70000-byte payload
    ''' gives 127, an 8-byte length, and 70010 bytes.
    ''' </summary>
    Private Function preparemessage(opcode As WEBSOCKETOPCODE, ParamArray datachunks As WebDataChunk()) As Byte()

        Dim firstbyte, secondbyte As Byte, leb, i, start, totaldatasize As Integer
        Dim belb As Long
        Dim bessb As UShort
        Dim newdata As Byte()

        ' The FIN bit is set on every outgoing frame, so messages are never sent in fragments; the
        ' mask bit stays 0.
        firstbyte = 128 'Only servidor FIN
        firstbyte = firstbyte Or opcode

        'Calculating the total size
        totaldatasize = 0

        For i = 0 To datachunks.Length - 1
            totaldatasize += datachunks(i).chunksize
        Next

        If (totaldatasize <= 125) Then

            secondbyte = CByte(totaldatasize)
            leb = 2 + totaldatasize
            start = 2

        ElseIf (totaldatasize <= 65535) Then

            secondbyte = 126
            bessb = CType(totaldatasize, UShort)

            leb = 4 + totaldatasize
            start = 4

        Else

            secondbyte = 127
            belb = CType(totaldatasize, Long)

            leb = 10 + totaldatasize
            start = 10

        End If

        newdata = New Byte(leb - 1) {}

        newdata(0) = firstbyte
        newdata(1) = secondbyte

        ' Both stay 0 when the payload is 125 bytes or less, and are above 0 whenever their branch
        ' ran, so exactly the matching length field gets written.
        If (belb > 0) Then
            BitHelper.ConvertBack8(newdata, 2, belb)
        ElseIf (bessb > 0) Then
            BitHelper.ConvertBack2(newdata, 2, bessb)
        End If

        ' Control frames have no chunks and end after their 2-byte header.
        If (totaldatasize > 0) Then

            For i = 0 To datachunks.Length - 1
                Buffer.BlockCopy(datachunks(i).chunkdata, datachunks(i).chunkoffset, newdata, start, datachunks(i).chunksize)
                start += datachunks(i).chunksize
            Next

        End If

        Return newdata

    End Function

    Private Sub writecallback(ar As IAsyncResult)

        Try
            sslstream.EndWrite(ar)
        Catch ex As Exception

        End Try

    End Sub


End Class
