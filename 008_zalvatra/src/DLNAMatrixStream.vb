' Streams live video to one DLNA client over an accepted TCP socket as an HTTP response carrying
' fragmented MP4. Open starts a background receive loop and a periodic activity timer.
' HandleSample then sends the HTTP header once, the MP4 init fragment once, and one data fragment
' per accepted sample through a BaseSocketSender. Any of three paths can end the connection: the
' receive loop ending, the timer finding no sender activity, or Close. All three go through
' closecore, which tears everything down once and raises the disconnected event.
Imports pelbera
Imports belnotec
Imports solrenor
Imports telnotro
Imports System.Net.Sockets
Imports System.Threading

Public Class DLNAMatrixStream
    Inherits BaseMatrixStream

    ''' <summary>
    ''' Size of the receive buffer; received bytes are only read to keep the connection's receive
    ''' side drained and are overwritten by each read.
    ''' </summary>
    Private Const BUFFERSIZE As Integer = 4096
    ''' <summary>
    ''' Passed as the third argument to every SendAsync call in HandleSample.
    ''' </summary>
    Private Const DLNASAMPLEBUFFERSIZE As Integer = 30
    ''' <summary>
    ''' Due time and period of the activity timer, in milliseconds: the sender is checked every 15
    ''' seconds.
    ''' </summary>
    Private Const DLNACHECKINTERVAL As Integer = 15000

    Private mp4sink As New MediaMP4Sink(MP4SINKMODES.LIVE)
    Private mp4init As Boolean

    Private dlnasocket As Socket
    Private dlnasender As BaseSocketSender
    Private dlnabuffer(BUFFERSIZE - 1) As Byte
    Private dlnatimer As Timer
    Private dlnatimerhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Guard for closecore: 0 while open, set to 1 by the first caller so teardown runs only once.
    ''' </summary>
    Private closecounter As Integer
    ''' <summary>
    ''' Set only after the HTTP header has been sent successfully, so a failed send is retried on a
    ''' later sample.
    ''' </summary>
    Private headersent As Boolean

    Public Sub New(ByVal timer As dalbemex.MainTimer)
        MyBase.New(timer)
        streamtype = zalvatra.STREAMTYPE.DLNA
        streamplain = True
    End Sub

    Public Sub Open(ByVal socket As Socket)
        dlnasocket = socket
        dlnasender = New BaseSocketSender(socket, SocketType.Stream)
        ' The timer is created before the first receive, so closecore always finds it, even when
        ' BeginReceive throws.
        dlnatimer = New Timer(AddressOf timercallback, Nothing, DLNACHECKINTERVAL, DLNACHECKINTERVAL)

        Try
            socket.BeginReceive(dlnabuffer, 0, BUFFERSIZE, SocketFlags.None, AddressOf receivecallback, socket)
        Catch ex As Exception
            ' On failure, connected is never set and the stream is torn down immediately.
            closecore()
            Return
        End Try

        connected = True
    End Sub

    Public Overrides Sub Close()
        closecore()
    End Sub

    Public Overrides Sub HandleSample(ByVal sample As MediaSample)
        ' Audio and action samples are ignored; only video samples that auditvideosample accepts
        ' get through.
        If sample.mediatype <> SAMPLEMEDIATYPE.AUDIO AndAlso Not sample.IsAction AndAlso auditvideosample(sample.videosubtype) Then
            Dim result As Boolean
            If keyframesubtype = 21 Then

                Dim fragment, head As Byte()
                Dim offset As Long

                ' Each failure below sets keyframeflag and returns before its done flag is set, so
                ' the header or init fragment is sent again on a later sample.
                If Not headersent Then
                    ' Format "R" gives the RFC 1123 form that HTTP expects in Date and
                    ' Last-Modified.
                    Dim utcnow As String = Now.ToUniversalTime.ToString("R")
                    head = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Cache-Control: no-cache" & vbCrLf & "Server: NORTEVIO DLNA Server" & vbCrLf & "Connection: keep-alive" & vbCrLf & "Date: " & utcnow & vbCrLf & "Last-Modified: " & utcnow & vbCrLf & "Content-Type: video/mp4" & vbCrLf & "Content-Length: 999999999999999" & vbCrLf & "transferMode.dlna.org: Streaming" & vbCrLf & vbCrLf)
                    result = dlnasender.SendAsync(head, head.Length, DLNASAMPLEBUFFERSIZE, 0, 0)
                    If Not result Then
                        keyframeflag = True
                        Return
                    End If
                    headersent = True
                End If

                If Not mp4init Then
                    ' The init fragment is built from the first sample for which
                    ' GetMediaHeaderFragment returns data.
                    head = mp4sink.GetMediaHeaderFragment(sample, Nothing)
                    If head Is Nothing Then
                        keyframeflag = True
                        Return
                    End If
                    result = dlnasender.SendAsync(head, head.Length, DLNASAMPLEBUFFERSIZE, 0, 0)
                    If Not result Then
                        keyframeflag = True
                        Return
                    End If
                    mp4init = True
                End If

                fragment = mp4sink.GetVideoDataFragment(sample, offset, -1, -1)
                If fragment Is Nothing Then
                    keyframeflag = True
                    Return
                End If
                result = dlnasender.SendAsync(fragment, fragment.Length, DLNASAMPLEBUFFERSIZE, 0, 0)
            Else
                result = False
            End If
            If Not result Then
                keyframeflag = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps one receive outstanding at all times. A zero-length read means the peer has closed,
    ''' and any exception tears the stream down.
    ''' </summary>
    Private Sub receivecallback(ByVal ar As IAsyncResult)
        Dim length As Integer

        Try
            length = dlnasocket.EndReceive(ar)
        Catch ex As Exception
            closecore()
            Return
        End Try

        If length = 0 Then
            closecore()
            Return
        End If

        Try
            dlnasocket.BeginReceive(dlnabuffer, 0, BUFFERSIZE, SocketFlags.None, AddressOf receivecallback, dlnasocket)
        Catch ex As Exception
            closecore()
            Return
        End Try
    End Sub

    Private Sub closecore()
        ' CompareExchange returns the old value. The first call sees 0 and runs the teardown,
        ' while later or concurrent calls from the receive loop, the timer or Close see 1 and do
        ' nothing.
        If Interlocked.CompareExchange(closecounter, 1, 0) <> 1 Then
            Try
                ' Shutdown may throw on a socket that is already broken; that is ignored so the
                ' rest of the cleanup still runs.
                dlnasocket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            dlnasocket.Close()
            dlnasender.Close()
            If dlnatimer IsNot Nothing Then
                ' The timer is stopped before Dispose so no further callback fires.
                dlnatimer.Change(Timeout.Infinite, Timeout.Infinite)
                dlnatimer.Dispose()
            End If
            firedisconnectedevent(DISCONNECTREASON.ERRORORCLOSE)
        End If
    End Sub

    Private Sub timercallback(ByVal state As Object)
        ' The AutoResetEvent starts signalled and lets only one timer callback run at a time.
        dlnatimerhandle.WaitOne()

        If dlnasender.Activity = 0 Then
            closecore()
        End If

        dlnatimerhandle.Set()
    End Sub

End Class
