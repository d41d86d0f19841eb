' Drives a camera's pan, tilt, zoom, presets and auto-tracking through HTTP CGI requests, filling
' in the BasePTZDriver hooks. sendnextptzcommand merges pending pan/tilt and zoom into one
' directctrl request, throttles moving commands, and sends the request traced, so every completion
' path calls continuewithptzcommands to let the base driver send the next one. Preset and
' auto-tracking requests are untraced and their outcome is discarded. openurl builds each request
' and starts it on the thread pool, and a registered wait aborts it if it outlives its timeout.
Imports System
Imports System.Math
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Runtime.Serialization.Formatters.Binary
Imports MjpegProcessor
Imports belnotec
Imports solrenor
Imports pelbera
Public Class PanasonicPTZDriver
Inherits BasePTZDriver

	''' <summary>
	''' Stop and go-to-preset requests use ZEROTIMEOUT1; set, delete and auto-tracking requests use
	''' ZEROTIMEOUT2.
	''' </summary>
	Private Const NORMALTIMEOUT As Integer = 1500
	Private Const ZEROTIMEOUT1 As Integer = 3000
	Private Const ZEROTIMEOUT2 As Integer = 6000
	''' <summary>
	''' Minimum gap between moving commands, in globaltimer's relative timestamp units; stop
	''' commands bypass it.
	''' </summary>
	Private Const TIMEFILTER As Long = 800000

	Private Const PANTILTINTERVAL As Single = 0.38910505
	Private Const ZOOMINTERVAL As Single = 20

	Private Const COMMANDPTZ As String = "/cgi-bin/directctrl?"
	Private Const COMMANDPAN As String = "rpan="
	Private Const COMMANDTILT As String = "rtilt="
	Private Const COMMANDZOOM As String = "rzoom="
	Private Const COMMANDSETPRESET As String = "/cgi-bin/camposiset?presetset="
	Private Const COMMANDGOTOPRESET As String = "/cgi-bin/camctrl?preset="
	Private Const COMMANDDELETEPRESET As String = "/cgi-bin/camposiset?presetdel="
	Private Const COMMANDAUTOTRACK As String = "/cgi-bin/camctrl?atmode="

	Private ptzusestophack As Boolean
	Private ptzdeviceid As Int16
	Private certificatecallback As DeviceCertificateCallback

	Private fulladdress As String
	Private netcred As NetworkCredential
	Private lastcommandstamp As Long
	Private commandstamp As Long
	Private portstring As String
	Private allowpreauthenticate As Boolean

	Sub New(address As String, port As Integer, username As String, password As String, usessl As Integer, usestophack As Boolean, deviceid As Int16, callback As DeviceCertificateCallback)
	MyBase.New(address, port, username, password, True, usessl, True)
	ptzusestophack = usestophack
	ptzdeviceid = deviceid
	certificatecallback = callback
	fulladdress = getfulladdress("")
	' With both empty, netcred stays Nothing and requests carry no credentials.
	If username <> "" OrElse password <> "" Then netcred = New NetworkCredential(username, password)
	portstring = ""
	' When port is positive it is appended to every command as the ch parameter, e.g. 2 becomes
	' "ch=2".
	If port > 0 Then portstring = "ch=" & Converter.ToString(port)
	End Sub
	
	Protected Overrides Sub sendnextptzcommand()
	Dim command As String = COMMANDPTZ
	Dim timeout As Integer = NORMALTIMEOUT
	Dim axiscount As Integer
	Dim commandtype As Integer
	If pantiltcommand.type > 0 Then
		' Tilt is sent negated, so a positive value2 yields a negative rtilt.
		command &= COMMANDPAN & Converter.ToString(convertpantiltspeed(pantiltcommand.value1)) & "&rtilt=" & Converter.ToString(-convertpantiltspeed(pantiltcommand.value2))
		pantiltcommand.type = 0
		axiscount = 1
		' Zero pan and zero tilt mean a stop. The longer timeout marks it as a stop and also
		' exempts it from throttling.
		If pantiltcommand.value1 = 0 AndAlso pantiltcommand.value2 = 0 Then timeout = ZEROTIMEOUT1
	End If
	If zoomcommand.type > 0 Then
		If axiscount = 1 Then command &= "&"
		command &= COMMANDZOOM & Converter.ToString(convertzoomspeed(zoomcommand.value1))
		zoomcommand.type = 0
		' pendingptzcommand.type becomes 1 for pan/tilt only, 2 for zoom only, 3 for both.
		commandtype = 2
		If zoomcommand.value1 = 0 Then timeout = ZEROTIMEOUT1
	End If

	commandstamp = globaltimer.GetRelativeTimeStamp()
	' The pending axis requests were already cleared above. A moving command arriving within
	' TIMEFILTER of the last one sent is dropped rather than delayed.
	If timeout <> NORMALTIMEOUT OrElse commandstamp - lastcommandstamp >= TIMEFILTER Then
		lastcommandstamp = commandstamp
		pendingptzcommand.type = axiscount + commandtype

		' Fires when pan/tilt is included and either pan/tilt or zoom is a stop. A brief
		' rpan=1&rtilt=1 move is sent untraced and given 200 ms before the real command.
		If ptzusestophack AndAlso axiscount = 1 AndAlso timeout = ZEROTIMEOUT1 Then
			'USE STOP HACK
			openurl("/cgi-bin/directctrl?rpan=1&rtilt=1" & If(portstring = "", "", "&" & portstring), timeout, False)
			Thread.Sleep(200)
		End If

		If portstring <> "" Then command &= "&" & portstring
		openurl(command, timeout, True)
	End If
	End Sub
	Protected Overrides Sub sendnextpantiltcommand()
	End Sub
	Protected Overrides Sub sendnextzoomcommand()
	End Sub
	Protected Overrides Sub sendsetpresetcommand(presetid As Integer)
	Dim command As String = COMMANDSETPRESET & Converter.ToString(presetid) & If(portstring = "", "", "&" & portstring)
	openurl(command, ZEROTIMEOUT2, False)
	End Sub
	Protected	Overrides Sub sendgotopresetcommand(presetid As Integer, speed As Integer)
	Dim command As String = COMMANDGOTOPRESET & Converter.ToString(presetid) & If(portstring = "", "", "&" & portstring)
	openurl(command, ZEROTIMEOUT1, False)
	End Sub
	Protected Overrides Sub senddeletepresetcommand(presetid As Integer)
	Dim command As String = COMMANDDELETEPRESET & Converter.ToString(presetid) & If(portstring = "", "", "&" & portstring)
	openurl(command, ZEROTIMEOUT2, False)
	End Sub
	Protected Overrides Sub sendautotrackingcommand(state As Boolean)
	Dim command As String = COMMANDAUTOTRACK & If(state, "attrack", "off") & If(portstring = "", "", "&" & portstring)
	openurl(command, ZEROTIMEOUT2, False)
	End Sub
	Protected Overrides Sub sendpatrollingcommand(state As Boolean)
	End Sub
	Protected Overrides Sub sendareazoomcommand(centerx As Integer, centery As Integer, zoomfactor As Double, nativewidth As Integer, nativeheight As Integer, relativewidth As Integer, relativeheight As Integer)
	End Sub
	Protected Overrides Sub sendfocuscommand(speed As Integer)
	End Sub

	''' <summary>
	''' An address that does not form a valid URI, or a request that cannot be created, is dropped;
	''' a traced one still continues the queue.
	''' </summary>
	Private Sub openurl(page As String, timeout As Integer, traced As Boolean)
	Dim commandstring = fulladdress & page

	Dim commanduri As Uri
	Dim request As HttpWebRequest
	Try
		commanduri = new Uri(commandstring)
	Catch ex As UriFormatException
		failtraced(traced, 1)
		Return
	End Try
	Try
		request = WebRequest.Create(commanduri)
	Catch ex As Exception
		failtraced(traced, 1)
		Return
	End Try
	' The first request goes without preauthentication; later ones may send credentials up front.
	request.PreAuthenticate = allowpreauthenticate
	request.KeepAlive = False
	request.Timeout = timeout
	request.Credentials = netcred
	request.Proxy = Nothing
	request.Headers.Add("Cache-Control", "no-cache")
	allowpreauthenticate = True
	' Raises the shared ServicePoint's limit so parallel requests to this address are not held
	' back by a lower connection limit.
	If request.ServicePoint.ConnectionLimit <> 1000 Then
		request.ServicePoint.ConnectionLimit = 1000
	End If

	' Only traced requests resume the base driver's queue when they finish.
	If traced Then
		threadpool.UnsafeQueueUserWorkItem(AddressOf openurltracedcore, request)
	Else
		threadpool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, request)
	End If
	End Sub

	Private Sub openurltracedcore(state As Object)
	Dim request As HttpWebRequest = CType(state, HttpWebRequest)

	Dim asyncResult As IAsyncResult = Nothing
	Try
		asyncResult = request.BeginGetResponse(New AsyncCallback(AddressOf tracedresponsecallback), request)
	Catch wex As WebException
		' Error responses are closed so their connections are released; either way the queue
		' continues.
		If wex.Response IsNot Nothing Then safecloseresponse(wex.Response)
		continuewithptzcommands()
		Return
	Catch exh As Exception
		continuewithptzcommands()
		Return
	End Try
	' If no response arrives within request.Timeout, timeoutcallback aborts the request,
	' EndGetResponse then throws, and the catch still reaches continuewithptzcommands.
	threadpool.RegisterWaitForSingleObject(asyncResult.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), request, CInt(request.Timeout), True)
	End Sub

	Private Sub openurlfreecore(state As Object)
	Dim request As HttpWebRequest = CType(state, HttpWebRequest)

	Dim asyncResult As IAsyncResult = Nothing
	Try
		asyncResult = request.BeginGetResponse(New AsyncCallback(AddressOf freeresponsecallback), request)
	Catch wex As WebException
		If wex.Response IsNot Nothing Then safecloseresponse(wex.Response)
		Return
	Catch exf As Exception
		Return
	End Try

	threadpool.RegisterWaitForSingleObject(asyncResult.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf timeoutcallback), request, CInt(request.Timeout), True)
	End Sub

	Private Sub tracedresponsecallback(ar As IAsyncResult)
	Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)

	Dim response As HttpWebResponse = Nothing
	Try
		response = CType(request.EndGetResponse(ar), HttpWebResponse)
	Catch wex As WebException
		If wex.Response IsNot Nothing Then safecloseresponse(wex.Response)
		continuewithptzcommands()
		Return
	Catch exa As Exception
		continuewithptzcommands()
		Return
	End Try
	safecloseresponse(response)
	continuewithptzcommands()
	End Sub

	Private Sub freeresponsecallback(ar As IAsyncResult)
	Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)

	Dim response As HttpWebResponse = Nothing
	Try
		response = CType(request.EndGetResponse(ar), HttpWebResponse)
	Catch wex As WebException
		If wex.Response IsNot Nothing Then safecloseresponse(wex.Response)
		Return
	Catch exa As Exception
		Return
	End Try
	safecloseresponse(response)
	End Sub

	''' <summary>
	''' timedout is false when the response arrived first, and then nothing is done.
	''' </summary>
	Private Sub timeoutcallback(state As Object, timedout As Boolean)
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
	''' Fix truncates toward zero, e.g. 50 / 0.38910505 = 128.5 gives 128; results are clamped to
	''' -256..256.
	''' </summary>
	Private Function convertpantiltspeed(value As Integer) As Integer
	Dim output As Integer = CInt(Fix(value / PANTILTINTERVAL))
	If output > 256 Then output = 256
	If output < -256 Then output = -256
	Return output
	End Function

	''' <summary>
	''' E.g. 50 / 20 = 2.5 gives 2, and -90 gives -4.5, truncated to -4; results stay within -4..4.
	''' </summary>
	Private Function convertzoomspeed(value As Integer) As Integer
	Dim output As Integer = CInt(Fix(value / ZOOMINTERVAL))
	If output > 4 Then output = 4
	If output < -4 Then output = -4
	Return output
	End Function

	''' <summary>
	''' Close failures are swallowed so cleanup never throws out of a callback.
	''' </summary>
	Private Sub safecloseresponse(response As WebResponse)
	Try
		response.Close()
	Catch ex As Exception
	End Try
	End Sub

End Class
