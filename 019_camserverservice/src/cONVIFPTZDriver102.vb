Imports System.Web
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens
Imports System.Net
Imports System.Threading
Imports System.Text
Imports System.Timers
Imports Timer = System.Threading.Timer

Imports solrenor
Imports pelbera
Imports priraren


''' <summary>
''' Drives one camera profile over ONVIF. Readiness comes in three independent stages: a successful
''' preset poll sets presetsinitialized, a profile read followed by PTZ configuration options sets
''' ptzinitialized, and imaging move options set focusinitialized. Each command family is skipped
''' until its stage has completed.
''' </summary>
Public Class cONVIFPTZDriver102
	Inherits cBasePTZDriver

	Private Const NORMALTIMEOUT As Integer = 2000 ' timeout for most calls in milliseconds
	Private Const ZEROTIMEOUT As Integer = 5000 ' timeout for zero pan/tilt/zoom calls in milliseconds
	Private Const TIMEFILTER As Long = 300000 ' only allow PTZ commands every 300 ms, to prevent overwhelming too many simultaneous connections and overflowing the RCM connection pool
	Private Const PRESETPREFIX1 As String = "ATEASPRESET" ' preset name prefix used before version 5.0.0.4
	Private Const PRESETPREFIX2 As String = "ATEASPR" ' preset name prefix used on version 5.0.0.8 and later
	Private Const PRESETPOLLINTERVAL As Integer = 240000 ' interval at which get preset command is sent to camera, in milliseconds
	Private Const PTZPOLLINTERVAL As Integer = 120000 ' interval at which get profile command is sent to camera, in milliseconds
	Private Const PTZTIMEOUT As Integer = 300 ' ptz timeout in seconds

	' main parameters specific to the onvif ptz driver object
	Private profiletoken As String ' profile token
	Private servicemediaaddress1 As String ' main web service address suffix for media services
	Private servicemediaaddress2 As String ' alternate web service address suffix for media services
	Private serviceptzaddress As String ' web service address suffix for ptz services
	Private serviceimageaddress As String ' web service address suffix for imaging services
	Private lastcommandstamp As Long ' last time a ptz motion command was sent to the camera, expressed as a relative time since system startup, using pelbera.globaltimer.getrelativetimestamp()
	Private commandstamp As Long ' last time a ptz motion command was sent from the rcm server to the onvif bridge, expressed as a relative time since system startup, using pelbera.globaltimer.getrelativetimestamp()

	' presets support data
	Private presetdictionary As New Dictionary(Of String, cDevicePreset) ' dictionary of preset info
	Private presetsinitialized As Integer ' used to indicate whether the preset dictionary has been initialized with data for the first time
	Private ptzconfigurationtoken As String ' configuration token (needed for acquiring ptz options)
	Private ptzdefaulttimeout As String ' default timeout in iso 8601 format as returned by the camera
	Private ptzdefaulttimeoutseconds As Integer ' default time-out converted into seconds, -1 if string is invalid
	Private ptztimeoutmin As String ' lower limit of timeout in iso 8601 format as returned by the camera
	Private ptztimeoutmax As String ' higher limit of timeout in iso 8601 format as returned by the camera
	Private ptztimeoutminseconds As Integer ' lower limit of timeout converted into seconds, -1 if string is invalid
	Private ptztimeoutmaxseconds As Integer ' higher limit of timeout converted into seconds, -1 if string is invalid
	Private ptztimeoutsupported As Boolean ' specifies whether timeout is supported on the camera
	Private ptzrealtimeout As String ' timeout value to use with camera (could be a valid ptz timeout, NULL to let the camera decide, or adjusted timeout to insure it is within possible limits)
	Private ptzinitialized As Integer 'used to indicate that imaging variables were sucessfully initialized
	Private ptzdefaultcontinuouspantiltvelocityspace As String ' default space to use for pan tilt commands, set by get profile command
	Private ptzdefaultcontinuouszoomvelocityspace As String ' default space to use for zoom commands, set by get profile command
	Private ptzdefaultgenericpantiltspeedspace As String ' generic space to use for speed in pan and/or tilt, set by get options command
	Private ptzdefaultgenericzoomspeedspace As String ' generic space to use for speed in zoom command, set by get options command
	Private ptzrelativefovpantilttranslationspace As String ' field of view space to use for relative pan tilt commands, set by get options command
	Private ptzrelativegenericzoomtranslationspace As String ' generic zoom translation space to use for relative pan tilt commands, set by get options command

	' presets misc
	Private presethandle As New AutoResetEvent(True) ' protects access to preset dictionary
	Private timerhandle As New AutoResetEvent(True) ' protects access to the timer objects
	Private presettimer As Timer ' interval timer object to periodically update preset list
	Private ptztimer As Timer ' interval timer object to periodically get profile data
	Private focustimer As Timer ' interval timer object to periodically update focus options

	' auxiliary scalar values
	Private fullmediaaddress1 As String ' full media service address suffix as constructed by base class, used in soap connections for media commands
	Private fullmediaaddress2 As String ' full media service address suffix (for altername media service), as constructed by base class, used in soap connections for media commands
	Private fullptzaddress As String ' full media service address suffix as constructed by base class, used in soap connections for ptz commands
	Private fullimageaddress As String ' full media service address suffix as constructed by base class, used in soap connections for imaging commands
	Private onvifauthtype As Integer ' specifies which authentication protocol to use
	Private onvifmediaservice As Integer ' specifies whether to use version s or version t media service (using media2 service loses fov ranges for relative pan tilt)
	Private allowpreauthenticate As Boolean ' specifies whether to use basic authentication on the first WebRequest of the extraordinary bug in .net 4.0
	Private videosourcetoken As String = "" ' video source token for focus commands
	Private focusinitialized As Integer 'used to indicate that focus variables were sucessfully initialized
	Private focusminspeed As Single = 0 ' minimum speed in onvif units
	Private focusmaxspeed As Single = 1 ' maximum speed in onvif units

	' auxiliary values for hybrid ptz mode
	Private fulladdress As String
	Private netcred As NetworkCredential

	' defines static info about a preset
	Private Class cDevicePreset

		''' <summary>
		''' Keyed in presetdictionary by name. token is the value the camera expects in preset
		''' commands.
		''' </summary>
		Public token As String
		Public name As String

	End Class

	' contains delegate values used when calling PTZ commands on a async pool thread
	Private Class cAsyncPTZParams

		''' <summary>
		''' Exactly one of the four bindings is set per call, and timeoutcallback cancels whichever
		''' one is not Nothing.
		''' </summary>
		Public onvifmedia As OnvifProfileS.MediaBinding
		Public onvifmedia2 As OnvifProfileT.Media2Binding
		Public onvifptz As OnvifProfileS.PTZBinding
		Public onvifimage As OnvifProfileS.ImagingBinding
		Public timeout As Integer
		''' <summary>
		''' One handle per call. It is set by that call's completion callback and waited on by the
		''' registered timeout.
		''' </summary>
		Public waithandle As New ManualResetEvent(False)
		Public command As String
		Public presetid As Integer
		Public presetspeed As Integer
		Public presetname As String
		Public presettoken As String
		Public pantilt As Boolean
		Public zoom As Boolean
		Public speedpan As Integer
		Public speedtilt As Integer
		Public speedzoom As Integer
		Public centerx As Integer
		Public centery As Integer
		Public zoomfactor As Double

	End Class

