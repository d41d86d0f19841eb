''' <summary>
''' Abstract base for pan-tilt-zoom camera drivers: the public methods record requests and hand the
''' protocol work to the MustOverride send methods that each concrete driver supplies. Pan-tilt and
''' zoom requests go into single-slot fields under ptzhandle, and a send starts only when nothing is
''' in flight; the driver then calls a continuewith method on completion, which clears the pending
''' slot and sends whatever request arrived meanwhile. With ptzatonce, pan-tilt and zoom share one
''' pipeline; otherwise each has its own. GotoPreset records the preset id and a timestamp,
''' ConfirmedPreset reports that id once enough time has passed, and any manual move, area zoom,
''' tracking or patrol clears it. Focus commands are throttled by a counter that drivers release
''' through decrementfocuscommandcounter.
''' </summary>
Public MustInherit Class BasePTZDriver

#Region "Declarations"

    ''' <summary>
    ''' Not set by the constructor; GotoPreset, the delayed preset callback and ConfirmedPreset read
    ''' timestamps from it, so the owner must assign it before those are used.
    ''' </summary>
    Public globaltimer As dalbemex.MainTimer

    Protected address As String
    Protected port As Integer
    Protected username As String
    Protected password As String
    Protected continuouszoom As Boolean
    ''' <summary>
    ''' Zero selects plain HTTP; any other value is used by getfulladdress as the HTTPS port number.
    ''' </summary>
    Protected usessl As Integer

    ''' <summary>
    ''' When True, pan-tilt and zoom are serialised through pendingptzcommand and
    ''' sendnextptzcommand; when False they run independently through their own pending slots.
    ''' </summary>
    Protected ptzatonce As Boolean

    ''' <summary>
    ''' Each slot keeps only the newest request: a later PanTilt or Zoom overwrites one not yet
    ''' sent, so intermediate values are dropped. type 0 means empty, 1 pan-tilt, 2 zoom.
    ''' </summary>
    Protected pantiltcommand As BaseCommand
    Protected zoomcommand As BaseCommand
    Protected pendingptzcommand As BaseCommand          ' used for confirmation commands (ONVIF)
    Protected pendingpantiltcommand As BaseCommand      ' used for confirmation commands (ONVIF)
    Protected pendingzoomcommand As BaseCommand         ' used for confirmation commands (ONVIF)

    ''' <summary>
    ''' Number of focus commands sent and not yet released by decrementfocuscommandcounter; read and
    ''' written only while focushandle is held.
    ''' </summary>
    Protected focuscommandcounter As Integer

    Protected hybridbrandid As Integer
    Protected hybridport As Integer

    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"

    Private Const MAXFOCUSCOMMANDS As Integer = 3
    Private Const CONFIRMPRESETTIME As Long = 40000000      ' 40 seconds

    ''' <summary>
    ''' Both events start signalled and act as locks: WaitOne takes the lock and Set releases it.
    ''' Unlike SyncLock they are not reentrant, so a thread that already holds one and waits on it
    ''' again blocks for ever.
    ''' </summary>
    Private ptzhandle As New Threading.AutoResetEvent(True)
    Private focushandle As New Threading.AutoResetEvent(True)

    ''' <summary>
    ''' Zero in presetcurrentid means no preset is being tracked; presetconfirmedid stays 0 until
    ''' ConfirmedPreset promotes the current id.
    ''' </summary>
    Private presetcurrentid As Integer
    Private presetconfirmedid As Integer
    Private presettime As Long

#End Region

#Region "Constructor"

    Public Sub New(ByVal address As String, ByVal port As Integer, _
                   ByVal username As String, ByVal password As String, _
                   ByVal continuouszoom As Boolean, ByVal usessl As Integer, _
                   ByVal ptzatonce As Boolean)

        Me.address = address
        Me.port = port
        Me.username = username
        Me.password = password
        Me.continuouszoom = continuouszoom
        Me.usessl = usessl

        Me.ptzatonce = ptzatonce

    End Sub

#End Region

#Region "Structures"

    Protected Structure BaseCommand
        Dim type As Integer
        Dim value1 As Integer
        Dim value2 As Integer
        Dim value3 As Integer
    End Structure

    ''' <summary>
    ''' Boxed and passed as the state object of the thread-pool wait in GotoPresetIn.
    ''' </summary>
    Private Structure BasePreset
        Dim id As Integer
        Dim speed As Integer
    End Structure

