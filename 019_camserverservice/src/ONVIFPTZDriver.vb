' Drives a PTZ camera over ONVIF SOAP services, with a few brand-specific HTTP CGI paths for area
' zoom. Each command builds a fresh binding client, queues a worker that starts the async SOAP
' call, and arms a thread-pool wait that cancels the call if its completion handler has not
' signalled within the command's timeout. Three timers run the setup chain: the profile call leads
' to the PTZ configuration options call, which sets ptzinitialized and then starts focus-option
' polling. The preset timer keeps presetdictionary in step with the device. Moves are ignored
' until the matching initialized flag is set, and preset saves until the first preset list has
' arrived.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports belnotec
Imports solrenor
Imports priraren
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens
Imports OnvifImaging
Imports OnvifMedia
Imports OnvifMedia2
Imports OnvifPTZ

Public Class ONVIFPTZDriver
  Inherits BasePTZDriver
  ''' <summary>
  ''' Watchdog waits in milliseconds. Stop commands (zero speed) and one-off calls such as presets,
  ''' profile and options get the longer ZEROTIMEOUT, so the cancel fires later for them.
  ''' </summary>
  Const NORMALTIMEOUT As Integer = 2000
  Const ZEROTIMEOUT As Integer = 5000
  ''' <summary>
  ''' Smallest gap, in the units of globaltimer's relative timestamps, allowed between two non-stop
  ''' continuous moves; closer moves are dropped in sendnextptzcommand.
  ''' </summary>
  Const TIMEFILTER As Long = 300000
  ''' <summary>
  ''' Device preset names are a prefix plus the numeric id. New presets are always named with
  ''' PRESETPREFIX2, and lookups also accept PRESETPREFIX1.
  ''' </summary>
  Const PRESETPREFIX1 As String = "ATEASPRESET"
  Const PRESETPREFIX2 As String = "ATEASPR"

  ''' <summary>
  ''' Poll periods in milliseconds: presets every 4 minutes, and the profile or focus setup calls
  ''' every 2 minutes until they succeed.
  ''' </summary>
  Const PRESETPOLLINTERVAL As Integer = 240000
  Const PTZPOLLINTERVAL As Integer = 120000
  ''' <summary>
  ''' Requested ONVIF PTZ timeout in seconds; it is clamped into the device's advertised range
  ''' before it is sent with continuous moves.
  ''' </summary>
  Const PTZTIMEOUT As Integer = 300

  ' Member Variables
  Dim ptzdeviceid As Short
  Dim certificatecallback As DeviceCertificateCallback
  Dim profiletoken As String
  Dim servicemediaaddress1 As String
  Dim servicemediaaddress2 As String
  Dim serviceptzaddress As String
  Dim serviceimageaddress As String
  Dim lastcommandstamp As Long
  Dim commandstamp As Long
  ''' <summary>
  ''' Maps device preset name to preset, rebuilt from GetPresets and updated after set and remove.
  ''' Every access holds presethandle.
  ''' </summary>
  Dim presetdictionary As New Dictionary(Of String, DevicePreset)
  ''' <summary>
  ''' Flags of 0 or 1, written with Interlocked.Exchange once the preset list, PTZ configuration or
  ''' focus options have loaded.
  ''' </summary>
  Dim presetsinitialized As Integer
  Dim ptzconfigurationtoken As String
  ''' <summary>
  ''' The *seconds fields hold parsed ISO 8601 durations, where -1 means the duration could not be
  ''' used.
  ''' </summary>
  Dim ptzdefaulttimeout As String
  Dim ptzdefaulttimeoutseconds As Integer
  Dim ptztimeoutmin As String
  Dim ptztimeoutmax As String
  Dim ptztimeoutminseconds As Integer
  Dim ptztimeoutmaxseconds As Integer
  Dim ptztimeoutsupported As Boolean
  ''' <summary>
  ''' Timeout string sent with every ContinuousMove, such as "PT300S", or Nothing when the device
  ''' advertises no usable timeout range.
  ''' </summary>
  Dim ptzrealtimeout As String
  Dim ptzinitialized As Integer
  ''' <summary>
  ''' Space URIs read from the profile and configuration options. An empty relative FOV space turns
  ''' the generic area-zoom path off.
  ''' </summary>
  Dim ptzdefaultcontinuouspantiltvelocityspace As String
  Dim ptzdefaultcontinuouszoomvelocityspace As String
  Dim ptzdefaultgenericpantiltspeedspace As String
  Dim ptzdefaultgenericzoomspeedspace As String
  Dim ptzrelativefovpantilttranslationspace As String
  Dim ptzrelativegenericzoomtranslationspace As String
  ''' <summary>
  ''' Used as a lock: its initial signalled state lets the first WaitOne pass, and each holder calls
  ''' Set when done.
  ''' </summary>
  Dim presethandle As New AutoResetEvent(True)
  ''' <summary>
  ''' Lock that keeps Close from disposing ptztimer and focustimer while a callback is changing
  ''' them.
  ''' </summary>
  Dim timerhandle As New AutoResetEvent(True)
  Dim presettimer As Timer
  Dim ptztimer As Timer
  Dim focustimer As Timer
  Dim fullmediaaddress1 As String
  Dim fullmediaaddress2 As String
  Dim fullptzaddress As String
  Dim fullimageaddress As String
  Dim onvifauthtype As Integer
  Dim onvifmediaservice As Integer
  ''' <summary>
  ''' Starts False, so the first request does not pre-authenticate. Every later SOAP client or HTTP
  ''' request does.
  ''' </summary>
  Dim allowpreauthenticate As Boolean
  Dim videosourcetoken As String = ""
  Dim focusinitialized As Integer
  ''' <summary>
  ''' Continuous focus speed range from the imaging move options. The 0 to 1 defaults apply until
  ''' the options load.
  ''' </summary>
  Dim focusminspeed As Single = 0.0
  Dim focusmaxspeed As Single = 1.0
  Dim fulladdress As String
  Dim netcred As NetworkCredential

  ''' <summary>
  ''' One device preset: the device's token together with the name it was stored under.
  ''' </summary>
  Private Class DevicePreset
    Public token As String
    Public name As String
  End Class

  ''' <summary>
  ''' State for one async request. Only one binding field is set, so timeoutcallback cancels just
  ''' that client. The same instance is passed as the call's user state, so completion handlers can
  ''' signal its waithandle.
  ''' </summary>
  Private Class AsyncPTZParams
    Public onvifmedia As OnvifMedia.MediaBinding
    Public onvifmedia2 As OnvifMedia2.Media2Binding
    Public onvifptz As OnvifPTZ.PTZBinding
    Public onvifimage As OnvifImaging.ImagingBinding
    Public timeout As Integer
    ''' <summary>
    ''' Set by the completion handler. If it is not set within timeout, timeoutcallback cancels the
    ''' call.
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

  ''' <summary>
  ''' Stores the service addresses and authentication settings and resolves full URLs through
  ''' getfulladdress. It then starts the preset and profile timers at once, while the focus timer
  ''' waits until PTZ setup has run.
  ''' </summary>
  Sub New(ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal continuouszoom As Boolean, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal token As String, ByVal dynamicmediaaddress1 As String, ByVal dynamicmediaaddress2 As String, ByVal dynamicptzaddress As String, ByVal dynamicimageaddress As String, ByVal authtype As Integer, ByVal mediaservice As Integer)
    MyBase.New(address, port, username, password, continuouszoom, usessl, True)
    ptzdeviceid = deviceid
    certificatecallback = callback
    profiletoken = token
    servicemediaaddress1 = dynamicmediaaddress1
    servicemediaaddress2 = dynamicmediaaddress2
    serviceptzaddress = dynamicptzaddress
    serviceimageaddress = dynamicimageaddress
    onvifauthtype = authtype
    onvifmediaservice = mediaservice
    fullmediaaddress1 = getfulladdress(servicemediaaddress1)
    fullmediaaddress2 = getfulladdress(servicemediaaddress2)
    fullptzaddress = getfulladdress(serviceptzaddress)
    fullimageaddress = getfulladdress(serviceimageaddress)
    ' Due time 0 runs both setup calls right away on the thread pool. The focus timer is created
    ' disabled and is started from onvifptzgetconfigurationoptionscallback.
    presettimer = New Timer(AddressOf presettimercallback, Nothing, 0, PRESETPOLLINTERVAL)
    ptztimer = New Timer(AddressOf ptztimercallback, Nothing, 0, PTZPOLLINTERVAL)
    focustimer = New Timer(AddressOf focustimercallback, Nothing, Timeout.Infinite, Timeout.Infinite)
    fulladdress = getfulladdress("")
    ' Credentials for the plain HTTP brand paths are built when either value is given. SOAP
    ' authentication in setupsoapclient needs both.
    If username <> "" Or password <> "" Then
      netcred = New NetworkCredential(username, password)
    End If
  End Sub

  ''' <summary>
  ''' Stops the timers. Holding timerhandle while ptztimer and focustimer are disposed and set to
  ''' Nothing makes the callbacks' ?.Change calls do nothing once Close has run.
  ''' </summary>
  Public Overrides Sub Close()
    presettimer.Change(Timeout.Infinite, Timeout.Infinite)
    presettimer.Dispose()
    timerhandle.WaitOne()
    ptztimer.Change(Timeout.Infinite, Timeout.Infinite)
    ptztimer.Dispose()
    ptztimer = Nothing
    focustimer.Change(Timeout.Infinite, Timeout.Infinite)
    focustimer.Dispose()
    focustimer = Nothing
    timerhandle.Set()
  End Sub

  ''' <summary>
  ''' Merges the pending pan-tilt and zoom requests into one ONVIF ContinuousMove and sends it
  ''' asynchronously. A zero speed on either axis counts as a stop: it gets the longer timeout and
  ''' skips the time filter. For example, pan 50 and tilt 0 becomes x 0.5 and y 0 in
  ''' onvifptzcontinuousmove.
  ''' </summary>
  Protected Overrides Sub sendnextptzcommand()
    ' Safety Checks
    If ptzinitialized = 0 Then Exit Sub
    ' Initialize variables
    Dim commandtimeout As Integer = NORMALTIMEOUT
    Dim ptzparams As New AsyncPTZParams
    ptzparams.command = "ptz"
    ' Construct PTZ Command
    Dim panpos As Integer
    Dim zoompos As Integer
    ' The type fields are cleared here, before the time check, so a move dropped by the filter is
    ' not read again from these fields.
    If Me.pantiltcommand.type > 0 Then
      ptzparams.pantilt = True
      ptzparams.speedpan = Me.pantiltcommand.value1
      ptzparams.speedtilt = Me.pantiltcommand.value2
      Me.pantiltcommand.type = 0
      panpos = 1
      If Me.pantiltcommand.value1 = 0 AndAlso Me.pantiltcommand.value2 = 0 Then
        commandtimeout = ZEROTIMEOUT
      End If
    End If
    If Me.zoomcommand.type > 0 Then
      ptzparams.zoom = True
      ptzparams.speedzoom = Me.zoomcommand.value1
      Me.zoomcommand.type = 0
      zoompos = 2
      If Me.zoomcommand.value1 = 0 Then
        commandtimeout = ZEROTIMEOUT
      End If
    End If
    ' Check time condition
    commandstamp = Me.globaltimer.GetRelativeTimeStamp
    ' Only moves are throttled. A stop always passes so the camera is never left moving because a
    ' stop came too soon after a move.
    If commandtimeout = NORMALTIMEOUT AndAlso commandstamp - Me.lastcommandstamp < TIMEFILTER Then Exit Sub
    ' Mark pending command
    Dim soapclient As New OnvifPTZ.PTZBinding(0, Nothing)
    setupsoapclient(1, soapclient, onvifauthtype)
    ptzparams.onvifptz = soapclient
    ptzparams.timeout = commandtimeout
    Me.lastcommandstamp = commandstamp
    ' The pending type records which axes are in flight: 1 for pan-tilt, 2 for zoom, 3 for both.
    ' continuewithptzcommands runs in the completion handler.
    Me.pendingptzcommand.type = panpos + zoompos
    ' Send command
    ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifptzcontinuousmove, ptzparams)
  End Sub

  ''' <summary>
  ''' Pan-tilt and zoom are both sent through sendnextptzcommand, so these per-axis hooks do
  ''' nothing.
  ''' </summary>
  Protected Overrides Sub sendnextpantiltcommand()
  End Sub

  Protected Overrides Sub sendnextzoomcommand()
  End Sub

  ''' <summary>
  ''' Mode 0 marks a first attempt, so a new name with no known token is sent with a Nothing token
  ''' and the device can create the preset.
  ''' </summary>
  Protected Overrides Sub sendsetpresetcommand(ByVal presetid As Integer)
    sendsetpresetcommand2(presetid, 0)
  End Sub

  ''' <summary>
  ''' Moves to a stored preset by token. Ids with no token in presetdictionary are ignored, for
  ''' example before the first preset poll has finished.
  ''' </summary>
  Protected Overrides Sub sendgotopresetcommand(ByVal presetid As Integer, ByVal speed As Integer)
    Dim soapclient As New OnvifPTZ.PTZBinding(0, Nothing)
    setupsoapclient(1, soapclient, onvifauthtype)
    Dim ptzparams As New AsyncPTZParams
    ptzparams.onvifptz = soapclient
    ptzparams.timeout = ZEROTIMEOUT
    ptzparams.command = "gotopreset"
    ptzparams.presetid = presetid
    ptzparams.presetspeed = speed
    ptzparams.presetname = getpresetnameforid2(presetid)
    ptzparams.presettoken = getpresettokenforid(presetid)
    If ptzparams.presettoken <> "" Then
      ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifptzgotopreset, ptzparams)
    End If
  End Sub

  ''' <summary>
  ''' Removes a preset by token. The dictionary entry is dropped only when the device reports
  ''' success.
  ''' </summary>
  Protected Overrides Sub senddeletepresetcommand(ByVal presetid As Integer)
    Dim soapclient As New OnvifPTZ.PTZBinding(0, Nothing)
    setupsoapclient(1, soapclient, onvifauthtype)
    Dim ptzparams As New AsyncPTZParams
    ptzparams.onvifptz = soapclient
    ptzparams.timeout = ZEROTIMEOUT
    ptzparams.command = "deletepreset"
    ptzparams.presetid = presetid
    ptzparams.presetname = getpresetnameforid2(presetid)
    ptzparams.presettoken = getpresettokenforid(presetid)
    If ptzparams.presettoken <> "" Then
      ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifptzremovepreset, ptzparams)
    End If
  End Sub

  Protected Overrides Sub sendautotrackingcommand(ByVal state As Boolean)

  End Sub

  Protected Overrides Sub sendpatrollingcommand(ByVal state As Boolean)
  End Sub

  ''' <summary>
  ''' Zooms into an image area. Two brands go through their own HTTP CGI commands. Others need a
  ''' relative FOV translation space from the configuration options, or nothing is sent.
  ''' </summary>
  Protected Overrides Sub sendareazoomcommand(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)
    'Overrides for camera brands that do not follow the common ONVIF relative FOV pan tilt translation space
    Select Case Me.hybridbrandid
      Case ATSBRANDIDs.ATSBRANDIDSAMSUNG
        hybridsendareazoomcommandsamsung(centerx, centery, zoomfactor, nativewidth, nativeheight, relativewidth, relativeheight)
        Exit Sub
      Case ATSBRANDIDs.ATSBRANDIDVIVOTEK
        hybridsendareazoomcommandvivotek(centerx, centery, zoomfactor, nativewidth, nativeheight, relativewidth, relativeheight)
        Exit Sub
    End Select

    If ptzrelativefovpantilttranslationspace <> "" Then
      Dim soapclient As New OnvifPTZ.PTZBinding(0, Nothing)
      setupsoapclient(1, soapclient, onvifauthtype)
      Dim ptzparams As New AsyncPTZParams
      ptzparams.onvifptz = soapclient
      ptzparams.timeout = ZEROTIMEOUT
      ptzparams.command = "relativemove"
      ptzparams.centerx = centerx
      ptzparams.centery = centery
      ptzparams.zoomfactor = zoomfactor
      ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifptzrelativemove, ptzparams)
    End If

  End Sub

  ''' <summary>
  ''' Focus is ignored until the imaging move options have loaded. Speed 0 means stop and gets the
  ''' longer wait.
  ''' </summary>
  Protected Overrides Sub sendfocuscommand(ByVal speed As Integer)
    If focusinitialized = 0 Then Exit Sub
    Dim soapclient As New OnvifImaging.ImagingBinding(0, Nothing)
    setupsoapclient(2, soapclient, onvifauthtype)
    Dim imageparams As New AsyncPTZParams
    imageparams.onvifimage = soapclient
    imageparams.timeout = If(speed = 0, ZEROTIMEOUT, NORMALTIMEOUT)
    imageparams.command = "focus"
    imageparams.speedzoom = speed
    ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifimagefocusmove, imageparams)
  End Sub

  ''' <summary>
  ''' Saves a preset under the PRESETPREFIX2 name. It reuses the token of an existing preset with
  ''' that name or the older prefix, so the device overwrites it rather than adding another.
  ''' </summary>
  Private Sub sendsetpresetcommand2(ByVal presetid As Integer, ByVal mode As Integer)
    If presetsinitialized = 0 Then Exit Sub
    Dim soapclient As New OnvifPTZ.PTZBinding(0, Nothing)
    setupsoapclient(1, soapclient, onvifauthtype)
    Dim ptzparams As New AsyncPTZParams
    ptzparams.onvifptz = soapclient
    ptzparams.timeout = ZEROTIMEOUT
    ptzparams.command = "setpreset"
    ptzparams.presetid = presetid
    ptzparams.presetname = getpresetnameforid2(presetid)
    ptzparams.presettoken = getpresettokenforid(presetid)
    ' In mode 1 (the retry from onvifptzsetpresetcallback) a missing token stays an empty string
    ' instead of Nothing. The retry check needs Nothing, so there is at most one retry.
    If ptzparams.presettoken = "" AndAlso mode = 0 Then ptzparams.presettoken = Nothing
    ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifptzsetpreset, ptzparams)
  End Sub

  ''' <summary>
  ''' Queued by presettimer every PRESETPOLLINTERVAL. A success replaces the whole dictionary.
  ''' </summary>
  Private Sub sendgetpresetscommand()
    Dim soapclient As New OnvifPTZ.PTZBinding(0, Nothing)
    setupsoapclient(1, soapclient, onvifauthtype)
    Dim ptzparams As New AsyncPTZParams
    ptzparams.onvifptz = soapclient
    ptzparams.timeout = ZEROTIMEOUT
    ptzparams.command = "getpresets"
    ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifptzgetpresets, ptzparams)
  End Sub

  ''' <summary>
  ''' onvifmediaservice chooses between the Media (address slot 0) and Media2 (slot 3) services.
  ''' Both lead to the configuration options call when a PTZ configuration is found.
  ''' </summary>
  Private Sub sendgetprofilecommand()
    Dim ptzparams As New AsyncPTZParams
    If onvifmediaservice = 0 Then
      Dim soapclient As New OnvifMedia.MediaBinding(0, Nothing)
      setupsoapclient(0, soapclient, onvifauthtype)
      ptzparams.onvifmedia = soapclient
      ptzparams.timeout = ZEROTIMEOUT
      ptzparams.command = "getprofile"
      ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifmediagetprofile, ptzparams)
    Else
      Dim soapclient As New OnvifMedia2.Media2Binding(0, Nothing)
      setupsoapclient(3, soapclient, onvifauthtype)
      ptzparams.onvifmedia2 = soapclient
      ptzparams.timeout = ZEROTIMEOUT
      ptzparams.command = "getprofile"
      ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifmediagetprofile2, ptzparams)
    End If
  End Sub

  Private Sub sendgetconfigurationoptionscommand()
    Dim soapclient As New OnvifPTZ.PTZBinding(0, Nothing)
    setupsoapclient(1, soapclient, onvifauthtype)
    Dim ptzparams As New AsyncPTZParams
    ptzparams.onvifptz = soapclient
    ptzparams.timeout = ZEROTIMEOUT
    ptzparams.command = "getconfigurationoptions"
    ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifptzgetconfigurationoptions, ptzparams)
  End Sub

  Private Sub sendgetoptionscommand()
    Dim soapclient As New OnvifImaging.ImagingBinding(0, Nothing)
    setupsoapclient(2, soapclient, onvifauthtype)
    Dim imageparams As New AsyncPTZParams
    imageparams.onvifimage = soapclient
    imageparams.timeout = ZEROTIMEOUT
    imageparams.command = "getmoveoptions"
    ThreadPool.UnsafeQueueUserWorkItem(AddressOf onvifimagegetmoveoptions, imageparams)
  End Sub

  ''' <summary>
  ''' Converts percent speeds to ONVIF vectors by dividing by 100, so 50 becomes 0.5, in the
  ''' profile's default continuous velocity spaces. Only the axes marked in params are included, so
  ''' the other axis is left out of the request.
  ''' </summary>
  Private Sub onvifptzcontinuousmove(ByVal state As Object)
    Dim velocity As New OnvifPTZ.PTZSpeed
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifPTZ.PTZBinding = params.onvifptz
    If params.pantilt = True Then
      velocity.PanTilt = New OnvifPTZ.Vector2D
      velocity.PanTilt.space = ptzdefaultcontinuouspantiltvelocityspace
      velocity.PanTilt.x = params.speedpan / 100.0F
      velocity.PanTilt.y = params.speedtilt / 100.0F
    End If
    If params.zoom = True Then
      velocity.Zoom = New OnvifPTZ.Vector1D
      velocity.Zoom.space = ptzdefaultcontinuouszoomvelocityspace
      velocity.Zoom.x = params.speedzoom / 100.0F
    End If
    ' The handler is added per client and removed in the callback, which also disposes the client,
    ' so each client serves exactly one call.
    AddHandler soapclient.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback
    Try
      ' The clamped timeout is passed; when it is Nothing the move uses the device's default PTZ timeout.
      soapclient.ContinuousMoveAsync(profiletoken, velocity, ptzrealtimeout, params)
    Catch ex As Exception
      ' If starting the call throws, the callback runs with Nothing so the client is still
      ' released and the command queue continues. No watchdog is armed in that case.
      onvifptzcontinuousmovecallback(soapclient, Nothing)
      Exit Sub
    End Try
    ' executeOnlyOnce True: the wait fires once, either when the callback sets waithandle or after
    ' params.timeout milliseconds, in which case the call is cancelled.
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  ''' <summary>
  ''' Shared completion for success, failure, cancel and a synchronous throw (e Is Nothing). Results
  ''' are not checked; it only releases the client and the watchdog, then lets the base class send
  ''' the next queued command.
  ''' </summary>
  Private Sub onvifptzcontinuousmovecallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Dim soapclient As OnvifPTZ.PTZBinding = sender
    RemoveHandler soapclient.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback
    soapclient.Dispose()
    If e IsNot Nothing Then
      Dim params As AsyncPTZParams = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    End If
    continuewithptzcommands()
  End Sub

  Private Sub onvifptzsetpreset(ByVal state As Object)
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifPTZ.PTZBinding = params.onvifptz
    AddHandler soapclient.SetPresetCompleted, AddressOf onvifptzsetpresetcallback
    Try
      soapclient.SetPresetAsync(profiletoken, params.presetname, params.presettoken, params)
    Catch ex As Exception
      onvifptzsetpresetcallback(soapclient, Nothing)
      Exit Sub
    End Try
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  ''' <summary>
  ''' On success, adds the returned token under the preset name if the name is new. A failed first
  ''' attempt that had no token is retried once in mode 1. An empty or unreadable token leaves the
  ''' dictionary unchanged.
  ''' </summary>
  Private Sub onvifptzsetpresetcallback(ByVal sender As Object, ByVal e As OnvifPTZ.SetPresetCompletedEventArgs)
    Dim soapclient As OnvifPTZ.PTZBinding = sender
    RemoveHandler soapclient.SetPresetCompleted, AddressOf onvifptzsetpresetcallback
    soapclient.Dispose()
    Dim ok As Boolean = True
    Dim params As AsyncPTZParams
    If e IsNot Nothing Then
      params = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    Else
      params = Nothing
      ok = False
    End If
    If ok Then
      If e.Cancelled OrElse e.Error IsNot Nothing Then
        ok = False
      End If
      If Not ok Then
        ' Only failures reach this check, and only first attempts carry a Nothing token, since
        ' mode 1 keeps an empty string.
        If params.presettoken Is Nothing Then
          sendsetpresetcommand2(params.presetid, 1)
        End If
      End If
    End If
    Dim presettoken As String = ""
    If ok Then
      Try
        presettoken = e.PresetToken
      Catch ex As Exception
        ok = False
      End Try
    End If
    ' Some completion args throw on PresetToken when the call failed; that case and an empty token
    ' both count as failure.
    If presettoken = "" Then ok = False
    If ok Then
      presethandle.WaitOne()
      ' An existing entry keeps its old token. The next GetPresets poll replaces the dictionary
      ' with the device's list anyway.
      If presetdictionary.ContainsKey(params.presetname) = False Then
        Dim preset As New DevicePreset With {.token = presettoken, .name = params.presetname}
        presetdictionary.Add(preset.name, preset)
      End If
      presethandle.Set()
    End If
  End Sub

  ''' <summary>
  ''' GotoPreset uses one speed for pan, tilt and zoom, given in the generic speed spaces from the
  ''' configuration options. For example, speed 80 becomes 0.8 on every axis.
  ''' </summary>
  Private Sub onvifptzgotopreset(ByVal state As Object)
    Dim velocity As New OnvifPTZ.PTZSpeed
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifPTZ.PTZBinding = params.onvifptz
    velocity.PanTilt = New OnvifPTZ.Vector2D
    velocity.PanTilt.space = ptzdefaultgenericpantiltspeedspace
    velocity.PanTilt.x = params.presetspeed / 100.0F
    velocity.PanTilt.y = velocity.PanTilt.x
    velocity.Zoom = New OnvifPTZ.Vector1D
    velocity.Zoom.space = ptzdefaultgenericzoomspeedspace
    velocity.Zoom.x = params.presetspeed / 100.0F
    AddHandler soapclient.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback
    Try
      soapclient.GotoPresetAsync(profiletoken, params.presettoken, velocity, params)
    Catch ex As Exception
      onvifptzgotopresetcallback(soapclient, Nothing)
      Exit Sub
    End Try
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  Private Sub onvifptzgotopresetcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Dim soapclient As OnvifPTZ.PTZBinding = sender
    RemoveHandler soapclient.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback
    soapclient.Dispose()
    If e IsNot Nothing Then
      Dim params As AsyncPTZParams = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    End If
  End Sub

  Private Sub onvifptzremovepreset(ByVal state As Object)
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifPTZ.PTZBinding = params.onvifptz
    AddHandler soapclient.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback
    Try
      soapclient.RemovePresetAsync(profiletoken, params.presettoken, params)
    Catch ex As Exception
      onvifptzremovepresetcallback(soapclient, Nothing)
      Exit Sub
    End Try
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  ''' <summary>
  ''' Removes the entry by name only when the call completed without error or cancel; otherwise the
  ''' dictionary keeps it.
  ''' </summary>
  Private Sub onvifptzremovepresetcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Dim soapclient As OnvifPTZ.PTZBinding = sender
    RemoveHandler soapclient.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback
    soapclient.Dispose()
    Dim params As AsyncPTZParams
    Dim ok As Boolean = True
    If e IsNot Nothing Then
      params = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    Else
      params = Nothing
      ok = False
    End If
    If ok Then
      If e.Cancelled OrElse e.Error IsNot Nothing Then
        ok = False
      End If
    End If
    If ok Then
      presethandle.WaitOne()
      presetdictionary.Remove(params.presetname)
      presethandle.Set()
    End If
  End Sub

  Private Sub onvifptzgetpresets(ByVal state As Object)
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifPTZ.PTZBinding = params.onvifptz
    AddHandler soapclient.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback
    Try
      soapclient.GetPresetsAsync(profiletoken, params)
    Catch ex As Exception
      onvifptzgetpresetscallback(soapclient, Nothing)
      Exit Sub
    End Try
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  ''' <summary>
  ''' Replaces presetdictionary with the device's list. A Nothing result becomes an empty array, so
  ''' an empty list clears all entries. Failures leave the old dictionary and presetsinitialized as
  ''' they were.
  ''' </summary>
  Private Sub onvifptzgetpresetscallback(ByVal sender As Object, ByVal e As OnvifPTZ.GetPresetsCompletedEventArgs)
    Dim soapclient As OnvifPTZ.PTZBinding = sender
    RemoveHandler soapclient.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback
    soapclient.Dispose()
    Dim ok As Boolean = True
    Dim params As AsyncPTZParams
    If e IsNot Nothing Then
      params = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    Else
      params = Nothing
      ok = False
    End If
    If ok Then
      If e.Cancelled OrElse e.Error IsNot Nothing Then
        ok = False
      End If
    End If
    Dim result As OnvifPTZ.PTZPreset() = Nothing
    If ok Then
      Try
        result = e.Result
      Catch ex As Exception
        ok = False
      End Try
    End If
    If ok Then
      If result Is Nothing Then
        ' ReDim to -1 gives a zero-length array, so the loop below runs no times.
        ReDim result(-1)
      End If
    End If
    If ok Then
      presethandle.WaitOne()
      ' Clear and rebuild happen under one hold of presethandle, so readers never see a
      ' half-filled dictionary.
      presetdictionary.Clear()
      For ctr As Integer = 0 To result.Length - 1
        Dim preset As New DevicePreset
        preset.token = result(ctr).token
        preset.name = result(ctr).Name
        If preset.name Is Nothing Then preset.name = ""
        ' A Nothing name is stored as "". For duplicate names the first preset in the device's
        ' order wins.
        If presetdictionary.ContainsKey(preset.name) = False Then
          presetdictionary.Add(preset.name, preset)
        End If
      Next
      presethandle.Set()
      ' From here on sendsetpresetcommand2 is allowed. Later polls still refresh the dictionary.
      Interlocked.Exchange(presetsinitialized, 1)
    End If
  End Sub

  Private Sub onvifmediagetprofile(ByVal state As Object)
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifMedia.MediaBinding = params.onvifmedia
    AddHandler soapclient.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
    Try
      soapclient.GetProfileAsync(profiletoken, params)
    Catch ex As Exception
      onvifmediagetprofilecallback(soapclient, Nothing)
      Exit Sub
    End Try
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  Private Sub onvifmediagetprofile2(ByVal state As Object)
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifMedia2.Media2Binding = params.onvifmedia2
    AddHandler soapclient.GetProfilesCompleted, AddressOf onvifmediagetprofile2callback
    Try
      ' Media2 GetProfiles is filtered to the configured profile token with type "All", so the
      ' callback can read the first profile's PTZ and video source configurations.
      soapclient.GetProfilesAsync(profiletoken, {"All"}, params)
    Catch ex As Exception
      onvifmediagetprofile2callback(soapclient, Nothing)
      Exit Sub
    End Try
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  ''' <summary>
  ''' Reads the PTZ configuration token, default continuous velocity spaces and default timeout from
  ''' the profile, then chains the configuration options request. If the profile has no PTZ
  ''' configuration, nothing follows and ptztimer retries later.
  ''' </summary>
  Private Sub onvifmediagetprofilecallback(ByVal sender As Object, ByVal e As OnvifMedia.GetProfileCompletedEventArgs)
    Dim soapclient As OnvifMedia.MediaBinding = sender
    RemoveHandler soapclient.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
    soapclient.Dispose()
    Dim ok As Boolean = True
    Dim params As AsyncPTZParams
    If e IsNot Nothing Then
      params = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    Else
      params = Nothing
      ok = False
    End If
    If ok Then
      If e.Cancelled OrElse e.Error IsNot Nothing Then
        ok = False
      End If
    End If
    Dim result As OnvifMedia.Profile = Nothing
    If ok Then
      Try
        result = e.Result
      Catch ex As Exception
        ok = False
      End Try
    End If
    ' Checked apart from ok, so the PTZConfiguration access below is never reached with a Nothing
    ' profile.
    If result Is Nothing Then
      ok = False
    End If
    If ok AndAlso result.PTZConfiguration IsNot Nothing Then
      ptzconfigurationtoken = result.PTZConfiguration.token
      ptzdefaultcontinuouspantiltvelocityspace = result.PTZConfiguration.DefaultContinuousPanTiltVelocitySpace
      ptzdefaultcontinuouszoomvelocityspace = result.PTZConfiguration.DefaultContinuousZoomVelocitySpace
      ptzdefaulttimeout = result.PTZConfiguration.DefaultPTZTimeout
      ptzdefaulttimeoutseconds = parseiso8601duration(ptzdefaulttimeout)
      If result.VideoSourceConfiguration IsNot Nothing Then
        videosourcetoken = result.VideoSourceConfiguration.SourceToken
      End If
      ' Timeouts count as supported when the default duration parses (anything but -1). The
      ' options callback can still turn this off.
      ptztimeoutsupported = If(ptzdefaulttimeoutseconds > -1, True, False)
      sendgetconfigurationoptionscommand()
    End If
  End Sub

  ''' <summary>
  ''' Same as the Media handler, but reads the first profile returned. An empty array or a profile
  ''' without PTZ configuration stops the chain until the next poll.
  ''' </summary>
  Private Sub onvifmediagetprofile2callback(ByVal sender As Object, ByVal e As OnvifMedia2.GetProfilesCompletedEventArgs)
    Dim soapclient As OnvifMedia2.Media2Binding = sender
    RemoveHandler soapclient.GetProfilesCompleted, AddressOf onvifmediagetprofile2callback
    soapclient.Dispose()
    Dim ok As Boolean = True
    Dim params As AsyncPTZParams
    If e IsNot Nothing Then
      params = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    Else
      params = Nothing
      ok = False
    End If
    If ok Then
      If e.Cancelled OrElse e.Error IsNot Nothing Then
        ok = False
      End If
    End If
    Dim result As OnvifMedia2.MediaProfile() = Nothing
    If ok Then
      Try
        result = e.Result
      Catch ex As Exception
        ok = False
      End Try
    End If
    If result Is Nothing OrElse UBound(result) = -1 Then
      ok = False
    End If

    If ok Then
      If result(0).Configurations Is Nothing OrElse result(0).Configurations.PTZ Is Nothing Then
        ok = False
      End If
    End If

    If ok Then
      ptzconfigurationtoken = result(0).Configurations.PTZ.token
      ptzdefaultcontinuouspantiltvelocityspace = result(0).Configurations.PTZ.DefaultContinuousPanTiltVelocitySpace
      ptzdefaultcontinuouszoomvelocityspace = result(0).Configurations.PTZ.DefaultContinuousZoomVelocitySpace
      ptzdefaulttimeout = result(0).Configurations.PTZ.DefaultPTZTimeout
      ptzdefaulttimeoutseconds = parseiso8601duration(ptzdefaulttimeout)
      If result(0).Configurations.VideoSource IsNot Nothing Then
        videosourcetoken = result(0).Configurations.VideoSource.SourceToken
      End If
      ptztimeoutsupported = If(ptzdefaulttimeoutseconds > -1, True, False)
      sendgetconfigurationoptionscommand()
    End If
  End Sub

  Private Sub onvifptzgetconfigurationoptions(ByVal state As Object)
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifPTZ.PTZBinding = params.onvifptz
    AddHandler soapclient.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback
    Try
      soapclient.GetConfigurationOptionsAsync(ptzconfigurationtoken, params)
    Catch ex As Exception
      onvifptzgetconfigurationoptionscallback(soapclient, Nothing)
      Exit Sub
    End Try
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  ''' <summary>
  ''' Reads the timeout range and the generic speed and translation space URIs, then computes
  ''' ptzrealtimeout. On success it stops ptztimer and enables moves. In every case it then starts
  ''' focus-option polling.
  ''' </summary>
  Private Sub onvifptzgetconfigurationoptionscallback(ByVal sender As Object, ByVal e As OnvifPTZ.GetConfigurationOptionsCompletedEventArgs)
    Dim soapclient As OnvifPTZ.PTZBinding = sender
    RemoveHandler soapclient.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback
    soapclient.Dispose()
    Dim ok As Boolean = True
    Dim params As AsyncPTZParams
    If e IsNot Nothing Then
      params = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    Else
      params = Nothing
      ok = False
    End If
    If ok Then
      If e.Cancelled OrElse e.Error IsNot Nothing Then
        ok = False
      End If
    End If
    Dim result As OnvifPTZ.PTZConfigurationOptions = Nothing
    If ok Then
      Try
        result = e.Result
      Catch ex As Exception
        ok = False
      End Try
    End If
    If result Is Nothing Then
      ok = False
    End If
    If ok Then
      If result.PTZTimeout IsNot Nothing Then
        ptztimeoutmin = result.PTZTimeout.Min
        ptztimeoutmax = result.PTZTimeout.Max
        ptztimeoutminseconds = parseiso8601duration(ptztimeoutmin)
        ptztimeoutmaxseconds = parseiso8601duration(ptztimeoutmax)
      Else
        ptztimeoutminseconds = -1
        ptztimeoutmaxseconds = -1
      End If
      ' Support needs a parseable default timeout and both bounds. A missing or unparsed bound
      ' turns it off.
      If ptztimeoutsupported = True Then
        If ptztimeoutminseconds = -1 OrElse ptztimeoutmaxseconds = -1 Then
          ptztimeoutsupported = False
        End If
      End If
      ' These defaults make the clamp below open-ended, though with a bound missing
      ' ptztimeoutsupported is already False and the clamp is skipped.
      If ptztimeoutminseconds = -1 Then ptztimeoutminseconds = 0
      If ptztimeoutmaxseconds = -1 Then ptztimeoutmaxseconds = Integer.MaxValue
      ptzdefaultgenericpantiltspeedspace = ""
      ptzdefaultgenericzoomspeedspace = ""
      ptzrelativefovpantilttranslationspace = ""
      ptzrelativegenericzoomtranslationspace = ""
      If result.Spaces IsNot Nothing Then
        If result.Spaces.PanTiltSpeedSpace IsNot Nothing Then
          For ctr As Integer = 0 To UBound(result.Spaces.PanTiltSpeedSpace)
            ' The first URI that ends, ignoring case and any trailing slash, with the expected
            ' suffix is chosen. For example, ".../GenericSpeedSpace/" matches
            ' "/genericspeedspace". With no match the field stays "".
            If result.Spaces.PanTiltSpeedSpace(ctr).URI Is Nothing OrElse result.Spaces.PanTiltSpeedSpace(ctr).URI.TrimEnd("/"c).EndsWith("/genericspeedspace", StringComparison.OrdinalIgnoreCase) = False Then Continue For
            ptzdefaultgenericpantiltspeedspace = result.Spaces.PanTiltSpeedSpace(ctr).URI
            Exit For
          Next
        End If
        If result.Spaces.ZoomSpeedSpace IsNot Nothing Then
          For ctr As Integer = 0 To UBound(result.Spaces.ZoomSpeedSpace)
            If result.Spaces.ZoomSpeedSpace(ctr).URI Is Nothing OrElse result.Spaces.ZoomSpeedSpace(ctr).URI.TrimEnd("/"c).EndsWith("/zoomgenericspeedspace", StringComparison.OrdinalIgnoreCase) = False Then Continue For
            ptzdefaultgenericzoomspeedspace = result.Spaces.ZoomSpeedSpace(ctr).URI
            Exit For
          Next
        End If
        If result.Spaces.RelativePanTiltTranslationSpace IsNot Nothing Then
          For ctr As Integer = 0 To UBound(result.Spaces.RelativePanTiltTranslationSpace)
            If result.Spaces.RelativePanTiltTranslationSpace(ctr).URI Is Nothing OrElse result.Spaces.RelativePanTiltTranslationSpace(ctr).URI.TrimEnd("/"c).EndsWith("/translationspacefov", StringComparison.OrdinalIgnoreCase) = False Then Continue For
            ptzrelativefovpantilttranslationspace = result.Spaces.RelativePanTiltTranslationSpace(ctr).URI
            Exit For
          Next
        End If
        If result.Spaces.RelativeZoomTranslationSpace IsNot Nothing Then
          For ctr As Integer = 0 To UBound(result.Spaces.RelativeZoomTranslationSpace)
            If result.Spaces.RelativeZoomTranslationSpace(ctr).URI Is Nothing OrElse result.Spaces.RelativeZoomTranslationSpace(ctr).URI.TrimEnd("/"c).EndsWith("/translationgenericspace", StringComparison.OrdinalIgnoreCase) = False Then Continue For
            ptzrelativegenericzoomtranslationspace = result.Spaces.RelativeZoomTranslationSpace(ctr).URI
            Exit For
          Next
        End If
      End If
      ' Clamps PTZTIMEOUT into [min, max]. For example, with a maximum of 60 seconds it becomes
      ' "PT60S"; with a range of 1 to 3600 it stays "PT300S".
      If ptztimeoutsupported = True Then
        If PTZTIMEOUT < ptztimeoutminseconds Then
          ptzrealtimeout = "PT" & Converter.ToString(ptztimeoutminseconds) & "S"
        ElseIf PTZTIMEOUT > ptztimeoutmaxseconds Then
          ptzrealtimeout = "PT" & Converter.ToString(ptztimeoutmaxseconds) & "S"
        Else
          ptzrealtimeout = "PT" & Converter.ToString(PTZTIMEOUT) & "S"
        End If
      Else
        ptzrealtimeout = Nothing
      End If
      ' Stopping ptztimer comes before the flag is set. Both Change calls hold timerhandle and use
      ' ?. because Close may already have set the timers to Nothing.
      timerhandle.WaitOne()
      ptztimer?.Change(Timeout.Infinite, Timeout.Infinite)
      timerhandle.Set()
      Interlocked.Exchange(ptzinitialized, 1)
    End If
    ' Runs whether or not the options call succeeded, so focus setup starts after the first PTZ
    ' setup attempt, repeating every PTZPOLLINTERVAL until it succeeds.
    timerhandle.WaitOne()
    focustimer?.Change(0, PTZPOLLINTERVAL)
    timerhandle.Set()
  End Sub

  ''' <summary>
  ''' Maps the clicked point, given as 0 to 10000 with 5000 at the centre, to a FOV translation from
  ''' -1 to 1. zoomfactor is not used in this path; the zoom translation is 0, and the speed is
  ''' Nothing so the device default applies.
  ''' </summary>
  Private Sub onvifptzrelativemove(ByVal state As Object)
    Dim translation As New OnvifPTZ.PTZVector
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifPTZ.PTZBinding = params.onvifptz
    translation.PanTilt = New OnvifPTZ.Vector2D
    translation.PanTilt.space = ptzrelativefovpantilttranslationspace
    ' For example, centerx 7500 gives x = 2500 / 5000 = 0.5.
    translation.PanTilt.x = CSng((params.centerx - 5000) / 5000.0)
    ' Y is negated, so a point above the centre (centery 2500) gives +0.5 and one below gives a
    ' negative tilt.
    translation.PanTilt.y = -CSng((params.centery - 5000) / 5000.0)
    translation.Zoom = New OnvifPTZ.Vector1D
    ' If() swaps a Nothing URI for "" when the zoom translation space was never read.
    translation.Zoom.space = If(ptzrelativegenericzoomtranslationspace, "")
    translation.Zoom.x = 0
    AddHandler soapclient.RelativeMoveCompleted, AddressOf onvifptzrelativemovecallback
    Try
      soapclient.RelativeMoveAsync(profiletoken, translation, Nothing, params)
    Catch ex As Exception
      onvifptzrelativemovecallback(soapclient, Nothing)
      Exit Sub
    End Try
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  Private Sub onvifptzrelativemovecallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Dim soapclient As OnvifPTZ.PTZBinding = sender
    RemoveHandler soapclient.RelativeMoveCompleted, AddressOf onvifptzrelativemovecallback
    soapclient.Dispose()
    If e IsNot Nothing Then
      Dim params As AsyncPTZParams = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    End If
  End Sub

  Private Sub onvifimagegetmoveoptions(ByVal state As Object)
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifImaging.ImagingBinding = params.onvifimage
    AddHandler soapclient.GetMoveOptionsCompleted, AddressOf onvifimagegetmoveoptionscallback
    Try
      soapclient.GetMoveOptionsAsync(videosourcetoken, params)
    Catch ex As Exception
      onvifimagegetmoveoptionscallback(soapclient, Nothing)
      Exit Sub
    End Try
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  ''' <summary>
  ''' Reads the continuous focus speed range for scaling in onvifimagefocusmove. On success it stops
  ''' focustimer and enables focus commands. Without continuous options the 0 to 1 defaults stay.
  ''' </summary>
  Private Sub onvifimagegetmoveoptionscallback(ByVal sender As Object, ByVal e As OnvifImaging.GetMoveOptionsCompletedEventArgs)
    Dim soapclient As OnvifImaging.ImagingBinding = sender
    RemoveHandler soapclient.GetMoveOptionsCompleted, AddressOf onvifimagegetmoveoptionscallback
    soapclient.Dispose()
    Dim ok As Boolean = True
    Dim params As AsyncPTZParams
    If e IsNot Nothing Then
      params = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    Else
      ok = False
    End If
    If ok Then
      If e.Cancelled OrElse e.Error IsNot Nothing Then
        ok = False
      End If
    End If
    Dim result As OnvifImaging.MoveOptions20 = Nothing
    If ok Then
      Try
        result = e.Result
      Catch ex As Exception
        ok = False
      End Try
    End If
    If result Is Nothing Then
      ok = False
    End If
    If ok Then
      If result.Continuous IsNot Nothing AndAlso result.Continuous.Speed IsNot Nothing Then
        focusminspeed = result.Continuous.Speed.Min
        focusmaxspeed = result.Continuous.Speed.Max
        ' A negative minimum is raised to 0 and a non-positive maximum falls back to 1, so the
        ' scaled speed grows with the requested percent.
        If focusminspeed < 0.0 Then focusminspeed = 0.0
        If focusmaxspeed <= 0.0 Then focusmaxspeed = 1.0
      End If
      timerhandle.WaitOne()
      focustimer?.Change(Timeout.Infinite, Timeout.Infinite)
      timerhandle.Set()
      Interlocked.Exchange(focusinitialized, 1)
    End If
  End Sub

  ''' <summary>
  ''' Maps a percent focus speed into [focusminspeed, focusmaxspeed] and keeps its sign. For
  ''' example, with range 0.2 to 1.0, speed 50 gives 0.2 + 0.8 * 0.5 = 0.6, and -50 gives -0.6.
  ''' Speed 0 sends Stop instead of Move.
  ''' </summary>
  Private Sub onvifimagefocusmove(ByVal state As Object)
    Dim velocity As New OnvifImaging.FocusMove
    Dim params As AsyncPTZParams = state
    Dim soapclient As OnvifImaging.ImagingBinding = params.onvifimage
    If params.speedzoom <> 0 Then
      velocity.Continuous = New OnvifImaging.ContinuousFocus
      If params.speedzoom > 0 Then
        velocity.Continuous.Speed = focusminspeed + (focusmaxspeed - focusminspeed) * params.speedzoom / 100.0F
      Else
        velocity.Continuous.Speed = -(focusminspeed + (focusmaxspeed - focusminspeed) * -params.speedzoom / 100.0F)
      End If
      AddHandler soapclient.MoveCompleted, AddressOf onvifimagemovecallback
      Try
        soapclient.MoveAsync(videosourcetoken, velocity, params)
      Catch ex As Exception
        onvifimagemovecallback(soapclient, Nothing)
        Exit Sub
      End Try
    Else
      ' Stop and Move completions both decrement the base focus command counter, so each queued
      ' focus command is counted out exactly once, even when starting the call throws.
      AddHandler soapclient.StopCompleted, AddressOf onvifimagestopcallback
      Try
        soapclient.StopAsync(videosourcetoken, params)
      Catch ex As Exception
        onvifimagestopcallback(soapclient, Nothing)
        Exit Sub
      End Try
    End If
    ThreadPool.RegisterWaitForSingleObject(params.waithandle, AddressOf timeoutcallback, params, params.timeout, True)
  End Sub

  Private Sub onvifimagemovecallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Dim soapclient As OnvifImaging.ImagingBinding = sender
    RemoveHandler soapclient.MoveCompleted, AddressOf onvifimagemovecallback
    soapclient.Dispose()
    If e IsNot Nothing Then
      Dim params As AsyncPTZParams = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    End If
    decrementfocuscommandcounter()
  End Sub

  Private Sub onvifimagestopcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Dim soapclient As OnvifImaging.ImagingBinding = sender
    RemoveHandler soapclient.StopCompleted, AddressOf onvifimagestopcallback
    soapclient.Dispose()
    If e IsNot Nothing Then
      Dim params As AsyncPTZParams = e.UserState
      If params IsNot Nothing Then params.waithandle.Set()
    End If
    decrementfocuscommandcounter()
  End Sub

  ''' <summary>
  ''' Points the client at a service by slot: 0 Media, 1 PTZ, 2 Imaging, 3 Media2. Other slots leave
  ''' Url unchanged. The 10-second client timeout is separate from the 2 or 5 second watchdog in
  ''' params.timeout.
  ''' </summary>
  Private Sub setupsoapclient(ByVal address As Integer, ByVal protocol As WebServicesClientProtocol, ByVal authtype As Integer)
    Select Case address
      Case 0
        protocol.Url = fullmediaaddress1
      Case 1
        protocol.Url = fullptzaddress
      Case 2
        protocol.Url = fullimageaddress
      Case 3
        protocol.Url = fullmediaaddress2
    End Select
    ' The current flag is read before it is set to True, so only the first client built after
    ' construction skips pre-authentication.
    protocol.PreAuthenticate = allowpreauthenticate
    protocol.Proxy = Nothing
    protocol.Timeout = 10000
    allowpreauthenticate = True
    ' SOAP authentication is added only when both username and password are non-empty.
    If username <> "" AndAlso password <> "" Then
      authenticateprotocol(protocol, username, password, authtype)
    End If
  End Sub

  ''' <summary>
  ''' Type 1 sends a WS-Security UsernameToken with a plain-text password, and type 2 a hashed
  ''' password digest. Both add WS-Addressing and HTTP credentials. Any other type leaves the client
  ''' unauthenticated.
  ''' </summary>
  Private Sub authenticateprotocol(ByVal protocol As WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)
    Select Case type
      Case 1
        Dim usernametoken As New UsernameToken(username, password, PasswordOption.SendPlainText)
        Dim onvifpolicy As New Policy()
        Dim securityassertion As New SecurityAssertion(usernametoken)
        onvifpolicy.Assertions.Add(New AddressingAssertion)
        onvifpolicy.Assertions.Add(securityassertion)
        protocol.Credentials = New NetworkCredential(username, password)
        protocol.SetPolicy(onvifpolicy)
      Case 2
        Dim usernametoken As New UsernameToken(username, password, PasswordOption.SendHashed)
        Dim onvifpolicy As New Policy()
        Dim securityassertion As New SecurityAssertion(usernametoken)
        onvifpolicy.Assertions.Add(New AddressingAssertion)
        onvifpolicy.Assertions.Add(securityassertion)
        protocol.Credentials = New NetworkCredential(username, password)
        protocol.SetPolicy(onvifpolicy)
    End Select
  End Sub

  Private Function getpresetnameforid1(ByVal id As Integer) As String
    Return PRESETPREFIX1 & Converter.ToString(id)
  End Function

  Private Function getpresetnameforid2(ByVal id As Integer) As String
    Return PRESETPREFIX2 & Converter.ToString(id)
  End Function

  ''' <summary>
  ''' Looks up the token under the PRESETPREFIX2 name first, then the PRESETPREFIX1 name; for id 5
  ''' that is "ATEASPR5", then "ATEASPRESET5". An unknown id returns "", which callers treat as "no
  ''' preset".
  ''' </summary>
  Private Function getpresettokenforid(ByVal id As Integer) As String
    Dim presetname As String
    Dim preset As DevicePreset = Nothing
    Dim presettoken As String
    presetname = getpresetnameforid2(id)
    presethandle.WaitOne()
    If presetdictionary.TryGetValue(presetname, preset) = True Then
      presettoken = preset.token
    Else
      presetname = getpresetnameforid1(id)
      If presetdictionary.TryGetValue(presetname, preset) = True Then
        presettoken = preset.token
      Else
        presettoken = ""
      End If
    End If
    presethandle.Set()
    Return presettoken
  End Function

  ''' <summary>
  ''' Timer callbacks only queue the request; results arrive in the matching completion handlers.
  ''' </summary>
  Private Sub presettimercallback(ByVal state As Object)
    sendgetpresetscommand()
  End Sub

  Private Sub ptztimercallback(ByVal state As Object)
    sendgetprofilecommand()
  End Sub

  Private Sub focustimercallback(ByVal state As Object)
    sendgetoptionscommand()
  End Sub

  ''' <summary>
  ''' Runs once per request, when waithandle was set (timedout False, nothing to do) or when the
  ''' wait expired. On expiry it cancels with params as the token, matching the user state given to
  ''' the async call.
  ''' </summary>
  Private Sub timeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
    If timedout = True Then
      Dim params As AsyncPTZParams = state
      If params.onvifmedia IsNot Nothing Then
        Try
          params.onvifmedia.CancelAsync(params)
        Catch ex As Exception
        End Try
      End If
      If params.onvifmedia2 IsNot Nothing Then
        Try
          params.onvifmedia2.CancelAsync(params)
        Catch ex As Exception
        End Try
      End If
      If params.onvifptz IsNot Nothing Then
        Try
          params.onvifptz.CancelAsync(params)
        Catch ex As Exception
        End Try
      End If
      If params.onvifimage IsNot Nothing Then
        Try
          params.onvifimage.CancelAsync(params)
        Catch ex As Exception
        End Try
      End If
    End If
  End Sub