#Region " New "

	' new onvif ptz driver 1.02
	' profile data is retrieved through the media service or the media2 service, depending on settings
	' for hybrid mode, it uses general http commands instead of the native commands retrieved from onvif calls
	Public Sub New(ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal continuouszoom As Boolean, ByVal usessl As Integer, ByVal token As String, ByVal dynamicmediaaddress1 As String, ByVal dynamicmediaaddress2 As String, ByVal dynamicptzaddress As String, ByVal dynamicimageaddress As String, ByVal authtype As Integer, ByVal mediaservice As Integer)

		' make the call into the base constructor
		MyBase.New(address, port, username, password, continuouszoom, usessl, True)

		' record profile token
		profiletoken = token

		' record auxiliary strings
		servicemediaaddress1 = dynamicmediaaddress1
		servicemediaaddress2 = dynamicmediaaddress2
		serviceptzaddress = dynamicptzaddress
		serviceimageaddress = dynamicimageaddress
		onvifauthtype = authtype
		onvifmediaservice = mediaservice

		' construct addresses
		fullmediaaddress1 = getfulladdress(servicemediaaddress1)
		fullmediaaddress2 = getfulladdress(servicemediaaddress2)
		fullptzaddress = getfulladdress(serviceptzaddress)
		fullimageaddress = getfulladdress(serviceimageaddress)

		' set up timers
		presettimer = New Timer(AddressOf presettimercallback, Nothing, 0, PRESETPOLLINTERVAL)
		' Preset and profile polling start immediately. The profile timer keeps retrying until the
		' configuration options callback stops it.
		ptztimer = New Timer(AddressOf ptztimercallback, Nothing, 0, PTZPOLLINTERVAL)
		' The focus timer stays idle until the PTZ configuration options callback starts it, which
		' comes after the profile read has had its chance to record videosourcetoken.
		focustimer = New Timer(AddressOf focustimercallback, Nothing, Timeout.Infinite, Timeout.Infinite)

		' fill auxiliary values for hybrid mode
		fulladdress = getfulladdress("")
		' Hybrid requests carry credentials only when a username or a password is given.
		If username <> "" OrElse password <> "" Then netcred = New NetworkCredential(username, password)

	End Sub

	' closes the object
	Public Overrides Sub Close()

		' stop the timer
		presettimer.Change(Timeout.Infinite, Timeout.Infinite)
		presettimer.Dispose()
		' No callback changes the preset timer, so it is stopped outside timerhandle. The other
		' two timers are disposed and cleared under the handle, so callbacks that test them for
		' Nothing never touch a disposed timer.
		timerhandle.WaitOne()
		ptztimer.Change(Timeout.Infinite, Timeout.Infinite)
		ptztimer.Dispose()
		ptztimer = Nothing
		focustimer.Change(Timeout.Infinite, Timeout.Infinite)
		focustimer.Dispose()
		focustimer = Nothing
		timerhandle.Set()

	End Sub

	' update ptz calls (these calls require absolute values)
	Protected Overrides Sub sendnextptzcommand()

		' Motion commands are ignored until the PTZ configuration options have been read.
		If ptzinitialized = 0 Then Exit Sub

		Dim ptztimeout As Integer = NORMALTIMEOUT
		Dim parameters As New cAsyncPTZParams
		parameters.command = "ptz"
		Dim commandmask As Integer
		If pantiltcommand.type > 0 Then
			parameters.pantilt = True
			parameters.speedpan = pantiltcommand.value1
			parameters.speedtilt = pantiltcommand.value2
			pantiltcommand.type = 0
			commandmask = 1
			' Zero speed on both axes is a stop, so it gets the longer timeout and skips the rate
			' filter below. A zero zoom alone has the same effect for a combined command.
			If pantiltcommand.value1 = 0 AndAlso pantiltcommand.value2 = 0 Then ptztimeout = ZEROTIMEOUT
		End If
		If zoomcommand.type > 0 Then
			parameters.zoom = True
			parameters.speedzoom = zoomcommand.value1
			zoomcommand.type = 0
			commandmask += 2
			If zoomcommand.value1 = 0 Then ptztimeout = ZEROTIMEOUT
		End If

		commandstamp = pelbera.globaltimer.GetRelativeTimeStamp
		' Stop commands, which switched the timeout to ZEROTIMEOUT above, always pass. Any other
		' motion sent less than TIMEFILTER after the last sent command is dropped, and because the
		' type fields were already reset above, a dropped command is discarded rather than
		' retried.
		If ptztimeout = NORMALTIMEOUT AndAlso commandstamp - lastcommandstamp < TIMEFILTER Then Exit Sub

		Dim onvifptz As New OnvifProfileS.PTZBinding
		setupsoapclient(1, onvifptz, onvifauthtype)
		parameters.onvifptz = onvifptz

		parameters.timeout = ptztimeout
		' The stamp advances only for commands that are sent, so filtered commands do not extend
		' the quiet period.
		lastcommandstamp = commandstamp
		' Bit 1 marks pan/tilt and bit 2 marks zoom, so 3 means both went out in one
		' ContinuousMove. The mask is recorded only once the command is actually queued.
		pendingptzcommand.type = commandmask

		ThreadPool.QueueUserWorkItem(AddressOf onvifptzcontinuousmove, parameters)

	End Sub

#End Region

#Region " Overridden Functions "

	' update pan tilt
	' for onvif driver, this will use the same function as for all ptz commands
	' in hybrid mode, nothing happens
	Protected Overrides Sub sendnextpantiltcommand()
	End Sub

	' update zoom
	' for onvif driver, this will use the same function as for all ptz commands
	' in hybrid mode, nothing happens
	Protected Overrides Sub sendnextzoomcommand()
	End Sub

	' sets the preset
	Protected Overrides Sub sendsetpresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)
		' The base class preset type is not used, and mode 0 allows an existing preset to be
		' overwritten.
		sendsetpresetcommand2(presetid, 0)
	End Sub

	' move to preset
	Protected Overrides Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal presettype As Integer, ByVal speed As Integer)

		Dim onvifptz As New OnvifProfileS.PTZBinding
		setupsoapclient(1, onvifptz, onvifauthtype)
		Dim parameters As New cAsyncPTZParams
		parameters.onvifptz = onvifptz
		parameters.timeout = ZEROTIMEOUT
		parameters.command = "gotopreset"
		parameters.presetid = presetid
		parameters.presetspeed = speed
		parameters.presetname = getpresetnameforid2(presetid)
		parameters.presettoken = getpresettokenforid(presetid)
		' When no token is found for the id, the command is dropped without contacting the camera.
		If parameters.presettoken <> "" Then ThreadPool.QueueUserWorkItem(AddressOf onvifptzgotopreset, parameters)

	End Sub

	' deletes the preset
	Protected Overrides Sub senddeletepresetcommand(ByVal presetid As Integer, ByVal presettype As Integer)

		Dim onvifptz As New OnvifProfileS.PTZBinding
		setupsoapclient(1, onvifptz, onvifauthtype)
		Dim parameters As New cAsyncPTZParams
		parameters.onvifptz = onvifptz
		parameters.timeout = ZEROTIMEOUT
		parameters.command = "deletepreset"
		parameters.presetid = presetid
		parameters.presetname = getpresetnameforid2(presetid)
		parameters.presettoken = getpresettokenforid(presetid)
		If parameters.presettoken <> "" Then ThreadPool.QueueUserWorkItem(AddressOf onvifptzremovepreset, parameters)

	End Sub

	' sets the autotracking state
	Protected Overrides Sub sendautotrackingcommand(ByVal state As Boolean)
	End Sub

	' sets the patrolling state
	Protected Overrides Sub sendpatrollingcommand(ByVal state As Boolean)
	End Sub

	' zooms into an area
	Protected Overrides Sub sendareazoomcommand(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)

		Select Case hybridbrandid

			' Brand ids 10 and 11 bypass ONVIF and send area zoom as plain HTTP requests to
			' fulladdress.
			Case 10 : hybridsendareazoomcommandsamsung(centerx, centery, zoomfactor, nativewidth, nativeheight, relativewidth, relativeheight)
			Case 11 : hybridsendareazoomcommandvivotek(centerx, centery, zoomfactor, nativewidth, nativeheight, relativewidth, relativeheight)
			' For other cameras, area zoom is ignored unless the configuration options supplied a
			' field-of-view translation space.
			Case Else

				' send the command
				If ptzrelativefovpantilttranslationspace <> "" Then

					Dim onvifptz As New OnvifProfileS.PTZBinding
					setupsoapclient(1, onvifptz, onvifauthtype)
					Dim parameters As New cAsyncPTZParams
					parameters.onvifptz = onvifptz
					parameters.timeout = ZEROTIMEOUT
					parameters.command = "relativemove"
					parameters.centerx = centerx
					parameters.centery = centery
					parameters.zoomfactor = zoomfactor
					ThreadPool.QueueUserWorkItem(AddressOf onvifptzrelativemove, parameters)

				End If

		End Select

	End Sub

	' manual focus command
	' any non-zero speed value continues motion in the specified direction
	' zero speed value stops motion
	Protected Overrides Sub sendfocuscommand(ByVal speed As Integer)

		' Focus commands are ignored until the imaging move options have been read.
		If focusinitialized = 0 Then Exit Sub

		Dim onvifimage As New OnvifProfileS.ImagingBinding
		setupsoapclient(2, onvifimage, onvifauthtype)
		Dim parameters As New cAsyncPTZParams
		parameters.onvifimage = onvifimage
		' A focus stop gets the longer timeout, as motion stops do.
		parameters.timeout = If(speed = 0, ZEROTIMEOUT, NORMALTIMEOUT)
		parameters.command = "focus"
		parameters.speedzoom = speed
		ThreadPool.QueueUserWorkItem(AddressOf onvifimagefocusmove, parameters)

	End Sub

#End Region