#End Region

#Region "Command Callbacks"

    ''' <summary>
    ''' These run while ptzhandle is held, so an implementation must not call the matching
    ''' continuewith method on the same thread before returning, or that call waits for ever.
    ''' </summary>
    Protected MustOverride Sub sendnextptzcommand()
    Protected MustOverride Sub sendnextpantiltcommand()
    Protected MustOverride Sub sendnextzoomcommand()

#End Region

#Region "Public Methods"

    Public Overridable Sub Close()
        'Implemented by drivers which have a connection or view that needs to be closed
    End Sub

    ''' <summary>
    ''' Preset tracking is cleared before taking the lock because a manual move leaves the preset
    ''' position.
    ''' </summary>
    Public Sub PanTilt(ByVal panvalue As Integer, ByVal tiltvalue As Integer)

        ' Cancel preset
        presetcurrentid = 0
        presetconfirmedid = 0

        ptzhandle.WaitOne()

        ' All commands are queued in the same object
        pantiltcommand.type = 1
        pantiltcommand.value1 = panvalue
        pantiltcommand.value2 = tiltvalue

        ' Check if we need to re-start the thread
        If ptzatonce Then
            ' If a command is already in flight, the new values just wait in the slot until the
            ' driver calls continuewithptzcommands or continuewithpantiltcommands.
            If pendingptzcommand.type = 0 Then sendnextptzcommand()
        Else
            If pendingpantiltcommand.type = 0 Then sendnextpantiltcommand()
        End If

        ptzhandle.Set()

    End Sub

    Public Sub Zoom(ByVal zoomvalue As Integer)

        ' Without continuous zoom a zero value, meaning stop, is ignored, because a step zoom has
        ' no motion to stop; for example Zoom(0) then changes nothing, not even preset tracking.
        If continuouszoom OrElse zoomvalue <> 0 Then

            ' Cancel preset
            presetcurrentid = 0
            presetconfirmedid = 0

            ptzhandle.WaitOne()

            ' All commands are queued in the same object
            zoomcommand.type = 2
            zoomcommand.value1 = zoomvalue

            ' Check if we need to re-start the thread
            If ptzatonce Then
                If pendingptzcommand.type = 0 Then sendnextptzcommand()
            Else
                If pendingzoomcommand.type = 0 Then sendnextzoomcommand()
            End If

            ptzhandle.Set()

        End If

    End Sub

#Region "Presets"

    Protected MustOverride Sub sendsetpresetcommand(ByVal presetid As Integer)
    Protected MustOverride Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal speed As Integer)
    Protected MustOverride Sub senddeletepresetcommand(ByVal presetid As Integer)

    ''' <summary>
    ''' Storing a preset does not touch the tracked current or confirmed preset.
    ''' </summary>
    Public Sub SetPreset(ByVal presetid As Integer)
        sendsetpresetcommand(presetid)
    End Sub

    Public Sub GotoPreset(ByVal presetid As Integer, ByVal speed As Integer)
        presetcurrentid = presetid
        presetconfirmedid = 0
        presettime = globaltimer.GetAbsoluteTimeStamp()
        sendgotopresetcommand(presetid, speed)
    End Sub

    ''' <summary>
    ''' The event is never signalled, so the registered wait always ends by timing out after
    ''' timetowait milliseconds and then issues the goto through gotopresetcallback.
    ''' </summary>
    Public Sub GotoPresetIn(ByVal presetid As Integer, ByVal speed As Integer, ByVal timetowait As Integer)

        Dim index As New BasePreset
        index.id = presetid
        index.speed = speed

        Dim waitevent As New Threading.ManualResetEvent(False)
        Dim registeredwait As Threading.RegisteredWaitHandle = Nothing
        ' The callback takes the same lock before Unregister, so it cannot use registeredwait
        ' until RegisterWaitForSingleObject has returned and the handle has been assigned here.
        SyncLock waitevent
            registeredwait = Threading.ThreadPool.RegisterWaitForSingleObject(waitevent, _
                    New Threading.WaitOrTimerCallback(Sub(waitstate As Object, waittimedout As Boolean)
                                                          SyncLock waitevent
                                                              registeredwait.Unregister(Nothing)
                                                          End SyncLock
                                                          waitevent.Close()
                                                          gotopresetcallback(waitstate, waittimedout)
                                                      End Sub), index, _
                    timetowait, True)
        End SyncLock

    End Sub

    ''' <summary>
    ''' The timedout flag is not consulted; the callback does the same as GotoPreset with the values
    ''' boxed in state, so the confirmation timer starts from the moment of the move, not from the
    ''' request.
    ''' </summary>
    Private Sub gotopresetcallback(ByVal state As Object, ByVal timedout As Boolean)

        Dim index As BasePreset = CType(state, BasePreset)

        presetcurrentid = index.id
        presetconfirmedid = 0
        presettime = globaltimer.GetAbsoluteTimeStamp()

        sendgotopresetcommand(index.id, index.speed)

    End Sub

    Public Sub DeletePreset(ByVal presetid As Integer)
        senddeletepresetcommand(presetid)
    End Sub

