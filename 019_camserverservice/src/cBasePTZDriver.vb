' Base for pan/tilt/zoom camera drivers: public calls record each request and the preset state,
' then hand off to abstract send methods that each subclass implements for its device. Pan/tilt
' and zoom requests are kept in command slots guarded by ptzhandle and sent only when no send is
' pending. The subclass calls the matching continuewith method when a send finishes, so the newest
' stored request goes out next. These requests use one combined channel when ptzatonce is set and
' separate channels otherwise. Focus requests are throttled by a counter that the subclass lowers.
' globaltimer must be assigned before any preset call or GetCurrentPreset, since they read its
' timestamp.
Imports DalbeMex
Imports solrenor
Imports belnotec

Public MustInherit Class cBasePTZDriver

	Public globaltimer As MainTimer

	Protected address As String
	Protected port As Integer
	Protected username As String
	Protected password As String
	Protected continuouszoom As Boolean
	''' <summary>
	''' Zero selects plain HTTP in getfulladdress; any other value selects HTTPS and may be appended
	''' as the port number.
	''' </summary>
	Protected usessl As Integer
	''' <summary>
	''' When True, pan/tilt and zoom share the pendingptzcommand channel; when False each has its
	''' own pending slot and send method.
	''' </summary>
	Protected ptzatonce As Boolean

	''' <summary>
	''' Latest requested moves; type 0 means nothing stored, 1 pan/tilt, 2 zoom. New calls overwrite
	''' these while a send is pending, so only the newest value is sent next.
	''' </summary>
	Protected pantiltcommand As sCommand
	Protected zoomcommand As sCommand
	''' <summary>
	''' A nonzero type marks a send in flight on that channel; the subclass sets it and the
	''' continuewith methods clear it.
	''' </summary>
	Protected pendingptzcommand As sCommand
	Protected pendingpantiltcommand As sCommand
	Protected pendingzoomcommand As sCommand

	''' <summary>
	''' Counts focus commands sent but not yet acknowledged by the subclass through
	''' decrementfocuscommandcounter.
	''' </summary>
	Protected focuscommandcounter As Integer

	Private Const HTTP As String = "http://"
	Private Const HTTPS As String = "https://"

	''' <summary>
	''' Both events start signalled and are used as locks: WaitOne takes the lock and Set releases
	''' it.
	''' </summary>
	Private ptzhandle As New Threading.AutoResetEvent(True)
	Private focushandle As New Threading.AutoResetEvent(True)

	Protected hybridbrandid As Integer
	Protected hybridport As Integer

	Private Const MAXFOCUSCOMMANDS As Integer = 3
	Private Const CONFIRMPRESETTIME As Long = 40000000

	''' <summary>
	''' presetcurrentid is the preset last requested, presetconfirmedid becomes nonzero once enough
	''' time has passed since presettime.
	''' </summary>
	Private presetcurrentid As Integer
	Private presetconfirmedid As Integer
	Private presettime As Long

	''' <summary>
	''' Returns a preset id only after the move has had CONFIRMPRESETTIME timer units to finish; any
	''' manual move resets both ids to 0. The first read after that span copies the current id into
	''' the confirmed id, so later reads skip the timer check.
	''' </summary>
	Public ReadOnly Property GetCurrentPreset() As Integer
		Get
			If presetcurrentid = 0 Then
				Return 0
			ElseIf presetconfirmedid > 0 Then
				Return presetconfirmedid
			ElseIf globaltimer.GetAbsoluteTimeStamp() - presettime > CONFIRMPRESETTIME Then
				presetconfirmedid = presetcurrentid
				Return presetconfirmedid
			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' type 0 means empty; value1 and value2 carry pan and tilt, or value1 carries zoom.
	''' </summary>
	Protected Structure sCommand
		Dim type As Integer
		Dim value1 As Integer
		Dim value2 As Integer
		Dim value3 As Integer
	End Structure

	Private Structure sPreset
		Dim id As Integer
		Dim type As Integer
		Dim speed As Integer
	End Structure

	Sub New(ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal continuouszoom As Boolean, ByVal usessl As Integer, ByVal ptzatonce As Boolean)
		Me.address = address
		Me.port = port
		Me.username = username
		Me.password = password
		Me.continuouszoom = continuouszoom
		Me.usessl = usessl
		Me.ptzatonce = ptzatonce
	End Sub

	Public Sub SetHybridMode(ByVal brandid As Integer, ByVal port As Integer)
		Me.hybridbrandid = brandid
		Me.hybridport = port
	End Sub

	Public Overridable Sub Close()

	End Sub

	Protected MustOverride Sub sendnextptzcommand()
	Protected MustOverride Sub sendnextpantiltcommand()
	Protected MustOverride Sub sendnextzoomcommand()
	Protected MustOverride Sub sendsetpresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
	Protected MustOverride Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)
	Protected MustOverride Sub senddeletepresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
	Protected MustOverride Sub sendautotrackingcommand(ByVal state As Boolean)
	Protected MustOverride Sub sendpatrollingcommand(ByVal state As Boolean)
	Protected MustOverride Sub sendfocuscommand(ByVal speed As Integer)
	Protected MustOverride Sub sendareazoomcommand(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)

	Protected Function getfulladdress(ByVal serviceaddress As String) As String
		Dim fulladdress As String = ""
		cCommon.GetNetworkPort(address, fulladdress)
		If usessl = 0 Then
			If Not serviceaddress.StartsWith(":") Then
				Return HTTP & address & serviceaddress
			Else
				Return HTTP & fulladdress & serviceaddress
			End If
		Else
			If Not serviceaddress.StartsWith(":") Then
				Return HTTPS & fulladdress & ":" & Convert.ToString(usessl) & serviceaddress
			Else
				Return HTTPS & fulladdress & serviceaddress
			End If
		End If
	End Function

	''' <summary>
	''' Storing the request under the lock and sending only when the channel is idle coalesces rapid
	''' calls; a busy channel picks up the stored values in continuewithptzcommands or
	''' continuewithpantiltcommands.
	''' </summary>
	Public Sub PanTilt(panvalue As Integer, tiltvalue As Integer)
		presetcurrentid = 0
		presetconfirmedid = 0
		ptzhandle.WaitOne()
		pantiltcommand.type = 1 'pantilt

		pantiltcommand.value1 = panvalue
		pantiltcommand.value2 = tiltvalue

		If ptzatonce Then
			If pendingptzcommand.type = 0 Then sendnextptzcommand()
		Else
			If pendingpantiltcommand.type = 0 Then sendnextpantiltcommand()
		End If
		ptzhandle.Set()
	End Sub

	''' <summary>
	''' Called by the subclass when a combined send completes; clearing the pending flag first lets
	''' sendnextptzcommand mark it busy again if it sends the stored request.
	''' </summary>
	Protected Sub continuewithptzcommands()
		ptzhandle.WaitOne()
		pendingptzcommand.type = 0
		If pantiltcommand.type > 0 OrElse zoomcommand.type > 0 Then sendnextptzcommand()
		ptzhandle.Set()
	End Sub

	Protected Sub continuewithpantiltcommands()
		ptzhandle.WaitOne()
		pendingpantiltcommand.type = 0
		If pantiltcommand.type > 0 Then sendnextpantiltcommand()
		ptzhandle.Set()
	End Sub

	Protected Sub continuewithzoomcommands()
		ptzhandle.WaitOne()
		pendingzoomcommand.type = 0
		If zoomcommand.type > 0 Then sendnextzoomcommand()
		ptzhandle.Set()
	End Sub

	Public Sub Zoom(zoomvalue As Integer)
		' A zero zoom value is a stop and is forwarded only in continuous zoom mode; otherwise it
		' is ignored and preset tracking is left intact.
		If continuouszoom OrElse zoomvalue <> 0 Then
			presetcurrentid = 0
			presetconfirmedid = 0
			ptzhandle.WaitOne()
			zoomcommand.type = 2 'zoom
			zoomcommand.value1 = zoomvalue

			If ptzatonce Then
				If pendingptzcommand.type = 0 Then sendnextptzcommand()
			Else
				If pendingzoomcommand.type = 0 Then sendnextzoomcommand()
			End If
			ptzhandle.Set()
		End If
	End Sub

	Public Sub SetPreset(presetid As Integer, presettype As Integer)
		sendsetpresetcommand(presetid, presettype)
	End Sub

	''' <summary>
	''' Records the request time so GetCurrentPreset withholds this id until the confirmation span
	''' has elapsed.
	''' </summary>
	Public Sub GotoPreset(presetid As Integer, presettype As Integer, speed As Integer)
		presetcurrentid = presetid
		presetconfirmedid = 0
		presettime = globaltimer.GetAbsoluteTimeStamp()
		sendgotopresetcommand(presetid, presettype, speed)
	End Sub

	Public Sub DeletePreset(presetid As Integer, presettype As Integer)
		senddeletepresetcommand(presetid, presettype)
	End Sub

	Public Sub AutoTracking(state As Boolean)
		presetcurrentid = 0
		presetconfirmedid = 0
		sendautotrackingcommand(state)
	End Sub

	Public Sub Patrolling(state As Boolean)
		presetcurrentid = 0
		presetconfirmedid = 0
		sendpatrollingcommand(state)
	End Sub

	Protected Overridable Sub sendautofocuscommand(status As Boolean)

	End Sub

	Public Sub AutoFocus(status As Boolean)
		sendautofocuscommand(status)
	End Sub

	Protected Sub decrementfocuscommandcounter()
		focushandle.WaitOne()
		focuscommandcounter -= 1
		focushandle.Set()
	End Sub

	''' <summary>
	''' At most MAXFOCUSCOMMANDS nonzero focus commands may be outstanding; extra ones are dropped.
	''' A speed of 0 is always sent and still counted, so after three unacknowledged moves a stop
	''' raises the counter to 4. The send happens outside the lock so a slow device call does not
	''' block other callers.
	''' </summary>
	Public Sub Focus(ByVal speed As Integer)
		focushandle.WaitOne()
		Dim send As Boolean = speed = 0 OrElse focuscommandcounter < MAXFOCUSCOMMANDS
		If send Then focuscommandcounter += 1
		focushandle.Set()
		If send Then sendfocuscommand(speed)
	End Sub

	Public Sub AreaZoom(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)
		presetcurrentid = 0
		presetconfirmedid = 0
		sendareazoomcommand(centerx, centery, zoomfactor, nativewidth, nativeheight, relativewidth, relativeheight)
	End Sub

	''' <summary>
	''' Schedules a preset move after timetowait milliseconds. The event is never set, so the
	''' one-shot registration fires only on timeout and passes the boxed preset as state. The
	''' SyncLock makes the callback wait until registeredwait has been assigned before it
	''' unregisters the wait and closes the event.
	''' </summary>
	Public Sub GotoPresetIn(ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer, ByVal timetowait As Integer)
		Dim preset As sPreset
		preset.id = presetid
		preset.type = presettype
		preset.speed = speed
		Dim waitevent As New Threading.ManualResetEvent(False)
		Dim registeredwait As Threading.RegisteredWaitHandle = Nothing
		SyncLock waitevent
			registeredwait = Threading.ThreadPool.RegisterWaitForSingleObject(waitevent, _
					New Threading.WaitOrTimerCallback(Sub(waitstate As Object, waittimedout As Boolean)
														  SyncLock waitevent
															  registeredwait.Unregister(Nothing)
														  End SyncLock
														  waitevent.Close()
														  timedgotopreset(waitstate, waittimedout)
													  End Sub), preset, timetowait, True)
		End SyncLock
	End Sub

	''' <summary>
	''' A missing state becomes a default preset with id 0, which leaves GetCurrentPreset returning
	''' 0.
	''' </summary>
	Private Sub timedgotopreset(ByVal state As Object, ByVal timedout As Boolean)
		If state Is Nothing Then state = New sPreset
		Dim preset As sPreset = CType(state, sPreset)
		presetcurrentid = preset.id
		presetconfirmedid = 0
		presettime = globaltimer.GetAbsoluteTimeStamp()
		sendgotopresetcommand(preset.id, preset.type, preset.speed)
	End Sub

	''' <summary>
	''' Converts an ISO 8601 duration to whole seconds, returning -1 for Nothing, a missing leading
	''' P, any character other than digits, dots and designators, or an empty body.
	''' </summary>
	Protected Function parseiso8601duration(ByVal s As String) As Integer
		Dim days As Boolean
		Dim years As Double
		Dim months As Boolean
		Dim monthvalue As Double
		Dim weeks As Boolean
		Dim weekvalue As Double
		Dim days1 As Boolean
		Dim dayvalue As Double
		Dim hours As Boolean
		Dim hourvalue As Double
		Dim minutes As Boolean
		Dim minutesvalue As Double
		Dim seconds As Boolean
		Dim secondsvalue As Double

		If s Is Nothing Then Return -1
		If Not s.StartsWith("P", StringComparison.Ordinal) Then Return -1
		For i As Integer = 0 To s.Length - 1
			Select Case s.Chars(i)
				' Only designator letters, digits and dots pass, so signs and spaces make the
				' input invalid.
				Case "P"c, "Y"c, "M"c, "W"c, "D"c, "T"c, "H"c, "S"c
				Case Else
					If Not (Char.IsDigit(s.Chars(i)) OrElse s.Chars(i) = "."c) Then Return -1
			End Select
		Next
		Dim work As String = s.Substring(1)
		If work = "" Then Return -1

		' The date part comes before T and the time part after it; each is scanned with tpos
		' advancing past every designator, so designators must appear in the standard order.
		Dim date1 As String
		Dim time1 As String
		Dim tpos As Integer
		tpos = work.IndexOf("T", StringComparison.Ordinal)
		If tpos = -1 Then
			date1 = work
			time1 = ""
		Else
			date1 = work.Substring(0, tpos)
			time1 = work.Substring(tpos + 1)
		End If

		If date1 <> "" Then
			tpos = 0
			Dim ypos As Integer = date1.IndexOf("Y", StringComparison.Ordinal)
			If ypos > -1 Then
				work = date1.Substring(0, ypos)
				If Not Double.TryParse(work, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, years) Then Return -1
				' This flag records that a Y component was present.
				days = True
				tpos = ypos + 1
			End If
			Dim mpos As Integer = date1.IndexOf("M", tpos, StringComparison.Ordinal)
			If mpos > -1 Then
				work = date1.Substring(tpos, mpos - tpos)
				If Not Double.TryParse(work, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, monthvalue) Then Return -1
				months = True
				tpos = mpos + 1
			End If
			Dim wpos As Integer = date1.IndexOf("W", tpos, StringComparison.Ordinal)
			If wpos > -1 Then
				work = date1.Substring(tpos, wpos - tpos)
				If Not Double.TryParse(work, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, weekvalue) Then Return -1
				weeks = True
				tpos = wpos + 1
			End If
			Dim dpos As Integer = date1.IndexOf("D", tpos, StringComparison.Ordinal)
			If dpos > -1 Then
				work = date1.Substring(tpos, dpos - tpos)
				If Not Double.TryParse(work, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dayvalue) Then Return -1
				days1 = True
			End If

			' Years and months have no fixed length in seconds, so any nonzero value rejects the
			' input, although "P0Y1D" is accepted. At least one date designator must appear when a
			' date part is present.
			If years <> 0 OrElse monthvalue <> 0 OrElse weekvalue < 0 OrElse dayvalue < 0 Then Return -1
			If Not days AndAlso Not months AndAlso Not weeks AndAlso Not days1 Then Return -1

		End If

		If time1 <> "" Then
			tpos = 0
			Dim hpos As Integer = time1.IndexOf("H", StringComparison.Ordinal)
			If hpos > -1 Then
				work = time1.Substring(0, hpos)
				If Not Double.TryParse(work, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, hourvalue) Then Return -1
				hours = True
				tpos = hpos + 1
			End If
			Dim mpos As Integer = time1.IndexOf("M", tpos, StringComparison.Ordinal)
			If mpos > -1 Then
				work = time1.Substring(tpos, mpos - tpos)
				If Not Double.TryParse(work, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, minutesvalue) Then Return -1
				minutes = True
				tpos = mpos + 1
			End If
			Dim spos As Integer = time1.IndexOf("S", tpos, StringComparison.Ordinal)
			If spos > -1 Then
				work = time1.Substring(tpos, spos - tpos)
				If Not Double.TryParse(work, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, secondsvalue) Then Return -1
				seconds = True
			End If

			If hourvalue < 0 OrElse minutesvalue < 0 OrElse secondsvalue < 0 Then Return -1
			If Not hours AndAlso Not minutes AndAlso Not seconds Then Return -1

		End If

		' Sums weeks, days, hours, minutes and seconds; "P1DT2H30M" gives 86400 + 7200 + 1800 =
		' 95400. Larger totals clamp to Integer.MaxValue. CInt rounds halves to even, so "PT1.5S"
		' gives 2.
		Dim retdouble As Double = weekvalue * 7 * 24 * 60 * 60 + dayvalue * 24 * 60 * 60 + hourvalue * 60 * 60 + minutesvalue * 60 + secondsvalue
		If retdouble > Integer.MaxValue Then
			Return Integer.MaxValue
		Else
			Return CInt(retdouble)
		End If

	End Function


End Class