#Region " Communication Functions "

	' sends the set preset command to the camera
	' this overload is not overridden from the base class to avoid introducing design changes to the other drivers
	' mode 0 indicates that the preset should be overwritten if it exists already
	' mode 1 indicates that preset should not be overwritten in the case of path where name is found but index is not
	Private Sub sendsetpresetcommand2(ByVal presetid As Integer, ByVal mode As Integer)

		' Set preset waits for the first successful preset poll, so the token lookup below
		' reflects the camera's own list.
		If presetsinitialized = 0 Then Exit Sub

		Dim onvifptz As New OnvifProfileS.PTZBinding
		setupsoapclient(1, onvifptz, onvifauthtype)
		Dim parameters As New cAsyncPTZParams
		parameters.onvifptz = onvifptz
		parameters.timeout = ZEROTIMEOUT
		parameters.command = "setpreset"
		parameters.presetid = presetid
		parameters.presetname = getpresetnameforid2(presetid)
		parameters.presettoken = getpresettokenforid(presetid)
		' With no known token and mode 0, the token goes out as Nothing and the camera assigns
		' one. Mode 1 keeps the empty string instead, so the callback's retry, which fires only
		' for a Nothing token, can happen at most once per request.
		If parameters.presettoken = "" AndAlso mode = 0 Then parameters.presettoken = Nothing ' we want to force overwrite of preset if one with the same name already exists
		ThreadPool.QueueUserWorkItem(AddressOf onvifptzsetpreset, parameters)

	End Sub

	' sends the get presets command to the camera
	Private Sub sendgetpresetscommand()

		Dim onvifptz As New OnvifProfileS.PTZBinding
		setupsoapclient(1, onvifptz, onvifauthtype)
		Dim parameters As New cAsyncPTZParams
		parameters.onvifptz = onvifptz
		parameters.timeout = ZEROTIMEOUT
		parameters.command = "getpresets"
		ThreadPool.QueueUserWorkItem(AddressOf onvifptzgetpresets, parameters)

	End Sub

	' sends the get profile command to the camera (version s or version t)
	' this function is necessary to acquire ptz settings for the specified profile
	Private Sub sendgetprofilecommand()

		Dim parameters As New cAsyncPTZParams

		If onvifmediaservice = 0 Then

			' use v-s service
			Dim onvifmedia As New OnvifProfileS.MediaBinding
			setupsoapclient(0, onvifmedia, onvifauthtype)
			parameters.onvifmedia = onvifmedia
			parameters.timeout = ZEROTIMEOUT
			parameters.command = "getprofile"
			ThreadPool.QueueUserWorkItem(AddressOf onvifmediagetprofile, parameters)

		Else

			' use v-t service
			Dim onvifmedia2 As New OnvifProfileT.Media2Binding
			setupsoapclient(3, onvifmedia2, onvifauthtype)
			parameters.onvifmedia2 = onvifmedia2
			parameters.timeout = ZEROTIMEOUT
			parameters.command = "getprofile"
			ThreadPool.QueueUserWorkItem(AddressOf onvifmediagetprofile2, parameters)

		End If

	End Sub

	' sends the get ptz configuration options command to the camera
	Private Sub sendgetconfigurationoptionscommand()

		Dim onvifptz As New OnvifProfileS.PTZBinding
		setupsoapclient(1, onvifptz, onvifauthtype)
		Dim parameters As New cAsyncPTZParams
		parameters.onvifptz = onvifptz
		parameters.timeout = ZEROTIMEOUT
		parameters.command = "getconfigurationoptions"
		ThreadPool.QueueUserWorkItem(AddressOf onvifptzgetconfigurationoptions, parameters)

	End Sub

	' sends the get imaging options command to the camera
	Private Sub sendgetoptionscommand()

		Dim onvifimage As New OnvifProfileS.ImagingBinding
		setupsoapclient(2, onvifimage, onvifauthtype)
		Dim parameters As New cAsyncPTZParams
		parameters.onvifimage = onvifimage
		parameters.timeout = ZEROTIMEOUT
		parameters.command = "getmoveoptions"
		ThreadPool.QueueUserWorkItem(AddressOf onvifimagegetmoveoptions, parameters)

	End Sub

	' calls the onvif continuous move command asynchronously with specified timeout
	Private Sub onvifptzcontinuousmove(ByVal state As Object)

		Dim cptzspeed As New OnvifProfileS.PTZSpeed
		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifptz As OnvifProfileS.PTZBinding = parameters.onvifptz
		If parameters.pantilt Then
			cptzspeed.PanTilt = New OnvifProfileS.Vector2D
			cptzspeed.PanTilt.space = ptzdefaultcontinuouspantiltvelocityspace
			' Speeds are divided by 100, so 50 becomes 0.5 and -100 becomes -1.0 in the camera's
			' default velocity spaces.
			cptzspeed.PanTilt.x = parameters.speedpan / 100.0F
			cptzspeed.PanTilt.y = parameters.speedtilt / 100.0F
		End If
		If parameters.zoom Then
			cptzspeed.Zoom = New OnvifProfileS.Vector1D
			cptzspeed.Zoom.space = ptzdefaultcontinuouszoomvelocityspace
			cptzspeed.Zoom.x = parameters.speedzoom / 100.0F
		End If
		' Every command uses a fresh binding. The callback removes this handler and disposes the
		' binding, so each binding completes at most one call.
		AddHandler onvifptz.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback
		Try
			onvifptz.ContinuousMoveAsync(profiletoken, cptzspeed, ptzrealtimeout, parameters)
		Catch ex As Exception
			' A synchronous failure calls the callback with Nothing. The binding is still disposed
			' and continuewithptzcommands still runs, but no timeout wait is registered on this
			' path.
			onvifptzcontinuousmovecallback(onvifptz, Nothing)
			Exit Sub
		End Try

		' Reached only when the async call started. The completion callback sets waithandle; if
		' that does not happen within the timeout, timeoutcallback cancels the call.
		' executeOnlyOnce is True, so each wait fires at most once.
		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif continuous move command
	Private Sub onvifptzcontinuousmovecallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

		Dim onvifptz As OnvifProfileS.PTZBinding = sender
		RemoveHandler onvifptz.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback
		onvifptz.Dispose()
		If e IsNot Nothing Then
			Dim parameters As cAsyncPTZParams = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		End If
		' Called on success, failure and cancellation alike, so queued pan, tilt and zoom commands
		' keep flowing.
		continuewithptzcommands()

	End Sub

	' calls the onvif set preset command asynchronously with specified timeout
	' if the preset token was not previously assigned on the camera by the user (or by another media streaming server), this command creates it
	' this process has a limitation, since tokens map only to a preset for a specific profile, if preset was assigned using a different profile, a new token will be generated for the active profile
	' this action impacts the rc server ability to retrieve correct preset id through the camera, in such a situation the rc server preset will map to incorrect id on the camera
	' this happens no matter what
	Private Sub onvifptzsetpreset(ByVal state As Object)

		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifptz As OnvifProfileS.PTZBinding = parameters.onvifptz
		AddHandler onvifptz.SetPresetCompleted, AddressOf onvifptzsetpresetcallback
		Try
			onvifptz.SetPresetAsync(profiletoken, parameters.presetname, parameters.presettoken, parameters)
		Catch ex As Exception
			onvifptzsetpresetcallback(onvifptz, Nothing)
			Exit Sub
		End Try

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif set preset command
	Private Sub onvifptzsetpresetcallback(ByVal sender As Object, ByVal e As OnvifProfileS.SetPresetCompletedEventArgs1)

		Dim onvifptz As OnvifProfileS.PTZBinding = sender
		RemoveHandler onvifptz.SetPresetCompleted, AddressOf onvifptzsetpresetcallback
		onvifptz.Dispose()

		Dim success As Boolean = True
		Dim parameters As cAsyncPTZParams
		If e IsNot Nothing Then
			parameters = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		Else
			parameters = Nothing
			success = False
		End If

		' check whether the preset was authored by this server, and do not overwrite a preset that exists with the this name but is not recognized (assigned by another server for example)
		If success Then
			If e.Cancelled OrElse e.Error IsNot Nothing Then success = False
			' Reached only after a failed request whose token was Nothing. The retry uses mode 1,
			' so it cannot start a further retry.
			If Not success AndAlso parameters.presettoken Is Nothing Then
				' attempt to set the preset again but allowing it to be overwritten if it already exists in the dictionary, as long as index is still matching
				sendsetpresetcommand2(parameters.presetid, 1)
			End If
		End If

		' make sure we have a non-empty preset token
		Dim token As String = ""
		If success Then
			Try
				token = e.PresetToken
			Catch ex As Exception
				success = False
			End Try
		End If
		' An empty token from the camera counts as failure, so nothing is added to the dictionary.
		If token = "" Then success = False

		' if set preset succeeded, insert preset name into preset dictionary
		If success Then
			presethandle.WaitOne()
			' An existing entry keeps its stored token. The dictionary is brought in line with the
			' camera only by the next preset poll, which rebuilds it.
			If Not presetdictionary.ContainsKey(parameters.presetname) Then
				Dim preset As New cDevicePreset
				preset.token = token
				preset.name = parameters.presetname
				presetdictionary.Add(preset.name, preset)
			End If
			presethandle.Set()
		End If

	End Sub

	' calls the onvif goto preset command asynchronously with specified timeout
	Private Sub onvifptzgotopreset(ByVal state As Object)

		Dim cptzspeed As New OnvifProfileS.PTZSpeed
		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifptz As OnvifProfileS.PTZBinding = parameters.onvifptz
		cptzspeed.PanTilt = New OnvifProfileS.Vector2D
		' One preset speed drives pan, tilt and zoom alike in the generic speed spaces, e.g. speed
		' 100 gives 1.0 on every axis.
		cptzspeed.PanTilt.space = ptzdefaultgenericpantiltspeedspace
		cptzspeed.PanTilt.x = parameters.presetspeed / 100.0F
		cptzspeed.PanTilt.y = cptzspeed.PanTilt.x
		cptzspeed.Zoom = New OnvifProfileS.Vector1D
		cptzspeed.Zoom.space = ptzdefaultgenericzoomspeedspace
		cptzspeed.Zoom.x = parameters.presetspeed / 100.0F

		AddHandler onvifptz.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback
		Try
			onvifptz.GotoPresetAsync(profiletoken, parameters.presettoken, cptzspeed, parameters)
		Catch ex As Exception
			onvifptzgotopresetcallback(onvifptz, Nothing)
			Exit Sub
		End Try

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif goto preset command
	Private Sub onvifptzgotopresetcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

		Dim onvifptz As OnvifProfileS.PTZBinding = sender
		RemoveHandler onvifptz.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback
		onvifptz.Dispose()
		If e IsNot Nothing Then
			Dim parameters As cAsyncPTZParams = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		End If

	End Sub

	' calls the onvif remove preset command asynchronously with specified timeout
	Private Sub onvifptzremovepreset(ByVal state As Object)

		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifptz As OnvifProfileS.PTZBinding = parameters.onvifptz
		AddHandler onvifptz.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback
		Try
			onvifptz.RemovePresetAsync(profiletoken, parameters.presettoken, parameters)
		Catch ex As Exception
			onvifptzremovepresetcallback(onvifptz, Nothing)
			Exit Sub
		End Try

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif remove preset command
	' note that there is no safech when the preset is removed and within pdtz, hence the application may expect a preset to be there when in fact it is no longer present
	' on the other hand, if preset is actually not removed but system assumes that it is gone, only a manual operation can put it back
	Private Sub onvifptzremovepresetcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

		Dim onvifptz As OnvifProfileS.PTZBinding = sender
		RemoveHandler onvifptz.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback
		onvifptz.Dispose()

		Dim success As Boolean = True
		Dim parameters As cAsyncPTZParams
		If e IsNot Nothing Then
			parameters = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		Else
			parameters = Nothing
			success = False
		End If

		' if remove preset succeeded, remove preset name from preset dictionary
		If success Then
			If e.Cancelled OrElse e.Error IsNot Nothing Then success = False
		End If
		If success Then
			presethandle.WaitOne()
			presetdictionary.Remove(parameters.presetname)
			presethandle.Set()
		End If

	End Sub

	' calls the onvif get presets command asynchronously with specified timeout
	Private Sub onvifptzgetpresets(ByVal state As Object)

		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifptz As OnvifProfileS.PTZBinding = parameters.onvifptz
		AddHandler onvifptz.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback
		Try
			onvifptz.GetPresetsAsync(profiletoken, parameters)
		Catch ex As Exception
			onvifptzgetpresetscallback(onvifptz, Nothing)
			Exit Sub
		End Try

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif get presets command
	Private Sub onvifptzgetpresetscallback(ByVal sender As Object, ByVal e As OnvifProfileS.GetPresetsCompletedEventArgs)

		Dim onvifptz As OnvifProfileS.PTZBinding = sender
		RemoveHandler onvifptz.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback
		onvifptz.Dispose()

		Dim success As Boolean = True
		Dim parameters As cAsyncPTZParams
		If e IsNot Nothing Then
			parameters = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		Else
			parameters = Nothing
			success = False
		End If

		If success Then
			If e.Cancelled OrElse e.Error IsNot Nothing Then success = False
		End If

		Dim presets As OnvifProfileS.PTZPreset()
		If success Then
			Try
				presets = e.Result
			Catch ex As Exception
				success = False
			End Try
		End If
		' An empty array makes the loop below run zero times. A camera with no presets still ends
		' with an empty dictionary and presetsinitialized set.
		If success AndAlso presets Is Nothing Then ReDim presets(-1)
		If success Then

			' construct new dictionary
			presethandle.WaitOne()
			' Clearing and refilling happen under presethandle, so getpresettokenforid never sees
			' a half-built dictionary.
			presetdictionary.Clear()
			For i As Integer = 0 To UBound(presets)
				Dim preset As New cDevicePreset
				preset.token = presets(i).token
				preset.name = presets(i).Name
				If preset.name Is Nothing Then preset.name = ""
				' The name is the dictionary key. A missing name is stored as an empty string, and
				' among duplicate names the first preset returned wins.
				If Not presetdictionary.ContainsKey(preset.name) Then presetdictionary.Add(preset.name, preset)
			Next
			presethandle.Set()

			' record that there are presets on the camera
			Interlocked.Exchange(presetsinitialized, 1)

		End If

	End Sub

	' calls the onvif get profile v-s command asynchronously with specified timeout
	Private Sub onvifmediagetprofile(ByVal state As Object)

		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifmedia As OnvifProfileS.MediaBinding = parameters.onvifmedia
		AddHandler onvifmedia.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
		Try
			onvifmedia.GetProfileAsync(profiletoken, parameters)
		Catch ex As Exception
			onvifmediagetprofilecallback(onvifmedia, Nothing)
			Exit Sub
		End Try

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' calls the onvif get profile v-t command asynchronously with specified timeout
	Private Sub onvifmediagetprofile2(ByVal state As Object)

		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifmedia2 As OnvifProfileT.Media2Binding = parameters.onvifmedia2
		AddHandler onvifmedia2.GetProfilesCompleted, AddressOf onvifmediagetprofile2callback
		Try
			' The "All" type asks for every configuration of the profile, which is what makes both
			' the PTZ and the video source configuration reachable.
			onvifmedia2.GetProfilesAsync(profiletoken, {"All"}, parameters)
		Catch ex As Exception
			onvifmediagetprofile2callback(onvifmedia2, Nothing)
			Exit Sub
		End Try

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif get profile command
	Private Sub onvifmediagetprofilecallback(ByVal sender As Object, ByVal e As OnvifProfileS.GetProfileCompletedEventArgs)

		Dim onvifmedia As OnvifProfileS.MediaBinding = sender
		RemoveHandler onvifmedia.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
		onvifmedia.Dispose()

		Dim success As Boolean = True
		Dim parameters As cAsyncPTZParams
		If e IsNot Nothing Then
			parameters = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		Else
			parameters = Nothing
			success = False
		End If

		If success Then
			If e.Cancelled OrElse e.Error IsNot Nothing Then success = False
		End If

		Dim prof As OnvifProfileS.Profile
		If success Then
			Try
				prof = e.Result
			Catch ex As Exception
				success = False
			End Try
		End If
		' A failure leaves ptzinitialized unchanged, and the profile timer asks again at its next
		' interval.
		If prof Is Nothing Then success = False
		If success AndAlso prof.PTZConfiguration IsNot Nothing Then

			' record ptz configuration
			ptzconfigurationtoken = prof.PTZConfiguration.token
			ptzdefaultcontinuouspantiltvelocityspace = prof.PTZConfiguration.DefaultContinuousPanTiltVelocitySpace
			ptzdefaultcontinuouszoomvelocityspace = prof.PTZConfiguration.DefaultContinuousZoomVelocitySpace

			' record ptz time-out
			ptzdefaulttimeout = prof.PTZConfiguration.DefaultPTZTimeout
			' ptztimeoutsupported below treats -1 from this parse as meaning there is no usable
			' default timeout.
			ptzdefaulttimeoutseconds = parseiso8601duration(ptzdefaulttimeout)

			' record video source token for focus control
			If prof.VideoSourceConfiguration IsNot Nothing Then videosourcetoken = prof.VideoSourceConfiguration.SourceToken

			' this will indicate whether timeout is going to be effective as the media service may not support it altogether, or limit values
			ptztimeoutsupported = ptzdefaulttimeoutseconds > -1

			' first do ptz configuration options command to record the timeout range (which will also actually initialize the remaining variables and imply that the driver was succesfully initialized)
			sendgetconfigurationoptionscommand()

		End If

	End Sub

	' callback for onvif get profile np (version t) command
	Private Sub onvifmediagetprofile2callback(ByVal sender As Object, ByVal e As OnvifProfileT.GetProfilesCompletedEventArgs)

		Dim onvifmedia2 As OnvifProfileT.Media2Binding = sender
		RemoveHandler onvifmedia2.GetProfilesCompleted, AddressOf onvifmediagetprofile2callback
		onvifmedia2.Dispose()

		Dim success As Boolean = True
		Dim parameters As cAsyncPTZParams
		If e IsNot Nothing Then
			parameters = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		Else
			parameters = Nothing
			success = False
		End If

		If success Then
			If e.Cancelled OrElse e.Error IsNot Nothing Then success = False
		End If

		Dim profiles As OnvifProfileT.MediaProfile()
		If success Then
			Try
				profiles = e.Result
			Catch ex As Exception
				success = False
			End Try
		End If
		' Only the first returned profile is used, and GetProfiles is filtered by profiletoken. An
		' empty list, or a profile without a PTZ configuration, counts as failure.
		If profiles Is Nothing OrElse UBound(profiles) = -1 Then success = False
		If success Then
			If profiles(0).Configurations Is Nothing OrElse profiles(0).Configurations.PTZ Is Nothing Then success = False
		End If
		If success Then

			' record ptz configuration
			ptzconfigurationtoken = profiles(0).Configurations.PTZ.token
			ptzdefaultcontinuouspantiltvelocityspace = profiles(0).Configurations.PTZ.DefaultContinuousPanTiltVelocitySpace
			ptzdefaultcontinuouszoomvelocityspace = profiles(0).Configurations.PTZ.DefaultContinuousZoomVelocitySpace

			' record ptz time-out
			ptzdefaulttimeout = profiles(0).Configurations.PTZ.DefaultPTZTimeout
			ptzdefaulttimeoutseconds = parseiso8601duration(ptzdefaulttimeout)

			' record video source token for focus control
			If profiles(0).Configurations.VideoSource IsNot Nothing Then videosourcetoken = profiles(0).Configurations.VideoSource.SourceToken

			' this will indicate whether timeout is going to be effective as the media service may not support it altogether, or limit values
			ptztimeoutsupported = ptzdefaulttimeoutseconds > -1

			' first do ptz configuration options command to record the timeout range (which will also actually initialize the remaining variables and imply that the driver was succesfully initialized)
			sendgetconfigurationoptionscommand()

		End If

	End Sub

	' calls the onvif get ptz configuration options command asynchronously with specified timeout
	Private Sub onvifptzgetconfigurationoptions(ByVal state As Object)

		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifptz As OnvifProfileS.PTZBinding = parameters.onvifptz
		AddHandler onvifptz.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback
		Try
			onvifptz.GetConfigurationOptionsAsync(ptzconfigurationtoken, parameters)
		Catch ex As Exception
			onvifptzgetconfigurationoptionscallback(onvifptz, Nothing)
			Exit Sub
		End Try

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif get ptz configuration options command
	Private Sub onvifptzgetconfigurationoptionscallback(ByVal sender As Object, ByVal e As OnvifProfileS.GetConfigurationOptionsCompletedEventArgs)

		Dim ptz As OnvifProfileS.PTZBinding = sender
		RemoveHandler ptz.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback
		ptz.Dispose()

		Dim success As Boolean = True
		Dim parameters As cAsyncPTZParams
		If e IsNot Nothing Then
			parameters = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		Else
			parameters = Nothing
			success = False
		End If

		If success Then
			If e.Cancelled OrElse e.Error IsNot Nothing Then success = False
		End If

		Dim options As OnvifProfileS.PTZConfigurationOptions
		If success Then
			Try
				options = e.Result
			Catch ex As Exception
				success = False
			End Try
		End If
		If options Is Nothing Then success = False
		If success Then

			' record ptz timeout limits
			If options.PTZTimeout IsNot Nothing Then

				ptztimeoutmin = options.PTZTimeout.Min
				ptztimeoutmax = options.PTZTimeout.Max
				ptztimeoutminseconds = parseiso8601duration(ptztimeoutmin)
				ptztimeoutmaxseconds = parseiso8601duration(ptztimeoutmax)

			Else

				ptztimeoutminseconds = -1
				ptztimeoutmaxseconds = -1

			End If

			' if ptz default timeout was supported, but either minimum or maximum time-outs are invalid, then disable time-out support; if time-out values exist for some reason then keep those values to prevent exceptions for invalid limits
			' if ptz default timeout was not supported, allow time-out, ptz tracking will only use it if explicitly set to non-zero value
			If ptztimeoutsupported Then
				' A usable default timeout with an unreadable range turns timeout support off. The
				' limits are then widened to 0 and Integer.MaxValue, so later comparisons never
				' use -1.
				If ptztimeoutminseconds = -1 OrElse ptztimeoutmaxseconds = -1 Then ptztimeoutsupported = False
			End If
			If ptztimeoutminseconds = -1 Then ptztimeoutminseconds = 0
			If ptztimeoutmaxseconds = -1 Then ptztimeoutmaxseconds = Integer.MaxValue ' might not be exactly onvif specification, but assume it allows for unlimited time-out at the long time run

			' record vector spaces
			ptzdefaultgenericpantiltspeedspace = ""
			ptzdefaultgenericzoomspeedspace = ""
			ptzrelativefovpantilttranslationspace = ""
			ptzrelativegenericzoomtranslationspace = ""
			' All four spaces were reset to empty above, so a space missing from this response
			' does not keep a value from an earlier one. An empty FOV space disables the ONVIF
			' area zoom path.
			If options.Spaces IsNot Nothing Then

				If options.Spaces.PanTiltSpeedSpace IsNot Nothing Then
					For j As Integer = 0 To UBound(options.Spaces.PanTiltSpeedSpace)
						' Only the URI ending is matched, ignoring case and trailing slashes, and
						' the first match wins, e.g. ".../PanTiltSpaces/GenericSpeedSpace/"
						' matches.
						If options.Spaces.PanTiltSpeedSpace(j).URI IsNot Nothing AndAlso options.Spaces.PanTiltSpeedSpace(j).URI.TrimEnd("/"c).EndsWith("/genericspeedspace", StringComparison.OrdinalIgnoreCase) Then
							ptzdefaultgenericpantiltspeedspace = options.Spaces.PanTiltSpeedSpace(j).URI
							Exit For
						End If
					Next
				End If

				If options.Spaces.ZoomSpeedSpace IsNot Nothing Then
					For j As Integer = 0 To UBound(options.Spaces.ZoomSpeedSpace)
						If options.Spaces.ZoomSpeedSpace(j).URI IsNot Nothing AndAlso options.Spaces.ZoomSpeedSpace(j).URI.TrimEnd("/"c).EndsWith("/zoomgenericspeedspace", StringComparison.OrdinalIgnoreCase) Then
							ptzdefaultgenericzoomspeedspace = options.Spaces.ZoomSpeedSpace(j).URI
							Exit For
						End If
					Next
				End If

				If options.Spaces.RelativePanTiltTranslationSpace IsNot Nothing Then
					For j As Integer = 0 To UBound(options.Spaces.RelativePanTiltTranslationSpace)
						If options.Spaces.RelativePanTiltTranslationSpace(j).URI IsNot Nothing AndAlso options.Spaces.RelativePanTiltTranslationSpace(j).URI.TrimEnd("/"c).EndsWith("/translationspacefov", StringComparison.OrdinalIgnoreCase) Then
							ptzrelativefovpantilttranslationspace = options.Spaces.RelativePanTiltTranslationSpace(j).URI
							Exit For
						End If
					Next
				End If

				If options.Spaces.RelativeZoomTranslationSpace IsNot Nothing Then
					For j As Integer = 0 To UBound(options.Spaces.RelativeZoomTranslationSpace)
						If options.Spaces.RelativeZoomTranslationSpace(j).URI IsNot Nothing AndAlso options.Spaces.RelativeZoomTranslationSpace(j).URI.TrimEnd("/"c).EndsWith("/translationgenericspace", StringComparison.OrdinalIgnoreCase) Then
							ptzrelativegenericzoomtranslationspace = options.Spaces.RelativeZoomTranslationSpace(j).URI
							Exit For
						End If
					Next
				End If

			End If

			' initialize ptz timeout to be used
			If ptztimeoutsupported Then
				' The fixed PTZTIMEOUT of 300 seconds is clamped into the camera's range and
				' written as an ISO 8601 duration, e.g. a maximum of 60 gives "PT60S". Without
				' timeout support the value stays Nothing.
				If PTZTIMEOUT < ptztimeoutminseconds Then
					ptzrealtimeout = "PT" & cConvert.ToString(ptztimeoutminseconds) & "S"
				ElseIf PTZTIMEOUT > ptztimeoutmaxseconds Then
					ptzrealtimeout = "PT" & cConvert.ToString(ptztimeoutmaxseconds) & "S"
				Else
					ptzrealtimeout = "PT" & cConvert.ToString(PTZTIMEOUT) & "S"
				End If
			Else
				ptzrealtimeout = Nothing
			End If


			' stop the ptz timer as initialization is complete
			timerhandle.WaitOne()
			' ptztimer is tested under timerhandle because Close disposes it and sets it to
			' Nothing under the same handle. Stopping it here ends profile polling once
			' initialization has succeeded.
			If ptztimer IsNot Nothing Then ptztimer.Change(Timeout.Infinite, Timeout.Infinite)
			timerhandle.Set()

			Interlocked.Exchange(ptzinitialized, 1)

		End If

		' start the focus timer to confirm that the focus settings are as expected
		timerhandle.WaitOne()
		' This runs whether or not the options were read, so focus initialization never depends on
		' the PTZ options succeeding. The focus timer then polls every PTZPOLLINTERVAL until move
		' options arrive.
		If focustimer IsNot Nothing Then focustimer.Change(0, PTZPOLLINTERVAL)
		timerhandle.Set()

	End Sub

	' calls the onvif relative move command asynchronously with specified timeout
	' centers the field of view on the specified point
	Private Sub onvifptzrelativemove(ByVal state As Object)

		Dim cptzpos As New OnvifProfileS.PTZVector
		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifptz As OnvifProfileS.PTZBinding = parameters.onvifptz
		cptzpos.PanTilt = New OnvifProfileS.Vector2D
		cptzpos.PanTilt.space = ptzrelativefovpantilttranslationspace
		' centerx and centery use a 0 to 10000 scale with 5000 at the middle. "/" is
		' floating-point division here, so centerx 7500 gives x 0.5 and centerx 0 gives -1.
		cptzpos.PanTilt.x = (parameters.centerx - 5000) / 5000
		' The y term is inverted, so a point above the middle (centery below 5000) gives a
		' positive value, e.g. centery 2500 gives 0.5 and centery 10000 gives -1.
		cptzpos.PanTilt.y = (5000 - parameters.centery) / 5000
		cptzpos.Zoom = New OnvifProfileS.Vector1D
		cptzpos.Zoom.space = If(ptzrelativegenericzoomtranslationspace Is Nothing, "", ptzrelativegenericzoomtranslationspace)
		' Zoom is always 0 here, so zoomfactor only affects the hybrid paths. An empty zoom space
		' is sent when the camera reported none.
		cptzpos.Zoom.x = 0

		AddHandler onvifptz.RelativeMoveCompleted, AddressOf onvifptzrelativemovecallback
		Try
			onvifptz.RelativeMoveAsync(profiletoken, cptzpos, Nothing, parameters)
		Catch ex As Exception
			onvifptzrelativemovecallback(onvifptz, Nothing)
			Exit Sub
		End Try

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif relative move command
	' we do not cover over-flow cases for professional cameras that support relative move, as these would typically in fact support the feature
	Private Sub onvifptzrelativemovecallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

		Dim onvifptz As OnvifProfileS.PTZBinding = sender
		RemoveHandler onvifptz.RelativeMoveCompleted, AddressOf onvifptzrelativemovecallback
		onvifptz.Dispose()
		If e IsNot Nothing Then
			Dim parameters As cAsyncPTZParams = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		End If

	End Sub

	' calls the onvif get imaging options command asynchronously with specified timeout
	Private Sub onvifimagegetmoveoptions(ByVal state As Object)

		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifimage As OnvifProfileS.ImagingBinding = parameters.onvifimage
		AddHandler onvifimage.GetMoveOptionsCompleted, AddressOf onvifimagegetmoveoptionscallback
		Try
			onvifimage.GetMoveOptionsAsync(videosourcetoken, parameters)
		Catch ex As Exception
			onvifimagegetmoveoptionscallback(onvifimage, Nothing)
			Exit Sub
		End Try

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif get imaging options command
	Private Sub onvifimagegetmoveoptionscallback(ByVal sender As Object, ByVal e As OnvifProfileS.GetMoveOptionsCompletedEventArgs)

		Dim onvifimage As OnvifProfileS.ImagingBinding = CType(sender, OnvifProfileS.ImagingBinding)
		RemoveHandler onvifimage.GetMoveOptionsCompleted, AddressOf onvifimagegetmoveoptionscallback
		onvifimage.Dispose()

		Dim success As Boolean = True
		Dim parameters As cAsyncPTZParams
		If e IsNot Nothing Then
			parameters = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		Else
			success = False
		End If

		If success Then
			If e.Cancelled OrElse e.Error IsNot Nothing Then success = False
		End If

		Dim options As OnvifProfileS.MoveOptions20
		If success Then
			Try
				options = e.Result
			Catch ex As Exception
				success = False
			End Try
		End If
		If options Is Nothing Then success = False
		If success Then

			' get focus limits
			If options.Continuous IsNot Nothing AndAlso options.Continuous.Speed IsNot Nothing Then
				focusminspeed = options.Continuous.Speed.Min
				focusmaxspeed = options.Continuous.Speed.Max
				' A negative minimum or a non-positive maximum is replaced so the mapping in
				' onvifimagefocusmove keeps its sign. Missing speed options leave the defaults of
				' 0 and 1 in place.
				If focusminspeed < 0 Then focusminspeed = 0
				If focusmaxspeed <= 0 Then focusmaxspeed = 1
			End If

			' stop the focus timer as initialization is complete
			timerhandle.WaitOne()
			' Once move options arrive, focus polling stops and focus commands are accepted.
			If focustimer IsNot Nothing Then focustimer.Change(Timeout.Infinite, Timeout.Infinite)
			timerhandle.Set()

			Interlocked.Exchange(focusinitialized, 1)

		End If

	End Sub

	' calls the onvif focus move or focus stop command asynchronously with specified timeout
	Private Sub onvifimagefocusmove(ByVal state As Object)

		Dim focus As New OnvifProfileS.FocusMove
		Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
		Dim onvifimage As OnvifProfileS.ImagingBinding = parameters.onvifimage

		' A non-zero speed moves focus continuously. Zero sends Stop, which completes through a
		' different callback.
		If parameters.speedzoom <> 0 Then

			' focus move (no absolute function)
			focus.Continuous = New OnvifProfileS.ContinuousFocus
			If parameters.speedzoom > 0 Then
				' Speeds of 1 to 100 are mapped into the camera's range and the sign gives the
				' direction. With min 0.2 and max 1.0, speed 50 gives 0.6 and -50 gives -0.6.
				focus.Continuous.Speed = focusminspeed + (focusmaxspeed - focusminspeed) * parameters.speedzoom / 100
			Else
				focus.Continuous.Speed = -(focusminspeed + (focusmaxspeed - focusminspeed) * -parameters.speedzoom / 100)
			End If

			AddHandler onvifimage.MoveCompleted, AddressOf onvifimagemovecallback
			Try
				onvifimage.MoveAsync(videosourcetoken, focus, parameters)
			Catch ex As Exception
				onvifimagemovecallback(onvifimage, Nothing)
				Exit Sub
			End Try

		Else

			' focus stop
			AddHandler onvifimage.StopCompleted, AddressOf onvifimagestopcallback
			Try
				onvifimage.StopAsync(videosourcetoken, parameters)
			Catch ex As Exception
				onvifimagestopcallback(onvifimage, Nothing)
				Exit Sub
			End Try

		End If

		ThreadPool.RegisterWaitForSingleObject(parameters.waithandle, New WaitOrTimerCallback(AddressOf timeoutcallback), parameters, parameters.timeout, True)

	End Sub

	' callback for onvif focus move command (no absolute function)
	Private Sub onvifimagemovecallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

		Dim onvifimage As OnvifProfileS.ImagingBinding = sender
		RemoveHandler onvifimage.MoveCompleted, AddressOf onvifimagemovecallback
		onvifimage.Dispose()
		If e IsNot Nothing Then
			Dim parameters As cAsyncPTZParams = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		End If
		' Called on every path, including a failed start, so every focus command is matched by one
		' decrement.
		decrementfocuscommandcounter()

	End Sub

	' callback for onvif focus stop command
	Private Sub onvifimagestopcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

		Dim onvifimage As OnvifProfileS.ImagingBinding = sender
		RemoveHandler onvifimage.StopCompleted, AddressOf onvifimagestopcallback
		onvifimage.Dispose()
		If e IsNot Nothing Then
			Dim parameters As cAsyncPTZParams = e.UserState
			If parameters IsNot Nothing Then parameters.waithandle.Set()
		End If
		decrementfocuscommandcounter()

	End Sub

	' sets up the soap client
	' address: 0 for media, 1 for ptz, 2 for imaging, 3 for media2 (version t)
	Private Sub setupsoapclient(ByVal address As Integer, ByVal protocol As WebServicesClientProtocol, ByVal authtype As Integer)

		' An address value other than 0 to 3 leaves the Url unchanged.
		Select Case address
			Case 0 : protocol.Url = fullmediaaddress1
			Case 1 : protocol.Url = fullptzaddress
			Case 2 : protocol.Url = fullimageaddress
			Case 3 : protocol.Url = fullmediaaddress2
		End Select
		' allowpreauthenticate is shared with openurl, so only the first SOAP or HTTP request made
		' by this object goes without preauthentication.
		protocol.PreAuthenticate = allowpreauthenticate
		protocol.Proxy = Nothing
		protocol.Timeout = 10000 ' soap seems to ignore this setting on runtime version 4.0
		allowpreauthenticate = True ' once authentication has failed once, assume that it will fail in the future
		' Both a username and a password are required here, whereas the hybrid NetworkCredential
		' in New is created when either one is present.
		If username <> "" AndAlso password <> "" Then authenticateprotocol(protocol, username, password, authtype)

	End Sub

	Private Sub authenticateprotocol(ByVal protocol As WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)

		Dim authtoken As UsernameToken
		Select Case type
			Case 1 ' plain-text
				authtoken = New UsernameToken(username, password, PasswordOption.SendPlainText)
			Case 2 ' digest
				authtoken = New UsernameToken(username, password, PasswordOption.SendHashed)
			' Any other auth type adds no WS-Security policy and leaves Credentials unset.
			Case Else
				Exit Sub
		End Select
		Dim authassertion As cSecurityAssertion = New cSecurityAssertion(authtoken)
		Dim policy As New Policy
		policy.Assertions.Add(New cAddressingAssertion)
		protocol.Credentials = New NetworkCredential(username, password)
		policy.Assertions.Add(authassertion) ' removing addressing does not seem to fix deadlock with sagent services under .net 4.0 runtime, but seems to increase CPU a lot
		protocol.SetPolicy(policy)

	End Sub

