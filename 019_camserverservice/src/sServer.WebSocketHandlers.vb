Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Threading.Thread
Imports System.Math
Imports System.Net.Mail
Imports System.Net

Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileSystem
Imports Microsoft.VisualBasic.Strings

Imports solrenor
Imports belnotec
Imports pelbera
Imports selrorex
Imports pelverex
Imports jalderex
Imports belsarel
Imports zalvatra
Imports privaza
Imports seltanex
Imports quavetra
Imports priraren

Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports drasario
Imports talrito

Imports Microsoft.Web.Services3
Imports System.Management
Imports System.Data.Common
Imports System.Drawing
Imports dalbemex
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.VisualBasic.CallType

Partial Public Class sServer
    Inherits ServiceBase

#Region "WEBSOCKETCLIENTS"

#End Region

    ''' <summary>
    ''' Handles a web client's zoom command. The zoom value arrives offset by 1000, so 1000 means 0
    ''' and 995 becomes -5 after the subtraction. Anything outside ±PTZMAXTOURS after the offset, or
    ''' sent without PTZ permission on the camera, is dropped without a reply.
    ''' </summary>
    Private Sub sslhandleptzzoom(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal zoom As Integer)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        zoom -= 1000
        If zoom < -PTZMAXTOURS OrElse zoom > PTZMAXTOURS OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.PTZ, Nothing) = False Then Return
        ' The client's PTZ priority for this camera goes to commonptzhandlerex, which decides
        ' whether this user may take control of the camera.
        Dim rfcpriority As Integer = context.GetCameraPTZPriority(deviceid)
        Dim snewid As Short = deviceid
        ' Both the requested camera and any camera it redirects to must have a descriptor and a
        ' PTZ driver. The array index is the camera id minus one, so camera 1 uses slot 0.
        If basedevicedescriptors(snewid - 1) Is Nothing OrElse baseptzdrivers(snewid - 1) Is Nothing Then Return
        ' A nonzero ptzdeviceid sends the command to that other camera instead. From here on every
        ' check, the driver call and the log line use the redirected id in snewid.
        If basedevicedescriptors(snewid - 1).ptzdeviceid Then
            snewid = CType(basedevicedescriptors(snewid - 1).ptzdeviceid, Short)
            If basedevicedescriptors(snewid - 1) Is Nothing OrElse baseptzdrivers(snewid - 1) Is Nothing Then Return
        End If
        Dim manual As Boolean
        ' Zoom passes 0 as the preset and True where the preset handler passes False. If
        ' commonptzhandlerex refuses, for example because a higher-priority user holds the camera,
        ' nothing moves.
        If commonptzhandlerex(snewid, context.userinternalid, rfcpriority, 0, True, manual, False) = False Then Return
        baseptzdrivers(snewid - 1).Zoom(zoom)
        ' Zoom is logged only when commonptzhandlerex reports manual control through the ByRef
        ' flag. A preset move is logged every time.
        If manual Then
            Dim rfclog As String = StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(snewid)})
            sendlogitemtoadministrator(context.userid, context.userinternalid, "PTZCORE", rfclog)
        End If
    End Sub

    ''' <summary>
    ''' Moves a camera to a preset. The preset id and the speed must each lie between 1 and
    ''' PTZMAXTOURS. Unlike zoom, these values carry no 1000 offset. The same redirect and priority
    ''' checks as sslhandleptzzoom apply.
    ''' </summary>
    Private Sub sslhandleptzgotopreset(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal presetid As Integer, ByVal speed As Integer)
        If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse presetid < 1 OrElse presetid > PTZMAXTOURS OrElse speed < 1 OrElse speed > PTZMAXTOURS OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.PTZ, Nothing) = False Then Return
        Dim rfcpriority As Integer = context.GetCameraPTZPriority(deviceid)
        Dim snewid As Short = deviceid
        If basedevicedescriptors(snewid - 1) Is Nothing OrElse baseptzdrivers(snewid - 1) Is Nothing Then Return
        If basedevicedescriptors(snewid - 1).ptzdeviceid Then
            snewid = CType(basedevicedescriptors(snewid - 1).ptzdeviceid, Short)
            If basedevicedescriptors(snewid - 1) Is Nothing OrElse baseptzdrivers(snewid - 1) Is Nothing Then Return
        End If
        Dim manual As Boolean
        If commonptzhandlerex(snewid, context.userinternalid, rfcpriority, presetid, False, manual, False) = False Then Return
        baseptzdrivers(snewid - 1).GotoPreset(presetid, speed)
        Dim rfclog As String = StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(snewid), Converter.ToString(presetid)})
        sendlogitemtoadministrator(context.userid, context.userinternalid, "PTZGOPRESET", rfclog)
    End Sub

    ''' <summary>
    ''' Checks a web client's login and answers with a "login" command of "ok" or "badlogin". Every
    ''' badlogin reply also marks the socket to close. The LDAP path and the unconfirmed-user path
    ''' finish on the thread pool, and this method queues no reply for them.
    ''' </summary>
    Private Sub sslhandlelogin(ByVal websocket As StateWebSocket, ByVal username As String, ByVal password As String, ByVal platform As String, ByVal domain As String, ByVal allowrace As Boolean)
        Dim responsearray() As String = New String() {"login", "ok"}

        Dim logincode As Integer = -1
        Dim userid As Integer
        Dim userinternalid As Long

        ' The quotes in the username are doubled so that the name stays a literal inside the
        ' DataTable filter. For example, O'Neil becomes O''Neil. An unknown name leaves userid at
        ' 0 and ends in badlogin.
        Dim searchrows() As MainAdministratorDataSet.USERSRow = administratordataset.USERS.Select("username='" + username.Replace("'", "''") + "'")
        If searchrows.Length > 0 Then
            userid = searchrows(0).id
            userinternalid = searchrows(0).internalid
        End If

        ' A known user who is not yet in confirmeduserstore is handed to asynclogin when allowrace
        ' is set. Otherwise userid is cleared, which forces badlogin.
        If userid > 0 AndAlso confirmeduserstore.Contains(userid) = False Then
            If allowrace Then
                ThreadPool.QueueUserWorkItem(AddressOf asynclogin, New AsyncLoginState With {.websocket = websocket, .username = username, .password = password, .platform = platform})
                Return
            End If
            userid = 0
        End If

        Dim authid As Integer
        If userid > 0 Then
            Dim userctx As BaseClientContext = New BaseClientContext(websocket, username, searchrows(0).id, searchrows(0).internalid, password, platform, If(searchrows(0).group = "ADMINISTRATOR", searchrows(0).adminsection, ""))
            ' A user who is in a group at this day and quarter of the schedule takes the group's
            ' authorization type. If that group row is missing, authid stays 0, which means the
            ' local password check.
            Dim usergroup As Integer = userctx.GetUserGroup(administratordataset.USERS, globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex(), dynamicschedules)
            If usergroup > 0 Then
                Dim searchrowsgroup() As MainAdministratorDataSet.USERGROUPRow = administratordataset.USERGROUP.Select("id=" + Converter.ToString(usergroup))
                If searchrowsgroup.Length > 0 Then
                    authid = searchrowsgroup(0).authorization
                End If
            Else
                authid = searchrows(0).authorization
            End If
            Select Case authid
                Case 0
                    ' Type 0 compares the stored value with the MD5 hash of the given password.
                    If searchrows(0).password = HashHelper.MD5Hash(password) Then logincode = 0
                Case 1
                    ' Type 1 with no domain hands the check to asyncldaplogin when LDAPDOMAIN is
                    ' set. A domain of "ok" is accepted here as it stands. Any other domain, or no
                    ' LDAPDOMAIN, leaves logincode at -1.
                    If domain = "" Then
                        Dim confdomain As String = getsystemvalue(0, "LDAPDOMAIN")
                        If confdomain <> "" Then
                            Dim ldaptlsport As Integer = Converter.ToInteger(getsystemvalue(0, "LDAPTLSPORT"), True)
                            ThreadPool.QueueUserWorkItem(AddressOf asyncldaplogin, New AsyncLoginState With {.websocket = websocket, .username = username, .password = password, .platform = platform, .ldapdomain = confdomain, .ldaptlsport = ldaptlsport})
                            Return
                        End If
                    ElseIf domain = "ok" Then
                        logincode = 0
                    End If
            End Select
        End If

        If logincode = -1 Then
            responsearray(1) = "badlogin"
            websocket.closeconnection = True
            websocketserver.QueueCommand(websocket, responsearray)
            Return
        End If

        Dim userprofile As String = getuserprofile(userid)

        ' A profile of "NO" refuses the login even when the password was correct.
        If userprofile = "NO" Then
            responsearray(1) = "badlogin"
            websocket.closeconnection = True
            websocketserver.QueueCommand(websocket, responsearray)
            Return
        End If

        Dim returnvalue As BaseClientContext = Nothing
        ' If the user already has a session, that session is closed, over its raw socket or its
        ' WebSocket. This new attempt is also refused, so a duplicate login leaves neither
        ' connection open.
        If clientmainstore.TryGetValue(userinternalid, returnvalue) Then
            If returnvalue.protocoltype = SecurityCommon.ConnectionTypes.SOCKET Then
                clientcommander.Close(returnvalue.clientcontext, SecurityCommon.ControlCommands.CLOSE_FORCED)
            Else
                websocketserver.CloseSocket(returnvalue.websocket, True)
            End If
            responsearray(1) = "badlogin"
            websocket.closeconnection = True
            websocketserver.QueueCommand(websocket, responsearray)
            Return
        End If

        ' The context is registered before the password policy is checked so that
        ' updateusercontextsecurity and manageguards see the user. The policy step below takes the
        ' registration back out if the password fails.
        Dim ctx As BaseClientContext = New BaseClientContext(websocket, username, userid, userinternalid, password, platform, If(searchrows(0).group = "ADMINISTRATOR", searchrows(0).adminsection, ""))
        clientmainstore.Add(userinternalid, ctx)
        clienthelpstore(userid) = userinternalid
        updateusercontextsecurity(userinternalid)
        manageguards()

        Dim pwdexpired As Boolean = False
        ' Only local passwords (type 0) are checked against the policy. A password equal to the
        ' username, ignoring case, always counts as expired.
        If authid = 0 Then
            If String.Compare(ctx.username, ctx.userplainpassword, True) = 0 Then
                pwdexpired = True
            Else
                pwdexpired = Not CommonShared.IsPasswordCompatibleWithPolicy(ctx.userplainpassword, userpolicyparams(0), userpolicyparams(1), False)
            End If
        End If
        If pwdexpired Then
            clientmainstore.Remove(userinternalid)
            clienthelpstore.Remove(userid)
            manageguards()
            responsearray(1) = "badlogin"
            websocket.closeconnection = True
            websocketserver.QueueCommand(websocket, responsearray)
        Else
            ' On success the socket is bound to the user's internal id, and expectedcommand is
            ' cleared so that later commands on it are accepted.
            websocketserver.QueueCommand(websocket, responsearray)
            websocket.userinternalid = userinternalid
            websocket.expectedcommand = ""
        End If

    End Sub

    ''' <summary>
    ''' Only the "server" dataset is served. Any other name gets no reply. The tables come from
    ''' getwebdataset for this user's context and are sent as JSON in a fixed order: DEVICES,
    ''' PRESETS, SYMBOLICNAMES, DYNAMICEVENT, COMPLEXEVENT.
    ''' </summary>
    Private Sub sslhandledatasetget(ByVal context As BaseClientContext, ByVal datasetname As String)
        Select Case datasetname
            Case "server"
                Dim webdataset As WebServerDataSet = getwebdataset(context, serverdataset, True)
                Dim responsearray() As String = New String() {"dataset", "get", datasetname, SimpleJSON.SerializeDataTable(webdataset.DEVICES), SimpleJSON.SerializeDataTable(webdataset.PRESETS), SimpleJSON.SerializeDataTable(webdataset.SYMBOLICNAMES), SimpleJSON.SerializeDataTable(webdataset.DYNAMICEVENT), SimpleJSON.SerializeDataTable(webdataset.COMPLEXEVENT)}
                websocketserver.QueueCommand(context.websocket, responsearray)
                ' The flag is set only after the reply has been queued.
                context.websocket.userdatastatus = True
        End Select
    End Sub

    ''' <summary>
    ''' Asks a recorder for one replay sample at a client timestamp. The sample goes to the replay
    ''' socket that recorderinterfaceprovider resolves from connectionid. An unknown connection,
    ''' missing Replay permission, or a time before the allowed window ends the request with no
    ''' reply.
    ''' </summary>
    Private Sub sslhandlemedialoadsample(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal replayparams As Integer)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        timestamp = convertjavatimestamp(timestamp)
        If timestamp < 1 OrElse connectionid < 1 Then Return
        Dim context_webapp As MediaReplayContext = recorderinterfaceprovider.ResolveWebSocketConnection(connectionid)
        If context_webapp Is Nothing OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Return

        ' getrecordercontext returns 255 when no recorder can serve this camera and time.
        Dim recorderid As Integer = getrecordercontext(deviceid, timestamp, True, True)
        If recorderid = 255 Then Return
        Dim limit_mthcall As Integer = context.GetCameraRecordLimit(deviceid)
        Dim remval As Long
        recordremovalstore.TryGetValue(deviceid, remval)
        Dim minvideoticks As Long
        ' The record limit counts hours back from now in UTC file time. The bound that applies is
        ' the later of that limit and the removal mark in recordremovalstore. With a 24-hour
        ' limit, for example, nothing older than one day back can be loaded.
        If limit_mthcall > 0 Then
            minvideoticks = System.DateTime.UtcNow.AddHours(-limit_mthcall).ToFileTimeUtc()
        End If
        If remval > minvideoticks Then minvideoticks = remval
        If timestamp < minvideoticks Then Return

        Dim loadmetadata As Boolean = context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Metadata, Nothing)
        ' replayparams packs the session above bit 8 and the direction in the low byte. For
        ' example, &H0302 gives session 3 and direction 2.
        context_webapp.replaysession = replayparams >> 8
        context_webapp.replaydirection = replayparams And &HFF
        Dim loadflags As Integer
        ' loadflags is 1 for every direction other than 1.
        If context_webapp.replaydirection <> 1 Then loadflags = 1
        Dim checkprotection As ProtectController = baseprotectcontrollers(deviceid - 1)
        ' A protect controller can refuse this timestamp at the user's protect level. In that case
        ' nothing is loaded.
        If checkprotection IsNot Nothing AndAlso checkprotection.ValidateTimestamp(timestamp, context.GetCameraProtectLevel(deviceid)) = False Then Return
        recorders(recorderid).LoadSample(deviceid, timestamp, connectionid, loadflags, 0, 0, False, loadmetadata, context_webapp)

        Dim extltimeticks As Long = System.DateTime.UtcNow.Ticks
        Dim synclog As Boolean
        ' The RECREPLAY log entry is written at most once per REPLAYMINLOGINTERVAL ticks for each
        ' replay context. This keeps a sequence of sample requests from filling the log.
        If extltimeticks > context_webapp.lastmediaticks + REPLAYMINLOGINTERVAL Then
            context_webapp.lastmediaticks = extltimeticks
            synclog = True
        End If
        If synclog Then
            Dim rfclog As String = StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid), Converter.ToString(timestamp), "0"})
            sendlogitemtoadministrator(context.userid, context.userinternalid, "RECREPLAY", rfclog)
        End If
    End Sub

    ''' <summary>
    ''' Opens a live stream from the matrix onto a web socket. streamfps, streamindex and metadata
    ''' are 0/1 switches. Without Neural permission the metadata request is forced to 0 rather than
    ''' refused.
    ''' </summary>
    Private Sub sslhandlemediaopen(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal connectionid As Long, ByVal streamfps As Short, ByVal streamindex As Integer, ByVal metadata As Integer)
        If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse connectionid < 1 OrElse streamfps > 1 OrElse streamindex > 1 OrElse metadata > 1 Then Return
        If context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Live, Nothing) = False Then Return
        If context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Neural, Nothing) = False Then metadata = 0

        Dim selectedfps As Double
        If streamindex = 0 Then
            Dim selectedrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" + Converter.ToString(deviceid) + " AND streamid=1")
            If selectedrows.Length = 0 Then Return
            ' The stored frame rates are divided by 60, so a stored 1500 gives 25 fps. streamfps 0
            ' picks the primary rate and 1 the secondary. streamindex 0 reads stream 1 of STREAMS,
            ' and 1 reads SECONDSTREAM.
            selectedfps = If(streamfps = 0, selectedrows(0).primaryframerate / 60.0, selectedrows(0).secondaryframerate / 60.0)
        Else
            Dim selectedrows() As MainServerDataSet.SECONDSTREAMRow = serverdataset.SECONDSTREAM.Select("deviceid=" + Converter.ToString(deviceid))
            If selectedrows.Length = 0 Then Return
            selectedfps = If(streamfps = 0, selectedrows(0).primaryframerate / 60.0, selectedrows(0).secondaryframerate / 60.0)
        End If

        Dim daid As Integer = globaltimer.GetDayIndex()
        Dim qtid As Integer = globaltimer.GetQuarterIndex()
        Dim usergroup As Integer = context.GetUserGroup(administratordataset.USERS, daid, qtid, dynamicschedules)

        Dim neuralpermission As Boolean = context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Metadata, Nothing)
        ' Neural metadata is sourced only for the first stream (index 0) and only when the client
        ' asked for it.
        Dim neuralsource As Boolean = If(streamindex = 0 AndAlso metadata > 0, True, False)

        If basematrix.OpenWebSocketStream(context.userinternalid, usergroup, deviceid, streamindex, connectionid, selectedfps, streamfps, neuralpermission, neuralsource) Then
            ' jsondatasubscribers counts the open neural streams of each camera. The first
            ' subscriber calls manageneuralsources, and later ones only raise the count.
            If neuralsource Then
                Dim oldcount As Integer
                jsondatasubscribers.TryGetValue(deviceid, oldcount)
                oldcount += 1
                jsondatasubscribers(deviceid) = oldcount
                If oldcount = 1 Then manageneuralsources(deviceid)
            End If
            Dim rfclog As String = StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid)})
            sendlogitemtoadministrator(context.userid, context.userinternalid, "LIVEVIDEO", rfclog)
        End If
    End Sub

    ''' <summary>
    ''' Sends a camera's per-day, per-hour recording statistics, cut down by the user's record limit
    ''' and the removal marks, together with the server's UTC offset and this year's daylight data.
    ''' </summary>
    Private Sub sslhandlemedialoadstats(ByVal context As BaseClientContext, ByVal deviceid As Short)
        If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Return
        Dim limit_mthcall As Integer = context.GetCameraRecordLimit(deviceid)
        'Send stats
        Dim rfcrd As SQLiteResultSet = controldata.RunResult("SELECT * FROM statex WHERE deviceid=" + Converter.ToString(deviceid) + " ORDER BY day")
        ' Each statex row carries the day in column 0 and the device id in column 1. Column 2 is
        ' skipped, and the 24 hour columns follow, so every record built here has one column fewer
        ' than statex.
        Dim colamt As Integer = rfcrd.ColumnCount
        Dim subrs As SQLiteResultSet = New SQLiteResultSet(colamt - 1)
        Dim rfcday As Integer
        While rfcrd.Read()
            Dim newday As Integer = Converter.ToInteger(rfcrd.Item(0), True)
            Dim newdocs() As String = New String(colamt - 2) {}
            Dim d As Integer = 0
            ' The index d runs 0, 1, 3, 4, and so on, skipping column 2. With 27 statex columns,
            ' the 26 values become day, deviceid and h0 to h23.
            For i As Integer = 0 To newdocs.Length - 1
                newdocs(i) = rfcrd.Item(d)
                d += 1
                If d = 2 Then d += 1
            Next
            ' The rows arrive sorted by day, so rows of the same day are adjacent and merge into
            ' one record from column 2 onward. A new day starts a new record.
            If rfcday = newday Then
                subrs.MergeRecord(newdocs, 2, 2)
            Else
                subrs.AddRecord(newdocs)
                rfcday = newday
            End If
        End While
        Dim removalstore As Dictionary(Of Short, Long) = parserecordlimits(Converter.ToString(deviceid) + ":" + Converter.ToString(limit_mthcall))
        ' Apply limits
        If removalstore.Count > 0 OrElse recordremovalstore.Count > 0 Then applylimitstorecordings(subrs, removalstore, recordremovalstore, True)
        subrs.ReadIndex = -1
        Dim dtstateex As WebServerDataSet.RECORDSTATEXDataTable = New WebServerDataSet.RECORDSTATEXDataTable
        While subrs.Read()
            Dim nr As WebServerDataSet.RECORDSTATEXRow = dtstateex.NewRECORDSTATEXRow
            nr.day = Converter.ToInteger(subrs.Item(0), True)
            nr.deviceid = Converter.ToInteger(subrs.Item(1), True)
            nr.h0 = subrs.Item(2)
            nr.h1 = subrs.Item(3)
            nr.h2 = subrs.Item(4)
            nr.h3 = subrs.Item(5)
            nr.h4 = subrs.Item(6)
            nr.h5 = subrs.Item(7)
            nr.h6 = subrs.Item(8)
            nr.h7 = subrs.Item(9)
            nr.h8 = subrs.Item(10)
            nr.h9 = subrs.Item(11)
            nr.h10 = subrs.Item(12)
            nr.h11 = subrs.Item(13)
            nr.h12 = subrs.Item(14)
            nr.h13 = subrs.Item(15)
            nr.h14 = subrs.Item(16)
            nr.h15 = subrs.Item(17)
            nr.h16 = subrs.Item(18)
            nr.h17 = subrs.Item(19)
            nr.h18 = subrs.Item(20)
            nr.h19 = subrs.Item(21)
            nr.h20 = subrs.Item(22)
            nr.h21 = subrs.Item(23)
            nr.h22 = subrs.Item(24)
            nr.h23 = subrs.Item(25)
            dtstateex.AddRECORDSTATEXRow(nr)
        End While

        ' The client gets the base UTC offset and the daylight serialization for the current year
        ' only, for laying out the hour columns.
        Dim shift As Integer = ServerTimeZoneInfo.GetBaseUTCOffset()
        Dim year As Integer = Now().Year
        Dim serialization As String = serializedaylightdata(year, year)
        Dim responsearray() As String = New String() {"media", "loadstats", Converter.ToString(deviceid), Converter.ToString(shift), serialization, SimpleJSON.SerializeDataTable(dtstateex)}
        websocketserver.QueueCommand(context.websocket, responsearray)
    End Sub

    ''' <summary>
    ''' Drives one relay output of a device. The pulse arrives offset by 1000: 999 deactivates, 1000
    ''' activates with no end, and 1005 activates with a duration of 5000 passed to Activate.
    ''' Outputs 1 to 8 are accepted, further limited by the device type's output count when a type
    ''' is set.
    ''' </summary>
    Private Sub sslhandleoutputpulse(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal output As Integer, ByVal pulse As Integer)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        pulse = pulse - 1000
        If output < 1 OrElse output > 8 OrElse pulse < -1 OrElse pulse > 300 OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Output, Nothing) = False Then Return
        If basefileparsers(deviceid - 1, 0) Is Nothing AndAlso baseioparsers(deviceid - 1) Is Nothing Then Return
        Dim olownerdsrows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" + Converter.ToString(deviceid))
        If olownerdsrows.Length = 0 Then Return
        If olownerdsrows(0).devicetypeid > 0 Then
            Dim rfctype As MainDeviceType = getdevicetype(olownerdsrows(0))
            If output > rfctype.outputs Then Return
        End If
        ' A file parser in slot 0 takes precedence. It gets the zero-based output index, and the
        ' pulse value is ignored.
        If basefileparsers(deviceid - 1, 0) IsNot Nothing Then
            basefileparsers(deviceid - 1, 0).Control(output - 1)
        Else
            Dim mxslice As Integer = pulse
            Select Case mxslice
                Case -1
                    baseioparsers(deviceid - 1).Deactivate(output, Integer.MaxValue)
                Case 0
                    baseioparsers(deviceid - 1).Activate(output, Integer.MaxValue)
                Case Else
                    baseioparsers(deviceid - 1).Activate(output, pulse * 1000)
            End Select
        End If
        Dim rfclog As String = StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid), Converter.ToString(output), Converter.ToString(pulse)})
        sendlogitemtoadministrator(context.userid, context.userinternalid, "OUTPUT", rfclog)
    End Sub

    ''' <summary>
    ''' Starts an export of a time span to httpexportpath. The recorder reports back through
    ''' mediaexporttaskcallback. Exporting requires Export permission, and the DBox and Metadata
    ''' permissions choose what goes into the export.
    ''' </summary>
    Private Sub sslhandlemediaexport(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal starttime As Long, ByVal stoptime As Long)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        starttime = convertjavatimestamp(starttime)
        stoptime = convertjavatimestamp(stoptime)
        If starttime < 1 OrElse stoptime < 1 OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Export, dualloginmap) = False Then Return
        Dim limit_mthcall As Integer = context.GetCameraRecordLimit(deviceid)
        Dim remval As Long
        recordremovalstore.TryGetValue(deviceid, remval)
        Dim dbox As Boolean = context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.DBox, Nothing)
        Dim maskzones As Boolean = context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Metadata, Nothing)
        ' When getrecordercontext returns -1, the export falls back to recorder 0.
        Dim passtorecorderid As Integer = getrecordercontext(deviceid, starttime, False, True)
        If passtorecorderid = -1 Then passtorecorderid = 0
        Dim intervals As List(Of ProtectInterval) = New List(Of ProtectInterval)({New ProtectInterval(starttime, stoptime, 0)})
        Dim checkprotection As ProtectController = baseprotectcontrollers(deviceid - 1)
        ' A protect controller may trim the span. The export goes ahead only if exactly one
        ' allowed interval remains, and that interval replaces the requested start and stop.
        If checkprotection IsNot Nothing Then
            intervals = checkprotection.ValidateInterval(starttime, stoptime, context.GetCameraProtectLevel(deviceid))
            If intervals.Count <> 1 Then Return
            starttime = intervals(0).starttime
            stoptime = intervals(0).stoptime
        End If
        ' The span is compared in the same file-time units as the replay limit above. 50000000 is
        ' 5 seconds and 18000000000 is 30 minutes, so spans outside 5 seconds to 30 minutes are
        ' refused.
        If stoptime - starttime < 50000000L OrElse stoptime - starttime > 18000000000L Then Return

        ' Each client context runs one export at a time. A request is dropped without reply while
        ' webdatadownload is nonzero.
        If context.webdatadownload > 0 Then Return

        context.webdatadownload = 1

        Dim responsearray() As String = New String() {"media", "exportstart", Converter.ToString(deviceid)}
        websocketserver.QueueCommand(context.websocket, responsearray)
        Dim exporttask As MediaExportTask = New MediaExportTask(httpexportpath, deviceid, starttime, stoptime, limit_mthcall, remval, dbox, maskzones)

        exporttask.SetContext(context)
        exporttask.SetCallback(AddressOf mediaexporttaskcallback)
        recorders(passtorecorderid).Export(exporttask)

        Dim rfclog As String = StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid), Converter.ToString(starttime), Converter.ToString(stoptime)})
        sendlogitemtoadministrator(context.userid, context.userinternalid, "RECDOWNLOAD", rfclog)
    End Sub

    ''' <summary>
    ''' Runs when a socket connects. Each connection is routed by its path: /control needs nothing
    ''' more here, /livemedia joins the matrix, and /replaymedia joins the recorder interface
    ''' provider. If the shared mutex is busy, the socket is not registered anywhere.
    ''' </summary>
    Private Sub websocketstatus1handler(ByVal websocket As StateWebSocket)
        If sharedmutex.TryEnter() = False Then Return

        Select Case websocket.path

            Case "/control"

            Case "/livemedia"
                basematrix.AddWebSocket(websocket)

            Case "/replaymedia"
                websocket.SetMessageLimits(0, 2)
                recorderinterfaceprovider.AddWebSocket(websocket)

        End Select

        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' A disconnect is handed to websocketdisconnectedhandler on the thread pool, so the mutex is
    ''' held only long enough to queue it. When the mutex is busy, the disconnect is not processed.
    ''' </summary>
    Private Sub websocketstatus2handler(ByVal websocket As StateWebSocket)
        If sharedmutex.TryEnter() = False Then Return
        ThreadPool.QueueUserWorkItem(AddressOf websocketdisconnectedhandler, websocket)
        sharedmutex.Leave()
    End Sub

End Class
