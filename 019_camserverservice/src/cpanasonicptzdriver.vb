' Drives a network PTZ camera by sending HTTP GET requests to its CGI pages. Movement requests
' built by sendnextptzcommand are "traced": when the request completes, fails or times out,
' continuewithptzcommands is called so the base driver can move on to its next command. Preset and
' auto-tracking requests are fire-and-forget. Every request goes through openurl, which queues the
' blocking start of the request to the thread pool. It also arms a wait that aborts the request
' once its timeout passes.
Imports System.Net
Imports System.Threading
Imports solrenor
Imports belnotec

Public Class cPanasonicPTZDriver
    Inherits cBasePTZDriver

    ''' <summary>
    ''' Timeouts are passed to HttpWebRequest.Timeout, so they are in milliseconds; ZEROTIMEOUT1
    ''' also marks a stop command in sendnextptzcommand.
    ''' </summary>
    Const NORMALTIMEOUT As Integer = 1500
    Const ZEROTIMEOUT1 As Integer = 3000
    Const ZEROTIMEOUT2 As Integer = 6000 'Zeromovement 2-on
    ''' <summary>
    ''' Minimum gap, in globaltimer relative-timestamp units, between two moving (non-stop) commands
    ''' actually sent.
    ''' </summary>
    Const TIMEFILTER As Long = 800000

    Const PANTILTINTERVAL As Single = 0.38910505F
    Const ZOOMINTERVAL As Single = 20.0F

    Const COMMANDPTZ As String = "/cgi-bin/directctrl?"
    Const COMMANDPAN As String = "rpan="
    Const COMMANDTILT As String = "rtilt="
    Const COMMANDZOOM As String = "rzoom="

    Const COMMANDSETPRESET As String = "/cgi-bin/camposiset?presetset="
    Const COMMANDGOTOPRESET As String = "/cgi-bin/camctrl?preset="
    Const COMMANDDELETEPRESET As String = "/cgi-bin/camposiset?presetdel="
    Const COMMANDAUTOTRACK As String = "/cgi-bin/camctrl?atmode="

    Private ptzusestophack As Boolean
    Private ptzdeviceid As Short
    Private certificatecallback As DeviceCertificateCallback

    Private fulladdress As String
    Private netcred As NetworkCredential
    ''' <summary>
    ''' Timestamp of the last command that passed the TIMEFILTER check; commandstamp only holds the
    ''' current reading.
    ''' </summary>
    Private lastcommandstamp As Long
    Private commandstamp As Long
    Private portstring As String

    ''' <summary>
    ''' False until the first request is built, so that request goes out without pre-authentication
    ''' and later ones use it.
    ''' </summary>
    Private allowpreauthenticate As Boolean

    Public Sub New(ByVal address As String, _
                   ByVal port As Integer, _
                   ByVal username As String, _
                   ByVal password As String, _
                   ByVal usessl As Integer, _
                   ByVal usestophack As Boolean, _
                   ByVal deviceid As Short, _
                   ByVal callback As DeviceCertificateCallback)
        MyBase.New(address, port, username, password, True, usessl, True)

        ptzusestophack = usestophack
        ptzdeviceid = deviceid
        certificatecallback = callback

        ' Base URL that every request page is appended to in openurl.
        fulladdress = getfulladdress("")

        ' With both empty, netcred stays Nothing and requests carry no credentials.
        If username <> "" OrElse password <> "" Then
            netcred = New NetworkCredential(username, password)
        End If

        portstring = ""
        ' The port argument is reused as a channel query parameter, e.g. port 2 gives "ch=2"
        ' appended to every request; 0 or less adds nothing.
        If port > 0 Then portstring = "ch=" & solrenor.Converter.ToString(port)
    End Sub

    ''' <summary>
    ''' Combines pending pan/tilt and zoom into one directctrl request, e.g. pan 50, tilt 0, zoom 0
    ''' gives "rpan=128&amp;rtilt=0&amp;rzoom=0".
    ''' </summary>
    Protected Overrides Sub sendnextptzcommand()

        Dim cmdstring As String = COMMANDPTZ
        Dim timeout As Integer = NORMALTIMEOUT

        Dim panpart As Integer = 0
        If pantiltcommand.type > 0 Then
            ' Tilt is sent with its sign inverted relative to value2.
            cmdstring &= COMMANDPAN & solrenor.Converter.ToString(convertpantiltspeed(pantiltcommand.value1)) & _
                         "&" & COMMANDTILT & solrenor.Converter.ToString(0 - convertpantiltspeed(pantiltcommand.value2))
            pantiltcommand.type = 0 'Added !!!!
            panpart = 1

            ' A zero pan and tilt is a stop and gets the longer timeout, which also exempts it
            ' from the time filter.
            If pantiltcommand.value1 = 0 AndAlso pantiltcommand.value2 = 0 Then timeout = ZEROTIMEOUT1

        End If

        Dim zoompart As Integer = 0
        If zoomcommand.type > 0 Then
            If panpart = 1 Then cmdstring &= "&"
            cmdstring &= COMMANDZOOM & solrenor.Converter.ToString(convertzoomspeed(zoomcommand.value1))
            zoomcommand.type = 0

            zoompart = 2

            If zoomcommand.value1 = 0 Then timeout = ZEROTIMEOUT1

        End If

        ' A non-stop command that arrives within TIMEFILTER of the last sent one is dropped, and
        ' its type was already cleared above, so it is not retried.
        commandstamp = globaltimer.GetRelativeTimeStamp
        If timeout <> NORMALTIMEOUT OrElse commandstamp - lastcommandstamp >= TIMEFILTER Then
            lastcommandstamp = commandstamp

            ' 1 means pan/tilt only, 2 zoom only, 3 both.
            pendingptzcommand.type = panpart + zoompart
            ' This branch is also taken when a zero zoom set ZEROTIMEOUT1 alongside a moving pan.
            ' It sends an untraced rpan=1&rtilt=1 first and waits 200 ms before the real command.
            If ptzusestophack AndAlso panpart = 1 AndAlso timeout = ZEROTIMEOUT1 Then
                openurl(COMMANDPTZ & COMMANDPAN & "1" & _
                        "&" & COMMANDTILT & "1" & _
                        If(portstring = "", "", "&" & portstring), _
                        timeout, False)
                Thread.Sleep(200)
            End If
            If portstring <> "" Then cmdstring &= "&" & portstring
            openurl(cmdstring, timeout, True)
        End If

    End Sub

    ''' <summary>
    ''' Pan/tilt and zoom are always sent together by sendnextptzcommand, so the separate hooks send
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub sendnextpantiltcommand()
    End Sub

    Protected Overrides Sub sendnextzoomcommand()
    End Sub

    Protected Overrides Sub sendsetpresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
        Dim cmdstring As String = COMMANDSETPRESET & solrenor.Converter.ToString(presetid) & If(portstring = "", "", "&" & portstring)
        openurl(cmdstring, ZEROTIMEOUT2, False)
    End Sub

    Protected Overrides Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)
        Dim cmdstring As String = COMMANDGOTOPRESET & solrenor.Converter.ToString(presetid) & If(portstring = "", "", "&" & portstring)
        openurl(cmdstring, ZEROTIMEOUT1, False)
    End Sub

    Protected Overrides Sub senddeletepresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
        Dim cmdstring As String = COMMANDDELETEPRESET & solrenor.Converter.ToString(presetid) & If(portstring = "", "", "&" & portstring)
        openurl(cmdstring, ZEROTIMEOUT2, False)
    End Sub

    Protected Overrides Sub sendautotrackingcommand(ByVal state As Boolean)
        ' true selects "attrack", false selects "off".
        Dim cmdstring As String = COMMANDAUTOTRACK & If(state, "attrack", "off") & If(portstring = "", "", "&" & portstring)
        openurl(cmdstring, ZEROTIMEOUT2, False)
    End Sub

    Protected Overrides Sub sendpatrollingcommand(ByVal state As Boolean)
    End Sub

    Protected Overrides Sub sendareazoomcommand(ByVal centerx As Integer, _
                                                ByVal centery As Integer, _
                                                ByVal zoomfactor As Double, _
                                                ByVal nativewidth As Integer, _
                                                ByVal nativeheight As Integer, _
                                                ByVal relativewidth As Integer, _
                                                ByVal relativeheight As Integer)
    End Sub

    Protected Overrides Sub sendfocuscommand(ByVal speed As Integer)
    End Sub


    ''' <summary>
    ''' page must start with the path, because it is concatenated directly onto fulladdress. A URI
    ''' that fails to parse or to create a request is dropped without any request being sent.
    ''' </summary>
    Private Sub openurl(ByVal page As String, ByVal timeout As Integer, ByVal traced As Boolean)

        Dim urivalue As String = fulladdress & page
        Dim requesturi As Uri

        Try
            requesturi = New Uri(urivalue)
        Catch ex As UriFormatException
            Exit Sub
        End Try

        Dim request As HttpWebRequest

        Try
            request = CType(WebRequest.Create(requesturi), HttpWebRequest)
        Catch ex As Exception
            Exit Sub
        End Try

        request.PreAuthenticate = allowpreauthenticate
        ' Each command uses a fresh connection.
        request.KeepAlive = False
        request.Timeout = timeout
        request.Credentials = netcred
        request.Proxy = Nothing
        request.Headers.Add("Cache-Control", "no-cache") ' BUGZ 53842
        allowpreauthenticate = True
        ' Raised so that overlapping requests to the camera are not queued behind the default
        ' per-host connection limit.
        If request.ServicePoint.ConnectionLimit <> 1000 Then request.ServicePoint.ConnectionLimit = 1000

        ' Only movement commands pass traced=True, so only they resume the base command queue.
        If traced Then
            ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurltracedcore, request)
        Else
            ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, request)
        End If
    End Sub

    ''' <summary>
    ''' BeginGetResponse may do blocking work such as DNS lookup, which is why it runs on a pool
    ''' thread rather than the caller's.
    ''' </summary>
    Private Sub openurltracedcore(ByVal state As Object)

        Dim brutefailed As Boolean
        Dim request As HttpWebRequest = CType(state, HttpWebRequest)
        Dim iar As IAsyncResult = Nothing

        Try
            iar = request.BeginGetResponse(AddressOf tracedresponsecallback, request)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
            brutefailed = True
        Catch ex As Exception
            brutefailed = True
        End Try

        If brutefailed Then
            continuewithptzcommands()
            Exit Sub
        End If

        ' Asynchronous requests ignore HttpWebRequest.Timeout, so this one-shot wait enforces it
        ' by calling timeoutcallback after request.Timeout milliseconds.
        ThreadPool.RegisterWaitForSingleObject(iar.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), request, request.Timeout, True)
    End Sub

    Private Sub openurlfreecore(ByVal state As Object)

        Dim brutefailed As Boolean
        Dim request As HttpWebRequest = CType(state, HttpWebRequest)
        Dim iar As IAsyncResult = Nothing

        Try
            iar = request.BeginGetResponse(AddressOf freeresponsecallback, request)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
            brutefailed = True
        Catch ex As Exception
            brutefailed = True
        End Try

        If brutefailed Then Exit Sub

        ThreadPool.RegisterWaitForSingleObject(iar.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), request, request.Timeout, True)
    End Sub

    ''' <summary>
    ''' Runs on success, on an error status and after an abort by timeoutcallback. Every path calls
    ''' continuewithptzcommands exactly once.
    ''' </summary>
    Private Sub tracedresponsecallback(ByVal ar As IAsyncResult)

        Dim response As HttpWebResponse = Nothing
        Dim brutefailed As Boolean
        Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)

        Try
            response = CType(request.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
            brutefailed = True
        Catch ex As Exception
            brutefailed = True
        End Try

        If brutefailed Then
            continuewithptzcommands()
            Exit Sub
        End If
        safecloseresponse(response)

        continuewithptzcommands()
    End Sub

    ''' <summary>
    ''' Same handling as the traced callback, except nothing is resumed; the response is only
    ''' closed.
    ''' </summary>
    Private Sub freeresponsecallback(ByVal ar As IAsyncResult)

        Dim response As HttpWebResponse = Nothing
        Dim brutefailed As Boolean
        Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)

        Try
            response = CType(request.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
            brutefailed = True
        Catch ex As Exception
            brutefailed = True
        End Try

        If brutefailed Then Exit Sub
        safecloseresponse(response)
    End Sub

    ''' <summary>
    ''' timedout is false when the response arrived first, and then nothing is done. Aborting makes
    ''' EndGetResponse in the response callback throw, which closes out the request.
    ''' </summary>
    Private Sub timeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
        If timedout Then
            Dim request As HttpWebRequest = CType(state, HttpWebRequest)
            If request IsNot Nothing Then
                Try
                    request.Abort()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps an input speed to the camera's -256..256 range by truncating toward zero. For example,
    ''' 50 / 0.38910505 ≈ 128.5 gives 128, while 100 gives 257, which is clamped to 256.
    ''' </summary>
    Private Function convertpantiltspeed(ByVal value As Integer) As Integer

        '-256 t/m 256

        convertpantiltspeed = CInt(Fix(value / PANTILTINTERVAL))
        If convertpantiltspeed > 256 Then
            convertpantiltspeed = 256
        ElseIf convertpantiltspeed < -256 Then
            convertpantiltspeed = -256
        End If

    End Function

    ''' <summary>
    ''' Maps to -4..4 by truncating toward zero. For example, 50 / 20 = 2.5 gives 2, -90 gives -4,
    ''' and -100 gives -5, which is clamped to -4.
    ''' </summary>
    Private Function convertzoomspeed(ByVal value As Integer) As Integer

        '-4 t/m 4

        convertzoomspeed = CInt(Fix(value / ZOOMINTERVAL))
        If convertzoomspeed > 4 Then
            convertzoomspeed = 4
        ElseIf convertzoomspeed < -4 Then
            convertzoomspeed = -4
        End If
    End Function

    ''' <summary>
    ''' Exceptions from Close are swallowed so that response cleanup never escapes a thread-pool
    ''' callback.
    ''' </summary>
    Private Sub safecloseresponse(ByVal response As WebResponse)
        Try
            response.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
