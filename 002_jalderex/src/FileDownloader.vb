' Downloads one HTTP or HTTPS resource to a local file on a background thread. Start launches the
' worker, which creates the request, gets the response and opens the file. It then copies the body
' through one shared buffer, raising DownloadProgress after each chunk and, at the end of its run,
' Downloaded with 0 on success or a negative code for the step that failed. Close, called from
' another thread, breaks a pending request or read by aborting or closing the network objects the
' worker also uses, then waits for the worker to end. Each read is guarded by a thread-pool wait
' that closes the stream if no data arrives in time.
Imports System
Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class FileDownloader

    Private Const BUFFERSIZE = 102400 '100Kb buffer size
    Private Const READTIMEOUT = 40000 '40 seconds read timeout

    ''' <summary>
    ''' Holds the response's Content-Length and is passed as the total argument of every
    ''' DownloadProgress; it stays 0 until a response arrives.
    ''' </summary>
    Private downloadedtotalproperty As Long
    ''' <summary>
    ''' Running count of bytes received. It is added before each chunk is written, so after a failed
    ''' write (-6) it still includes that chunk.
    ''' </summary>
    Private downloadedbytesproperty As Long

    Private downloadlink As String
    Private downloadpath As String
    Private downloadthread As Thread
    ''' <summary>
    ''' Shared between the worker and Close: Close checks which of these exist to decide whether to
    ''' abort the request or close the stream.
    ''' </summary>
    Private request As HttpWebRequest
    Private response As HttpWebResponse
    Private responsestream As Stream
    Private localstream As FileStream
    ''' <summary>
    ''' One reused buffer of BUFFERSIZE bytes; each read overwrites it, and only the first bytesread
    ''' bytes are written out.
    ''' </summary>
    Private downloadbuffer As Byte() = New Byte((BUFFERSIZE) - 1) {}
    ''' <summary>
    ''' Set by the worker on each exit path; once true, Close does nothing, so closing after
    ''' Downloaded has fired performs no cleanup or join.
    ''' </summary>
    Private closed As Boolean

    ''' <summary>
    ''' Result codes: 0 success, -1 link not usable, -2 no response, -3 unknown length or no body
    ''' stream, -4 local file not created, -5 read failed or timed out, -6 file write failed. Both
    ''' events run on the worker thread.
    ''' </summary>
    Public Event Downloaded As DownloadedEventHandler 'This event is fired when file is downloaded or failed
    Public Event DownloadProgress As DownloadProgressEventHandler 'This event is fired during downloading

    Public Sub New(remotelink As String, localpath As String)
        downloadlink = remotelink
        downloadpath = localpath
    End Sub

    Public ReadOnly Property DownloadedBytes As Long
        Get
            Return downloadedbytesproperty
        End Get
    End Property

    ''' <summary>
    ''' Each call starts a new worker over the same fields and overwrites downloadthread, so Close
    ''' only joins the last one.
    ''' </summary>
    Public Sub Start()
        downloadthread = New Thread(New ThreadStart(AddressOf downloadthreadwork))
        downloadthread.Start()
    End Sub

    Public Sub Close()
        If Not closed Then
            Dim flag_setrequestabort As Boolean

            ' With neither stream nor response yet, the worker is still in or before GetResponse;
            ' aborting the request makes GetResponse throw, and the worker reports -2.
            If responsestream Is Nothing AndAlso response Is Nothing Then flag_setrequestabort = True
            Try
                ' Closing the body stream makes a blocked Read throw, so the worker leaves with -5
                ' and closes the rest itself.
                If responsestream IsNot Nothing Then responsestream.Close()
            Catch ex As Exception

            End Try
            Try
                If response IsNot Nothing Then response.Close()
            Catch ex As Exception

            End Try
            If flag_setrequestabort AndAlso request IsNot Nothing Then
                Try
                    request.Abort()
                Catch ex As Exception

                End Try
            End If
            ' Blocks until the worker has raised Downloaded and ended; without Start there is no
            ' thread to wait for.
            If downloadthread IsNot Nothing Then downloadthread.Join()
        End If
    End Sub

    Private Sub downloadthreadwork()

        Dim flag_error As Boolean
        Dim bytesread As Integer
        Dim readresult As Integer
        Dim readtimer As ManualResetEvent
        Dim readwait As RegisteredWaitHandle

        Try
            ' Create throws for a malformed or unsupported link, and the cast throws for a
            ' non-HTTP scheme such as ftp; both give -1.
            request = CType(WebRequest.Create(downloadlink), HttpWebRequest)
        Catch ex As Exception
            closed = True
            RaiseEvent Downloaded(-1)
            Exit Sub
        End Try

        ' Redirects are not followed, so the response read is the server's first answer.
        request.AllowAutoRedirect = False
        ' The limit is set on the ServicePoint shared by requests to this host, so it also affects
        ' other requests in the process.
        If request.ServicePoint.ConnectionLimit <> 1000 Then request.ServicePoint.ConnectionLimit = 1000
        ' The server certificate is accepted only when the framework reports no SSL policy errors.
        request.ServerCertificateValidationCallback = AddressOf certificateAuthorize

        Try
            response = CType(request.GetResponse, HttpWebResponse)
        Catch e1 As WebException
            Try
                If e1.Response IsNot Nothing Then e1.Response.Close()
            Catch ex As Exception
            End Try
            closed = True
            RaiseEvent Downloaded(-2)
            Exit Sub
        Catch ex As Exception
            closed = True
            RaiseEvent Downloaded(-2)
            Exit Sub
        End Try

        ' ContentLength is -1 when the server sends no length; that case is treated as error -3
        ' before any file is created.
        downloadedtotalproperty = response.ContentLength
        If downloadedtotalproperty < 0 Then flag_error = True

        Try
            responsestream = response.GetResponseStream()
        Catch ex As Exception
            flag_error = True
        End Try

        If flag_error Then
            Try
                response.Close()
            Catch ex As Exception

            End Try
            closed = True
            RaiseEvent Downloaded(-3)
            Exit Sub
        End If

        If flag_error = False Then
            Try
                ' FileMode.Create truncates an existing file at downloadpath; FileShare.None keeps
                ' others from opening it during the download.
                localstream = New FileStream(downloadpath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            Catch ex As Exception
                flag_error = True
            End Try
        End If

        If flag_error Then
            Try
                responsestream.Close()
            Catch ex As Exception

            End Try
            Try
                response.Close()
            Catch ex As Exception

            End Try
            closed = True
            RaiseEvent Downloaded(-4)
            Exit Sub
        End If

        readresult = 0
        readtimer = New ManualResetEvent(False)

        ' Arms a one-shot wait on readtimer. If the event is not signalled within READTIMEOUT ms,
        ' readtimercallback closes responsestream, the blocked Read throws, and the result is -5.
        readwait = ThreadPool.RegisterWaitForSingleObject(readtimer, AddressOf readtimercallback, responsestream, READTIMEOUT, True)
        Try
            bytesread = responsestream.Read(downloadbuffer, 0, BUFFERSIZE)
        Catch ex As Exception
            flag_error = True
        End Try
        ' Signalling before unregistering means a callback that still runs sees timedout False and
        ' leaves the stream open; the event is closed only after the wait is dropped.
        readtimer.Set()
        readwait.Unregister(Nothing)
        readtimer.Close()
        If flag_error Then
            readresult = -5
        Else

            ' A zero-byte read ends the body. For example, 250000 bytes might arrive as 102400,
            ' 102400 and 45200, giving progress counts 102400, 204800 and 250000; a read of 0 then
            ' leaves with 0.
            While bytesread > 0
                downloadedbytesproperty += bytesread
                RaiseEvent DownloadProgress(downloadedbytesproperty, downloadedtotalproperty)
                Try
                    localstream.Write(downloadbuffer, 0, bytesread)
                Catch ex As Exception
                    readresult = -6
                    Exit While
                End Try

                ' A fresh event and wait are needed for every read, since the previous ones were
                ' unregistered and closed after their read.
                readtimer = New ManualResetEvent(False)
                readwait = ThreadPool.RegisterWaitForSingleObject(readtimer, AddressOf readtimercallback, responsestream, READTIMEOUT, True)
                Try
                    bytesread = responsestream.Read(downloadbuffer, 0, BUFFERSIZE)
                Catch ex As Exception
                    flag_error = True
                End Try
                readtimer.Set()
                readwait.Unregister(Nothing)
                readtimer.Close()
                If flag_error Then
                    readresult = -5
                    Exit While
                End If
            End While
        End If

        ' Cleanup runs for success, -5 and -6 alike; the file keeps whatever bytes were written
        ' before an error.
        Try
            localstream.Close()
        Catch ex As Exception

        End Try
        Try
            responsestream.Close()
        Catch ex As Exception

        End Try
        Try
            response.Close()
        Catch ex As Exception

        End Try
        closed = True
        RaiseEvent Downloaded(readresult)
    End Sub

    ''' <summary>
    ''' Only a real timeout closes the stream; the callback caused by setting readtimer gets
    ''' timedout False and does nothing.
    ''' </summary>
    Private Sub readtimercallback(state As Object, timedout As Boolean)
        If timedout Then
            Try
                CType(state, Stream).Close()
            Catch e1 As Exception
            End Try
        End If
    End Sub

    Private Shared Function certificateAuthorize(sender As Object, certificate As X509Certificate, chain As X509Chain, sslpolicyerrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslpolicyerrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Public Delegate Sub DownloadProgressEventHandler(bytes As Long, total As Long)
    Public Delegate Sub DownloadedEventHandler(result As Integer)
End Class