#End Region

#Region "Hybrid Mode"

    ''' <summary>
    ''' Only stores the values for drivers that read hybridbrandid and hybridport; nothing is sent
    ''' here.
    ''' </summary>
    Public Sub SetHybridMode(ByVal brandid As Integer, ByVal port As Integer)
        hybridbrandid = brandid
        hybridport = port
    End Sub

#End Region

    ''' <summary>
    ''' Tracking and patrolling move the camera on their own, so any tracked preset is cleared.
    ''' </summary>
    Public Sub AutoTracking(ByVal state As Boolean)
        presetcurrentid = 0
        presetconfirmedid = 0
        sendautotrackingcommand(state)
    End Sub
    Protected MustOverride Sub sendautotrackingcommand(ByVal state As Boolean)

    Public Sub Patrolling(ByVal state As Boolean)
        presetcurrentid = 0
        presetconfirmedid = 0
        sendpatrollingcommand(state)
    End Sub
    Protected MustOverride Sub sendpatrollingcommand(ByVal state As Boolean)

    Public Sub AutoFocus(ByVal status As Boolean)
        sendautofocuscommand(status)
    End Sub
    Protected Overridable Sub sendautofocuscommand(ByVal status As Boolean)
        ' To be overridden by the driver that supports this feature
    End Sub

    ''' <summary>
    ''' A zero speed, meaning stop, is always sent so the camera can be halted; non-zero speeds are
    ''' dropped once three are outstanding. For example, with the counter at 3, Focus(5) sends
    ''' nothing, while Focus(0) sends and raises the counter to 4. The send happens after the lock
    ''' is released so a slow driver does not block other callers.
    ''' </summary>
    Public Sub Focus(ByVal speed As Integer)

        Dim sendcommand As Boolean

        focushandle.WaitOne()
        sendcommand = speed = 0 OrElse focuscommandcounter < MAXFOCUSCOMMANDS
        If sendcommand Then Me.focuscommandcounter += 1
        focushandle.Set()

        If sendcommand Then sendfocuscommand(speed)

    End Sub
    Protected MustOverride Sub sendfocuscommand(ByVal speed As Integer)

    ''' <summary>
    ''' Area zoom moves the view, so preset tracking is cleared before delegating.
    ''' </summary>
    Public Sub AreaZoom(ByVal centerx As Integer, ByVal centery As Integer, _
                        ByVal zoomfactor As Double, ByVal nativewidth As Integer, _
                        ByVal nativeheight As Integer, ByVal relativewidth As Integer, _
                        ByVal relativeheight As Integer)

        presetcurrentid = 0
        presetconfirmedid = 0
        sendareazoomcommand(centerx, centery, zoomfactor, _
                            nativewidth, nativeheight, _
                            relativewidth, relativeheight)

    End Sub
    Protected MustOverride Sub sendareazoomcommand(ByVal centerx As Integer, _
                                                   ByVal centery As Integer, _
                                                   ByVal zoomfactor As Double, _
                                                   ByVal nativewidth As Integer, _
                                                   ByVal nativeheight As Integer, _
                                                   ByVal relativewidth As Integer, _
                                                   ByVal relativeheight As Integer)

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' The setter changes only the id; it neither restarts the confirmation timer nor clears an
    ''' earlier confirmed id.
    ''' </summary>
    Public Property CurrentPreset() As Integer
        Get
            Return presetcurrentid
        End Get
        Set(value As Integer)
            presetcurrentid = value
        End Set
    End Property

    ''' <summary>
    ''' The getter has a side effect: after a goto at time t, reads up to t plus CONFIRMPRESETTIME
    ''' return 0; the first later read copies the current id into presetconfirmedid, and from then
    ''' on it is returned without consulting the timer.
    ''' </summary>
    Public ReadOnly Property ConfirmedPreset() As Integer
        Get

            ' Return 0 if currentpresetid = 0
            If presetcurrentid = 0 Then Return 0

            ' Return confirmedid, if not 0
            If presetconfirmedid > 0 Then Return presetconfirmedid

            ' Return 0 if before threshold time
            If globaltimer.GetAbsoluteTimeStamp - presettime <= CONFIRMPRESETTIME Then Return 0

            ' If we pass here, threshold time has been passed.
            ' Set confirmedid and return
            presetconfirmedid = presetcurrentid
            Return presetconfirmedid

        End Get
    End Property

    Protected Overloads Function getfulladdress(ByVal serviceaddress As String) As String

        Dim fulladdress, ipport As String

        ipport = ""
        belnotec.CommonShared.GetNetworkPort(address, ipport)

        If usessl = 0 Then

            If Not serviceaddress.StartsWith(":") Then
                fulladdress = HTTP & address & serviceaddress
            Else
                fulladdress = HTTP & ipport & serviceaddress
            End If

        Else

            If Not serviceaddress.StartsWith(":") Then
                fulladdress = HTTPS & ipport & ":" & solrenor.Converter.ToString(usessl) & serviceaddress
            Else
                fulladdress = HTTPS & ipport & serviceaddress
            End If

        End If

        Return fulladdress

    End Function

    ''' <summary>
    ''' Drivers call this when a command on the shared pipeline finishes; it frees the pipeline and
    ''' sends at once if either pan-tilt or zoom is waiting.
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

    ''' <summary>
    ''' Drivers call this when a focus command completes, letting Focus accept another non-zero
    ''' speed.
    ''' </summary>
    Protected Sub decrementfocuscommandcounter()

        focushandle.WaitOne()
        Me.focuscommandcounter -= 1
        focushandle.Set()

    End Sub

    ''' <summary>
    ''' A traced command that cannot be sent still reports back (reason 1 pan-tilt, 2 focus).
    ''' Pan-tilt is sent under ptzhandle, so its continuation is queued to the thread pool.
    ''' </summary>
    Protected Sub failtraced(ByVal traced As Boolean, ByVal tracereason As Integer)
        ' The queued continuation waits for ptzhandle on a pool thread until the sending thread
        ' releases it. Untraced failures and reasons other than 1 or 2 do nothing.
        If traced AndAlso tracereason = 1 Then Threading.ThreadPool.UnsafeQueueUserWorkItem(Sub(state) continuewithptzcommands(), Nothing)
        If traced AndAlso tracereason = 2 Then decrementfocuscommandcounter()
    End Sub

    ''' <summary>
    ''' Returns whole seconds, or -1 for any input it rejects. Years and months must be zero because
    ''' their length varies; weeks, days, hours, minutes and seconds are summed.
    ''' </summary>
    Protected Function parseiso8601duration(ByVal s As String) As Integer

        ' try to parse iso8601 duration format
        ' see: http://www.w3.org/TR/xmlschema-2/#duration

        Dim totseconds As Double
        Dim y, m, w, d, h, i, sec As Double
        Dim isy, ism, isw, iss As Boolean
        Dim ish, isi, iss2 As Boolean
        Dim value As String
        Dim pos As Integer

        If s Is Nothing Then Return -1

        If Not s.StartsWith("P", StringComparison.Ordinal) Then
            Return -1
        Else

            ' Only designators, digits and "." pass, so signs, spaces and commas are rejected
            ' before any number is parsed.
            For n As Integer = 0 To s.Length - 1
                Select Case s(n)
                    Case "Y", "M", "W", "D", "P", "T", "H", "S"
                        ' continua
                    Case Else
                        If Not (Char.IsDigit(s(n)) OrElse s(n) = ".") Then Return -1
                        ' else continua
                End Select
            Next

            value = s.Substring(1)
            If value = "" Then Return -1

            ' The text is split at the first "T", so "M" means months in the date part and minutes
            ' in the time part.
            Dim parts As Integer = value.IndexOf("T", StringComparison.Ordinal)
            Dim firstpart, secondpart As String
            If parts = -1 Then
                firstpart = value
                secondpart = ""
            Else
                firstpart = value.Substring(0, parts)
                secondpart = value.Substring(parts + 1)
            End If

            If firstpart <> "" Then

                pos = 0
                Dim index As Integer = firstpart.IndexOf("Y", StringComparison.Ordinal)
                If index > -1 Then
                    value = firstpart.Substring(0, index)
                    If Not Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, y) Then Return -1
                    isy = True
                End If

                ' pos moves only past a designator that was found, so the text before each
                ' designator must be a valid number; "P1D2W" gives -1 because "1D2" does not
                ' parse.
                If index > -1 Then pos = index + 1
                index = firstpart.IndexOf("M", pos, StringComparison.Ordinal)
                If index > -1 Then
                    value = firstpart.Substring(pos, index - pos)
                    If Not Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, m) Then Return -1
                    ism = True
                End If

                If index > -1 Then pos = index + 1
                index = firstpart.IndexOf("W", pos, StringComparison.Ordinal)
                If index > -1 Then
                    value = firstpart.Substring(pos, index - pos)
                    If Not Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, w) Then Return -1
                    isw = True
                End If

                If index > -1 Then pos = index + 1
                index = firstpart.IndexOf("D", pos, StringComparison.Ordinal)
                If index > -1 Then
                    value = firstpart.Substring(pos, index - pos)
                    If Not Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return -1
                    iss = True
                End If

                ' "P0Y5D" is accepted and gives 432000, while "P1M" gives -1.
                If y <> 0 OrElse m <> 0 OrElse w < 0 OrElse d < 0 Then Return -1
                ' Digits with no designator, such as "P5", are rejected here.
                If Not (isy OrElse ism OrElse isw OrElse iss) Then Return -1

            End If

            If secondpart <> "" Then
                pos = 0
                Dim index As Integer = secondpart.IndexOf("H", StringComparison.Ordinal)
                If index > -1 Then
                    value = secondpart.Substring(0, index)
                    If Not Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, h) Then Return -1
                    ish = True
                End If

                If index > -1 Then pos = index + 1
                index = secondpart.IndexOf("M", pos, StringComparison.Ordinal)
                If index > -1 Then
                    value = secondpart.Substring(pos, index - pos)
                    If Not Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, i) Then Return -1
                    isi = True
                End If

                If index > -1 Then pos = index + 1
                index = secondpart.IndexOf("S", pos, StringComparison.Ordinal)
                If index > -1 Then
                    value = secondpart.Substring(pos, index - pos)
                    If Not Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sec) Then Return -1
                    iss2 = True
                End If

                If h < 0 OrElse i < 0 OrElse sec < 0 Then Return -1
                ' As in the date part, at least one of H, M or S must appear after "T".
                If Not (ish OrElse isi OrElse iss2) Then Return -1

            End If

            ' "P1DT2H" gives 86400 + 7200 = 93600; "PT1M30S" gives 90. CInt rounds half to even,
            ' so "PT0.5S" gives 0.
            totseconds = (w * 7 * 24 * 60 * 60) + (d * 24 * 60 * 60) + (h * 60 * 60) + (i * 60) + sec

            ' Large values are capped rather than overflowing: "P4000W" is 2419200000 seconds and
            ' returns Int32.MaxValue.
            If totseconds > Int32.MaxValue Then
                Return Int32.MaxValue
            Else
                Return CInt(totseconds)
            End If

        End If

    End Function

#End Region

End Class