#End Region

#Region " Auxiliary private functions "

	' constructs a preset name with id
	Private Function getpresetnameforid1(ByVal id As Integer) As String

		Return PRESETPREFIX1 & cConvert.ToString(id)

	End Function

	' constructs a preset name with id used after doubling preset id space
	Private Function getpresetnameforid2(ByVal id As Integer) As String

		Return PRESETPREFIX2 & cConvert.ToString(id)

	End Function

	' gets preset token from specified preset id
	' attempts to locate preset in preset dictionary name both with the new and old prefixes and returns empty string if it does not exist, or returns matching token otherwise
	Private Function getpresettokenforid(ByVal id As Integer) As String

		' The lookup tries the newer prefix first and then the older one, e.g. id 7 tries
		' "ATEASPR7" and then "ATEASPRESET7". Presets are only ever created under the newer
		' prefix.
		Dim name1 As String = getpresetnameforid2(id)
		Dim preset As cDevicePreset = Nothing
		presethandle.WaitOne()
		If presetdictionary.TryGetValue(name1, preset) Then

			getpresettokenforid = preset.token

		Else

			Dim name2 As String = getpresetnameforid1(id)
			If presetdictionary.TryGetValue(name2, preset) Then

				getpresettokenforid = preset.token

			Else

				' if the preset does not exist, return empty string
				getpresettokenforid = ""

			End If

		End If
		presethandle.Set()

	End Function

