' Drives a network camera's pan, tilt, zoom, presets and auto-tracking by sending HTTP GET
' requests to CGI paths on the device. Pan-tilt and zoom requests are built from command state
' inherited from the base driver, encoded as a numeric cmd code plus speed parameters, throttled,
' and queued on the thread pool. When their responses finish or fail, continuewithpantiltcommands
' or continuewithzoomcommands is called so the base class can move on. A periodic timer fetches a
' page to capture a NOBSESS session cookie, which is stored under an AutoResetEvent and attached
' only to the auto-tracking request.
Imports System
Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Security.Permissions

Imports Microsoft.Web.Services3

Imports zalvatra
Imports belnotec
Imports pelbera
Imports selrorex
Imports solrenor
Imports belsarel
Imports talrito
Imports atsonvif
Imports drasario
Imports jalderex

Public Class cSanyoPTZDriver
	Inherits cBasePTZDriver
	' Timeout is at 3 seconds. We're restoring this to the
	' Original spec of 1.5 seconds because of the User Interface lag.
	' Command Transmission
	Const NORMALTIMEOUT As Integer = 1500
	''' <summary>
	''' Used for stop commands, presets, auto-tracking and the session fetch; in the pan-tilt and
	''' zoom senders a timeout other than NORMALTIMEOUT also lets a command bypass the throttle.
	''' </summary>
	Const ZEROTIMEOUT As Integer = 3000
	' Timer to throttle command rate
	Const TIMEFILTER As Long = 300000 '30 msec
	''' <summary>
	''' 100 / 8 = 12.5, so a pan or tilt magnitude of 0 to 100 maps onto speed steps 0 to 7 in
	''' convertpantiltspeed.
	''' </summary>
	Const PANTILTINTERVAL As Single = 100 / 8
	''' <summary>
	''' 100 / 4 = 25, so a zoom magnitude maps onto speed steps 1 to 4 in convertzoomspeed.
	''' </summary>
	Const ZOOMINTERVAL As Single = 100 / 4
	' Session Information
	Const NOBSESSGETINTERVAL1 As Integer = 100
	''' <summary>
	''' Timer period in milliseconds: the session cookie is first fetched 100 ms after construction,
	''' then refetched every 70 seconds.
	''' </summary>
	Const NOBSESSGETINTERVAL2 As Integer = 70000
	'Commands
	Const COMMANDPTZ As String = "/cgi-bin/opecmd.cgi?ope=51&"
	Const COMMANDSETPRESET As String = "/cgi-bin/opecmd.cgi?ope=8&registration="
	Const COMMANDGOTOPRESET As String = "/cgi-bin/opecmd.cgi?ope=11&execution="
	Const COMMANDAUTOTRACK As String = "/cgi-bin/pan_tilt.cgi?auto_pursuit="
	Const COMMANDNOBSESS As String = "/index.html"

	' PTZ Driver comms
	Private ptzdeviceid As Short
	Private certificatecallback As DeviceCertificateCallback

	' Driver comms
	Private fulladdress As String
	Private netcred As NetworkCredential
	' Timer to throttle command rate
	Private lastcommandstamp As Long
	''' <summary>
	''' Shared by pan-tilt and zoom, so a zoom command also restarts the throttle window for
	''' pan-tilt and the reverse.
	''' </summary>
	Private commandstamp As Long
	' Session State machine
	Private nobsessvalue As String
	''' <summary>
	''' Used as a lock around nobsessvalue: created signaled, each WaitOne takes it and the matching
	''' Set releases it.
	''' </summary>
	Private nobsesshandle As New AutoResetEvent(True)
	''' <summary>
	''' Created disarmed; the constructor arms it once the rest of the object is set up.
	''' </summary>
	Private nobsesstimer As New Timer(AddressOf nobsesstimercallback, Nothing, Timeout.Infinite, Timeout.Infinite)
	' Allow one failed authentication after a sucessful preauthentication
	Private allowpreauthenticate As Boolean

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback)
		MyBase.New(address, 0, username, password, True, usessl, False)
		ptzdeviceid = deviceid
		certificatecallback = callback
		fulladdress = getfulladdress("")
		' With both empty, netcred stays Nothing and requests go out without credentials.
		If username <> "" OrElse password <> "" Then netcred = New NetworkCredential(username, password)

		nobsesstimer.Change(NOBSESSGETINTERVAL1, NOBSESSGETINTERVAL2)
	End Sub

	Public Overrides Sub Close()
		' Disarms the timer before disposing it so no further session fetches are scheduled.
		nobsesstimer.Change(Timeout.Infinite, Timeout.Infinite)
		nobsesstimer.Dispose()
	End Sub

	Protected Overrides Sub sendnextptzcommand()
	End Sub

	Protected Overrides Sub sendnextpantiltcommand()
		Dim action As String = COMMANDPTZ
		Dim timeout As Integer = NORMALTIMEOUT

		' A type of 0 means no new pan-tilt command is waiting; the type is cleared below once the
		' command has been read.
		If pantiltcommand.type > 0 Then
			action = action & "cmd=" & Converter.ToString(getpantiltcommand(pantiltcommand.value1, pantiltcommand.value2))

			' Speeds are only added for motion; a stop (both values 0) sends only the cmd code.
			If pantiltcommand.value1 <> 0 OrElse pantiltcommand.value2 <> 0 Then
				action = action & "&p_speed=" & Converter.ToString(convertpantiltspeed(pantiltcommand.value1)) &
				  "&t_speed=" & Converter.ToString(convertpantiltspeed(pantiltcommand.value2))
			End If

			pantiltcommand.type = 0

			' TO track new commands that have been added
			Dim ptzcommand As Integer = 1
			' A stop gets the longer timeout, which also makes it pass the throttle below.
			If pantiltcommand.value1 = 0 AndAlso pantiltcommand.value2 = 0 Then timeout = ZEROTIMEOUT
			' Limit max # of commands for the Ptz
			commandstamp = globaltimer.GetRelativeTimeStamp()
			' A moving command that arrives within TIMEFILTER ticks of the last sent command is
			' dropped: its type is already cleared and nothing is sent, so the next command
			' replaces it. Stops are always sent.
			If timeout <> NORMALTIMEOUT OrElse commandstamp - lastcommandstamp >= TIMEFILTER Then
				lastcommandstamp = commandstamp
				pendingpantiltcommand.type = ptzcommand
				openurl2(action, timeout, 1, False)
				Exit Sub
			End If
		End If

	End Sub

	Protected Overrides Sub sendnextzoomcommand()
		Dim action As String = COMMANDPTZ
		Dim timeout As Integer = NORMALTIMEOUT

		' Same flow as sendnextpantiltcommand, with a single zoom value and the zoom continuation
		' path.
		If zoomcommand.type > 0 Then
			action = action & "cmd=" & Converter.ToString(getzoomcommand(zoomcommand.value1))

			If zoomcommand.value1 <> 0 Then
				action = action & "&z_speed=" & Converter.ToString(convertzoomspeed(zoomcommand.value1))
			End If

			zoomcommand.type = 0
			' TO track new commands that have been added
			Dim ptzcommand As Integer = 1
			' A zero zoom value gets the longer timeout and so always passes the throttle below.
			If zoomcommand.value1 = 0 Then timeout = ZEROTIMEOUT
			' Limit max # of commands for the Ptz
			commandstamp = globaltimer.GetRelativeTimeStamp()
			If timeout <> NORMALTIMEOUT OrElse commandstamp - lastcommandstamp >= TIMEFILTER Then
				lastcommandstamp = commandstamp
				pendingzoomcommand.type = ptzcommand
				openurl2(action, timeout, 2, False)
				Exit Sub
			End If
		End If

	End Sub

	''' <summary>
	''' presettype is not used in the request; only the numeric preset id is appended.
	''' </summary>
	Protected Overrides Sub sendsetpresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
		Dim action As String = COMMANDSETPRESET & Converter.ToString(presetid)
		openurl2(action, ZEROTIMEOUT, 0, False)
	End Sub

	''' <summary>
	''' presettype and speed are not sent; the camera is given only the preset id.
	''' </summary>
	Protected Overrides Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)
		Dim action As String = COMMANDGOTOPRESET & Converter.ToString(presetid)
		openurl2(action, ZEROTIMEOUT, 0, False)
	End Sub

	Protected Overrides Sub senddeletepresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
		' Not Implemented
	End Sub

	''' <summary>
	''' The only request sent with usecustomheader True, so the NOBSESS session cookie is attached
	''' to it when one has been captured.
	''' </summary>
	Protected Overrides Sub sendautotrackingcommand(ByVal state As Boolean)
		Dim action As String = COMMANDAUTOTRACK & Converter.ToString(state)
		openurl2(action, ZEROTIMEOUT, 0, True)
	End Sub

	Protected Overrides Sub sendpatrollingcommand(ByVal state As Boolean)
		' Not Implemented
	End Sub

	Protected Overrides Sub sendareazoomcommand(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)
		' Not Implemented
	End Sub

	Protected Overrides Sub sendfocuscommand(ByVal speed As Integer)
	End Sub

	Private Function getpantiltcommand(ByVal panvalue As Integer, ByVal tiltvalue As Integer) As Integer
		If panvalue = 0 AndAlso tiltvalue = 0 Then
			' Either axis at 0 gives the straight code of the other axis; the stop code is 12.
			Return 12
		ElseIf panvalue = 0 Then
			If tiltvalue > 0 Then
				' UP
				Return 2
			Else
				' DOWN
				Return 7
			End If
		ElseIf tiltvalue = 0 Then
			If panvalue > 0 Then
				' RIGHT
				Return 5
			Else
				' LEFT
				Return 4
			End If
		ElseIf panvalue >= 0 Then
			' Both values are non-zero here, so >= behaves as >; for example pan 40, tilt -20
			' gives 8.
			If tiltvalue >= 0 Then
				' UP RIGHT
				Return 3
			Else
				' DOWN RIGHT
				Return 8
			End If
		Else
			If tiltvalue >= 0 Then
				' UP LEFT
				Return 1
			Else
				' DOWN LEFT
				Return 6
			End If
		End If
	End Function

	''' <summary>
	''' Zoom value 0 yields 11, which sendnextzoomcommand sends without a z_speed; positive yields 9
	''' and negative 10.
	''' </summary>
	Private Function getzoomcommand(ByVal zoomvalue As Integer) As Integer
		If zoomvalue = 0 Then
			Return 11
		ElseIf zoomvalue > 0 Then
			Return 9
		Else
			Return 10
		End If
	End Function

	Private Function convertpantiltspeed(ByVal value As Integer) As Integer
		' The sign is dropped because direction is already in the cmd code. Example: 50 / 12.5 =
		' 4; 10 / 12.5 = 0.8 gives 0; 100 / 12.5 = 8 is clamped to 7.
		Dim result As Integer = Int(Math.Abs(value) / PANTILTINTERVAL)
		If result > 7 Then result = 7
		Return result
	End Function

	Private Function convertzoomspeed(ByVal value As Integer) As Integer
		' One is added so any non-zero zoom has at least speed 1. Example: 30 / 25 = 1.2 gives 1,
		' plus 1 = 2; 100 gives 4 + 1 = 5, clamped to 4.
		Dim result As Integer = Int(Math.Abs(value) / ZOOMINTERVAL) + 1
		If result > 4 Then result = 4
		Return result
	End Function

	''' <summary>
	''' traced2 selects the completion path: 0 fire-and-forget, 1 pan-tilt, 2 zoom, 3 session
	''' cookie. A URI or request creation failure returns silently, without calling any
	''' continuation.
	''' </summary>
	Private Sub openurl2(ByVal pageuri As String, ByVal timeout As Integer, ByVal traced2 As Integer, ByVal usecustomheader As Boolean)
		Dim uriname As String = fulladdress & pageuri
		Dim parmuri As Uri
		Try
			parmuri = New Uri(uriname)
		Catch ue As UriFormatException
			Return
		End Try

		Dim request As HttpWebRequest
		Try
			request = WebRequest.Create(parmuri)
		Catch e As Exception
			Return
		End Try

		' Setup the request object
		request.PreAuthenticate = allowpreauthenticate
		' KeepAlive is off, so each command opens its own connection; before this, PreAuthenticate
		' takes the flag as it was, so the first request after construction goes without it, and
		' the flag is then set True for all later ones.
		request.KeepAlive = False
		request.Timeout = timeout
		request.Credentials = netcred
		request.Proxy = Nothing
		request.Headers.Add("Cache-Control", "no-cache")


		' Send the request asynchronously
		allowpreauthenticate = True

		' At times, we must maintain a session. We use Cookies to do that
		Dim cookies As WebHeaderCollection
		If usecustomheader = True Then
			cookies = getcustomheaders()
			If cookies IsNot Nothing Then request.Headers.Add(cookies)
		End If

		' Increase server connections to reduce head of line blocking
		If request.ServicePoint.ConnectionLimit <> 1000 Then
			' The ServicePoint is shared by every request to the same host, so the limit is raised
			' once and later requests see it already set.
			request.ServicePoint.ConnectionLimit = 1000
		End If

		' MANAGE COMMANDS IN SEPARATE THREAD TO AVOID THREAD
		' STARVATION
		Select Case traced2
			' Sending happens on a pool thread so callers such as the timer callback and the base
			' driver never block on BeginGetResponse.
			Case 0
				ThreadPool.UnsafeQueueUserWorkItem(New WaitCallback(AddressOf openurlfreecore), request)
				Exit Sub
			Case 1
				ThreadPool.UnsafeQueueUserWorkItem(New WaitCallback(AddressOf openurlpttracedcore), request)
				Exit Sub
			Case 2
				ThreadPool.UnsafeQueueUserWorkItem(New WaitCallback(AddressOf openurlztracedcore), request)
				Exit Sub
			Case 3
				ThreadPool.UnsafeQueueUserWorkItem(New WaitCallback(AddressOf openurlnobsesscore), request)
				Exit Sub
		End Select
	End Sub

	' Callbacks

	Private Sub openurlpttracedcore(ByVal state As Object)
		Dim sendfail As Boolean
		Dim parmrequest As HttpWebRequest = CType(state, HttpWebRequest)
		Dim parmasyncresult As IAsyncResult = Nothing
		Try
			' If the request cannot be started, the pan-tilt queue is continued right away;
			' otherwise completion is left to pttracedresponsecallback.
			parmasyncresult = parmrequest.BeginGetResponse(New AsyncCallback(AddressOf pttracedresponsecallback), parmrequest)
		Catch e As System.Net.WebException
			' Safe closes
			If e.Response IsNot Nothing Then safecloseresponse(e.Response)
			sendfail = True
		Catch e2 As Exception
			sendfail = True
		End Try
		If sendfail = True Then
			continuewithpantiltcommands()
			Exit Sub
		End If
		' HttpWebRequest.Timeout does not apply to BeginGetResponse, so this registered wait
		' enforces it by aborting the request in timeoutcallback. After an abort, EndGetResponse
		' throws in the response callback, which still continues the queue.
		ThreadPool.RegisterWaitForSingleObject(parmasyncresult.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parmrequest, parmrequest.Timeout, True)
	End Sub

	Private Sub openurlztracedcore(ByVal state As Object)
		Dim sendfail As Boolean
		Dim parmrequest As HttpWebRequest = CType(state, HttpWebRequest)
		Dim parmasyncresult As IAsyncResult = Nothing
		Try
			parmasyncresult = parmrequest.BeginGetResponse(New AsyncCallback(AddressOf ztracedresponsecallback), parmrequest)
		Catch e As System.Net.WebException
			' Safe closes
			If e.Response IsNot Nothing Then safecloseresponse(e.Response)
			sendfail = True
		Catch e2 As Exception
			sendfail = True
		End Try
		If sendfail = True Then
			continuewithzoomcommands()
			Exit Sub
		End If
		ThreadPool.RegisterWaitForSingleObject(parmasyncresult.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parmrequest, parmrequest.Timeout, True)
	End Sub

	Private Sub openurlfreecore(ByVal state As Object)
		Dim sendfail As Boolean
		Dim parmrequest As HttpWebRequest = CType(state, HttpWebRequest)
		Dim parmasyncresult As IAsyncResult = Nothing
		Try
			parmasyncresult = parmrequest.BeginGetResponse(New AsyncCallback(AddressOf freeresponsecallback), parmrequest)
		Catch e As System.Net.WebException
			' Safe closes
			If e.Response IsNot Nothing Then safecloseresponse(e.Response)
			sendfail = True
		Catch e2 As Exception
			sendfail = True
		End Try
		If sendfail = True Then Exit Sub
		ThreadPool.RegisterWaitForSingleObject(parmasyncresult.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parmrequest, parmrequest.Timeout, True)
	End Sub

	Private Sub openurlnobsesscore(ByVal state As Object)
		Dim sendfail As Boolean
		Dim parmrequest As HttpWebRequest = CType(state, HttpWebRequest)
		Dim parmasyncresult As IAsyncResult = Nothing
		' As in the other cores, a wait is registered below so the request is aborted if the
		' camera never answers.
		Try
			' Reply is the session cookie, do not give enough time for a response
			parmasyncresult = parmrequest.BeginGetResponse(New AsyncCallback(AddressOf nobsessresponsecallback), parmrequest)
		Catch e As System.Net.WebException
			' Safe closes
			If e.Response IsNot Nothing Then safecloseresponse(e.Response)
			sendfail = True
		Catch e2 As Exception
			sendfail = True
		End Try
		If sendfail = True Then Exit Sub
		ThreadPool.RegisterWaitForSingleObject(parmasyncresult.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parmrequest, parmrequest.Timeout, True)
	End Sub

	Private Sub pttracedresponsecallback(ByVal ar As IAsyncResult)
		Dim response As HttpWebResponse = Nothing
		Dim sendfail As Boolean
		Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)

		' Success and failure both end in continuewithpantiltcommands; the response body is never
		' read, only closed to release the connection.
		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch e As System.Net.WebException
			' Safe closes
			If e.Response IsNot Nothing Then safecloseresponse(e.Response)
			sendfail = True
		Catch e2 As Exception
			sendfail = True
		End Try
		If sendfail = True Then
			continuewithpantiltcommands()
			Exit Sub
		End If

		safecloseresponse(response)
		continuewithpantiltcommands()
	End Sub

	Private Sub ztracedresponsecallback(ByVal ar As IAsyncResult)
		Dim response As HttpWebResponse = Nothing
		Dim sendfail As Boolean
		Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)

		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch e As System.Net.WebException
			' Safe closes
			If e.Response IsNot Nothing Then safecloseresponse(e.Response)
			sendfail = True
		Catch e2 As Exception
			sendfail = True
		End Try
		If sendfail = True Then
			continuewithzoomcommands()
			Exit Sub
		End If

		safecloseresponse(response)
		continuewithzoomcommands()
	End Sub

	Private Sub freeresponsecallback(ByVal ar As IAsyncResult)
		Dim response As HttpWebResponse = Nothing
		Dim sendfail As Boolean
		Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)

		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch e As System.Net.WebException
			' Safe closes
			If e.Response IsNot Nothing Then safecloseresponse(e.Response)
			sendfail = True
		Catch e2 As Exception
			sendfail = True
		End Try
		If sendfail = True Then Exit Sub

		safecloseresponse(response)
	End Sub

	''' <summary>
	''' Parses a header such as "NOBSESS=abc123; path=/": after trimming and checking the prefix,
	''' the text from index 8 up to the first semicolon, "abc123", becomes the session value.
	''' </summary>
	Private Sub nobsessresponsecallback(ByVal ar As IAsyncResult)
		Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)
		Dim response As HttpWebResponse = Nothing
		Dim sendfail As Boolean

		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch e As System.Net.WebException
			' Safe closes
			If e.Response IsNot Nothing Then safecloseresponse(e.Response)
			sendfail = True
		Catch e2 As Exception
			sendfail = True
		End Try
		If sendfail = True Then Exit Sub

		Dim setcookie As String
		Try
			setcookie = response.Headers("Set-Cookie")
		Catch e As Exception
			setcookie = Nothing
		End Try
		' A missing header becomes an empty string so the prefix check below simply fails instead
		' of throwing.
		If setcookie Is Nothing Then setcookie = ""
		safecloseresponse(response)

		' Make sure the value starts with NOBSESS
		setcookie = setcookie.Trim()
		If setcookie.StartsWith("NOBSESS=", StringComparison.OrdinalIgnoreCase) = True Then
			Dim location As Integer = setcookie.IndexOf(";"c)
			' A cookie without a semicolon is ignored, leaving the previous session value in
			' place.
			If location <> -1 Then
				' Update and save the new cookie value
				setcookie = setcookie.Substring(8, location - 8).Trim()
				If setcookie <> "" Then
					' Written under the lock so getcustomheaders never reads the value in the
					' middle of an update.
					nobsesshandle.WaitOne()
					nobsessvalue = setcookie
					nobsesshandle.Set()
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Called once, either when the response arrives (timedout False, nothing to do) or when the
	''' request's timeout expires first.
	''' </summary>
	Private Sub timeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
		If timedout = True Then
			Dim request As HttpWebRequest = CType(state, HttpWebRequest)
			If request IsNot Nothing Then
				Try
					request.Abort()
				Catch e As Exception
				End Try
			End If
		End If
	End Sub

	Private Sub nobsesstimercallback(ByVal state As Object)
		' Startup a session, save the nobsess cookie
		Dim action As String = COMMANDNOBSESS
		' Session fetches use the fire-and-forget style of path 3, so a failure just waits for the
		' next timer tick.
		openurl2(action, ZEROTIMEOUT, 3, False)
	End Sub

	Private Function getcustomheaders() As WebHeaderCollection
		' Get the current session information
		Dim headervalue As WebHeaderCollection = Nothing
		nobsesshandle.WaitOne()
		' A session value that was never set or is empty produces no header, and the caller then
		' adds nothing to the request.
		If nobsessvalue <> "" Then
			headervalue = New WebHeaderCollection
			headervalue.Add(HttpRequestHeader.Cookie, "NOBSESS=" & nobsessvalue & ";")
		End If
		nobsesshandle.Set()
		Return headervalue
	End Function

	''' <summary>
	''' Exceptions from Close are swallowed so cleanup in the error paths cannot throw out of a
	''' callback.
	''' </summary>
	Private Sub safecloseresponse(ByVal response As System.Net.WebResponse)
		Try
			response.Close()
		Catch e As Exception

		End Try
	End Sub


End Class
