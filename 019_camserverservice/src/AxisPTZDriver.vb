' Sends pan, tilt, zoom, focus, preset and auto-tracking commands to a network camera as HTTP CGI
' requests, each built as a query string. The constructor stores the address, the credentials and
' two prebuilt command prefixes. Each send override adds its parameters and passes the page to
' openurl, which creates an HttpWebRequest and runs it on the thread pool. Traced requests report
' their outcome to the base class through continuewithptzcommands (reason 1) or
' decrementfocuscommandcounter (reason 2); untraced ones are not reported. A one-shot wait aborts
' any request that runs past its timeout.
Imports System.Net
Imports solrenor
Imports belnotec

Public Class AxisPTZDriver
    Inherits BasePTZDriver

    ''' <summary>
    ''' Request timeouts in milliseconds: moving commands get the short one, while stops (zero
    ''' input) and one-shot commands such as presets, area zoom and autofocus get the longer one.
    ''' </summary>
    Private Const NORMALTIMEOUT As Integer = 1500
    Private Const ZEROTIMEOUT As Integer = 3000
    ''' <summary>
    ''' Minimum gap, in globaltimer relative-timestamp units, between two PTZ requests that are not
    ''' stops; see sendnextptzcommand.
    ''' </summary>
    Private Const TIMEFILTER As Long = 300000

    Private Const COMMANDPTZ As String = "/axis-cgi/com/ptz.cgi?"
    Private Const COMMANDPTZCONFIG As String = "/axis-cgi/com/ptzconfig.cgi?"
    Private Const COMMANDPORT As String = "camera="
    Private Const COMMANDPANTILT As String = "continuouspantiltmove="
    Private Const COMMANDCZOOM As String = "continuouszoommove="
    Private Const COMMANDRZOOM As String = "rzoom="
    Private Const COMMANDSETSERVERPRESET As String = "setserverpresetno="
    Private Const COMMANDGOTOSERVERPRESET As String = "gotoserverpresetno="
    Private Const COMMANDSPEED As String = "speed="

    Private Const COMMANDAUTOTRACK As String = "/axis-cgi/operator/param.cgi?action=update&AutoTracking.A0.Running="

    Private ptzdeviceid As Int16
    Private certificatecallback As DeviceCertificateCallback

    Private fulladdress As String
    Private netcred As NetworkCredential

    Private cmdptzbase As String
    Private cmdptzconfigbase As String

    Private lastcommandstamp As Long
    Private commandstamp As Long

    ''' <summary>
    ''' Starts False, so the first request goes out without PreAuthenticate; openurl sets it True
    ''' after building a request, so later requests may send credentials up front.
    ''' </summary>
    Private allowpreauthenticate As Boolean

    Public Sub New(address As String, port As Integer, username As String, password As String, continuouszoom As Boolean, usessl As Integer, deviceid As Int16, callback As DeviceCertificateCallback)
        MyBase.New(address, port, username, password, continuouszoom, usessl, True)
        Me.ptzdeviceid = deviceid
        Me.certificatecallback = callback
        ' Scheme and host prefix that openurl puts in front of every page path.
        fulladdress = getfulladdress("")
        ' When both are empty, netcred stays Nothing and requests carry no credentials.
        If username <> "" OrElse password <> "" Then netcred = New NetworkCredential(username, password)
        prebuild()
    End Sub

    ' this implementation is something special so that the unique ptz command possible implementation 
    ' merges both pan-tilt and zoom requests in a single ptz command
    Protected Overrides Sub sendnextptzcommand()
        ' Example: pan 30, tilt -10 and continuous zoom 0 with port 1 give
        ' ptz.cgi?camera=1&continuouspantiltmove=30,-10&continuouszoommove=0, the ZEROTIMEOUT
        ' timeout and pendingptzcommand.type 3.
        Dim cmd As String = cmdptzbase
        Dim timeout As Integer = NORMALTIMEOUT
        Dim part1 As Integer
        Dim part2 As Integer


        ' A type above 0 marks a pending command, and setting it to 0 consumes it; part1 and part2
        ' add up to 1, 2 or 3 to record which parts went out.
        If pantiltcommand.type > 0 Then
            cmd &= COMMANDPANTILT & solrenor.Converter.ToString(pantiltcommand.value1) & "," & solrenor.Converter.ToString(pantiltcommand.value2)
            pantiltcommand.type = 0
            part1 = 1
            ' use the zero-input timeout in case of zero input.
            If pantiltcommand.value1 = 0 AndAlso pantiltcommand.value2 = 0 Then
                timeout = ZEROTIMEOUT
            End If
        End If

        If zoomcommand.type > 0 Then
            If part1 = 1 Then cmd &= "&"
            If continuouszoom Then
                cmd &= COMMANDCZOOM & solrenor.Converter.ToString(zoomcommand.value1)
            Else
                ' Relative zoom goes through helprecalculatezoom, so a value of 50 is sent as
                ' rzoom=500.
                cmd &= COMMANDRZOOM & solrenor.Converter.ToString(helprecalculatezoom(zoomcommand.value1))
            End If
            zoomcommand.type = 0
            part2 = 2
            ' use the zero-input timeout in case of zero input.
            If zoomcommand.value1 = 0 Then
                timeout = ZEROTIMEOUT
            End If
        End If

        commandstamp = globaltimer.GetRelativeTimeStamp()
        ' Stops always go out; other requests go out only if at least TIMEFILTER has passed since
        ' the last one sent. If the request is skipped, the types cleared above stay 0 and
        ' pendingptzcommand is left unchanged.
        If timeout <> NORMALTIMEOUT OrElse commandstamp - lastcommandstamp >= TIMEFILTER Then
            lastcommandstamp = commandstamp
            pendingptzcommand.type = part1 + part2
            ' The request is traced with reason 1, so its completion or failure is reported
            ' through continuewithptzcommands.
            openurl(cmd, timeout, True, 1)
        End If

    End Sub

    ''' <summary>
    ''' Pan-tilt and zoom are both sent from sendnextptzcommand, so this override and
    ''' sendnextzoomcommand send nothing.
    ''' </summary>
    Protected Overrides Sub sendnextpantiltcommand()
    End Sub

    Protected Overrides Sub sendnextzoomcommand()
    End Sub

    Protected Overrides Sub sendsetpresetcommand(presetid As Integer)
        ' Presets are stored through ptzconfig.cgi and sent untraced, so no outcome is reported.
        Dim cmd As String = cmdptzconfigbase & COMMANDSETSERVERPRESET & solrenor.Converter.ToString(presetid)
        openurl(cmd, ZEROTIMEOUT, False, 0)
    End Sub

    Protected Overrides Sub sendgotopresetcommand(presetid As Integer, speed As Integer)
        ' Example: preset 3 at speed 50 with port 1 gives
        ' ptz.cgi?camera=1&gotoserverpresetno=3&speed=50.
        Dim cmd As String = cmdptzbase & COMMANDGOTOSERVERPRESET & solrenor.Converter.ToString(presetid) & "&" & COMMANDSPEED & solrenor.Converter.ToString(speed)
        openurl(cmd, ZEROTIMEOUT, False, 0)
    End Sub

    Protected Overrides Sub senddeletepresetcommand(presetid As Integer)
    End Sub

    Protected Overrides Sub sendautotrackingcommand(state As Boolean)
        ' This URL is built without cmdptzbase, so it has no camera= part; a state of True sends
        ' Running=yes and False sends Running=no.
        Dim cmd As String = COMMANDAUTOTRACK & If(state, "yes", "no")
        openurl(cmd, ZEROTIMEOUT, False, 0)
    End Sub

    Protected Overrides Sub sendpatrollingcommand(state As Boolean)
    End Sub

    Protected Overrides Sub sendareazoomcommand(centerx As Integer, centery As Integer, zoomfactor As Double, nativewidth As Integer, nativeheight As Integer, relativewidth As Integer, relativeheight As Integer)
        Dim px As Integer
        Dim py As Integer
        Dim zm As Integer
        Dim cmd As String

        'calculate absolute coordinates
        px = nativewidth * centerx / 10000
        ' centerx and centery are read as parts of 10000 of the native frame, so a width of 1920
        ' with centerx 5000 gives px 960; the Double result is rounded into the Integer.
        py = nativeheight * centery / 10000

        'calculate axis zoom factor
        zm = 100 * zoomfactor
        ' zoomfactor is sent multiplied by 100, so a centre request of 2.5 on a 1920x1080 frame
        ' gives areazoom=960,540,250&imagewidth=1920&imageheight=1080.
        cmd = cmdptzbase & "areazoom="
        cmd = cmd & solrenor.Converter.ToString(px) & "," & solrenor.Converter.ToString(py) & "," & solrenor.Converter.ToString(zm)
        cmd = cmd & "&imagewidth=" & solrenor.Converter.ToString(nativewidth)
        cmd = cmd & "&imageheight=" & solrenor.Converter.ToString(nativeheight)

        openurl(cmd, ZEROTIMEOUT, False, 0)

    End Sub

    Protected Overrides Sub sendautofocuscommand(status As Boolean)
        Dim cmd As String = cmdptzbase & "autofocus=" & If(status, "on", "off")
        openurl(cmd, ZEROTIMEOUT, False, 0)
    End Sub

    Protected Overrides Sub sendfocuscommand(speed As Integer)
        Dim cmd As String = cmdptzbase & "continuousfocusmove=" & solrenor.Converter.ToString(speed)
        ' The request is traced with reason 2, so decrementfocuscommandcounter runs whether it
        ' finishes or fails; a stop (speed 0) gets the longer timeout.
        openurl(cmd, If(speed = 0, ZEROTIMEOUT, NORMALTIMEOUT), True, 2)
    End Sub

    Private Sub prebuild()
        Dim part As String = ""
        ' A positive port is sent as the camera= parameter in both base strings; a port of 0 or
        ' less leaves it out.
        If port > 0 Then part = COMMANDPORT & solrenor.Converter.ToString(port) & "&"
        cmdptzbase = COMMANDPTZ & part
        cmdptzconfigbase = COMMANDPTZCONFIG & part
    End Sub


    ''' <summary>
    ''' Builds the request on the calling thread and hands it to the thread pool; if the URL is
    ''' malformed or creating the request fails, failtraced gets the trace flag and reason instead.
    ''' </summary>
    Private Sub openurl(page As String, timeout As Integer, traced As Boolean, tracereason As Integer)
        Dim url As String = fulladdress & page
        Dim uri As Uri
        Try
            uri = New Uri(url)
        Catch ex As UriFormatException
            failtraced(traced, tracereason)
            Exit Sub
        End Try
        Dim request As HttpWebRequest
        Try
            request = WebRequest.Create(uri)
        Catch ex As Exception
            failtraced(traced, tracereason)
            Exit Sub
        End Try
        request.PreAuthenticate = allowpreauthenticate
        ' With keep-alive off, each command opens its own connection.
        request.KeepAlive = False
        request.Timeout = timeout
        request.Credentials = netcred
        ' With no proxy, requests go straight to the camera address.
        request.Proxy = Nothing
        request.Headers.Add("Cache-Control", "no-cache")
        allowpreauthenticate = True

        ' The limit is raised so that many simultaneous requests to this host are not queued
        ' behind the per-host connection limit.
        If request.ServicePoint.ConnectionLimit <> 1000 Then request.ServicePoint.ConnectionLimit = 1000

        Dim state As New BasePTZState()
        state.request = request
        state.traced = traced
        state.tracereason = tracereason

        If traced Then
            Threading.ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurltracedcore, state)
        Else
            Threading.ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, state)
        End If

    End Sub

    ''' <summary>
    ''' HttpWebRequest.Timeout does not apply to BeginGetResponse, so a one-shot wait on the async
    ''' handle calls timeoutcallback after request.Timeout milliseconds to abort the request.
    ''' </summary>
    Private Sub openurltracedcore(state As Object)
        Dim bs As BasePTZState = DirectCast(state, BasePTZState)
        Dim request As HttpWebRequest = bs.request

        Dim result As IAsyncResult = Nothing
        Dim error1 As Boolean
        Try
            result = request.BeginGetResponse(New AsyncCallback(AddressOf tracedresponsecallback), bs)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                safecloseresponse(ex.Response)
            End If
            error1 = True
        Catch ex As Exception
            error1 = True
        End Try
        ' No response callback will run after a failed start, so reasons 1 and 2 are reported
        ' here.
        If error1 Then
            If bs.tracereason = 1 Then
                continuewithptzcommands()
                Exit Sub
            End If
            If bs.tracereason = 2 Then
                decrementfocuscommandcounter()
                Exit Sub
            End If
        End If
        Threading.ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, New Threading.WaitOrTimerCallback(AddressOf timeoutcallback), request, request.Timeout, True)

    End Sub


    ''' <summary>
    ''' Works like openurltracedcore, but nothing is reported when the start fails.
    ''' </summary>
    Private Sub openurlfreecore(state As Object)
        Dim bs As BasePTZState = DirectCast(state, BasePTZState)
        Dim request As HttpWebRequest = bs.request
        Dim result As IAsyncResult = Nothing
        Dim error1 As Boolean
        Try
            result = request.BeginGetResponse(New AsyncCallback(AddressOf freeresponsecallback), bs)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                safecloseresponse(ex.Response)
            End If
            error1 = True
        Catch ex As Exception
            error1 = True
        End Try
        If error1 Then Return
        Threading.ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, New Threading.WaitOrTimerCallback(AddressOf timeoutcallback), request, request.Timeout, True)

    End Sub

    ''' <summary>
    ''' Runs when the response arrives, fails or is aborted by timeoutcallback; reasons 1 and 2 are
    ''' reported on success and on failure alike.
    ''' </summary>
    Private Sub tracedresponsecallback(ar As IAsyncResult)
        Dim bs As BasePTZState = DirectCast(ar.AsyncState, BasePTZState)
        Dim request As HttpWebRequest = bs.request
        Dim response As HttpWebResponse = Nothing
        Dim error1 As Boolean

        Try
            response = request.EndGetResponse(ar)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                safecloseresponse(ex.Response)
            End If
            error1 = True
        Catch ex As Exception
            error1 = True
        End Try
        If error1 Then
            If bs.tracereason = 1 Then
                continuewithptzcommands()
                Exit Sub
            End If
            If bs.tracereason = 2 Then
                decrementfocuscommandcounter()
                Exit Sub
            End If
        End If
        ' Closing the response releases its connection.
        safecloseresponse(response)
        If bs.tracereason = 1 Then
            continuewithptzcommands()
            Exit Sub
        End If
        If bs.tracereason = 2 Then
            decrementfocuscommandcounter()
        End If
    End Sub

    Private Sub freeresponsecallback(ar As IAsyncResult)
        Dim request As HttpWebRequest = DirectCast(ar.AsyncState, BasePTZState).request

        Dim response As HttpWebResponse = Nothing

        Dim error1 As Boolean
        Try
            response = request.EndGetResponse(ar)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                safecloseresponse(ex.Response)
            End If
            error1 = True
        Catch ex As Exception
            error1 = True
        End Try
        If error1 Then Return
        safecloseresponse(response)
    End Sub


    ''' <summary>
    ''' timedout is False when the response finished first, and then nothing happens; on a timeout,
    ''' Abort makes EndGetResponse in the response callback throw, so that callback takes its error
    ''' path.
    ''' </summary>
    Private Sub timeoutcallback(state As Object, timedout As Boolean)
        If timedout Then
            Dim request As HttpWebRequest = DirectCast(state, HttpWebRequest)
            If request IsNot Nothing Then
                Try
                    request.Abort()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scales by 10 and clamps to ±9999: 50 gives 500, 1200 gives 9999 and -2000 gives -9999.
    ''' </summary>
    Private Function helprecalculatezoom(value As Integer) As Integer
        Dim res As Integer = value * 10
        If res < -9999 Then res = -9999
        If res > 9999 Then res = 9999
        Return res
    End Function

    ''' <summary>
    ''' Errors while closing are ignored so that the callbacks do not throw on pool threads.
    ''' </summary>
    Private Sub safecloseresponse(response As WebResponse)
        Try
            response.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Carries the request together with its trace flag and reason from openurl to the pool thread,
    ''' and from there to the response callback.
    ''' </summary>
    Private Class BasePTZState
        Public request As HttpWebRequest
        Public traced As Boolean
        Public tracereason As Integer
    End Class
End Class
