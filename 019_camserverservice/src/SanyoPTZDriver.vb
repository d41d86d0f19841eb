Imports System.Net
Imports System.Threading
Imports belnotec
Imports solrenor

''' <summary>
''' Sends pan, tilt, zoom, preset and auto tracking commands as HTTP GET requests. It refreshes a
''' NOBSESS session cookie on a timer for requests that need it.
''' </summary>
Public Class SanyoPTZDriver
	Inherits BasePTZDriver
	
	
	' COMMAND TYPES:
	' 0 = Free
	' 1 = Pan/Tilt
	' 2 = Zoom
	' *** NO OTHER COMBINATIONS POSSIBLE ***
	
	' TIMEOUT POLICY:
	' * 0 value speed commands use extend timeout to avoid repeated cancel request (3 sec)
	' * 0 value speed commands are allowed to concatenate when zero timeout hit each other
	' * All other commands use normal timeout to feel connectivity quickly (1.5 sec)
	' * All other commands are concatenated strictly
	Private Const NORMALTIMEOUT As Integer = 1500
	Private Const ZEROTIMEOUT As Integer = 3000
		
	' Zero speed commands may come in high frequency
	' to avoid flooding we are filtering zero value commands
	' with quite big threshold
	Private Const TIMEFILTER As Long = 300000
		
	
	''' <summary>
	''' A pan/tilt value of 50 gives speed 4, and 100 gives 8, clamped to 7.
	''' </summary>
	Private Const PANTILTINTERVAL As Single = 12.5F		' 100/8 percentage interval in 7 steps
	''' <summary>
	''' A zoom value of 50 gives speed 3 after the +1 offset, and 100 gives 5, clamped to 4.
	''' </summary>
	Private Const ZOOMINTERVAL As Single = 25F				' 100/4 percentage interval in 4 steps
	
	Private Const NOBSESSGETINTERVAL1 As Integer = 100
	''' <summary>
	''' The session refresh runs 100 ms after start, then every 70 seconds.
	''' </summary>
	Private Const NOBSESSGETINTERVAL2 As Integer = 70000
	
	Private Const COMMANDPTZ As String = "/cgi-bin/opecmd.cgi?ope=51&"
	Private Const COMMANDSETPRESET As String = "/cgi-bin/opecmd.cgi?ope=8&registration="
	Private Const COMMANDGOTOPRESET As String = "/cgi-bin/opecmd.cgi?ope=11&execution="
	Private Const COMMANDAUTOTRACK As String = "/cgi-bin/pan_tilt.cgi?auto_pursuit="
	Private Const COMMANDNOBSESS As String = "/index.html"
	
	Private ptzdeviceid As Short
	Private certificatecallback As belnotec.DeviceCertificateCallback
	
	Private fulladdress As String
		
	' Authentication data
	Private netcred As NetworkCredential
	
	' Command overflow data
	Private lastcommandstamp As Long
	Private commandstamp As Long
	
	' Custom header data
	Private nobsessvalue As String
	''' <summary>
	''' Used as a lock around nobsessvalue. It starts signalled so the first WaitOne passes, and
	''' every WaitOne must be paired with Set or later callers block for good.
	''' </summary>
	Private nobsesshandle As New AutoResetEvent(True)
	
	''' <summary>
	''' Created disabled. The constructor starts it and Close stops it.
	''' </summary>
	Private nobsesstimer As New Timer(AddressOf nobsesstimercallback, Nothing, -1, -1)

	Private allowpreauthenticate As Boolean
	
	Public Sub New(address As String, username As String, password As String, _
				   usessl As Integer, deviceid As Short, callback As DeviceCertificateCallback)
		MyBase.New(address, 0, username, password, True, usessl, False)
			
		ptzdeviceid = deviceid
		certificatecallback = callback
	
		fulladdress = getfulladdress("")
		
		' With no user name and no password, requests carry no credentials.
		If username <> "" OrElse password <> "" Then
			netcred = New NetworkCredential(username, password)
		End If
		
		nobsesstimer.Change(NOBSESSGETINTERVAL1, NOBSESSGETINTERVAL2)
	End Sub
	
	Public Overrides Sub Close()
		nobsesstimer.Change(-1, -1)
		nobsesstimer.Dispose()
	End Sub
	
	' This PTZ device uses exclusive control and a buffer for incoming commands
	' NOTE: This code based on device test results:
	' Sending new command when previous not reached target, device waits
	' for ending previous commands, then executing only the last.
	' So, when driver got a new command, cancel the previous one immediately,
	' then throltter the new command, allow to overwrite by new values within
	' specific time period. This time period is minimized to reduce unnecessary
	' command processing. So, when device is busy, the last queued command
	' executes automatically.

	Protected Overrides Sub sendnextptzcommand()
	End Sub
	
	Protected Overrides Sub sendnextpantiltcommand()
		Dim commandurl As String = COMMANDPTZ
		Dim timeout As Integer = NORMALTIMEOUT
			
		If Me.pantiltcommand.type > 0 Then
			commandurl &= "cmd=" & Converter.ToString(getpantiltcommand(Me.pantiltcommand.value1, Me.pantiltcommand.value2))
			' A stop sends only the cmd value. Speeds are added only while moving.
			If Me.pantiltcommand.value1 <> 0 OrElse Me.pantiltcommand.value2 <> 0 Then
				commandurl &= "&p_speed=" & Converter.ToString(convertpantiltspeed(Me.pantiltcommand.value1)) & "&t_speed=" & Converter.ToString(convertpantiltspeed(Me.pantiltcommand.value2))
			End If
				
			' New command queued
			Me.pantiltcommand.type = 0
			' The queued type is cleared before the filter check, so a command the filter drops
			' leaves nothing queued.
			Dim pendingtype As Integer = 1
				
			' Use standard timeout
			' Zero timeouts will use extended timeout
			' to avoid unnecessary cancel requests
			If Me.pantiltcommand.value1 = 0 AndAlso Me.pantiltcommand.value2 = 0 Then
				timeout = ZEROTIMEOUT
			End If
			
			' A zero-speed command is always sent. Any other command is sent only when at least
			' TIMEFILTER has passed since the last sent command. Pan/tilt and zoom share
			' lastcommandstamp, so they also filter each other.
			commandstamp = globaltimer.GetRelativeTimeStamp()
			' Free from time filtering
			If Not timeout = NORMALTIMEOUT OrElse (commandstamp - lastcommandstamp) >= TIMEFILTER Then
				lastcommandstamp = commandstamp
				Me.pendingpantiltcommand.type = pendingtype
				
				' Send Pan/Tilt traced http command
				openurl2(commandurl, timeout, 1, False)
			End If
		End If
	End Sub
	
	Protected Overrides Sub sendnextzoomcommand()
		Dim commandurl As String = COMMANDPTZ
		Dim timeout As Integer = NORMALTIMEOUT
			
		If Me.zoomcommand.type > 0 Then
			commandurl &= "cmd=" & Converter.ToString(getzoomcommand(Me.zoomcommand.value1))
			If Me.zoomcommand.value1 <> 0 Then
				commandurl &= "&z_speed=" & Converter.ToString(convertzoomspeed(Me.zoomcommand.value1))
			End If
				
			' New command queued
			Me.zoomcommand.type = 0
			Dim pendingtype As Integer = 1
				
			' Use standard timeout
			' Zero timeouts will use extended timeout
			' to avoid unnecessary cancel requests
			If Me.zoomcommand.value1 = 0 Then
				timeout = ZEROTIMEOUT
			End If
			
			' Same filter as pan/tilt, sharing lastcommandstamp.
			commandstamp = globaltimer.GetRelativeTimeStamp()
			' Free from time filtering
			If Not timeout = NORMALTIMEOUT OrElse (commandstamp - lastcommandstamp) >= TIMEFILTER Then
				lastcommandstamp = commandstamp
				Me.pendingzoomcommand.type = pendingtype
					
				' Send Z traced http command
				openurl2(commandurl, timeout, 2, False)
			End If
		End If
	End Sub
	
	' Presets
	Protected Overrides Sub sendsetpresetcommand(presetid As Integer)
		Dim commandurl As String = COMMANDSETPRESET & Converter.ToString(presetid)
	
		' Send the actual command
		openurl2(commandurl, ZEROTIMEOUT, 0, False)
	End Sub
	
	Protected Overrides Sub sendgotopresetcommand(presetid As Integer, speed As Integer)
		Dim commandurl As String = COMMANDGOTOPRESET & Converter.ToString(presetid)
	
		' Send the actual command
		openurl2(commandurl, ZEROTIMEOUT, 0, False)
	End Sub
	
	Protected Overrides Sub senddeletepresetcommand(presetid As Integer)
	End Sub
	
	' Areas
	' Behaviour
	Protected Overrides Sub sendautotrackingcommand(state As Boolean)
		' This is the only command that carries the NOBSESS cookie header.
		Dim commandurl As String = COMMANDAUTOTRACK & Converter.ToString(state)
	
		' Send the actual command
		openurl2(commandurl, ZEROTIMEOUT, 0, True)
	End Sub
	
	Protected Overrides Sub sendpatrollingcommand(state As Boolean)
	End Sub
	
	Protected Overrides Sub sendareazoomcommand(centerx As Integer, centery As Integer, _
												zoomfactor As Double, nativewidth As Integer, nativeheight As Integer, _
												relativewidth As Integer, relativeheight As Integer)
	End Sub
	
	' Focus
	Protected Overrides Sub sendfocuscommand(speed As Integer)
	End Sub
	
	''' <summary>
	''' Either axis at zero gives the straight code of the other axis, so pan 0 with tilt -5
	''' moves straight down.
	''' </summary>
	Private Function getpantiltcommand(panvalue As Integer, tiltvalue As Integer) As Integer
		Dim commandvalue As Integer
		If panvalue = 0 AndAlso tiltvalue = 0 Then
			commandvalue = 12			' bergrendäl
		ElseIf panvalue = 0 Then
			If tiltvalue > 0 Then
				commandvalue = 2			' fel
			Else
				commandvalue = 7			' le
			End If
		ElseIf tiltvalue = 0 Then
			If panvalue > 0 Then
				commandvalue = 5			' jobb
			Else
				commandvalue = 4			' bal
			End If
		ElseIf panvalue >= 0 Then
			If tiltvalue >= 0 Then
				commandvalue = 3			' jobb-fel
			Else
				commandvalue = 8			' jobb-le
			End If
		Else
			If tiltvalue >= 0 Then
				commandvalue = 1			' bal-fel
			Else
				commandvalue = 6			' bal-le
			End If
		End If
	
		Return commandvalue

	End Function
	
	Private Function getzoomcommand(zoomvalue As Integer) As Integer
		Dim commandvalue As Integer
		If zoomvalue = 0 Then
			commandvalue = 11			' bergrendäl
		ElseIf zoomvalue > 0 Then
			commandvalue = 9			' zoom be
		Else
			commandvalue = 10			' zoom ki
		End If
			
		Return commandvalue
	End Function
	
	Private Function convertpantiltspeed(value As Integer) As Integer
		' Int floors the quotient: 30 / 12.5 = 2.4 gives 2, and any value under 12.5 gives 0. The
		' sign is dropped because direction is carried by the cmd code.
		Dim commandvalue As Integer = Int(Math.Abs(value) / PANTILTINTERVAL)
		If commandvalue > 7 Then commandvalue = 7

		Return commandvalue
	End Function
	
	Private Function convertzoomspeed(value As Integer) As Integer
		' The result ranges from 1 to 4: 10 gives 1 and 60 gives 3. It is only called for non-zero
		' values, since a stop sends no speed.
		Dim commandvalue As Integer = Int(Math.Abs(value) / ZOOMINTERVAL) + 1
		If commandvalue > 4 Then commandvalue = 4

		Return commandvalue
	End Function
	
	''' <summary>
	''' traced2 selects the completion path: 0 fire and forget, 1 pan/tilt, 2 zoom, 3 session
	''' refresh. Any other value sends nothing. On a bad address or a failed Create it returns
	''' before queuing; pan/tilt and zoom then still continue their queues.
	''' </summary>
	Private Sub openurl2(page As String, timeout As Integer, traced2 As Integer, usecustomheader As Boolean)
		Dim fullurl As String = fulladdress & page
		
		Dim uri As Uri
		Try
			uri = New Uri(fullurl)
		Catch ex As UriFormatException
			failtraced2(traced2)
			Return
		End Try
			
		Dim request As HttpWebRequest
		Try
			request = CType(WebRequest.Create(uri), HttpWebRequest)
		Catch ex As Exception
			failtraced2(traced2)
			Return
		End Try
		
		' Read before it is set below, so only the first request from this driver skips
		' pre-authentication.
		request.PreAuthenticate = allowpreauthenticate
		request.KeepAlive = False
		request.Timeout = timeout		' End gracefully in a few seconds
		request.Credentials = netcred
		request.Proxy = Nothing
		request.Headers.Add("Cache-Control", "no-cache")
		allowpreauthenticate = True
		
		
		If usecustomheader Then
			Dim custheader As WebHeaderCollection = getcustomheaders()
			If Not custheader Is Nothing Then
				request.Headers.Add(custheader)
			End If
		End If
		
		' Allow pipelined commands
		If request.ServicePoint.ConnectionLimit <> 1000 Then
			' The ServicePoint is shared per host. Raising its limit lets overlapping commands
			' open connections instead of waiting behind earlier ones.
			request.ServicePoint.ConnectionLimit = 1000
		End If
	
		If traced2 = 0 Then
			' Send the actual command
			ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, request)
		ElseIf traced2 = 1 Then ' Pan/Tilt case
			' Send the actual command
			ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlpttracedcore, request)
		ElseIf traced2 = 2 Then ' Zoom case
			' Send the actual command
			ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlztracedcore, request)
		ElseIf traced2 = 3 Then ' NOBSESS case
			' Send the actual command
			ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlnobsesscore, request)
		End If
	End Sub
	
	''' <summary>
	''' A traced command that cannot be sent still continues its queue. The caller holds the PTZ
	''' lock, so the continuation is queued to the thread pool.
	''' </summary>
	Private Sub failtraced2(traced2 As Integer)
		If traced2 = 1 Then ThreadPool.UnsafeQueueUserWorkItem(Sub(state) continuewithpantiltcommands(), Nothing)
		If traced2 = 2 Then ThreadPool.UnsafeQueueUserWorkItem(Sub(state) continuewithzoomcommands(), Nothing)
	End Sub
	
	''' <summary>
	''' Pan/tilt completion path. If BeginGetResponse throws, no callback will run, so the queue is
	''' continued here.
	''' </summary>
	Private Sub openurlpttracedcore(state As Object)
		Dim request As HttpWebRequest = CType(state, HttpWebRequest)
			
		Dim asyncres As IAsyncResult = Nothing
		Dim endresult As Boolean
		
		Try
			asyncres = request.BeginGetResponse(AddressOf pttracedresponsecallback, request)
		Catch wex As WebException
			If Not wex.Response Is Nothing Then
				safecloseresponse(wex.Response)
			End If
			endresult = True
		Catch ex As Exception
			endresult = True
		End Try
		
		' HttpWebRequest.Timeout does not apply to BeginGetResponse, so a registered wait aborts
		' the request after the same timeout. The abort makes the response callback run with an
		' exception, and that callback still continues the queue.
		If endresult Then
			continuewithpantiltcommands()
		Else
			' Catch timeout
			ThreadPool.RegisterWaitForSingleObject(asyncres.AsyncWaitHandle, AddressOf timeoutcallback, request, request.Timeout, True)
		End If
	End Sub
	
	''' <summary>
	''' Same as the pan/tilt path, but it continues the zoom queue instead.
	''' </summary>
	Private Sub openurlztracedcore(state As Object)
		Dim request As HttpWebRequest = CType(state, HttpWebRequest)
			
		Dim asyncres As IAsyncResult = Nothing
		Dim endresult As Boolean
		
		Try
			asyncres = request.BeginGetResponse(AddressOf ztracedresponsecallback, request)
		Catch wex As WebException
			If Not wex.Response Is Nothing Then
				safecloseresponse(wex.Response)
			End If
			endresult = True
		Catch ex As Exception
			endresult = True
		End Try
		
		If endresult Then
			continuewithzoomcommands()
		Else
			' Catch timeout
			ThreadPool.RegisterWaitForSingleObject(asyncres.AsyncWaitHandle, AddressOf timeoutcallback, request, request.Timeout, True)
		End If
	End Sub
	
	''' <summary>
	''' Fire-and-forget path for presets and auto tracking. The outcome is not reported back.
	''' </summary>
	Private Sub openurlfreecore(state As Object)
		Dim request As HttpWebRequest = CType(state, HttpWebRequest)
			
		Dim asyncres As IAsyncResult = Nothing
		Dim endresult As Boolean
		
		Try
			asyncres = request.BeginGetResponse(AddressOf freeresponsecallback, request)
		Catch wex As WebException
			If Not wex.Response Is Nothing Then
				safecloseresponse(wex.Response)
			End If
			endresult = True
		Catch ex As Exception
			endresult = True
		End Try
		
		If Not endresult Then
			' Catch timeout
			ThreadPool.RegisterWaitForSingleObject(asyncres.AsyncWaitHandle, AddressOf timeoutcallback, request, request.Timeout, True)
		End If
	End Sub
	
	''' <summary>
	''' Session refresh path. A registered timeout wait aborts it if the device never answers.
	''' </summary>
	Private Sub openurlnobsesscore(state As Object)
		Dim request As HttpWebRequest = CType(state, HttpWebRequest)
			
		Dim asyncres As IAsyncResult = Nothing
		Dim endresult As Boolean
		
		Try
			asyncres = request.BeginGetResponse(AddressOf nobsessresponsecallback, request)
		Catch wex As WebException
			If Not wex.Response Is Nothing Then
				safecloseresponse(wex.Response)
			End If
			endresult = True
		Catch ex As Exception
			endresult = True
		End Try
		
		If Not endresult Then
			' Catch timeout
			ThreadPool.RegisterWaitForSingleObject(asyncres.AsyncWaitHandle, AddressOf timeoutcallback, request, request.Timeout, True)
		End If
	End Sub

	''' <summary>
	''' Every outcome continues the pan/tilt queue. The response is closed to free its connection.
	''' </summary>
	Private Sub pttracedresponsecallback(ar As IAsyncResult)
		Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)
		Dim response As HttpWebResponse = Nothing	
		Dim endresult As Boolean
			
		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch wex As WebException
			If Not wex.Response Is Nothing Then
				safecloseresponse(wex.Response)
			End If
			endresult = True
		Catch ex As Exception
			endresult = True
		End Try
			
		If endresult Then
			continuewithpantiltcommands()
		Else
			safecloseresponse(response)
			
			continuewithpantiltcommands()
		End If
	End Sub
	
	Private Sub ztracedresponsecallback(ar As IAsyncResult)
		Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)
		Dim response As HttpWebResponse = Nothing	
		Dim endresult As Boolean
			
		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch wex As WebException
			If Not wex.Response Is Nothing Then
				safecloseresponse(wex.Response)
			End If
			endresult = True
		Catch ex As Exception
			endresult = True
		End Try
			
		If endresult Then
			continuewithzoomcommands()
		Else
			safecloseresponse(response)
			
			continuewithzoomcommands()
		End If
	End Sub
	
	Private Sub freeresponsecallback(ar As IAsyncResult)
		Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)
		Dim response As HttpWebResponse = Nothing	
		Dim endresult As Boolean
			
		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch wex As WebException
			If Not wex.Response Is Nothing Then
				safecloseresponse(wex.Response)
			End If
			endresult = True
		Catch ex As Exception
			endresult = True
		End Try
			
		If Not endresult Then
			safecloseresponse(response)
		End If
	End Sub
	
	
	Private Sub nobsessresponsecallback(ar As IAsyncResult)
		Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)
		Dim response As HttpWebResponse = Nothing	
		Dim endresult As Boolean
			
		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch wex As WebException
			If Not wex.Response Is Nothing Then
				safecloseresponse(wex.Response)
			End If
			endresult = True
		Catch ex As Exception
			endresult = True
		End Try
			
		If Not endresult Then
			Dim cooks As String
			
			Try
				cooks = response.Headers.Item("Set-Cookie")
			Catch ex As Exception
				cooks = Nothing
			End Try
			
			If cooks Is Nothing Then cooks = ""
			
			safecloseresponse(response)

			cooks = cooks.Trim
			
			If cooks.StartsWith("NOBSESS=", StringComparison.OrdinalIgnoreCase) Then
				Dim cookend As Integer = cooks.IndexOf(";"c)

				If cookend <> -1 Then
					' 8 is the length of "NOBSESS=". For "NOBSESS=abc; path=/" the stored value is
					' "abc". A value without ';' or an empty value is ignored, and the previous
					' one is kept.
					cooks = cooks.Substring(8, cookend - 8)
					cooks = cooks.Trim()
					
					If cooks <> "" Then
						nobsesshandle.WaitOne()
						nobsessvalue = cooks
						nobsesshandle.Set()
					End If
				End If

			End If
		End If
	End Sub

	' Timeout callback to invoked when timed out
	Private Sub timeoutcallback(state As Object, timedout As Boolean)
		' timedout is False when the request finished first, and then nothing is done.
		If timedout Then
			Dim request As HttpWebRequest = CType(state, HttpWebRequest)
		
			If Not request Is Nothing Then
				Try
					request.Abort()
				Catch ex As Exception
				End Try
			End If
		End If
	End Sub
	
	' Send regular NOBSESS calls
	Private Sub nobsesstimercallback(state As Object)
		Dim commandurl As String = COMMANDNOBSESS
		openurl2(commandurl, ZEROTIMEOUT, 3, False)
	End Sub
	
	''' <summary>
	''' Returns Nothing until a session value has been received.
	''' </summary>
	Private Function getcustomheaders() As WebHeaderCollection
		Dim ret As WebHeaderCollection = Nothing
	
		nobsesshandle.WaitOne()
	
		If nobsessvalue <> "" Then
			ret = New WebHeaderCollection()
			ret.Add(HttpRequestHeader.Cookie, "NOBSESS=" & nobsessvalue & ";")
		End If
			
		nobsesshandle.Set()
		
		Return ret
	End Function
		
	' Close response safely without exceptions
	Private Sub safecloseresponse(response As WebResponse)
		Try
			response.Close()
		Catch ex As Exception
		End Try
	End Sub
	
End Class
