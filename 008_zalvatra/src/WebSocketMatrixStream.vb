' Sends samples to one WebSocket client. Subtype 1 payloads go out as raw binary messages, and
' subtypes 21, 30 and 40 with their dependents go out as fragments from a live MP4 sink, preceded
' once by its header fragment. Any failure sets keyframeflag so sending resumes at the next
' starting subtype, and HandleJSON forwards a sliding window of text entries.
Imports belnotec
Imports pelbera

Public Class WebSocketMatrixStream : Inherits BaseMatrixStream

    Dim connectedsocket As StateWebSocket
    Dim mp4sink As New MediaMP4Sink(MP4SINKMODES.LIVE)
    Dim mp4init As Boolean
    Dim jsonoffset As Long

    Public Sub New(timer As dalbemex.MainTimer)

        MyBase.New(timer)

        streamtype = 1
        streamplain = True

    End Sub

    Public Sub Open(socket As StateWebSocket, id As Long)

        connectedsocket = socket
        connectionid = id
        connected = True

    End Sub

    Public Overrides Sub Close()

        websocketserver.CloseSocket(connectedsocket, True)

    End Sub

    Public Overrides Sub HandleSample(sample As MediaSample)

        If sample.mediatype = 1 Then Exit Sub

        Dim videosample As MediaSample = sample
        Dim absolutetimestamp As Long

        ' Action samples need userallowaction; without it they are dropped and dependents are
        ' refused.
        If sample.IsAction AndAlso userallowaction = False Then
            keyframeflag = True
            Exit Sub
        End If

        If auditvideosample(videosample.videosubtype) = False Then Exit Sub

        Dim enqueueflag As Boolean

        ' Routing follows the last starting subtype, so subtype 11 and its dependents are never
        ' sent and keep keyframeflag set.
        If keyframesubtype = 1 Then

            enqueueflag = connectedsocket.QueueBinaryMessage(videosample.samplebuffer, videosample.datasize - MediaSample.HEADERSIZE, MediaSample.HEADERSIZE)

        ElseIf keyframesubtype = 21 OrElse keyframesubtype = 30 OrElse keyframesubtype = 40 Then

            ' mp4init stays True for the connection, so the header is sent once.
            If mp4init = False Then

                Dim headerfragment = mp4sink.GetMediaHeaderFragment(videosample, Nothing)

                If headerfragment Is Nothing Then
                    keyframeflag = True
                    Return
                End If

                enqueueflag = connectedsocket.QueueBinaryMessage({New WebDataChunk(absolutetimestamp, mp4sink.configdata), New WebDataChunk(headerfragment, headerfragment.Length, &H0)})

                If enqueueflag = False Then
                    keyframeflag = True
                    Return
                End If

                mp4init = True

            End If

            Dim fragment = mp4sink.GetVideoDataFragment(videosample, absolutetimestamp, -1, -1)

            If fragment Is Nothing Then
                keyframeflag = True
                Return
            End If

            enqueueflag = connectedsocket.QueueBinaryMessage({New WebDataChunk(absolutetimestamp, mp4sink.configdata), New WebDataChunk(fragment, fragment.Length, &H0)})

        Else
            enqueueflag = False
        End If

        If enqueueflag = False Then keyframeflag = True

    End Sub

    Public Overrides Sub HandleJSON(datalist As List(Of String), totalcount As Long)

        ' datalist holds the last datalist.Count of totalcount entries, and jsonoffset counts the
        ' entries already sent. With totalcount 100, 10 entries and jsonoffset 85, datacount is
        ' capped to 10 and jsonoffset moves to 90, which skips 85 to 89, then indexes 0 to 9 are
        ' sent. A failed enqueue stops the loop with jsonoffset at that entry, so the entry is
        ' retried on the next call.
        Dim datacount = totalcount - jsonoffset

        If datacount > datalist.Count Then datacount = datalist.Count
        If jsonoffset < totalcount - datalist.Count Then jsonoffset = totalcount - datalist.Count

        For a = datalist.Count - datacount To datalist.Count - 1
            If connectedsocket.QueueTextMessage(datalist(a)) = False Then Exit For
            jsonoffset += 1
        Next

    End Sub

End Class