#End Region

#Region " Timer Callback Functions "

	' update timer callback to update preset list
	Private Sub presettimercallback(ByVal state As Object)

		sendgetpresetscommand()

	End Sub

	' update timer callback to retrieve profile info on first driver invocation
	Private Sub ptztimercallback(ByVal state As Object)

		' this indicates incomplete initialization, so send profile request
		sendgetprofilecommand()

	End Sub

	' update timer callback to check focus options for the camera and fix them if necessary
	Private Sub focustimercallback(ByVal state As Object)

		sendgetoptionscommand()

	End Sub

	' timeout callback
	Private Sub timeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

		' When timedout is False, the completion callback has already set the handle and nothing
		' remains to do.
		If timedout Then
			Dim parameters As cAsyncPTZParams = CType(state, cAsyncPTZParams)
			If parameters.onvifmedia IsNot Nothing Then
				Try
					' The same parameters object was passed as the user state of the async call,
					' so this cancels only that call.
					parameters.onvifmedia.CancelAsync(parameters)
				Catch ex As Exception
				End Try
			End If
			If parameters.onvifmedia2 IsNot Nothing Then
				Try
					parameters.onvifmedia2.CancelAsync(parameters)
				Catch ex As Exception
				End Try
			End If
			If parameters.onvifptz IsNot Nothing Then
				Try
					parameters.onvifptz.CancelAsync(parameters)
				Catch ex As Exception
				End Try
			End If
			If parameters.onvifimage IsNot Nothing Then
				Try
					parameters.onvifimage.CancelAsync(parameters)
				Catch ex As Exception
				End Try
			End If
		End If

	End Sub

