' Gives each incoming TCP connection a channel and forwards the sample data that connection
' receives to audio uploaders on one or more devices. AddConnectionEx stores a new channel in a
' fixed table of MAXCHANNELS slots and sends the connection its 8-byte id. A later OpenChannel
' call with that id attaches brand-specific uploaders for the listed devices, first taking a
' device away from another channel when the new request's priority value is higher. Sample data
' then fans out to every uploader on the channel, and a disconnect clears the channel on a pool
' thread so the slot can be reused. matrixhandle guards the table and each channelhandle guards
' its channel's lists; where both are taken, matrixhandle comes first.
Imports priraren
Imports pelbera
Imports belnotec
Imports selrorex
Imports dalbemex

Public Class cUploadMatrix

    ''' <summary>
    ''' Size of the slot table; AddConnectionEx returns -1 once every slot holds a channel with a
    ''' nonzero id.
    ''' </summary>
    Private Const MAXCHANNELS As Integer = 2000
    ''' <summary>
    ''' Repeat interval given to new Axis and Sanyo senders for a device just taken from another
    ''' channel; devices that were not held elsewhere get 0.
    ''' </summary>
    Private Const DELAYONREPEATINTERVAL As Integer = 750
    Private Const ONVIFDATASIZE As Integer = 1000
    Private Const RTSPPORT As Integer = 554
    ''' <summary>
    ''' Created signaled so the first WaitOne passes; it then acts as the lock around the slot table
    ''' and the id counter.
    ''' </summary>
    Private matrixhandle As New Threading.AutoResetEvent(True)
    Protected sharedmutex As New CommonSharedMutex
    ''' <summary>
    ''' Last id handed out, incremented under matrixhandle. The first connection therefore gets 1,
    ''' which leaves 0 free to mark a cleared slot.
    ''' </summary>
    Private remoteconnectionid As Long
    Private uploadchannels(MAXCHANNELS - 1) As cUploadChannel
    Private matrixglobaltimer As MainTimer
    Private matrixcertificatecallback As DeviceCertificateCallback


    ''' <summary>
    ''' Per-connection state. devicelist maps a device id to its priority, and uploadersortedlist
    ''' maps the same ids to their uploaders; entries are added and removed in pairs. uploadflag
    ''' turns on once OpenChannel has attached uploaders, and sampledatahandler drops data until
    ''' then.
    ''' </summary>
    Private Class cUploadChannel

        Public connectionid As Long
        Public serverreceiver As cTCPServerReceiver(Of cUploadChannel)
        Public devicelist As New SortedList(Of Integer, Integer)
        Public uploadersortedlist As New SortedList(Of Integer, IAudioUpload)
        Public uploadflag As Boolean
        Public channelhandle As New Threading.AutoResetEvent(True)

    End Class

    Public Sub New(timer As MainTimer, callback As DeviceCertificateCallback)
        MyBase.New
        matrixglobaltimer = timer
        matrixcertificatecallback = callback
    End Sub

    ''' <summary>
    ''' Returns 0 on success, or -1 when no slot is free, in which case nothing is sent on the
    ''' socket. The table lock is released before the id is sent. A failure to start the send is
    ''' ignored and the method still returns 0.
    ''' </summary>
    Public Function AddConnectionEx(socket As Net.Sockets.Socket) As Integer
        Dim i As Integer

        Dim connid As Long
        Dim bresponse() As Byte
        Dim c As cUploadChannel

        matrixhandle.WaitOne()
        i = getnewchannelcontext()
        If (i = -1) Then
            matrixhandle.Set()
            Return -1
        End If
        ' Ids only grow, so a reused slot never receives an id that was handed out before.
        remoteconnectionid += 1
        connid = remoteconnectionid
        bresponse = BitConverter.GetBytes(connid)
        c = New cUploadChannel
        c.connectionid = connid
        ' The receiver keeps the channel as its context, and channeldisconnectedhandler reads it
        ' back from there.
        c.serverreceiver = New cTCPServerReceiver(Of cUploadChannel)(c, socket, connid, New Action(Of cMediaSender, Long)(AddressOf channeldisconnectedhandler))
        AddHandler c.serverreceiver.SampleData, AddressOf sampledatahandler
        uploadchannels(i) = c
        matrixhandle.Set()
        Dim s As cSendState
        s = New cSendState
        s.socket = socket
        s.data = bresponse
        s.sent = 0
        Try
            ' Only the first send starts here; sendcallback finishes the 8 bytes if the socket
            ' accepts fewer.
            socket.BeginSend(bresponse, 0, 8, Net.Sockets.SocketFlags.None, AddressOf sendcallback, s)
        Catch ex As Exception

        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Calls ReleaseWait on sharedmutex first. Then, for each stored channel and under that
    ''' channel's lock, it closes the receiver and closes every uploader if uploaders were attached
    ''' to a live connection. Lists and slots are left as they are.
    ''' </summary>
    Public Sub Close()
        Dim i As Integer
        Dim n As KeyValuePair(Of Integer, IAudioUpload)

        sharedmutex.ReleaseWait()

        For i = 0 To MAXCHANNELS - 1
            If (Not (uploadchannels(i) Is Nothing)) Then
                uploadchannels(i).channelhandle.WaitOne()
                uploadchannels(i).serverreceiver.Close()
                If (uploadchannels(i).uploadflag AndAlso (uploadchannels(i).connectionid > 0)) Then
                    For Each n In uploadchannels(i).uploadersortedlist
                        n.Value.AudioClose()
                    Next
                End If
                uploadchannels(i).channelhandle.Set()
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the ids of devices that got a new uploader on the caller's channel. dsuccess marks
    ''' devices left where they are, and drepeat marks devices just removed from another channel.
    ''' With count 0 both arrays are empty, TrueForAll returns True and nothing is created.
    ''' matrixhandle is held for the whole call and released in the outer Finally.
    ''' </summary>
    Public Function OpenChannel(connectionid As Long, devicerowlist As List(Of MainServerDataSet.DEVICESRow), prioritylist As List(Of Integer), devicetypelist As List(Of MainDeviceType), streamrowlist As List(Of MainServerDataSet.STREAMSRow), dynamicaddressrowlist As List(Of MainServerDataSet.DYNAMICADDRESSRow), count As Integer, brandid As Integer) As List(Of Short)
        Dim i As Integer
        Dim j As Integer, k As Integer
        Dim deviceid As Integer
        Dim priority As Integer
        Dim devicepriority As Integer
        Dim dsuccess(count - 1) As Boolean
        Dim drepeat(count - 1) As Boolean
        Dim uploadconnectionindex As Integer

        Dim deviceidlist As New List(Of Short)

        matrixhandle.WaitOne()
        Try

        uploadconnectionindex = -1
        ' Finds the slot of the caller's connection; if the id is not in the table the index stays
        ' -1 and no uploader is created.
        For j = 0 To MAXCHANNELS - 1
            If (Not (uploadchannels(j) Is Nothing)) Then
                uploadchannels(j).channelhandle.WaitOne()
                If (uploadchannels(j).connectionid = connectionid) Then
                    uploadconnectionindex = j
                End If
                uploadchannels(j).channelhandle.Set()
            End If
        Next
        For i = 0 To count - 1
            deviceid = devicerowlist(i).id
            priority = prioritylist(i)
            For j = 0 To MAXCHANNELS - 1
                If (Not (uploadchannels(j) Is Nothing)) Then
                    uploadchannels(j).channelhandle.WaitOne()
                    If (uploadchannels(j).devicelist.TryGetValue(deviceid, devicepriority)) Then
                        ' Example: a device held at priority 5 stays put for a request at 3 or 5,
                        ' but a request at 7 closes its uploader and removes it from that channel.
                        ' When the caller's channel was not found, an existing device is always
                        ' left alone.
                        If ((priority <= devicepriority) OrElse (uploadconnectionindex = -1)) Then
                            dsuccess(i) = True
                        Else
                            drepeat(i) = True
                            Try
                                uploadchannels(j).uploadersortedlist(deviceid).AudioClose()
                            Catch
                                uploadchannels(j).channelhandle.Set()
                                Throw
                            End Try
                            uploadchannels(j).devicelist.Remove(deviceid)
                            uploadchannels(j).uploadersortedlist.Remove(deviceid)
                        End If
                        If (dsuccess(i)) Then
                            uploadchannels(j).channelhandle.Set()
                            ' A kept device ends the scan, while a removed one keeps it going, so
                            ' copies on later channels are compared too.
                            Exit For
                        End If
                    End If
                    uploadchannels(j).channelhandle.Set()
                End If
            Next
        Next
        If (uploadconnectionindex <> -1) Then
            ' Nothing to attach when every device is already served by some channel.
            If (Not Array.TrueForAll(Of Boolean)(dsuccess, (Function(item As Boolean) (item)))) Then
                uploadchannels(uploadconnectionindex).channelhandle.WaitOne()
                Try
                Select Case (brandid)
                    Case DEVICEBRANDS.AXIS
                        ' Each brand sets up the receiver with its own two values before its
                        ' uploaders are created.
                        uploadchannels(uploadconnectionindex).serverreceiver.Setup(480, 0)
                        For i = 0 To dsuccess.Length - 1
                            If (Not (dsuccess(i))) Then
                                Dim repeatinterval As Integer
                                If (drepeat(i)) Then
                                    repeatinterval = DELAYONREPEATINTERVAL
                                Else
                                    repeatinterval = 0
                                End If
                                Dim s As New AxisAudioSender(devicerowlist(i).address, devicerowlist(i).username, devicerowlist(i).password, repeatinterval)
                                s.Start()
                                deviceid = devicerowlist(i).id
                                uploadchannels(uploadconnectionindex).devicelist.Add(deviceid, prioritylist(i))
                                uploadchannels(uploadconnectionindex).uploadersortedlist.Add(deviceid, s)
                                deviceidlist.Add(deviceid)
                            End If
                        Next
                    Case DEVICEBRANDS.SANYO
                        uploadchannels(uploadconnectionindex).serverreceiver.Setup(2950, 20)
                        For i = 0 To dsuccess.Length - 1
                            If (Not (dsuccess(i))) Then
                                Dim repeatinterval As Integer
                                If (drepeat(i)) Then
                                    repeatinterval = DELAYONREPEATINTERVAL
                                Else
                                    repeatinterval = 0
                                End If
                                Dim s As New pelbera.SanyoAudioSender(devicerowlist(i).address, devicerowlist(i).username, devicerowlist(i).password, repeatinterval)
                                s.Start()
                                deviceid = devicerowlist(i).id
                                uploadchannels(uploadconnectionindex).devicelist.Add(deviceid, prioritylist(i))
                                uploadchannels(uploadconnectionindex).uploadersortedlist.Add(deviceid, s)
                                deviceidlist.Add(deviceid)
                            End If
                        Next
                    Case DEVICEBRANDS.WISENET
                        uploadchannels(uploadconnectionindex).serverreceiver.Setup(ONVIFDATASIZE, 0)
                        For i = 0 To dsuccess.Length - 1
                            If (Not (dsuccess(i))) Then
                                Dim url As String
                                Dim drow As MainServerDataSet.DEVICESRow
                                Dim dtype As MainDeviceType
                                Dim SID As Short
                                Dim ipport As Integer
                                Dim ip As String
                                Dim port As Integer
                                Dim transport As RTPTransport
                                Dim r As BaseRTSPParser
                                url = ""
                                drow = devicerowlist(i)
                                dtype = devicetypelist(i)
                                SID = drow.id
                                transport = gettransportfromprofile(streamrowlist(i).profile)
                                ip = ""
                                ' ip is passed in empty and the rtsp URL is then built from it; a
                                ' returned port of 0 becomes 80.
                                ipport = CommonShared.GetNetworkPort(drow.address, ip)
                                url = "rtsp://" + ip
                                If (ipport = 0) Then
                                    ipport = 80
                                End If
                                ' fakevideo 0 builds the URL from the type's ports and the row's
                                ' port; any other value uses the auxiliary form.
                                If (dtype.fakevideo = 0) Then
                                    url = URLHelper.ComposeWisenet(url, dtype.ports, drow.port, SID, 0)
                                Else
                                    url = URLHelper.ComposeWisenetAux(url)
                                End If
                                ' Each device id gets its own block of 8 local ports above 22200:
                                ' SID 1 starts at 22200, SID 4 at 22224.
                                r = New BaseRTSPParser(dtype.brandid, 0, SID, 0, drow.address, url, RTSPPORT, drow.username, drow.password, transport, 22200 + (SID - 1) * 8, True, matrixglobaltimer, True, ipport, drow.usessl, "GET_PARAMETER", False, 0, matrixcertificatecallback, True)
                                r.Attach()
                                deviceid = devicerowlist(i).id
                                uploadchannels(uploadconnectionindex).devicelist.Add(deviceid, prioritylist(i))
                                uploadchannels(uploadconnectionindex).uploadersortedlist.Add(deviceid, r)
                                deviceidlist.Add(deviceid)
                            End If
                        Next
                    Case DEVICEBRANDS.ONVIF
                        uploadchannels(uploadconnectionindex).serverreceiver.Setup(ONVIFDATASIZE, 0)
                        For i = 0 To dsuccess.Length - 1
                            If (Not (dsuccess(i))) Then
                                Dim url As String
                                Dim drow As MainServerDataSet.DEVICESRow
                                Dim dtype As MainDeviceType
                                Dim SID As Short
                                Dim ipport As Integer
                                Dim ip As String
                                Dim port As Integer
                                Dim transport As RTPTransport
                                Dim r As ONVIFRTSPParser
                                url = ""
                                drow = devicerowlist(i)
                                dtype = devicetypelist(i)
                                SID = drow.id
                                transport = gettransportfromprofile(streamrowlist(i).profile)
                                ' Unlike the Wisenet case, the address is passed unchanged, and
                                ' the stream token and the row's media service addresses locate
                                ' the stream.
                                ip = drow.address
                                port = 0
                                ipport = CommonShared.GetNetworkPort(ip, "")
                                If (ipport = 0) Then
                                    ipport = 80
                                End If
                                r = New ONVIFRTSPParser(dtype.brandid, 0, SID, 0, drow.address, RTSPPORT, streamrowlist(i).token, drow.username, drow.password, transport, 22200 + (SID - 1) * 8, True, matrixglobaltimer, ipport, drow.usessl, dynamicaddressrowlist(i).mediaservice, dynamicaddressrowlist(i).media2service, dtype.authtype, dtype.mediaservice, 0, matrixcertificatecallback, True)
                                r.Attach()
                                deviceid = devicerowlist(i).id
                                uploadchannels(uploadconnectionindex).devicelist.Add(deviceid, prioritylist(i))
                                uploadchannels(uploadconnectionindex).uploadersortedlist.Add(deviceid, r)
                                deviceidlist.Add(deviceid)
                            End If
                        Next
                End Select
                ' Set only after the Select completes. This includes a brand not listed, for which
                ' no uploader is added. An exception before this line leaves the flag unchanged,
                ' and the Finally still releases the channel.
                uploadchannels(uploadconnectionindex).uploadflag = True
                Finally
                uploadchannels(uploadconnectionindex).channelhandle.Set()
                End Try
            End If
        End If

        Finally
        matrixhandle.Set()
        End Try

        Return deviceidlist
    End Function

    ''' <summary>
    ''' Closes the whole receiver of the first channel that holds the device, not only that device's
    ''' uploader; the lists are not touched here.
    ''' </summary>
    Public Sub CloseChannel(deviceid As Short)
        Dim i As Integer

        matrixhandle.WaitOne()
        For i = 0 To MAXCHANNELS - 1
            If (Not (uploadchannels(i) Is Nothing)) Then
                uploadchannels(i).channelhandle.WaitOne()
                If (uploadchannels(i).devicelist.ContainsKey(deviceid)) Then
                    uploadchannels(i).serverreceiver.Close()
                    uploadchannels(i).channelhandle.Set()
                    Exit For
                Else
                    uploadchannels(i).channelhandle.Set()
                End If
            End If
        Next
        matrixhandle.Set()
    End Sub

    ''' <summary>
    ''' Adds the bytes just sent and, while fewer than 8 have gone out, sends the rest from the same
    ''' buffer. Any socket error ends the sequence without notice.
    ''' </summary>
    Private Sub sendcallback(ar As IAsyncResult)
        Dim s As cSendState
        Dim n As Integer

        s = ar.AsyncState

        Try
            s.sent += s.socket.EndSend(ar)
        Catch ex As Exception
            Return
        End Try

        If (s.sent < 8) Then
            Try
                s.socket.BeginSend(s.data, s.sent, 8 - s.sent, Net.Sockets.SocketFlags.None, AddressOf sendcallback, s)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called with matrixhandle held. Returns a slot that was never filled or one whose connection
    ''' was cleared to id 0; AddConnectionEx replaces whatever channel object was there.
    ''' </summary>
    Private Function getnewchannelcontext() As Integer
        Dim i As Integer

        For i = 0 To MAXCHANNELS - 1
            If (uploadchannels(i) Is Nothing) Then
                Return i
            ElseIf (uploadchannels(i).connectionid = 0) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Sub channeldisconnectedhandler(sender As cMediaSender, connectionid As Long)

        Dim uploadchannel As cUploadChannel

        uploadchannel = CType(sender, cTCPServerReceiver(Of cUploadChannel)).GetContext
        ' Cleanup waits on channelhandle, so it runs on a pool thread instead of on the receiver's
        ' callback thread.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf channeldisconnectedhandlerasync, uploadchannel)
    End Sub

    Private Sub channeldisconnectedhandlerasync(state As Object)
        Dim uploadchannel As cUploadChannel

        Dim n As KeyValuePair(Of Integer, IAudioUpload)

        uploadchannel = state

        ' Cleanup runs only when sharedmutex can be entered; otherwise the channel keeps its lists
        ' and its id.
        If (sharedmutex.TryEnter) Then

            uploadchannel.channelhandle.WaitOne()

            RemoveHandler uploadchannel.serverreceiver.SampleData, AddressOf sampledatahandler
            ' Uploaders are closed only if OpenChannel had attached them.
            If (uploadchannel.uploadflag) Then
                For Each n In uploadchannel.uploadersortedlist
                    n.Value.AudioClose()
                Next
            End If
            uploadchannel.devicelist.Clear()
            uploadchannel.uploadersortedlist.Clear()
            ' Id 0 marks the slot as free for getnewchannelcontext and makes sampledatahandler
            ' drop any further data.
            uploadchannel.connectionid = 0

            uploadchannel.channelhandle.Set()

            sharedmutex.Leave()
        End If
    End Sub

    ''' <summary>
    ''' Forwards the same buffer and size to every uploader in device-id order while holding the
    ''' channel lock. This keeps OpenChannel and cleanup from changing the list during the loop.
    ''' </summary>
    Private Sub sampledatahandler(channel As cUploadChannel, data As Byte(), datasize As Integer)
        Dim e As KeyValuePair(Of Integer, IAudioUpload)


        channel.channelhandle.WaitOne()

        If ((Not (channel.uploadflag)) OrElse (channel.connectionid = 0)) Then
            channel.channelhandle.Set()
            Return
        End If
        For Each e In channel.uploadersortedlist
            e.Value.AudioData(data, datasize)
        Next

        channel.channelhandle.Set()
    End Sub

    ''' <summary>
    ''' Maps a stored profile string to a transport. axrtpu gives UDP unless noudp is set, and
    ''' axrtsphttp combines RTSPOVERHTTP with RTPOVERRTSP. Any other string, including Nothing,
    ''' gives RTPOVERRTSP.
    ''' </summary>
    Public Shared Function gettransportfromprofile(profile As String, Optional noudp As Boolean = False) As RTPTransport
        Select Case profile
            Case "axrtpu"
                If (noudp) Then
                    Return RTPTransport.RTPOVERRTSP
                Else
                    Return RTPTransport.RTPOVERUDP
                End If
            Case "axrtsp"
                Return RTPTransport.RTPOVERRTSP
            Case "axrtsphttp"
                Return RTPTransport.RTSPOVERHTTP Or RTPTransport.RTPOVERRTSP
            Case Else
                Return RTPTransport.RTPOVERRTSP
        End Select
    End Function
End Class
