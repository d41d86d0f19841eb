' Sends pan, tilt, zoom, preset, focus, area-zoom and auto-tracking requests to a camera as HTTP
' GETs on stw-cgi pages. Each page is built on a base string made once in prebuild, which adds a
' zero-based channel when port is above zero. Every request goes through openurl, which queues it
' on the thread pool. The traced path reports completion or failure back to the base driver
' (continuewithptzcommands for movement, decrementfocuscommandcounter for focus), while the free
' path drops the result. A one-shot registered wait aborts any request that outlives its timeout.
Imports System.IO
Imports System.Net
Imports System.Threading
Imports solrenor
Imports belnotec

Public Class WisenetPTZDriver
	Inherits BasePTZDriver

	''' <summary>
	''' Carries a request from openurl through the thread-pool work item into the async response
	''' callback, together with whether completion must be reported and for which reason (1
	''' movement, 2 focus).
	''' </summary>
	Private Class BasePTZState
		Public request As HttpWebRequest
		Public traced As Boolean
		Public tracereason As Integer
	End Class

	''' <summary>
	''' Timeouts are in milliseconds: NORMALTIMEOUT for moving commands, ZEROTIMEOUT for stops and
	''' one-shot commands.
	''' </summary>
	Private Const NORMALTIMEOUT = 1500
	Private Const ZEROTIMEOUT = 3000
	''' <summary>
	''' Minimum gap between two movement requests that are not stops, measured in the units of
	''' globaltimer.GetRelativeTimeStamp.
	''' </summary>
	Private Const TIMEFILTER As Long = 300000L

	Private Const COMMANDPTZ = "/stw-cgi/ptzcontrol.cgi?msubmenu=continuous&action=control&NormalizedSpeed=True&"
	Private Const COMMANDPTZPRESET = "/stw-cgi/ptzcontrol.cgi?msubmenu=preset&action=control&"
	Private Const COMMANDPTZCONFIG = "/stw-cgi/ptzconfig.cgi?msubmenu=preset&"
	Private Const COMMANDPORT = "Channel="
	Private Const COMMANDPAN = "Pan="
	Private Const COMMANDTILT = "Tilt="
	Private Const COMMANDCZOOM = "Zoom="
	Private Const COMMANDAUTOTRACK = "/stw-cgi/eventsources.cgi?msubmenu=autotracking&action=set&Enable="

	Private ptzdeviceid As Short
	Private certificatecallback As DeviceCertificateCallback
	Private fulladdress As String
	Private netcred As NetworkCredential
	Private cmdptzbase As String
	Private cmdptzpresetbase As String
	Private cmdptzconfigbase As String
	Private lastcommandstamp As Long
	Private commandstamp As Long
	''' <summary>
	''' False only for the first request; openurl sets it afterwards, so later requests send
	''' credentials up front.
	''' </summary>
	Private allowpreauthenticate As Boolean
	''' <summary>
	''' Last values sent per axis, reused when that axis has no new command, so every continuous
	''' request carries all three axes.
	''' </summary>
	Private lastpanvalue As Integer
	Private lasttiltvalue As Integer
	Private lastzoomvalue As Integer

	Public Sub New(ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback)
		MyBase.New(address, port, username, password, True, usessl, True)
		ptzdeviceid = deviceid
		certificatecallback = callback
		fulladdress = getfulladdress("")
		' With both strings empty, netcred stays Nothing and requests go without credentials.
		If username <> "" OrElse password <> "" Then netcred = New NetworkCredential(username, password)
		prebuild()
	End Sub

	''' <summary>
	''' Merges pending pan/tilt and zoom commands into one continuous request.
	''' pendingptzcommand.type becomes 1 for pan/tilt, 2 for zoom or 3 for both. Example: pending
	''' pan 30, tilt 0, no zoom pending, last zoom 10 gives Pan=30&amp;Tilt=0&amp;Zoom=10 with type
	''' 1.
	''' </summary>
	Protected Overrides Sub sendnextptzcommand()
		Dim ptzpageurl As String = cmdptzbase
		Dim timeout = NORMALTIMEOUT
		Dim panpantiltpendingstate As Integer
		Dim panvalue As Integer
		Dim tiltvalue As Integer
		If pantiltcommand.type > 0 Then
			panvalue = pantiltcommand.value1
			tiltvalue = pantiltcommand.value2
			lastpanvalue = panvalue
			lasttiltvalue = tiltvalue
			pantiltcommand.type = 0
			panpantiltpendingstate = 1
		Else
			panvalue = lastpanvalue
			tiltvalue = lasttiltvalue
		End If
		Dim zoomvalue As Integer
		Dim zoompendingstate As Integer
		If zoomcommand.type > 0 Then
			zoomvalue = zoomcommand.value1
			lastzoomvalue = zoomvalue
			zoomcommand.type = 0
			zoompendingstate = 2
		Else
			zoomvalue = lastzoomvalue
		End If
		' All three axes at zero is a stop. It gets the longer timeout and is exempt from the time
		' filter below.
		If panvalue = 0 AndAlso tiltvalue = 0 AndAlso zoomvalue = 0 Then timeout = ZEROTIMEOUT
		ptzpageurl = ptzpageurl & COMMANDPAN & Converter.ToString(panvalue) & "&" & COMMANDTILT & Converter.ToString(tiltvalue) & "&" & COMMANDCZOOM & Converter.ToString(zoomvalue)
		commandstamp = globaltimer.GetRelativeTimeStamp()
		' A movement inside the filter window returns without sending. Its values are already
		' consumed into the last-value fields, so the next request that passes carries them. The
		' window counts from the last request actually sent, including stops.
		If timeout = NORMALTIMEOUT AndAlso (commandstamp - lastcommandstamp) < TIMEFILTER Then Return
		lastcommandstamp = commandstamp
		pendingptzcommand.type = panpantiltpendingstate + zoompendingstate
		openurl(ptzpageurl, timeout, True, 1)
	End Sub

	Protected Overrides Sub sendnextpantiltcommand()

	End Sub

	Protected Overrides Sub sendnextzoomcommand()

	End Sub

	Protected Overrides Sub sendsetpresetcommand(ByVal presetid As Integer)
		' The preset name is a fixed prefix plus the id padded to three digits, so 7 gives 007;
		' ids of four or more digits are used as they are.
		Dim ptzpageurl = cmdptzconfigbase & "action=add&Preset=" & Converter.ToString(presetid) & "&Name=NORTEVIO" & Converter.ToString(presetid).PadLeft(3, "0"c)
		openurl(ptzpageurl, ZEROTIMEOUT, False, 0)
	End Sub

	Protected Overrides Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal speed As Integer)
		' The speed argument is not sent.
		Dim ptzpageurl = cmdptzpresetbase & "Preset=" & Converter.ToString(presetid)
		openurl(ptzpageurl, ZEROTIMEOUT, False, 0)
	End Sub

	Protected Overrides Sub senddeletepresetcommand(ByVal presetid As Integer)
		Dim ptzpageurl = cmdptzconfigbase & "action=remove&Preset=" & Converter.ToString(presetid)
		openurl(ptzpageurl, ZEROTIMEOUT, False, 0)
	End Sub

	Protected Overrides Sub sendautotrackingcommand(ByVal state As Boolean)
		Dim ptzpageurl = COMMANDAUTOTRACK & If(state, "True", "False")
		openurl(ptzpageurl, ZEROTIMEOUT, False, 0)
	End Sub

	Protected Overrides Sub sendpatrollingcommand(ByVal state As Boolean)

	End Sub

	''' <summary>
	''' Builds a rectangle of relativewidth by relativeheight centered on the given point;
	''' zoomfactor and the native sizes are not used. Example: center (320,240) and size 100x50 give
	''' X1=270, Y1=215, X2=370, Y2=265. CInt rounds halves to even, so a width of 101 gives a half
	''' of 50 and X2=371.
	''' </summary>
	Protected Overrides Sub sendareazoomcommand(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)
		Dim x1 = centerx - CInt(relativewidth / 2)
		Dim x2 = x1 + relativewidth
		Dim y1 = centery - CInt(relativeheight / 2)
		Dim y2 = y1 + relativeheight
		Dim ptzpageurl = "/stw-cgi/ptzcontrol.cgi?msubmenu=areazoom&action=control&"
		If port > 0 Then ptzpageurl = ptzpageurl & COMMANDPORT & Converter.ToString(port - 1) & "&"
		ptzpageurl = ptzpageurl & "Type=ZoomIn&"
		ptzpageurl = ptzpageurl & "X1=" & Converter.ToString(x1) & "&Y1=" & Converter.ToString(y1) & "&X2=" & Converter.ToString(x2) & "&Y2=" & Converter.ToString(y2)
		openurl(ptzpageurl, ZEROTIMEOUT, False, 0)
	End Sub

	''' <summary>
	''' Positive speed focuses Near, negative Far, zero Stop. A stop uses the longer timeout, and
	''' completion is traced with reason 2.
	''' </summary>
	Protected Overrides Sub sendfocuscommand(ByVal speed As Integer)
		Dim ptzpageurl = "/stw-cgi/ptzcontrol.cgi?msubmenu=continuous&action=control&Focus="
		If speed > 0 Then
			ptzpageurl = ptzpageurl & "Near"
		ElseIf speed < 0 Then
			ptzpageurl = ptzpageurl & "Far"
		Else
			ptzpageurl = ptzpageurl & "Stop"
		End If
		openurl(ptzpageurl, If(speed = 0, ZEROTIMEOUT, NORMALTIMEOUT), True, 2)
	End Sub

	Private Sub prebuild()
		Dim portblock = ""
		' Port 1 becomes Channel=0, while port 0 or below adds no channel.
		If port > 0 Then portblock = COMMANDPORT & Converter.ToString(port - 1) & "&"
		cmdptzbase = COMMANDPTZ & portblock
		cmdptzpresetbase = COMMANDPTZPRESET & portblock
		cmdptzconfigbase = COMMANDPTZCONFIG & portblock
	End Sub

	''' <summary>
	''' Fails early through failtraced, with the same trace flags, when the URI is malformed or no
	''' request can be created. Otherwise the request is set up here and sent on a pool thread.
	''' </summary>
	Private Sub openurl(ByVal page As String, ByVal timeout As Integer, ByVal traced As Boolean, ByVal tracereason As Integer)
		Dim target = fulladdress & page
		Dim address As Uri
		Try
			address = New Uri(target)
		Catch ex As UriFormatException
			failtraced(traced, tracereason)
			Return
		End Try
		Dim request As HttpWebRequest
		Try
			request = CType(WebRequest.Create(address), HttpWebRequest)
		Catch ex As Exception
			failtraced(traced, tracereason)
			Return
		End Try
		request.PreAuthenticate = allowpreauthenticate
		request.KeepAlive = False
		request.Timeout = timeout
		request.Credentials = netcred
		request.Proxy = Nothing
		request.Headers.Add("Cache-Control", "no-cache")
		allowpreauthenticate = True
		' Lifts the per-host connection limit of the service point so that overlapping requests to
		' this camera are not held back.
		If request.ServicePoint.ConnectionLimit <> 1000 Then request.ServicePoint.ConnectionLimit = 1000
		Dim state As New BasePTZState()
		state.request = request
		state.traced = traced
		state.tracereason = tracereason
		If traced = True Then
			ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurltracedcore, state)
		Else
			ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, state)
		End If
	End Sub

	''' <summary>
	''' Starts the async request. If BeginGetResponse throws, the failure is reported for reason 1
	''' or 2 straight away, because no callback will run.
	''' </summary>
	Private Sub openurltracedcore(ByVal state As Object)
		Dim ptzstate = DirectCast(state, BasePTZState)
		Dim request = ptzstate.request
		Dim asyncresult As IAsyncResult = Nothing
		Dim connfailed As Boolean
		Try
			asyncresult = request.BeginGetResponse(AddressOf tracedresponsecallback, ptzstate)
		Catch ex As WebException
			If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
			connfailed = True
		Catch ex As Exception
			connfailed = True
		End Try
		If connfailed Then
			If ptzstate.tracereason = 1 Then
				continuewithptzcommands()
				Return
			ElseIf ptzstate.tracereason = 2 Then
				decrementfocuscommandcounter()
				Return
			End If
		End If
		' Registers a one-shot wait with the request timeout. If it fires first, timeoutcallback
		' aborts the request, and the pending response then ends in tracedresponsecallback as a
		' failure.
		ThreadPool.RegisterWaitForSingleObject(asyncresult.AsyncWaitHandle, AddressOf timeoutcallback, request, request.Timeout, True)
	End Sub

	Private Sub openurlfreecore(ByVal state As Object)
		Dim request = DirectCast(state, BasePTZState).request
		Dim asyncresult As IAsyncResult = Nothing
		Dim connfailed As Boolean
		Try
			asyncresult = request.BeginGetResponse(AddressOf freeresponsecallback, state)
		Catch ex As WebException
			If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
			connfailed = True
		Catch ex As Exception
			connfailed = True
		End Try
		If connfailed = False Then ThreadPool.RegisterWaitForSingleObject(asyncresult.AsyncWaitHandle, AddressOf timeoutcallback, request, request.Timeout, True)
	End Sub

	''' <summary>
	''' Reports the same completion for success and failure, so the base driver always moves on once
	''' the request ends. On success the response is closed first to release the connection.
	''' </summary>
	Private Sub tracedresponsecallback(ByVal ar As IAsyncResult)
		Dim orgstate As BasePTZState = DirectCast(ar.AsyncState, BasePTZState)
		Dim request = orgstate.request
		Dim response As HttpWebResponse = Nothing
		Dim connfailed As Boolean
		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch ex As WebException
			If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
			connfailed = True
		Catch ex As Exception
			connfailed = True
		End Try
		If connfailed = True Then
			If orgstate.tracereason = 1 Then
				continuewithptzcommands()
				Return
			ElseIf orgstate.tracereason = 2 Then
				decrementfocuscommandcounter()
				Return
			End If
		End If
		safecloseresponse(response)
		If orgstate.tracereason = 1 Then
			continuewithptzcommands()
		ElseIf orgstate.tracereason = 2 Then
			decrementfocuscommandcounter()
		End If
	End Sub

	Private Sub freeresponsecallback(ByVal ar As IAsyncResult)
		Dim request = DirectCast(ar.AsyncState, BasePTZState).request
		Dim response As HttpWebResponse = Nothing
		Dim connfailed As Boolean
		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch ex As WebException
			If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
			connfailed = True
		Catch ex As Exception
			connfailed = True
		End Try
		If connfailed = False Then safecloseresponse(response)
	End Sub

	''' <summary>
	''' timedout is false when the response finished before the timeout, so there is nothing to
	''' abort. Errors from Abort are ignored.
	''' </summary>
	Private Sub timeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
		If timedout = False Then Return
		Dim request = CType(state, HttpWebRequest)
		If request Is Nothing Then Return
		Try
			request.Abort()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Exceptions from Close are ignored, so the callbacks never throw while releasing a response.
	''' </summary>
	Private Sub safecloseresponse(ByVal response As WebResponse)
		Try
			response.Close()
		Catch ex As Exception
		End Try
	End Sub

End Class
