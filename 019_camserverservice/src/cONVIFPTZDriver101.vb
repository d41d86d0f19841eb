' Drives a camera's pan, tilt, zoom and presets through the ONVIF media and PTZ SOAP services,
' using a new single-use client proxy for each request. Callers and two timers build a
' cAsyncPTZParams, and a pool thread starts the async SOAP call, then waits on the command's
' event. The completion handler disposes the proxy, sets the event and updates shared state; if
' the timeout passes first, timeoutcallback cancels the call. Moves need the profile →
' configuration-options chain to have set ptzinitialized, and set-preset needs presetsinitialized,
' which comes from a successful preset list read into presetdictionary.
Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Imports solrenor
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security.Tokens
Imports System.Web.Services.Protocols

Public Class cONVIFPTZDriver101
    Inherits cBasePTZDriver

    ''' <summary>
    ''' One preset as reported by the device: its token and its name, with a missing name stored as
    ''' an empty string.
    ''' </summary>
    Private Class cDevicePreset
        Public token As String
        Public name As String
    End Class

    ''' <summary>
    ''' Per-request bundle passed as the SOAP userState, so the completion handler and
    ''' timeoutcallback reach the same proxy, event and arguments.
    ''' </summary>
    Private Class cAsyncPTZParams
        Public onvifmedia As OnvifProfileS.MediaBinding
        Public onvifptz As OnvifProfileS.PTZ
        Public timeout As Integer
        ''' <summary>
        ''' Manual-reset so a completion that sets it before RegisterWaitForSingleObject is called
        ''' still releases the wait at once instead of timing out.
        ''' </summary>
        Public waithandle As ManualResetEvent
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

        Public Sub New()
            waithandle = New ManualResetEvent(False)
        End Sub
    End Class

    ''' <summary>
    ''' Milliseconds a request may run before timeoutcallback cancels it; stop moves (zero speed)
    ''' and all non-move requests get the longer ZEROTIMEOUT.
    ''' </summary>
    Private Const NORMALTIMEOUT As Integer = 2000
    Private Const ZEROTIMEOUT As Integer = 5000
    ''' <summary>
    ''' Minimum gap between two globaltimer stamps before a non-stop move is sent again; stop
    ''' commands skip this check.
    ''' </summary>
    Private Const TIMEFILTER As Long = 300000

    ''' <summary>
    ''' Preset names on the device are this prefix plus the numeric id, so id 3 becomes
    ''' "ATEASPRESET3".
    ''' </summary>
    Private Const PRESETPREFIX As String = "ATEASPRESET"
    Private Const PRESETPOLLINTERVAL As Integer = 240000 ' every 4 minutes

    Private Const PTZPOLLINTERVAL As Integer = 120000 ' every 2 minutes
    ''' <summary>
    ''' Wanted ONVIF move timeout in seconds, clamped to the device's advertised min/max before use.
    ''' </summary>
    Private Const PTZTIMEOUT As Integer = 300 ' 5 minutes

    Private profiletoken As String
    Private servicemediaaddress As String
    Private serviceptzaddress As String

    ''' <summary>
    ''' Stamps from globaltimer.GetRelativeTimeStamp used by sendnextptzcommand to throttle moves.
    ''' </summary>
    Private lastcommandstamp As Long
    Private commandstamp As Long

    ''' <summary>
    ''' Keyed by preset name and rebuilt from each successful GetPresets reply; every read and write
    ''' is guarded by presethandle.
    ''' </summary>
    Private presetdictionary As Dictionary(Of String, cDevicePreset) = New Dictionary(Of String, cDevicePreset)
    ''' <summary>
    ''' Integers rather than Booleans so they can be set with Interlocked.Exchange from pool
    ''' threads; 0 blocks the matching commands.
    ''' </summary>
    Private presetsinitialized As Integer

    Private ptzconfigurationtoken As String
    Private ptzdefaulttimeout As String
    ''' <summary>
    ''' Seconds parsed from ISO 8601 durations; -1 means the value was absent or could not be
    ''' parsed.
    ''' </summary>
    Private ptzdefaulttimeoutseconds As Integer
    Private ptztimeoutmin As String
    Private ptztimeoutmax As String
    Private ptztimeoutminseconds As Integer
    Private ptztimeoutmaxseconds As Integer
    Private ptztimeoutsupported As Boolean
    ''' <summary>
    ''' Duration string such as "PT300S" sent with each ContinuousMove, or Nothing when the device
    ''' reports no usable timeout range.
    ''' </summary>
    Private ptzrealtimeout As String
    Private ptzinitialized As Integer
    Private ptzdefaultcontinuouspantiltvelocityspace As String
    Private ptzdefaultcontinuouszoomvelocityspace As String
    Private ptzdefaultgenericpantiltspeedspace As String
    Private ptzdefaultgenericzoomspeedspace As String

    ''' <summary>
    ''' Both are used as locks: WaitOne takes the lock (initially free because they start signalled)
    ''' and Set releases it.
    ''' </summary>
    Private presethandle As AutoResetEvent = New AutoResetEvent(True)
    Private ptztimerhandle As AutoResetEvent = New AutoResetEvent(True)

    Private presettimer As Timer
    Private ptztimer As Timer

    Private fullmediaaddress As String
    Private fullptzaddress As String
    Private onvifauthtype As Integer
    ''' <summary>
    ''' Starts False and becomes True after the first client is configured, so only the first proxy
    ''' skips pre-authentication.
    ''' </summary>
    Private allowpreauthenticate As Boolean

    ''' <summary>
    ''' Resolves both service URLs once through getfulladdress; every proxy built later reuses them.
    ''' </summary>
    Public Sub New(address As String, port As Integer, username As String, password As String, continuouszoom As Boolean, usessl As Integer, token As String, dynamicmediaaddress As String, dynamicptzaddress As String, authtype As Integer)
        MyBase.New(address, port, username, password, continuouszoom, usessl, True)

        profiletoken = token
        servicemediaaddress = dynamicmediaaddress
        serviceptzaddress = dynamicptzaddress
        onvifauthtype = authtype

        fullmediaaddress = getfulladdress(servicemediaaddress)
        fullptzaddress = getfulladdress(serviceptzaddress)

        ' Due time 0 runs the first preset fetch and the first profile fetch right away on pool
        ' threads; the PTZ timer keeps retrying every two minutes until initialization completes.
        presettimer = New Timer(AddressOf presettimercallback, Nothing, 0, PRESETPOLLINTERVAL)
        ptztimer = New Timer(AddressOf ptztimercallback, Nothing, 0, PTZPOLLINTERVAL)
    End Sub

    ''' <summary>
    ''' Only the PTZ timer is stopped under ptztimerhandle, because the configuration-options
    ''' callback may touch it concurrently; setting it to Nothing stops that callback from using a
    ''' disposed timer.
    ''' </summary>
    Public Overrides Sub Close()
        presettimer.Change(Timeout.Infinite, Timeout.Infinite)
        presettimer.Dispose()

        ptztimerhandle.WaitOne()
        ptztimer.Change(Timeout.Infinite, Timeout.Infinite)
        ptztimer.Dispose()
        ptztimer = Nothing
        ptztimerhandle.Set()
    End Sub

    ''' <summary>
    ''' Merges the pending pan/tilt and zoom commands into one ContinuousMove; pan/tilt and zoom are
    ''' sent only in this combined form.
    ''' </summary>
    Protected Overrides Sub sendnextptzcommand()
        ' Moves cannot be built until the velocity spaces and timeout have been read from the
        ' device.
        If ptzinitialized = 0 Then Return

        Dim movetimeout As Integer = NORMALTIMEOUT
        Dim ptzcommand As cAsyncPTZParams = New cAsyncPTZParams
        ptzcommand.command = "ptz"

        ' 1 for pan/tilt and 2 for zoom, so their sum in pendingptzcommand.type is 1, 2 or 3 (3 =
        ' both).
        Dim pantiltprocessed As Integer
        Dim zoomprocessed As Integer

        If pantiltcommand.type > 0 Then
            ptzcommand.pantilt = True
            ptzcommand.speedpan = pantiltcommand.value1
            ptzcommand.speedtilt = pantiltcommand.value2
            pantiltcommand.type = 0
            pantiltprocessed = 1
            ' A zero speed is a stop; it gets the longer timeout, and the differing timeout also
            ' lets it bypass the throttle below.
            If pantiltcommand.value1 = 0 AndAlso pantiltcommand.value2 = 0 Then
                movetimeout = ZEROTIMEOUT
            End If
        End If

        If zoomcommand.type > 0 Then
            ptzcommand.zoom = True
            ptzcommand.speedzoom = zoomcommand.value1
            zoomcommand.type = 0
            zoomprocessed = 2
            If zoomcommand.value1 = 0 Then
                movetimeout = ZEROTIMEOUT
            End If
        End If

        commandstamp = globaltimer.GetRelativeTimeStamp
        ' Example: with lastcommandstamp 1000000 and commandstamp 1200000, a non-zero move is not
        ' sent because the difference is below TIMEFILTER, while a stop is always sent.
        If movetimeout <> NORMALTIMEOUT OrElse commandstamp - lastcommandstamp >= TIMEFILTER Then
            Dim ptz As OnvifProfileS.PTZ = New OnvifProfileS.PTZ
            setupsoapclient(1, ptz, onvifauthtype)
            ptzcommand.onvifptz = ptz
            ptzcommand.timeout = movetimeout
            lastcommandstamp = commandstamp
            pendingptzcommand.type = pantiltprocessed + zoomprocessed
            ThreadPool.QueueUserWorkItem(AddressOf onvifptzcontinuousmove, ptzcommand)
        End If
    End Sub

    ''' <summary>
    ''' Pan/tilt and zoom are sent together by sendnextptzcommand, so this hook and
    ''' sendnextzoomcommand send nothing.
    ''' </summary>
    Protected Overrides Sub sendnextpantiltcommand()
    End Sub

    Protected Overrides Sub sendnextzoomcommand()
    End Sub

    ''' <summary>
    ''' Stores the camera's current position under the prefixed name for this id; requires a preset
    ''' list to have been read at least once.
    ''' </summary>
    Protected Overrides Sub sendsetpresetcommand(presetid As Integer, presettype As Integer)
        If presetsinitialized = 0 Then Return

        Dim ptz As OnvifProfileS.PTZ = New OnvifProfileS.PTZ
        setupsoapclient(1, ptz, onvifauthtype)

        Dim ptzcommand As cAsyncPTZParams = New cAsyncPTZParams
        ptzcommand.onvifptz = ptz
        ptzcommand.timeout = ZEROTIMEOUT
        ptzcommand.command = "setpreset"
        ptzcommand.presetid = presetid
        ptzcommand.presetname = getpresetnameforid(presetid)
        ' The token is Nothing when no preset of that name is cached yet; it is passed to
        ' SetPreset as is, and a successful set reloads the list so the resulting token is cached.
        ptzcommand.presettoken = getpresettokenforname(ptzcommand.presetname)

        ThreadPool.QueueUserWorkItem(AddressOf onvifptzsetpreset, ptzcommand)
    End Sub

    ''' <summary>
    ''' Moves to a preset by id, looking up its device token in the cached list.
    ''' </summary>
    Protected Overrides Sub sendgotopresetcommand(presetid As Integer, presettype As Integer, speed As Integer)
        Dim ptz As OnvifProfileS.PTZ = New OnvifProfileS.PTZ
        setupsoapclient(1, ptz, onvifauthtype)

        Dim ptzcommand As cAsyncPTZParams = New cAsyncPTZParams
        ptzcommand.onvifptz = ptz
        ptzcommand.timeout = ZEROTIMEOUT
        ptzcommand.command = "gotopreset"
        ptzcommand.presetid = presetid
        ptzcommand.presetspeed = speed
        ptzcommand.presetname = getpresetnameforid(presetid)
        ptzcommand.presettoken = getpresettokenforname(ptzcommand.presetname)

        ' A Nothing token compares equal to "" in VB, so an id with no cached preset sends
        ' nothing.
        If ptzcommand.presettoken <> "" Then
            ThreadPool.QueueUserWorkItem(AddressOf onvifptzgotopreset, ptzcommand)
        End If
    End Sub

    ''' <summary>
    ''' Removes the device preset for this id, but only when its token is cached; on success the
    ''' name is also dropped from presetdictionary.
    ''' </summary>
    Protected Overrides Sub senddeletepresetcommand(presetid As Integer, presettype As Integer)
        Dim ptz As OnvifProfileS.PTZ = New OnvifProfileS.PTZ
        setupsoapclient(1, ptz, onvifauthtype)

        Dim ptzcommand As cAsyncPTZParams = New cAsyncPTZParams
        ptzcommand.onvifptz = ptz
        ptzcommand.timeout = ZEROTIMEOUT
        ptzcommand.command = "deletepreset"
        ptzcommand.presetid = presetid
        ptzcommand.presetname = getpresetnameforid(presetid)
        ptzcommand.presettoken = getpresettokenforname(ptzcommand.presetname)

        If ptzcommand.presettoken <> "" Then
            ThreadPool.QueueUserWorkItem(AddressOf onvifptzremovepreset, ptzcommand)
        End If
    End Sub

    ''' <summary>
    ''' Auto-tracking, patrolling, area zoom and focus are not sent by this driver; these overrides
    ''' do nothing.
    ''' </summary>
    Protected Overrides Sub sendautotrackingcommand(state As Boolean)
    End Sub

    Protected Overrides Sub sendpatrollingcommand(state As Boolean)
    End Sub

    Protected Overrides Sub sendareazoomcommand(centerx As Integer, centery As Integer, zoomfactor As Double, nativewidth As Integer, nativeheight As Integer, relativewidth As Integer, relativeheight As Integer)
    End Sub

    Protected Overrides Sub sendfocuscommand(speed As Integer)
    End Sub

    ''' <summary>
    ''' Used by the preset timer and after every successful SetPreset to refresh presetdictionary.
    ''' </summary>
    Private Sub sendgetpresetscommand()
        Dim ptz As OnvifProfileS.PTZ = New OnvifProfileS.PTZ
        setupsoapclient(1, ptz, onvifauthtype)

        Dim ptzcommand As cAsyncPTZParams = New cAsyncPTZParams
        ptzcommand.onvifptz = ptz
        ptzcommand.timeout = ZEROTIMEOUT
        ptzcommand.command = "getpresets"

        ThreadPool.QueueUserWorkItem(AddressOf onvifptzgetpresets, ptzcommand)
    End Sub

    ''' <summary>
    ''' First step of initialization: reads the media profile to find its PTZ configuration, then
    ''' chains to the configuration-options request.
    ''' </summary>
    Private Sub sendgetprofilecommand()
        Dim media As OnvifProfileS.MediaBinding = New OnvifProfileS.MediaBinding
        setupsoapclient(0, media, onvifauthtype)

        Dim ptzcommand As cAsyncPTZParams = New cAsyncPTZParams
        ptzcommand.onvifmedia = media
        ptzcommand.timeout = ZEROTIMEOUT
        ptzcommand.command = "getprofile"

        ThreadPool.QueueUserWorkItem(AddressOf onvifmediagetprofile, ptzcommand)
    End Sub

    ''' <summary>
    ''' Second initialization step; relies on ptzconfigurationtoken having been set by the profile
    ''' callback.
    ''' </summary>
    Private Sub sendgetconfigurationoptionscommand()
        Dim ptz As OnvifProfileS.PTZ = New OnvifProfileS.PTZ
        setupsoapclient(1, ptz, onvifauthtype)

        Dim ptzcommand As cAsyncPTZParams = New cAsyncPTZParams
        ptzcommand.onvifptz = ptz
        ptzcommand.timeout = ZEROTIMEOUT
        ptzcommand.command = "getconfigurationoptions"

        ThreadPool.QueueUserWorkItem(AddressOf onvifptzgetconfigurationoptions, ptzcommand)
    End Sub

    ''' <summary>
    ''' Runs on a pool thread; builds velocities only for the axes flagged in the command, leaving
    ''' the other axis out of the request.
    ''' </summary>
    Private Sub onvifptzcontinuousmove(state As Object)
        Dim speed As OnvifProfileS.PTZSpeed = New OnvifProfileS.PTZSpeed
        Dim ptzcommand As cAsyncPTZParams = DirectCast(state, cAsyncPTZParams)
        Dim ptz As OnvifProfileS.PTZ = ptzcommand.onvifptz

        If ptzcommand.pantilt Then
            speed.PanTilt = New OnvifProfileS.Vector2D
            speed.PanTilt.space = ptzdefaultcontinuouspantiltvelocityspace
            ' Percent speeds map to the -1..1 velocity range, for example speedpan 50 becomes 0.5
            ' and -100 becomes -1.0.
            speed.PanTilt.x = CSng(ptzcommand.speedpan) / 100.0F
            speed.PanTilt.y = CSng(ptzcommand.speedtilt) / 100.0F
        End If

        If ptzcommand.zoom Then
            speed.Zoom = New OnvifProfileS.Vector1D
            speed.Zoom.space = ptzdefaultcontinuouszoomvelocityspace
            speed.Zoom.x = CSng(ptzcommand.speedzoom) / 100.0F
        End If

        ' The handler is added before the call so a fast completion is not missed, and is removed
        ' again in the callback.
        AddHandler ptz.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback
        Try
            ptz.ContinuousMoveAsync(profiletoken, speed, ptzrealtimeout, ptzcommand)
        Catch ex As Exception
            ' A synchronous failure is routed through the callback with Nothing args so the proxy
            ' is still disposed and the command queue keeps moving.
            onvifptzcontinuousmovecallback(ptz, Nothing)
            Exit Sub
        End Try

        ' Waits on the command's event for its timeout; if the event is not set in time,
        ' timeoutcallback cancels the pending call.
        ThreadPool.RegisterWaitForSingleObject(ptzcommand.waithandle, AddressOf timeoutcallback, ptzcommand, ptzcommand.timeout, True)
    End Sub

    ''' <summary>
    ''' Completion of a move, whether it succeeded, failed, was cancelled or never started.
    ''' </summary>
    Private Sub onvifptzcontinuousmovecallback(sender As Object, e As AsyncCompletedEventArgs)
        Dim ptz As OnvifProfileS.PTZ = DirectCast(sender, OnvifProfileS.PTZ)
        RemoveHandler ptz.ContinuousMoveCompleted, AddressOf onvifptzcontinuousmovecallback
        ' Each proxy serves exactly one request, so it is released here.
        ptz.Dispose()

        If e IsNot Nothing Then
            Dim ptzcommand As cAsyncPTZParams = DirectCast(e.UserState, cAsyncPTZParams)
            If ptzcommand IsNot Nothing Then
                ptzcommand.waithandle.Set()
            End If
        End If

        ' Runs on every outcome so the base class can send the next queued move even after an
        ' error.
        continuewithptzcommands()
    End Sub

    ''' <summary>
    ''' Same start, wait and cancel pattern as the move request, for SetPreset.
    ''' </summary>
    Private Sub onvifptzsetpreset(state As Object)
        Dim ptzcommand As cAsyncPTZParams = DirectCast(state, cAsyncPTZParams)
        Dim ptz As OnvifProfileS.PTZ = ptzcommand.onvifptz
        AddHandler ptz.SetPresetCompleted, AddressOf onvifptzsetpresetcallback

        Try
            ptz.SetPresetAsync(profiletoken, ptzcommand.presetname, ptzcommand.presettoken, ptzcommand)
        Catch ex As Exception
            onvifptzsetpresetcallback(ptz, Nothing)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(ptzcommand.waithandle, AddressOf timeoutcallback, ptzcommand, ptzcommand.timeout, True)
    End Sub

    ''' <summary>
    ''' A missing args object means the call threw before starting; such a failure, a cancellation
    ''' or a SOAP error skips the preset reload.
    ''' </summary>
    Private Sub onvifptzsetpresetcallback(sender As Object, e As AsyncCompletedEventArgs)
        Dim ptz As OnvifProfileS.PTZ = DirectCast(sender, OnvifProfileS.PTZ)
        RemoveHandler ptz.SetPresetCompleted, AddressOf onvifptzsetpresetcallback
        ptz.Dispose()

        Dim flag As Boolean = True
        If e IsNot Nothing Then
            Dim ptzcommand As cAsyncPTZParams = DirectCast(e.UserState, cAsyncPTZParams)
            If ptzcommand IsNot Nothing Then
                ptzcommand.waithandle.Set()
            End If
        Else
            flag = False
        End If

        ' e is known not to be Nothing here, because flag is still True only when e exists.
        If flag Then
            If e.Cancelled OrElse e.Error IsNot Nothing Then
                flag = False
            End If
        End If

        ' Reloads the list so the token the device assigned to this name is cached for later goto
        ' and delete.
        If flag Then
            sendgetpresetscommand()
        End If
    End Sub

    ''' <summary>
    ''' Preset moves use a single speed for pan, tilt and zoom, expressed in the generic speed
    ''' spaces found during initialization.
    ''' </summary>
    Private Sub onvifptzgotopreset(state As Object)
        Dim speed As OnvifProfileS.PTZSpeed = New OnvifProfileS.PTZSpeed

        Dim ptzcommand As cAsyncPTZParams = DirectCast(state, cAsyncPTZParams)
        Dim ptz As OnvifProfileS.PTZ = ptzcommand.onvifptz

        speed.PanTilt = New OnvifProfileS.Vector2D
        speed.PanTilt.space = ptzdefaultgenericpantiltspeedspace
        speed.PanTilt.x = CSng(ptzcommand.presetspeed) / 100.0F
        ' Example: presetspeed 75 gives 0.75 for pan, tilt and zoom alike.
        speed.PanTilt.y = speed.PanTilt.x

        speed.Zoom = New OnvifProfileS.Vector1D
        speed.Zoom.space = ptzdefaultgenericzoomspeedspace
        speed.Zoom.x = CSng(ptzcommand.presetspeed) / 100.0F

        ' If no generic speed space was found, the space fields are sent as empty strings.
        AddHandler ptz.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback

        Try
            ptz.GotoPresetAsync(profiletoken, ptzcommand.presetname, ptzcommand.presettoken, speed, ptzcommand)
        Catch ex As Exception
            onvifptzgotopresetcallback(ptz, Nothing)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(ptzcommand.waithandle, AddressOf timeoutcallback, ptzcommand, ptzcommand.timeout, True)
    End Sub

    ''' <summary>
    ''' Only disposes the proxy and releases the wait; a goto changes no cached state.
    ''' </summary>
    Private Sub onvifptzgotopresetcallback(sender As Object, e As AsyncCompletedEventArgs)
        Dim ptz As OnvifProfileS.PTZ = DirectCast(sender, OnvifProfileS.PTZ)
        RemoveHandler ptz.GotoPresetCompleted, AddressOf onvifptzgotopresetcallback
        ptz.Dispose()

        If e IsNot Nothing Then
            Dim ptzcommand As cAsyncPTZParams = DirectCast(e.UserState, cAsyncPTZParams)
            If ptzcommand IsNot Nothing Then
                ptzcommand.waithandle.Set()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same start, wait and cancel pattern, for RemovePreset.
    ''' </summary>
    Private Sub onvifptzremovepreset(state As Object)
        Dim ptzcommand As cAsyncPTZParams = DirectCast(state, cAsyncPTZParams)
        Dim ptz As OnvifProfileS.PTZ = ptzcommand.onvifptz
        AddHandler ptz.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback

        Try
            ptz.RemovePresetAsync(profiletoken, ptzcommand.presetname, ptzcommand.presettoken, ptzcommand)
        Catch ex As Exception
            onvifptzremovepresetcallback(ptz, Nothing)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(ptzcommand.waithandle, AddressOf timeoutcallback, ptzcommand, ptzcommand.timeout, True)
    End Sub

    ''' <summary>
    ''' Drops the name from the cache only when the device confirmed the removal; otherwise the
    ''' cached token stays.
    ''' </summary>
    Private Sub onvifptzremovepresetcallback(sender As Object, e As AsyncCompletedEventArgs)
        Dim ptz As OnvifProfileS.PTZ = DirectCast(sender, OnvifProfileS.PTZ)
        RemoveHandler ptz.RemovePresetCompleted, AddressOf onvifptzremovepresetcallback
        ptz.Dispose()

        Dim ptzcommand As cAsyncPTZParams
        Dim flag As Boolean = True
        If e IsNot Nothing Then
            ptzcommand = DirectCast(e.UserState, cAsyncPTZParams)
            If ptzcommand IsNot Nothing Then
                ptzcommand.waithandle.Set()
            End If
        Else
            ptzcommand = Nothing
            flag = False
        End If

        If flag Then
            If e.Cancelled OrElse e.Error IsNot Nothing Then
                flag = False
            End If
        End If

        ' ptzcommand is not Nothing here, since flag stays True only when args were present, and
        ' the args always carry the command as their UserState.
        If flag Then
            presethandle.WaitOne()
            presetdictionary.Remove(ptzcommand.presetname)
            presethandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' Fetches every preset of the profile; the reply replaces the whole cache.
    ''' </summary>
    Private Sub onvifptzgetpresets(state As Object)
        Dim ptzcommand As cAsyncPTZParams = DirectCast(state, cAsyncPTZParams)
        Dim ptz As OnvifProfileS.PTZ = ptzcommand.onvifptz
        AddHandler ptz.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback

        Try
            ptz.GetPresetsAsync(profiletoken, ptzcommand)
        Catch ex As Exception
            onvifptzgetpresetscallback(ptz, Nothing)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(ptzcommand.waithandle, AddressOf timeoutcallback, ptzcommand, ptzcommand.timeout, True)
    End Sub

    ''' <summary>
    ''' Rebuilds presetdictionary from the reply, leaving the old cache untouched on failure or
    ''' cancellation.
    ''' </summary>
    Private Sub onvifptzgetpresetscallback(sender As Object, e As OnvifProfileS.GetPresetsCompletedEventArgs)
        Dim ptz As OnvifProfileS.PTZ = DirectCast(sender, OnvifProfileS.PTZ)
        RemoveHandler ptz.GetPresetsCompleted, AddressOf onvifptzgetpresetscallback
        ptz.Dispose()

        Dim flag As Boolean = True
        Dim ptzcommand As cAsyncPTZParams
        If e IsNot Nothing Then
            ptzcommand = DirectCast(e.UserState, cAsyncPTZParams)
            If ptzcommand IsNot Nothing Then
                ptzcommand.waithandle.Set()
            End If
        Else
            ptzcommand = Nothing
            flag = False
        End If

        If flag Then
            If e.Cancelled OrElse e.Error IsNot Nothing Then
                flag = False
            End If
        End If

        Dim result As OnvifProfileS.PTZPreset() = Nothing
        If flag Then
            Try
                ' Reading Result throws when the call failed, so it is guarded even after the
                ' error check.
                result = e.Result
            Catch ex As Exception
                flag = False
            End Try
        End If

        ' Covers both a failed read and a device that returned no array.
        If result Is Nothing Then
            flag = False
        End If

        If flag Then
            ' The clear and the refill happen under one hold of the lock, so readers never see a
            ' half-built list.
            presethandle.WaitOne()
            presetdictionary.Clear()

            For i As Integer = 0 To UBound(result)
                Dim devicepreset As cDevicePreset = New cDevicePreset
                devicepreset.token = result(i).token
                devicepreset.name = result(i).Name
                ' Unnamed presets share the empty key.
                If devicepreset.name Is Nothing Then
                    devicepreset.name = ""
                End If

                ' On duplicate names the first preset in the reply wins.
                If Not presetdictionary.ContainsKey(devicepreset.name) Then
                    presetdictionary.Add(devicepreset.name, devicepreset)
                End If
            Next

            presethandle.Set()
            ' Enables sendsetpresetcommand, and stays set for the life of the object.
            Interlocked.Exchange(presetsinitialized, 1)
        End If
    End Sub

    ''' <summary>
    ''' Same start, wait and cancel pattern, for the media service's GetProfile.
    ''' </summary>
    Private Sub onvifmediagetprofile(state As Object)
        Dim ptzcommand As cAsyncPTZParams = DirectCast(state, cAsyncPTZParams)
        Dim media As OnvifProfileS.MediaBinding = ptzcommand.onvifmedia
        AddHandler media.GetProfileCompleted, AddressOf onvifmediagetprofilecallback

        Try
            media.GetProfileAsync(profiletoken, ptzcommand)
        Catch ex As Exception
            onvifmediagetprofilecallback(media, Nothing)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(ptzcommand.waithandle, AddressOf timeoutcallback, ptzcommand, ptzcommand.timeout, True)
    End Sub

    ''' <summary>
    ''' Reads the profile's PTZ configuration; a profile without one ends initialization here, and
    ''' the PTZ timer retries later.
    ''' </summary>
    Private Sub onvifmediagetprofilecallback(sender As Object, e As OnvifProfileS.GetProfileCompletedEventArgs)
        Dim media As OnvifProfileS.MediaBinding = DirectCast(sender, OnvifProfileS.MediaBinding)
        RemoveHandler media.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
        media.Dispose()

        Dim flag As Boolean = True
        Dim ptzcommand As cAsyncPTZParams
        If e IsNot Nothing Then
            ptzcommand = DirectCast(e.UserState, cAsyncPTZParams)
            If ptzcommand IsNot Nothing Then
                ptzcommand.waithandle.Set()
            End If
        Else
            ptzcommand = Nothing
            flag = False
        End If

        If flag Then
            If e.Cancelled OrElse e.Error IsNot Nothing Then
                flag = False
            End If
        End If

        Dim result As OnvifProfileS.Profile = Nothing
        If flag Then
            Try
                result = e.Result
            Catch ex As Exception
                flag = False
            End Try
        End If

        If result Is Nothing Then
            flag = False
        End If

        If flag Then
            If result.PTZConfiguration IsNot Nothing Then
                ptzconfigurationtoken = result.PTZConfiguration.token
                ptzdefaultcontinuouspantiltvelocityspace = result.PTZConfiguration.DefaultContinuousPanTiltVelocitySpace
                ptzdefaultcontinuouszoomvelocityspace = result.PTZConfiguration.DefaultContinuousZoomVelocitySpace
                ptzdefaulttimeout = result.PTZConfiguration.DefaultPTZTimeout
                ' For example "PT10S" is expected to give 10; -1 marks the default timeout as
                ' unusable and turns timeout support off.
                ptzdefaulttimeoutseconds = parseiso8601duration(ptzdefaulttimeout)
                ptztimeoutsupported = (ptzdefaulttimeoutseconds > -1)

                ' Chained from here so the options request always has the configuration token it
                ' needs.
                sendgetconfigurationoptionscommand()
            End If
        End If
    End Sub

    Private Sub onvifptzgetconfigurationoptions(state As Object)
        Dim ptzcommand As cAsyncPTZParams = DirectCast(state, cAsyncPTZParams)
        Dim ptz As OnvifProfileS.PTZ = ptzcommand.onvifptz
        AddHandler ptz.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback

        Try
            ' ptzconfigurationtoken was set by the profile callback just before this request was
            ' queued.
            ptz.GetConfigurationOptionsAsync(ptzconfigurationtoken, ptzcommand)
        Catch ex As Exception
            onvifptzgetconfigurationoptionscallback(ptz, Nothing)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(ptzcommand.waithandle, AddressOf timeoutcallback, ptzcommand, ptzcommand.timeout, True)
    End Sub

    ''' <summary>
    ''' Finishes initialization: clamps the move timeout, finds the generic speed spaces, stops the
    ''' PTZ timer and enables moves.
    ''' </summary>
    Private Sub onvifptzgetconfigurationoptionscallback(sender As Object, e As OnvifProfileS.GetConfigurationOptionsCompletedEventArgs)
        Dim ptz As OnvifProfileS.PTZ = DirectCast(sender, OnvifProfileS.PTZ)
        RemoveHandler ptz.GetConfigurationOptionsCompleted, AddressOf onvifptzgetconfigurationoptionscallback
        ptz.Dispose()

        Dim flag As Boolean = True
        Dim ptzcommand As cAsyncPTZParams
        If e IsNot Nothing Then
            ptzcommand = DirectCast(e.UserState, cAsyncPTZParams)
            If ptzcommand IsNot Nothing Then
                ptzcommand.waithandle.Set()
            End If
        Else
            ptzcommand = Nothing
            flag = False
        End If

        If flag Then
            If e.Cancelled OrElse e.Error IsNot Nothing Then
                flag = False
            End If
        End If

        Dim result As OnvifProfileS.PTZConfigurationOptions = Nothing
        If flag Then
            Try
                result = e.Result
            Catch ex As Exception
                flag = False
            End Try
        End If

        If result Is Nothing Then
            flag = False
        End If

        If flag Then

            ' A missing range or a min/max that will not parse leaves -1 in the seconds fields.
            If result.PTZTimeout IsNot Nothing Then
                ptztimeoutmin = result.PTZTimeout.Min
                ptztimeoutmax = result.PTZTimeout.Max
                ptztimeoutminseconds = parseiso8601duration(ptztimeoutmin)
                ptztimeoutmaxseconds = parseiso8601duration(ptztimeoutmax)
            Else
                ptztimeoutminseconds = -1
                ptztimeoutmaxseconds = -1
            End If

            ' Timeout support needs a parsed default plus both ends of the range.
            If ptztimeoutsupported Then
                If ptztimeoutminseconds = -1 OrElse ptztimeoutmaxseconds = -1 Then
                    ptztimeoutsupported = False
                End If
            End If

            ' Missing ends become 0 and Integer.MaxValue so the clamp below never fails; those
            ' ends are then unbounded.
            If ptztimeoutminseconds = -1 Then
                ptztimeoutminseconds = 0
            End If

            If ptztimeoutmaxseconds = -1 Then
                ptztimeoutmaxseconds = Integer.MaxValue
            End If

            ' Reset first, so a device that later stops listing these spaces leaves them empty
            ' rather than stale.
            ptzdefaultgenericpantiltspeedspace = ""
            ptzdefaultgenericzoomspeedspace = ""

            If result.Spaces IsNot Nothing Then
                If result.Spaces.PanTiltSpeedSpace IsNot Nothing Then
                    For i As Integer = 0 To UBound(result.Spaces.PanTiltSpeedSpace)
                        ' Matches by URI suffix, ignoring case and a trailing slash; the first
                        ' match wins.
                        If result.Spaces.PanTiltSpeedSpace(i).URI IsNot Nothing AndAlso result.Spaces.PanTiltSpeedSpace(i).URI.TrimEnd("/"c).EndsWith("/genericspeedspace", StringComparison.OrdinalIgnoreCase) Then
                            ptzdefaultgenericpantiltspeedspace = result.Spaces.PanTiltSpeedSpace(i).URI
                            Exit For
                        End If
                    Next
                End If

                If result.Spaces.ZoomSpeedSpace IsNot Nothing Then
                    For i As Integer = 0 To UBound(result.Spaces.ZoomSpeedSpace)
                        If result.Spaces.ZoomSpeedSpace(i).URI IsNot Nothing AndAlso result.Spaces.ZoomSpeedSpace(i).URI.TrimEnd("/"c).EndsWith("/zoomgenericspeedspace", StringComparison.OrdinalIgnoreCase) Then
                            ptzdefaultgenericzoomspeedspace = result.Spaces.ZoomSpeedSpace(i).URI
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Example: a range of 1 to 60 seconds gives "PT60S", a range of 1 to 3600 gives
            ' "PT300S", and a minimum of 600 gives "PT600S".
            If ptztimeoutsupported Then
                If PTZTIMEOUT < ptztimeoutminseconds Then
                    ptzrealtimeout = "PT" + solrenor.cConvert.ToString(ptztimeoutminseconds) + "S"
                ElseIf PTZTIMEOUT > ptztimeoutmaxseconds Then
                    ptzrealtimeout = "PT" + solrenor.cConvert.ToString(ptztimeoutmaxseconds) + "S"
                Else
                    ptzrealtimeout = "PT" + solrenor.cConvert.ToString(PTZTIMEOUT) + "S"
                End If
            Else
                ptzrealtimeout = Nothing
            End If

            ' The lock and the Nothing check keep this from racing Close; after this the profile
            ' is no longer polled.
            ptztimerhandle.WaitOne()
            If ptztimer IsNot Nothing Then
                ptztimer.Change(Timeout.Infinite, Timeout.Infinite)
            End If

            ptztimerhandle.Set()
            ' Set last, so sendnextptzcommand only sees ptzinitialized = 1 once every field above
            ' is in place.
            Interlocked.Exchange(ptzinitialized, 1)
        End If
    End Sub

    ''' <summary>
    ''' Prepares a new proxy: address 0 selects the media service URL and 1 the PTZ service URL; any
    ''' other value leaves Url unchanged.
    ''' </summary>
    Private Sub setupsoapclient(address As Integer, protocol As WebServicesClientProtocol, authtype As Integer)
        Select Case address
            Case 0
                protocol.Url = fullmediaaddress
            Case 1
                protocol.Url = fullptzaddress
        End Select

        ' Uses the value from before this call, so the first proxy ever built does not
        ' pre-authenticate and every later one does.
        protocol.PreAuthenticate = allowpreauthenticate
        protocol.Proxy = Nothing
        ' SOAP-level timeout in milliseconds, separate from the shorter wait handled by
        ' timeoutcallback.
        protocol.Timeout = 10000

        allowpreauthenticate = True

        ' Credentials are added only when both username and password are non-empty.
        If username <> "" AndAlso password <> "" Then
            authenticateprotocol(protocol, username, password, authtype)
        End If
    End Sub

    ''' <summary>
    ''' authtype 1 sends the WS-Security UsernameToken password in plain text and 2 sends it hashed;
    ''' any other type adds neither a token nor HTTP credentials.
    ''' </summary>
    Private Sub authenticateprotocol(protocol As WebServicesClientProtocol, username As String, password As String, type As Integer)
        Dim token As UsernameToken
        Select Case type
            Case 1
                token = New UsernameToken(username, password, PasswordOption.SendPlainText)
            Case 2
                token = New UsernameToken(username, password, PasswordOption.SendHashed)
            Case Else
                Exit Sub
        End Select

        Dim assertion As cSecurityAssertion = New cSecurityAssertion(token)
        Dim securitypolicy As Policy = New Policy()
        securitypolicy.Assertions.Add(New cAddressingAssertion)
        ' HTTP credentials are set alongside the SOAP security token in a policy that also holds
        ' cAddressingAssertion.
        protocol.Credentials = New NetworkCredential(username, password)
        securitypolicy.Assertions.Add(assertion)
        protocol.SetPolicy(securitypolicy)
    End Sub

    Private Function getpresetnameforid(id As Integer) As String
        Return PRESETPREFIX + solrenor.cConvert.ToString(id)
    End Function

    ''' <summary>
    ''' Returns Nothing when the name is not cached, which the goto and delete paths treat as
    ''' "nothing to send".
    ''' </summary>
    Private Function getpresettokenforname(name As String) As String
        Dim devicepreset As cDevicePreset = Nothing

        Dim token As String
        ' Held only for the lookup, so it does not wait on any network call.
        presethandle.WaitOne()
        If presetdictionary.TryGetValue(name, devicepreset) Then
            token = devicepreset.token
        Else
            token = Nothing
        End If
        presethandle.Set()

        Return token
    End Function

    ''' <summary>
    ''' Polls the preset list every four minutes for the life of the object.
    ''' </summary>
    Private Sub presettimercallback(state As Object)
        sendgetpresetscommand()
    End Sub

    ''' <summary>
    ''' Retries the profile → configuration-options chain until it succeeds and stops this timer.
    ''' </summary>
    Private Sub ptztimercallback(state As Object)
        sendgetprofilecommand()
    End Sub

    ''' <summary>
    ''' Called once per request by RegisterWaitForSingleObject; does nothing when the event was set
    ''' in time.
    ''' </summary>
    Private Sub timeoutcallback(state As Object, timedout As Boolean)
        If timedout Then
            Dim ptzcommand As cAsyncPTZParams = DirectCast(state, cAsyncPTZParams)

            ' Cancelling with the same userState ends the pending call, whose completion handler
            ' then sees Cancelled and treats it as a failure; errors from an already disposed or
            ' finished proxy are ignored.
            If ptzcommand.onvifmedia IsNot Nothing Then
                Try
                    ptzcommand.onvifmedia.CancelAsync(ptzcommand)
                Catch ex As Exception
                    ' eat the exception
                End Try
            End If

            If ptzcommand.onvifptz IsNot Nothing Then
                Try
                    ptzcommand.onvifptz.CancelAsync(ptzcommand)
                Catch ex As Exception
                    ' eat the exception
                End Try
            End If
        End If
    End Sub

End Class
