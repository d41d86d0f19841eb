' Sends e-mails on a background thread so callers of QueueMessage wait only on a short lock, never
' on SMTP. QueueMessage copies its arguments into a fixed ring buffer of 50 slots and signals
' sendhandle. The send thread takes the oldest slot, builds and sends the message with a
' directory's files attached, and only then frees the slot. Close signals closehandle and joins
' the thread; mails still in the buffer are not sent.
#Region " Imports "

Imports System.Net.Mail

#End Region

Public Class cMailSender

#Region " Private Constants "

    Private Const MAXEMAILSWAITING As Integer = 50
    ''' <summary>
    ''' SmtpClient.Timeout is in milliseconds, so each send may take up to 100 seconds.
    ''' </summary>
    Private Const TIMEOUTINTERVAL As Integer = 100000

#End Region

#Region " Private Class "

    Private Class cMailParams
        Public addressto As String
        Public subject As String
        Public body As String
        Public smtpserver As String
        Public addressfrom As String
        Public username As String
        Public password As String
        Public attachments As String
        Public autodelete As Boolean
    End Class

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Ring buffer: firstmail is the oldest pending slot, lastmail the newest, mailcount how many
    ''' are pending; slot objects are reused rather than recreated.
    ''' </summary>
    Private emailsbuffer(MAXEMAILSWAITING - 1) As cMailParams
    Private firstmail As Integer
    Private lastmail As Integer = -1
    Private mailcount As Integer

    Private closehandle As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Manual-reset, so it stays signalled while mailcount is above zero and the send thread keeps
    ''' looping without a new Set for each mail.
    ''' </summary>
    Private sendhandle As New Threading.ManualResetEvent(False)
    Private queuehandle As New Threading.AutoResetEvent(True)

    Private sendthread As Threading.Thread

#End Region

#Region " Construction & Destruction "

    Public Sub New()
        sendthread = New Threading.Thread(AddressOf sendthreadwork)
        sendthread.Start()
    End Sub

    Public Sub Close()
        closehandle.Set()
        sendthread.Join()
    End Sub

#End Region

#Region " Public Functions "

    Public Sub QueueMessage(ByVal addressto As String, _
                            ByVal subject As String, _
                            ByVal body As String, _
                            ByVal smtpserver As String, _
                            ByVal addressfrom As String, _
                            ByVal username As String, _
                            ByVal password As String, _
                            ByVal attachments As String, _
                            ByVal autodelete As Boolean)

        queuehandle.WaitOne()

        ' A full buffer drops the new message; nothing reports this to the caller.
        If mailcount = MAXEMAILSWAITING Then
            queuehandle.Set()
            Exit Sub
        End If

        Dim index As Integer = lastmail + 1
        If index = MAXEMAILSWAITING Then
            index = 0
        End If

        If emailsbuffer(index) Is Nothing Then
            emailsbuffer(index) = New cMailParams
        End If

        emailsbuffer(index).addressto = addressto
        emailsbuffer(index).subject = subject
        emailsbuffer(index).body = body
        emailsbuffer(index).smtpserver = smtpserver
        emailsbuffer(index).addressfrom = addressfrom
        emailsbuffer(index).username = username
        emailsbuffer(index).password = password
        emailsbuffer(index).attachments = attachments
        emailsbuffer(index).autodelete = autodelete

        lastmail = index

        mailcount += 1

        sendhandle.Set()
        queuehandle.Set()
    End Sub

#End Region

#Region " Thread "

    Private Sub sendthreadwork()
        Dim [handles](1) As Threading.ManualResetEvent
        [handles](0) = closehandle
        [handles](1) = sendhandle

        While True
            ' WaitAny returns the lowest signalled index, so once Close is called it wins over
            ' pending mail and the thread exits.
            Dim index As Integer = Threading.WaitHandle.WaitAny([handles], -1, False)
            If index = 0 Then
                Exit While
            End If

            ' Read without the lock: the slot stays counted in mailcount until after the send, so
            ' QueueMessage cannot reuse it meanwhile.
            sendemail(emailsbuffer(firstmail))

            firstmail += 1
            If firstmail = MAXEMAILSWAITING Then
                firstmail = 0
            End If

            queuehandle.WaitOne()

            mailcount -= 1

            ' Reset only under queuehandle, so a QueueMessage that has just added a mail cannot
            ' have its Set undone here.
            If mailcount = 0 Then
                sendhandle.Reset()
            End If

            queuehandle.Set()
        End While
    End Sub

#End Region

#Region " SendEmail "

    Private Sub sendemail(ByVal mailparams As cMailParams)
        Dim mainmail As MailMessage
        Try
            mainmail = New MailMessage(mailparams.addressfrom, mailparams.addressto)
        Catch ex As Exception
            ' A message that cannot be built is dropped, but its directory is still deleted.
            If mailparams.attachments <> "" AndAlso mailparams.autodelete Then
                Try
                    IO.Directory.Delete(mailparams.attachments, True)
                Catch ex2 As Exception
                End Try
            End If
            Exit Sub
        End Try
        mainmail.Subject = mailparams.subject
        mainmail.Body = mailparams.body
        mainmail.IsBodyHtml = True
        mainmail.BodyEncoding = System.Text.Encoding.UTF8
        mainmail.SubjectEncoding = System.Text.Encoding.UTF8

        ' attachments names a directory whose files are all attached; VB compares Nothing equal to
        ' an empty string, so a Nothing path also means no attachments.
        If mailparams.attachments <> "" Then
            Dim filterfiles As String()

            Try
                filterfiles = IO.Directory.GetFiles(mailparams.attachments)
            Catch ex As Exception
                filterfiles = New String() {}
            End Try

            ' UBound above zero means at least two files; sorting by full path gives a stable
            ' attachment order.
            If UBound(filterfiles) > 0 Then
                Array.Sort(filterfiles)
            End If

            For i As Integer = 0 To UBound(filterfiles)
                Try
                    ' Each file is declared image/jpeg whatever its extension, and its file dates
                    ' are copied into the content disposition; a file that fails is left out.
                    Dim fileattachment As New Attachment(filterfiles(i), "image/jpeg")
                    fileattachment.ContentDisposition.CreationDate = IO.File.GetCreationTime(filterfiles(i))
                    fileattachment.ContentDisposition.ModificationDate = IO.File.GetLastWriteTime(filterfiles(i))
                    fileattachment.ContentDisposition.ReadDate = IO.File.GetLastAccessTime(filterfiles(i))
                    mainmail.Attachments.Add(fileattachment)
                Catch ex As Exception
                    'ne rien faire
                End Try
            Next
        End If

        Dim mailclient As New SmtpClient(mailparams.smtpserver)
        mailclient.Timeout = TIMEOUTINTERVAL

        ' Credentials are set only when a user name is given; otherwise the client sends without
        ' them.
        If mailparams.username <> "" Then
            mailclient.Credentials = New System.Net.NetworkCredential(mailparams.username, _
                                                                      mailparams.password)
        End If

        Try
            ' A failed send is ignored: the message is not retried, and its slot is freed and its
            ' directory deleted regardless.
            mailclient.Send(mainmail)
        Catch ex As Exception
            'ne rien faire
        End Try

        ' Disposing the attachments closes the files they opened, which the directory delete below
        ' needs.
        If mainmail.Attachments IsNot Nothing Then
            For i = 0 To mainmail.Attachments.Count - 1
                mainmail.Attachments(i).Dispose()
            Next
        End If
        mainmail.Dispose()

        If mailparams.attachments <> "" AndAlso _
           mailparams.autodelete Then

            Try
                IO.Directory.Delete(mailparams.attachments, True)
            Catch ex As Exception

            End Try

        End If
    End Sub

#End Region

End Class
