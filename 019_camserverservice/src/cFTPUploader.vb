Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Uploads files to FTP servers one at a time on a background thread (System.Net FtpWebRequest).
''' Queued uploads that fail are dropped; the queue holds at most MAXPENDING entries.
''' </summary>
Public Class cFTPUploader

    Private Const MAXPENDING As Integer = 100
    Private Const FTPTIMEOUT As Integer = 30000

    Private Class UploadState
        Public url As String
        Public username As String
        Public password As String
        Public data As Byte()
    End Class

    Private uploadqueue As New Queue(Of UploadState)
    Private queuehandle As New Object
    Private uploadthread As Thread

    ''' <summary>
    ''' url is the full target, e.g. ftp://host:21/folder/name.jpg. Returns False when the queue
    ''' is full.
    ''' </summary>
    Public Function QueueUpload(ByVal url As String, ByVal username As String, ByVal password As String, ByVal data As Byte()) As Boolean
        SyncLock queuehandle
            If uploadqueue.Count >= MAXPENDING Then Return False
            uploadqueue.Enqueue(New UploadState With {.url = url, .username = username, .password = password, .data = data})
            If uploadthread Is Nothing OrElse Not uploadthread.IsAlive Then
                uploadthread = New Thread(AddressOf uploadthreadwork)
                uploadthread.IsBackground = True
                uploadthread.Start()
            End If
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Uploads at once on the calling thread; returns True when the server accepted the file.
    ''' </summary>
    Public Function Upload(ByVal url As String, ByVal username As String, ByVal password As String, ByVal data As Byte()) As Boolean
        Try
            Dim request As FtpWebRequest = CType(WebRequest.Create(url), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.UploadFile
            request.UseBinary = True
            request.UsePassive = True
            request.KeepAlive = False
            request.Timeout = FTPTIMEOUT
            request.ReadWriteTimeout = FTPTIMEOUT
            If username IsNot Nothing AndAlso username <> "" Then
                request.Credentials = New NetworkCredential(username, password)
            End If
            request.ContentLength = data.Length
            Using stream As Stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
            Using response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
                Return response.StatusCode = FtpStatusCode.ClosingData OrElse response.StatusCode = FtpStatusCode.FileActionOK
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub uploadthreadwork()
        Do
            Dim state As UploadState
            SyncLock queuehandle
                If uploadqueue.Count = 0 Then
                    uploadthread = Nothing
                    Return
                End If
                state = uploadqueue.Dequeue()
            End SyncLock
            Upload(state.url, state.username, state.password, state.data)
        Loop
    End Sub

End Class