#Region "Camera Brand Overrides For Relative PanTilt"
  ''' <summary>
  ''' Sends the brand CGI area zoom as a rectangle built around the clicked point. For example,
  ''' centerx 5000 with relativewidth 2000 gives X1 4000 and X2 6000. CInt rounds halves to even, so
  ''' a width of 2001 gives a half width of 1000.
  ''' </summary>
  Private Sub hybridsendareazoomcommandsamsung(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)
    Dim ptzleft As Integer = centerx - CInt(relativewidth / 2)
    Dim ptzright As Integer = ptzleft + relativewidth
    Dim ptztop As Integer = centery - CInt(relativeheight / 2)
    Dim ptzbottom As Integer = ptztop + relativeheight
    Dim url As String = "/stw-cgi/ptzcontrol.cgi?" & "msubmenu=areazoom&action=control&"

    ' A positive hybridport selects a zero-based channel, so port 2 sends Channel=1.
    If (hybridport > 0) Then
      url &= "Channel=" & Converter.ToString(hybridport - 1) & "&"
    End If

    url &= "Type=ZoomIn&"

    url &= "X1=" & Converter.ToString(ptzleft) & "&Y1=" & Converter.ToString(ptztop) & "&X2=" & Converter.ToString(ptzright) & "&Y2=" & Converter.ToString(ptzbottom)
    Dim cmdState As New CommandState() With {.timeout = ZEROTIMEOUT}
    openurl(url, cmdState)
  End Sub

  ''' <summary>
  ''' Three chained HTTP calls: read the current zoom ratio, recentre on the point in native pixels,
  ''' then set the ratio multiplied by zoomfactor. The intlist and floatlist lists carry values
  ''' between the steps.
  ''' </summary>
  Private Sub hybridsendareazoomcommandvivotek(ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal relativewidth As Integer, ByVal relativeheight As Integer)
    'Parameter conversion
    Dim ptzx As Integer = CInt(centerx / 10000 * nativewidth)
    ' Scales 0 to 10000 coordinates to native pixels; for example, centerx 2500 with width 1920
    ' gives x 480.
    Dim ptzy As Integer = CInt(centery / 10000 * nativeheight)
    Dim url As String = "/cgi-bin/camctrl/camctrl.cgi?getratio"
    'Capture ratio
    Dim cmdState As New CommandState() With {.timeout = ZEROTIMEOUT, .readresponse = True, .nextcommand = AddressOf hybridsendareazoomcommandvivoteknext, .intlist = New List(Of Integer) From {ptzx, ptzy, nativewidth, nativeheight}, .floatlist = New List(Of Single) From {CSng(zoomfactor)}}
    openurl(url, cmdState)
  End Sub
  ''' <summary>
  ''' Reached through nextcommand once the first response line has been read. Without a
  ''' "zoom=&lt;number&gt;" line whose ratio lies between 1 and 100000, the chain stops here.
  ''' </summary>
  Private Sub hybridsendareazoomcommandvivoteknext(ByVal ptzstate As CommandState)
    'Reads previous responsestate for capture ratio
    Dim responsearray As String() = ptzstate.responsetext.Split("="c)
    Dim currentratio As Single
    ' For example, "zoom=2.0" with zoomfactor 1.5 gives a target ratio of 3.0, which is sent by
    ' the third step after the recentre completes.
    If responsearray.Length >= 2 AndAlso
      responsearray(0).Trim.ToLowerInvariant = "zoom" AndAlso
      Single.TryParse(responsearray(1), Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Converter.formatinfo, currentratio) AndAlso
      Not (currentratio < 1.0) AndAlso
      Not (currentratio > 100000.0) Then
      'Unpack
      Dim targetratio As Single = currentratio * ptzstate.floatlist(0)
      Dim ptzx As Integer = ptzstate.intlist(0)
      Dim ptzy As Integer = ptzstate.intlist(1)
      Dim ptzwidth As Integer = ptzstate.intlist(2)
      Dim ptzheight As Integer = ptzstate.intlist(3)
      Dim ptzdimension As String = $"{Converter.ToString(ptzwidth)}x{Converter.ToString(ptzheight)}"
      Dim url As String = $"/cgi-bin/camctrl/camctrl.cgi?x={Converter.ToString(ptzx)}&y={Converter.ToString(ptzy)}&videosize={ptzdimension}&resolution={ptzdimension}&stretch=1"
      'Position to zoom into
      Dim cmdState As New CommandState() With {.timeout = ZEROTIMEOUT, .nextcommand = AddressOf hybridsendareazoomcommandvivoteknextnext, .floatlist = New List(Of Single) From {targetratio}}
      ' This request does not read its response, so freeresponsecallback runs the next step as
      ' soon as a response arrives.
      openurl(url, cmdState)
    End If
  End Sub
  ''' <summary>
  ''' Final step; the ratio is rounded to 4 decimals before it is formatted.
  ''' </summary>
  Private Sub hybridsendareazoomcommandvivoteknextnext(ByVal ptzstate As CommandState)
    Dim url As String = $"/cgi-bin/camctrl/camctrl.cgi?setratio={Converter.ToString(Math.Round(CDbl(ptzstate.floatlist(0)), 4))}"
    Dim cmdState As New CommandState() With {.timeout = ZEROTIMEOUT}
    openurl(url, cmdState)
  End Sub

  ''' <summary>
  ''' Prepares a request to the camera's base address plus page and queues it. A malformed URI or a
  ''' failed create ends silently, so the next steps in the chain never run.
  ''' </summary>
  Private Sub openurl(ByVal page As String, ByVal ptzstate As CommandState)
    Dim s As String = fulladdress & page
    Dim uri As Uri
    Try
      uri = New Uri(s)
    Catch ex As UriFormatException
      Exit Sub
    End Try
    Dim request As HttpWebRequest
    Try
      request = CType(WebRequest.Create(uri), HttpWebRequest)
    Catch ex As Exception
      Exit Sub
    End Try
    ' Shares the same pre-authenticate flag as the SOAP clients, so only the first request of
    ' either kind skips it.
    request.PreAuthenticate = allowpreauthenticate
    request.KeepAlive = False
    request.Timeout = ptzstate.timeout
    request.Credentials = netcred
    request.Proxy = Nothing
    request.Headers.Add("Cache-Control", "no-cache")
    allowpreauthenticate = True
    ' The service point is shared per host, and raising its limit keeps chained and parallel CGI
    ' calls from waiting on the default connection cap.
    If request.ServicePoint.ConnectionLimit <> 1000 Then
      request.ServicePoint.ConnectionLimit = 1000
    End If
    ptzstate.request = request
    ThreadPool.UnsafeQueueUserWorkItem(AddressOf openurlfreecore, ptzstate)
  End Sub

  ''' <summary>
  ''' Starts the response asynchronously and arms a wait that aborts the request after its timeout.
  ''' If BeginGetResponse throws, any error response is closed and no wait is armed.
  ''' </summary>
  Private Sub openurlfreecore(ByVal state As Object)
    Dim ptzstate As CommandState = state
    Dim request As HttpWebRequest = ptzstate.request
    Dim ar As IAsyncResult = Nothing
    Dim closeconnection As Boolean
    Try
      ar = request.BeginGetResponse(AddressOf freeresponsecallback, ptzstate)
    Catch ex As WebException
      If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
      closeconnection = True
    Catch ex As Exception
      closeconnection = True
    End Try
    If closeconnection = False Then
      ThreadPool.RegisterWaitForSingleObject(ar.AsyncWaitHandle, AddressOf nativetimeoutcallback, request, request.Timeout, True)
    End If
  End Sub

  ''' <summary>
  ''' Ends the response. Without readresponse the response is closed and nextcommand runs right
  ''' away. Otherwise the first read starts, watched by readtimeoutcallback. Any failure closes the
  ''' state and ends the chain.
  ''' </summary>
  Private Sub freeresponsecallback(ByVal ar As IAsyncResult)
    Dim ptzstate As CommandState = ar.AsyncState
    Dim response As HttpWebResponse = Nothing
    Dim closeconnection As Boolean
    Try
      response = ptzstate.request.EndGetResponse(ar)
    Catch ex As WebException
      If ex.Response IsNot Nothing Then safecloseresponse(ex.Response)
      closeconnection = True
    Catch ex As Exception
      closeconnection = True
    End Try
    If closeconnection = False Then
      ptzstate.response = response
      Dim readar As IAsyncResult
      If ptzstate.readresponse = False Then
        safeclosestate(ptzstate)
        ptzstate.nextcommand?.Invoke(ptzstate)
      Else
        Try
          ptzstate.responsestream = response.GetResponseStream
        Catch ex As Exception
          safeclosestate(ptzstate)
          Exit Sub
        End Try
        Try
          readar = ptzstate.responsestream.BeginRead(ptzstate.responsedata, 0, ptzstate.responsedata.Length, AddressOf responsereadcallback, ptzstate)
        Catch ex As Exception
          safeclosestate(ptzstate)
          Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(readar.AsyncWaitHandle, AddressOf readtimeoutcallback, ptzstate, ptzstate.timeout, True)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Builds up ASCII text until the first CRLF, then trims it to that line and runs nextcommand. A
  ''' read error or end of stream leaves bytesread at 0, which closes the state without continuing.
  ''' </summary>
  Private Sub responsereadcallback(ByVal ar As IAsyncResult)
    Dim ptzstate As CommandState = ar.AsyncState
    Dim bytesread As Integer
    Try
      bytesread = ptzstate.responsestream.EndRead(ar)
    Catch ex As Exception
    End Try
    If bytesread = 0 Then
      safeclosestate(ptzstate)
      Exit Sub
    End If
    ptzstate.responsetext &= Encoding.ASCII.GetString(ptzstate.responsedata, 0, bytesread)
    ' vbNewLine is CR LF, so a response that ends without a CRLF never reaches nextcommand.
    Dim newlineindex As Integer = ptzstate.responsetext.IndexOf(vbNewLine)
    If newlineindex = -1 Then
      ' More than 100 characters with no line break ends the exchange, which caps how much text is
      ' kept.
      If ptzstate.responsetext.Length > 100 Then
        safeclosestate(ptzstate)
        Exit Sub
      End If
      Dim readar As IAsyncResult
      Try
        readar = ptzstate.responsestream.BeginRead(ptzstate.responsedata, 0, ptzstate.responsedata.Length, AddressOf responsereadcallback, ptzstate)
      Catch ex As Exception
        safeclosestate(ptzstate)
        Exit Sub
      End Try
      ThreadPool.RegisterWaitForSingleObject(readar.AsyncWaitHandle, AddressOf readtimeoutcallback, ptzstate, ptzstate.timeout, True)
    Else
      ptzstate.responsetext = ptzstate.responsetext.Substring(0, newlineindex)
      safeclosestate(ptzstate)
      ptzstate.nextcommand?.Invoke(ptzstate)
    End If
  End Sub

  Private Sub safecloseresponse(ByVal response As WebResponse)
    Try
      response.Close()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Closes the stream and response while swallowing errors. It is called from several paths, some
  ''' of which may find the response already closed.
  ''' </summary>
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

  ''' <summary>
  ''' On expiry, Abort makes EndGetResponse in freeresponsecallback throw, which ends that chain
  ''' through its error path.
  ''' </summary>
  Private Sub nativetimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
    If timedout = True Then
      Dim request As HttpWebRequest = state
      If request IsNot Nothing Then
        Try
          request.Abort()
        Catch ex As Exception
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' A read that outlives the timeout is ended by closing the state; the pending read then fails or
  ''' returns 0 in responsereadcallback.
  ''' </summary>
  Private Sub readtimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
    If timedout = True Then
      safeclosestate(state)
    End If
  End Sub

  ''' <summary>
  ''' State for one CGI HTTP exchange and its follow-up: the request and response objects, the read
  ''' buffer and text, and the values passed to nextcommand.
  ''' </summary>
  Private Class CommandState
    Public timeout As Integer
    Public readresponse As Boolean
    Public nextcommand As Action(Of CommandState)
    Public request As HttpWebRequest
    Public response As HttpWebResponse
    Public responsestream As Stream
    ''' <summary>
    ''' 200-byte read buffer. Reads go into it repeatedly, each decoded as ASCII and appended to
    ''' responsetext.
    ''' </summary>
    Public responsedata As Byte() = New Byte(199) {}
    Public responsetext As String = ""
    Public intlist As List(Of Integer)
    Public floatlist As List(Of Single)
  End Class

#End Region

End Class