#End Region

#Region " Hybrid Mode Functions "

	' sends the area zoom command for hybrid mode samsung cameras, three different variants may apply
	Private Sub hybridsendareazoomcommandsamsung(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)

		' The zoom rectangle is centred on the point in the same units as centerx, and CInt rounds
		' halves to even. For example, centre 5000 and width 1001 give X1 4500 and X2 5501.
		Dim sx1 As Integer = centerx - CInt(relativewidth / 2)
		Dim sx2 As Integer = sx1 + relativewidth
		Dim sy1 As Integer = centery - CInt(relativeheight / 2)
		Dim sy2 As Integer = sy1 + relativeheight

		' the page to issue - most newer units should support this
		' note that for multi-channel devices, port has to be provided as Channel under query string, ie Http://host/stw-cgi/ptzcontrol.cgi?msubmenu=areazoom&action=control&Channel=2&X1=497&Y1=350&X2=500&Y2=354&Type=ZoomIn
		Dim page As String = "/stw-cgi/ptzcontrol.cgi?msubmenu=areazoom&action=control&"
		' Channel is added only for a positive hybridport, so single-channel devices get no
		' Channel parameter.
		If hybridport > 0 Then page &= "Channel=" & cConvert.ToString(hybridport) & "&"
		page &= "Type=ZoomIn&"
		page &= "X1=" & cConvert.ToString(sx1) & "&Y1=" & cConvert.ToString(sy1) & "&X2=" & cConvert.ToString(sx2) & "&Y2=" & cConvert.ToString(sy2)

		' create parameters object and send the command
		Dim parameters As New CommandState
		parameters.timeout = ZEROTIMEOUT
		openurl(page, parameters)

	End Sub

	' sends the area zoom command for hybrid mode vivotek cameras
	Private Sub hybridsendareazoomcommandvivotek(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)

		' need to calculate actual center in pixels
		Dim cx As Integer = centerx / 10000 * nativewidth
		' Like cx, the position is scaled from 0 to 10000 into pixels and converted to Integer on
		' assignment, e.g. centery 2500 with a native height of 1080 gives 270.
		Dim cy As Integer = centery / 10000 * nativeheight

		' This is the first of three legs: read the current zoom ratio, centre on the point, then
		' set the ratio multiplied by zoomfactor. intlist carries cx, cy, width and height in that
		' order, and the second leg reads them back by index.
		Dim page As String = "/cgi-bin/camctrl/camctrl.cgi?" & "getratio"
		Dim parameters As New CommandState
		parameters.timeout = ZEROTIMEOUT
		' readresponse makes the first response line land in responsetext before the next leg
		' runs.
		parameters.readresponse = True
		parameters.nextcommand = AddressOf hybridsendareazoomcommandvivoteknext
		parameters.intlist = New List(Of Integer)
		parameters.intlist.Add(cx)
		parameters.intlist.Add(cy)
		parameters.intlist.Add(nativewidth)
		parameters.intlist.Add(nativeheight)
		parameters.floatlist = New List(Of Single)
		parameters.floatlist.Add(zoomfactor)
		openurl(page, parameters)

	End Sub

	' sends the area zoom command for hybrid mode vivotek cameras; second leg, zoom
	Private Sub hybridsendareazoomcommandvivoteknext(ByVal ptzstate As CommandState)

		' process the response to get the zoom ratio
		' the response is expected in plain text in the form zoom=value and not in xml
		Dim tokens() As String = ptzstate.responsetext.Split("="c)
		' Only a first line of the form zoom=value is accepted. Any other reply ends the chain
		' without centering.
		If tokens.Length >= 2 AndAlso tokens(0).Trim.ToLowerInvariant = "zoom" Then

			Dim value As Single
			' A ratio outside 1 to 100000 also ends the chain. An accepted ratio is multiplied by
			' zoomfactor, e.g. ratio 2 and zoomfactor 1.5 give 3, which the last leg rounds to
			' four decimals.
			If Single.TryParse(tokens(1), Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, cConvert.formatinfo, value) Then

				' decode value
				If value >= 1 AndAlso value <= 100000 Then

					' factor in the new required zoom to get true ratio
					Dim zoomnew As Single = value * ptzstate.floatlist(0)

					' get state values
					Dim cxinternal As Integer = ptzstate.intlist(0)
					Dim cyinternal As Integer = ptzstate.intlist(1)
					Dim nativewidthinternal As Integer = ptzstate.intlist(2)
					Dim nativeheightinternal As Integer = ptzstate.intlist(3)

					' build video size
					Dim videosize As String = cConvert.ToString(nativewidthinternal) & "x" & cConvert.ToString(nativeheightinternal)

					' issue command to center the device on the point, the command respond sync always and the stretch is necessary to reset to normal aspect ratio for full screen view
					Dim page As String = "/cgi-bin/camctrl/camctrl.cgi?" & "x=" & cConvert.ToString(cxinternal) & "&y=" & cConvert.ToString(cyinternal) & "&videosize=" & videosize & "&resolution=" & videosize & "&stretch=1"

					' we create new parameters object containing remaining zoom value and call the worker function
					Dim ptzstate2 As New CommandState
					ptzstate2.timeout = ZEROTIMEOUT
					' The centre request does not read its response, so the last leg starts as
					' soon as the connection completes.
					ptzstate2.nextcommand = AddressOf hybridsendareazoomcommandvivoteknextnext
					ptzstate2.floatlist = New List(Of Single)
					ptzstate2.floatlist.Add(zoomnew)
					openurl(page, ptzstate2)

				End If

			End If

		End If

	End Sub

	' sends the area zoom command for hybrid mode vivotek cameras; third leg, zoom
	Private Sub hybridsendareazoomcommandvivoteknextnext(ByVal ptzstate As CommandState)

		' issue final command to restore zoom ratio
		Dim page As String = "/cgi-bin/camctrl/camctrl.cgi?" & "setratio=" & cConvert.ToString(Math.Round(ptzstate.floatlist(0), 4))
		Dim ptzstate2 As New CommandState
		ptzstate2.timeout = ZEROTIMEOUT
		openurl(page, ptzstate2)

	End Sub

	' this is a more generic worker function that returns the raw http response as is
	Private Sub openurl(ByVal page As String, ByVal ptzstate As CommandState)

		Dim pageurl As String = fulladdress & page
		Dim requestobject As Uri
		Try
			' A malformed URL, like a failure to create the request below, drops the command
			' silently, and no later leg runs.
			requestobject = New Uri(pageurl)
		Catch ex As UriFormatException
			Exit Sub
		End Try

		' create and fill the request object
		Dim httprequest As HttpWebRequest
		Try
			httprequest = WebRequest.Create(requestobject)
		Catch ex As Exception
			Exit Sub
		End Try
		httprequest.PreAuthenticate = allowpreauthenticate
		httprequest.KeepAlive = False
		' The same timeout drives the watchdog registered in openurlfreecore, which aborts the
		' request when it expires.
		httprequest.Timeout = ptzstate.timeout
		httprequest.Credentials = netcred
		httprequest.Headers.Add("Cache-Control", "no-cache") ' this is necessary for all devices, some of them will return fast even for commands with movement, the no cache will insure that the device sends an actual response on the zero-speed command to cease the movement
		If proxy IsNot Nothing Then
			httprequest.Proxy = proxy
		Else
			httprequest.Proxy = Nothing
		End If
		allowpreauthenticate = True ' if the user credentials since even this initial preauthentication approach seems to be failing
		' The limit applies to the ServicePoint for this host, which every request to that host
		' shares.
		If httprequest.ServicePoint.ConnectionLimit <> 1000 Then httprequest.ServicePoint.ConnectionLimit = 1000 ' modify connection limit for this service point only if it was not modified before

		' record the request object in the parameters
		ptzstate.request = httprequest

		' create the work item and process it by the worker thread
		ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, ptzstate)

	End Sub

	' worker function that initiates the send command operation
	Private Sub openurlfreecore(ByVal state As Object)

		Dim ptzstate As CommandState = state

		' begin retrieving the response
		Dim httprequest As HttpWebRequest = ptzstate.request
		Dim async As IAsyncResult = Nothing
		Try
			async = httprequest.BeginGetResponse(AddressOf freeresponsecallback, ptzstate)
		Catch ex As WebException
			' An error that carries a response has that response closed here so the connection is
			' released.
			If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
			Exit Sub
		Catch ex As Exception
			Exit Sub
		End Try

		' register the timeout callback to handle connection failures, a property on the request object itself rather than the async itself
		' prevents application from hanging forever on requests that don't handle at the tcp level
		ThreadPool.RegisterWaitForSingleObject(async.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf nativetimeoutcallback), httprequest, httprequest.Timeout, True)

	End Sub

	' callback for the beginning of webresponse, can time out
	Private Sub freeresponsecallback(ByVal ar As IAsyncResult)

		' get state object for reading the response out later on, and response object for immediate need
		Dim ptzstate As CommandState = ar.AsyncState
		Dim response As HttpWebResponse = Nothing
		Dim readasync As IAsyncResult
		Try
			response = ptzstate.request.EndGetResponse(ar)
		Catch ex As WebException
			If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
			Exit Sub
		Catch ex As Exception
			Exit Sub
		End Try

		' make sure ptzstate has access to response
		ptzstate.response = response

		' if this was a fire an forget command, then we can be done once connection completes
		If Not ptzstate.readresponse Then
			safeclosestate(ptzstate)
			' Fire-and-forget requests still chain to nextcommand, after the response has been
			' closed.
			If ptzstate.nextcommand IsNot Nothing Then ptzstate.nextcommand(ptzstate)
			Exit Sub
		End If

		' if we reach here, then response must be read
		Try
			ptzstate.responsestream = response.GetResponseStream() ' this is a stream at the http connection level, not a memory stream
		Catch ex As Exception
			safeclosestate(ptzstate)
			Exit Sub
		End Try

		Try
			readasync = ptzstate.responsestream.BeginRead(ptzstate.responsedata, 0, ptzstate.responsedata.Length, New AsyncCallback(AddressOf responsereadcallback), ptzstate)
		Catch ex As Exception
			safeclosestate(ptzstate)
			Exit Sub
		End Try

		' A read that does not finish within the timeout has its stream and response closed
		' through readtimeoutcallback.
		ThreadPool.RegisterWaitForSingleObject(readasync.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf readtimeoutcallback), ptzstate, ptzstate.timeout, True)

	End Sub

	' callback for the end of webresponse read, can time out
	' all watchdog options have expired for this connection by the time we reach here
	Private Sub responsereadcallback(ByVal ar As IAsyncResult)

		' conclude reading the data and check the length
		Dim ptzstate As CommandState = ar.AsyncState
		Dim length As Integer
		Try
			length = ptzstate.responsestream.EndRead(ar)
		Catch ex As Exception
		End Try
		' length stays 0 when EndRead throws, so a read error ends the command just like end of
		' stream, and nextcommand is not called.
		If length = 0 Then

			' if the read has reached there zero length point, we are done with the command
			' if the read has never reached the first line break we discard all the data received so far
			safeclosestate(ptzstate)
			Exit Sub

		End If
		' Each read takes up to 200 bytes, which are decoded as ASCII and appended, so the first
		' line may span several reads.
		ptzstate.responsetext &= Encoding.ASCII.GetString(ptzstate.responsedata, 0, length)

		' see if the response is terminated by a line break, if it is, compare the response to the success constant, and invoke next call in chain
		Dim index As Integer = ptzstate.responsetext.IndexOf(vbCrLf)
		' Without a CRLF, reading continues until more than 100 characters have arrived. At that
		' point the command is abandoned and nextcommand is not called.
		If index = -1 Then

			' fail if the text is too long already in this implementation
			If ptzstate.responsetext.Length > 100 Then

				' if the response is not going to be matched or used, we do not at least continue even if there is promising data beyond the current length restriction
				' it is hoped that we reach the end of line when it matters, early on, and currently all limits will expire within the given command so it does not matter anyway
				safeclosestate(ptzstate)
				Exit Sub

			End If

			' if the end of first line is not found yet, and there is room in our buffer, continue reading the response
			Dim readasync As IAsyncResult
			Try
				readasync = ptzstate.responsestream.BeginRead(ptzstate.responsedata, 0, ptzstate.responsedata.Length, New AsyncCallback(AddressOf responsereadcallback), ptzstate)
			Catch ex As Exception
				safeclosestate(ptzstate)
				Exit Sub
			End Try
			ThreadPool.RegisterWaitForSingleObject(readasync.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf readtimeoutcallback), ptzstate, ptzstate.timeout, True)

		Else

			' if the end of the first line is reached, we get the preliminary response, close the response connection and exit the process
			' truncate response text since all text after the first line is irrelvant, save query response to state device
			ptzstate.responsetext = ptzstate.responsetext.Substring(0, index)
			' Only the text before the first CRLF is kept, and the connection is closed before
			' nextcommand runs.
			safeclosestate(ptzstate)
			If ptzstate.nextcommand IsNot Nothing Then ptzstate.nextcommand(ptzstate)

		End If

	End Sub

	' attempts to close a native web response
	Private Sub safecloseresponse(ByVal response As WebResponse)

		Try
			response.Close()
		Catch ex As Exception
		End Try

	End Sub

	' attempts to close a command state response stream and response
	' it is not necessary for us to close the request as well, since a request will only exist before a response is obtained
	Private Sub safeclosestate(ByVal ptzstate As CommandState)

		If ptzstate.responsestream IsNot Nothing Then
			Try
				ptzstate.responsestream.Close()
			Catch ex As Exception
			End Try
		End If
		Try
			ptzstate.response.Close()
		Catch ex As Exception
		End Try

	End Sub

	' time-out callback for reading of the web response
	Private Sub nativetimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

		If timedout Then
			Dim httprequest As HttpWebRequest = state
			If httprequest IsNot Nothing Then
				Try
					httprequest.Abort()
				Catch ex As Exception
				End Try
			End If
		End If

	End Sub

	' time-out callback for reading of the web response
	Private Sub readtimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

		If timedout Then safeclosestate(state)

	End Sub

	' helper class designed to hold data between multiple stages of web requests and response
	Private Class CommandState

		''' <summary>
		''' Carries one HTTP request through its stages. timeout serves both the request and the
		''' read wait, and nextcommand, if set, receives this object after a successful response.
		''' </summary>
		Public timeout As Integer
		Public readresponse As Boolean
		Public nextcommand As Action(Of CommandState)
		Public request As HttpWebRequest
		Public response As HttpWebResponse
		Public responsestream As IO.Stream
		''' <summary>
		''' A 200-byte buffer that is reused for every read of one request.
		''' </summary>
		Public responsedata(199) As Byte
		Public responsetext As String = ""
		Public intlist As List(Of Integer)
		Public floatlist As List(Of Single)

	End Class

#End Region

End Class
