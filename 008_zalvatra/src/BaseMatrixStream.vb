' Shared state and gating for matrix streams. PassSample decides which samples reach a subclass's
' HandleSample, using the frame rate and high flag that Update stores through updatedevicecontext.
' Subclasses then call auditvideosample, and they set keyframeflag after a failed send or a full
' queue to restart its wait for a starting subtype. streamhandle is an AutoResetEvent created
' signalled and used as a lock; every path that waits on it sets it again.
Imports System.Threading
Imports solrenor
Imports belnotec
Imports telnotro
Imports pelbera

Public MustInherit Class BaseMatrixStream

    Public streamtype As Integer
    Public streamplain As Boolean
    Public streamdecode As Boolean
    Public streammediatypeset As Boolean
    ''' <summary>
    ''' -1 means no rate has been set yet; PassSample drops every sample until updatedevicecontext
    ''' stores one.
    ''' </summary>
    Public streamframerate As Double = -1
    Public streamishigh As Integer

    Public connectionid As Long
    Public connected As Boolean

    Public matrixchannel As BaseMatrixChannel
    Public netmanager As cNetManager
    Public websocketserver As belsarel.NORTEVIOWebSocketServer

    Public userinternalid As Long
    Public usergroupid As Integer
    Public userallowaction As Boolean
    Public userallowjson As Boolean

    Protected streamdeviceid As Short
    Protected globaltimer As dalbemex.MainTimer
    Protected mediasender As cMediaSender
    Protected streamhandle As New AutoResetEvent(True)

    Protected sampledifference As Long
    Protected sampletimestamp As Long

    Protected keyframesubtype As Short
    ''' <summary>
    ''' Starts True, so the audit refuses everything except starting subtypes until one arrives.
    ''' </summary>
    Protected keyframeflag As Boolean = True
    ''' <summary>
    ''' Latched by the first keyframe in PassSample's forward-all mode, and cleared when
    ''' updatedevicecontext enters that mode.
    ''' </summary>
    Dim resyncflag As Boolean

    Public Event Disconnected(sender As BaseMatrixStream, stream As Integer)
    Public MustOverride Sub HandleSample(sample As MediaSample)
    Public MustOverride Sub Close()

    Public Sub New(timer As dalbemex.MainTimer)

        globaltimer = timer

    End Sub

    Public Function GetDevice() As Short
        Return streamdeviceid
    End Function

    Public Sub ForceSync()
        keyframeflag = True
    End Sub

    Public Sub Update(channel As BaseMatrixChannel,
                      internalid As Long,
                      groupid As Integer,
                      deviceid As Short,
                      framerate As Double,
                      ishigh As Integer)

        streamhandle.WaitOne()

        matrixchannel = channel

        userinternalid = internalid
        usergroupid = groupid

        updatedevicecontext(deviceid, framerate, ishigh)
        mediasender?.SetBufferLevel(8, 0)

        streamhandle.Set()

    End Sub

    Public Sub PassSample(sample As MediaSample)

        streamhandle.WaitOne()

        If Not streammediatypeset OrElse streamframerate = -1 Then
            streamhandle.Set()
            Exit Sub
        End If

        If sample.mediatype = 1 Then
            If connected Then HandleSample(sample)
            streamhandle.Set()
            Exit Sub
        End If

        ' A rate of 0, or the high flag with a mediasubtype other than 1, forwards every sample
        ' from the first keyframe on.
        If streamframerate = 0 OrElse (streamishigh = 1 AndAlso sample.mediasubtype <> 1) Then
            If connected Then
                If sample.videokeyframe Then resyncflag = True
                If resyncflag Then HandleSample(sample)
            End If
            streamhandle.Set()
            Exit Sub
        End If

        If Not sample.videokeyframe Then
            streamhandle.Set()
            Exit Sub
        End If

        ' Only keyframes get here, at most one per interval. With sampledifference 2000000 and a
        ' due time of 10000000, a keyframe at 10500000 is forwarded and moves the due time to
        ' 12000000, so one at 11000000 is dropped. A due time that is behind the sample is pulled
        ' up to the sample's timestamp.
        If sample.relativetimestamp >= sampletimestamp Then

            sampletimestamp += sampledifference
            If sampletimestamp < sample.relativetimestamp Then
                sampletimestamp = sample.relativetimestamp
            End If

            If connected Then HandleSample(sample)

        Else

            ' A keyframe more than one interval before the due time resets the due time to its own
            ' timestamp without being forwarded, so the next keyframe at or after it can pass.
            If sampletimestamp - sample.relativetimestamp > sampledifference Then

                sampletimestamp = sample.relativetimestamp

            End If

        End If

        streamhandle.Set()

    End Sub

    Public Overridable Sub HandleJSON(datalist As List(Of String), totalcount As Long)

    End Sub

    Protected Sub updatedevicecontext(deviceid As Short, framerate As Double, ishigh As Integer)

        streammediatypeset = True
        streamdeviceid = deviceid

        ' An unchanged rate and flag keep the running schedule, but the device id and mediatypeset
        ' are still refreshed.
        If streamframerate = framerate AndAlso streamishigh = ishigh Then Exit Sub

        streamframerate = framerate
        streamishigh = ishigh

        If framerate > 0 Then
            ' A framerate of 5 gives 10000000 / 5 = 2000000 timestamp units, and the schedule
            ' restarts at the timer's current relative timestamp.
            sampledifference = 10000000 / framerate
            sampletimestamp = globaltimer.GetRelativeTimeStamp()
        End If

        If framerate = 0 OrElse ishigh = 1 Then resyncflag = False

    End Sub

    Protected Function auditvideosample(subtype As Short) As Boolean

        Select Case subtype

            ' Subtype 1 passes but leaves keyframeflag set, so dependents after it are refused.
            Case 1

                keyframesubtype = 1
                keyframeflag = True

            Case 21, 30, 40, 11

                keyframesubtype = subtype
                keyframeflag = False

            Case Else

                If keyframeflag Then Return False

                ' Each dependent needs its own starter: 23 after 21, 31 after 30, 42 after 40 and
                ' 12 after 11. A mismatch sets keyframeflag and refuses the sample, and other
                ' subtypes pass while the flag is clear.
                Select Case subtype
                    Case 23
                        If keyframesubtype <> 21 Then
                            keyframeflag = True
                            Return False
                        End If
                    Case 31
                        If keyframesubtype <> 30 Then
                            keyframeflag = True
                            Return False
                        End If
                    Case 42
                        If keyframesubtype <> 40 Then
                            keyframeflag = True
                            Return False
                        End If
                    Case 12
                        If keyframesubtype <> 11 Then
                            keyframeflag = True
                            Return False
                        End If
                End Select

        End Select

        Return True

    End Function

    Protected Sub firedisconnectedevent(stream As Integer)

        ' The event is raised on a thread-pool thread, so handlers run apart from the caller, such
        ' as a sender's disconnect callback.
        ThreadPool.QueueUserWorkItem(Sub()
                                         RaiseEvent Disconnected(Me, stream)
                                     End Sub)

    End Sub

    Public Delegate Sub DecodeAction(deviceid As Short, absolutetimestamp As Long, relativetimestamp As Long, imagesize As IntSize, sample As MediaSample, pointer As PointerState, buffer As BufferState, gpucontext As Integer, videotype As SAMPLEVIDEOTYPE)

End Class
