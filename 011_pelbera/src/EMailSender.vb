' Queues outgoing e-mails in a fixed ring of 50 slots and sends them one at a time on a background
' thread that the constructor starts. QueueMessage copies the parameters into the next slot under
' queuehandle and signals sendhandle. The worker sends the head slot, then advances firstmail and
' decrements mailcount under the same lock, and clears sendhandle once the ring is empty. Each
' send builds an HTML UTF-8 message, attaches every file in the given folder, sends it through
' SMTP with errors swallowed, and may then delete that folder. Close stops the worker, and mails
' still queued at that point are not sent.
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Threading

Public Class EMailSender
    ''' <summary>
    ''' Capacity of the ring; QueueMessage drops new mails while this many are waiting.
    ''' </summary>
    Private Const MAXEMAILSWAITING As Integer = 50
    ''' <summary>
    ''' SMTP timeout in milliseconds, one minute, applied to each send.
    ''' </summary>
    Private Const TIMEOUTINTERVAL As Integer = 60000
    Private Class SendMailParams
        Public addressto, subject, body, smtpserver, addressfrom, username, password, attachments As String
        Public autodelete As Boolean
        Public tls As Integer
    End Class
    ''' <summary>
    ''' Slots are created lazily and then reused; on each wrap-around a slot's fields are
    ''' overwritten rather than the slot being reallocated.
    ''' </summary>
    Private mailbuffer As SendMailParams() = New SendMailParams(MAXEMAILSWAITING - 1) {}
    ''' <summary>
    ''' firstmail is the head index the worker sends next, lastmail is the slot filled most
    ''' recently, and mailcount is the number waiting.
    ''' </summary>
    Private firstmail, lastmail, mailcount As Integer
    Private closehandle As New ManualResetEvent(False)
    Private sendhandle As New ManualResetEvent(False)
    ''' <summary>
    ''' Used as a lock: it is created signaled, each WaitOne takes it and the matching Set releases
    ''' it.
    ''' </summary>
    Private queuehandle As New AutoResetEvent(True)
    Private sendthread As Thread

    Public Sub New()

        lastmail = -1
        sendthread = New Thread(AddressOf sendthreadwork)
        sendthread.Start()
    End Sub

    Public Sub Close()
        ' closehandle is index 0 and WaitAny returns the lowest signaled index, so the worker
        ' exits at its next wait even if mails remain queued; Join blocks until any send in
        ' progress finishes.
        closehandle.Set()
        sendthread.Join()
    End Sub

    Public Sub QueueMessage(addressto As String, subject As String, body As String, smtpserver As String, addressfrom As String,
                            username As String, password As String, attachments As String, autodelete As Boolean, tls As Integer)
        queuehandle.WaitOne()
        ' A full ring drops the mail silently, but the lock must still be released before
        ' returning.
        If mailcount = MAXEMAILSWAITING Then
            queuehandle.Set()
            Return
        End If
        Dim newlastmail As Integer = lastmail + 1
        ' Wraps the index, so a lastmail of 49 gives slot 0.
        If newlastmail = MAXEMAILSWAITING Then
            newlastmail = 0
        End If
        If mailbuffer(newlastmail) Is Nothing Then
            mailbuffer(newlastmail) = New SendMailParams
        End If
        mailbuffer(newlastmail).addressto = addressto
        mailbuffer(newlastmail).subject = subject
        mailbuffer(newlastmail).body = body
        mailbuffer(newlastmail).smtpserver = smtpserver
        mailbuffer(newlastmail).addressfrom = addressfrom
        mailbuffer(newlastmail).username = username
        mailbuffer(newlastmail).password = password
        mailbuffer(newlastmail).attachments = attachments
        mailbuffer(newlastmail).autodelete = autodelete
        mailbuffer(newlastmail).tls = tls
        lastmail = newlastmail
        mailcount += 1
        ' sendhandle is manual-reset, so it stays set while mailcount is above zero and the worker
        ' keeps looping without further signals.
        sendhandle.Set()
        queuehandle.Set()
    End Sub

    Private Sub sendthreadwork()
        Dim sendwait(1) As ManualResetEvent
        sendwait(0) = closehandle
        sendwait(1) = sendhandle
        While True
            If WaitHandle.WaitAny(sendwait) = 0 Then Exit While
            ' The head slot is read outside the lock; QueueMessage cannot refill it meanwhile
            ' because mailcount still counts it until the decrement after the send.
            sendemail(mailbuffer(firstmail))

            firstmail += 1
            If firstmail = MAXEMAILSWAITING Then
                firstmail = 0
            End If
            queuehandle.WaitOne()
            mailcount -= 1
            ' The reset happens under the lock so that a concurrent QueueMessage cannot set
            ' sendhandle between the count check and the reset and leave its mail unsent.
            If mailcount = 0 Then
                sendhandle.Reset()
            End If
            queuehandle.Set()
        End While
    End Sub

    Private Sub sendemail(mailparams As SendMailParams)
        Dim mymessage As MailMessage = Nothing
        Try
            mymessage = New MailMessage(mailparams.addressfrom, mailparams.addressto)
        Catch ex As Exception
            ' A message that cannot be built is dropped, but its folder is still deleted.
            If mailparams.attachments <> "" AndAlso mailparams.autodelete Then
                Try
                    Directory.Delete(mailparams.attachments, True)
                Catch ex2 As Exception
                End Try
            End If
            Return
        End Try

        mymessage.Subject = mailparams.subject
        mymessage.Body = mailparams.body
        ' Bodies are always sent as HTML, with UTF-8 for both body and subject.
        mymessage.IsBodyHtml = True
        mymessage.BodyEncoding = UTF8Encoding.UTF8
        mymessage.SubjectEncoding = UTF8Encoding.UTF8

        If mailparams.attachments <> "" Then
            Dim dialogfiles As String()
            Try
                ' A missing or unreadable folder yields no attachments instead of failing the
                ' send.
                dialogfiles = Directory.GetFiles(mailparams.attachments)
            Catch ex As Exception
                dialogfiles = New String() {}
            End Try
            If dialogfiles.Length > 1 Then
                ' Sorting gives a stable attachment order, since GetFiles promises no order.
                Array.Sort(dialogfiles)
            End If
            For f As Integer = 0 To dialogfiles.Length - 1
                Try
                    Dim attachment As Attachment
                    If dialogfiles(f).EndsWith(".jpg", StringComparison.OrdinalIgnoreCase) OrElse
                                dialogfiles(f).EndsWith(".jpeg", StringComparison.OrdinalIgnoreCase) Then
                        ' JPEG files get an explicit image/jpeg type; other files get the type the
                        ' library infers from the file name.
                        attachment = New Attachment(dialogfiles(f), "image/jpeg")
                    Else
                        attachment = New Attachment(dialogfiles(f))
                    End If

                    ' Copies the file timestamps into the Content-Disposition header; a file that
                    ' fails at any step is skipped.
                    attachment.ContentDisposition.CreationDate = File.GetCreationTime(dialogfiles(f))
                    attachment.ContentDisposition.ModificationDate = File.GetLastWriteTime(dialogfiles(f))
                    attachment.ContentDisposition.ReadDate = File.GetLastAccessTime(dialogfiles(f))
                    mymessage.Attachments.Add(attachment)
                Catch ex As Exception

                End Try
            Next
        End If

        ' getport strips a trailing :port from smtpserver in place, so the client below is built
        ' with the bare host.
        Dim port As Integer = getport(mailparams.smtpserver)
        Dim MySmtpClient As New SmtpClient(mailparams.smtpserver)
        ' An explicit port wins; otherwise tls = 1 selects 587, and any other value leaves the
        ' client's default port.
        If port > 0 Then
            MySmtpClient.Port = port
        ElseIf mailparams.tls = 1 Then
            MySmtpClient.Port = 587
        End If
        MySmtpClient.Timeout = TIMEOUTINTERVAL
        If mailparams.tls = 1 Then
            MySmtpClient.EnableSsl = True
        End If

        ' Set the network credentials.
        If mailparams.username <> "" Then
            MySmtpClient.Credentials = New  _
               System.Net.NetworkCredential(mailparams.username, mailparams.password)
        End If
        Try
            ' Send failures are ignored and the mail is not retried.
            MySmtpClient.Send(mymessage)
        Catch ex As Exception

        End Try

        ' Attachments are disposed before the folder delete below so that the files they opened
        ' are released.
        If (Not mymessage.Attachments Is Nothing) Then
            For f As Integer = 0 To mymessage.Attachments.Count - 1
                mymessage.Attachments(f).Dispose()
            Next
        End If
        mymessage.Dispose()

        Try
            MySmtpClient.Dispose()
        Catch ex As Exception

        End Try

        ' The folder is deleted whether or not the send succeeded.
        If mailparams.attachments <> "" AndAlso mailparams.autodelete Then
            Try
                Directory.Delete(mailparams.attachments, True)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Splits host at its last colon: "mailhost:2525" returns 2525 and sets host to "mailhost". No
    ''' colon, a non-numeric suffix or a value outside 1 to 65535 returns 0 and leaves host
    ''' unchanged.
    ''' </summary>
    Private Function getport(ByRef host As String) As Integer
        Dim index As Integer = host.LastIndexOf(":"c)
        If index = -1 Then Return 0
        Dim port As Integer
        If Not Integer.TryParse(host.Substring(index + 1), port) Then Return 0
        If (port < 1 OrElse port > 65535) Then Return 0
        host = host.Substring(0, index)
        Return port
    End Function
End Class
