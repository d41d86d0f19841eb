Imports System.IO
Imports System.Threading
Imports solrenor
Imports belnotec
Imports pelbera
Imports privaza
Imports pelverex

Partial Public Class sServer
    Inherits ServiceProcess.ServiceBase

    ''' <summary>
    ''' Client commands on recorded media: replay on a desktop media connection, exports, record
    ''' states, recorded events and bookmarks, smart search, media stores and backup tasks.
    ''' Recorder contexts are 0 to 4 here; "-1" or anything else picks the context by time.
    ''' Tables: serverdata MEDIASTORES(id, recorderid, path, size, options) and BACKUPTASK(id,
    ''' name, target, username, password, schedule, firstdate, firsttime, lastdate, lasttime,
    ''' period, retention, options, devices); controldata bookmarks(id, deviceid,
    ''' starttime, stoptime, name, description, type); recorddata(n) events(deviceid, timestamp,
    ''' eventid, type, data).
    ''' </summary>

    Private clientreplaycontexts As New Dictionary(Of Long, MediaReplayContext)
    ''' <summary>
    ''' The media connections of desktop clients by connection id (mediaconnectionhandler).
    ''' </summary>
    Private clientmediasenders As New Dictionary(Of Long, cMediaSender)

    ''' <summary>
    ''' Each prepared statement below passes its own id from this block together with its SQL text
    ''' to runpreparedresult or runpreparedquery. The hundreds group the ids by table: 2900 for
    ''' MEDIASTORES, 2910 for bookmarks, 2920 for events and 2930 for BACKUPTASK.
    ''' </summary>
    Private Const RECORDERQUERYSTOREINSERT As Integer = 2900
    Private Const RECORDERQUERYSTOREUPDATE As Integer = 2901
    Private Const RECORDERQUERYSTOREDELETE As Integer = 2902
    Private Const RECORDERQUERYSTORESELECT As Integer = 2903
    Private Const RECORDERQUERYSTOREPATH As Integer = 2904
    Private Const RECORDERQUERYBOOKMARKINSERT As Integer = 2910
    Private Const RECORDERQUERYBOOKMARKDELETE As Integer = 2911
    Private Const RECORDERQUERYBOOKMARKSELECT As Integer = 2912
    Private Const RECORDERQUERYBOOKMARKNEXT As Integer = 2913
    Private Const RECORDERQUERYBOOKMARKPREVIOUS As Integer = 2914
    Private Const RECORDERQUERYBOOKMARKMAX As Integer = 2915
    Private Const RECORDERQUERYEVENTSELECT As Integer = 2920
    Private Const RECORDERQUERYEVENTNEXT As Integer = 2921
    Private Const RECORDERQUERYEVENTPREVIOUS As Integer = 2922
    Private Const RECORDERQUERYEVENTINSERT As Integer = 2923
    Private Const RECORDERQUERYEVENTSTOP As Integer = 2924
    Private Const RECORDERQUERYBACKUPINSERT As Integer = 2930
    Private Const RECORDERQUERYBACKUPUPDATE As Integer = 2931
    Private Const RECORDERQUERYBACKUPDELETE As Integer = 2932

#Region "helpers"

    ''' <summary>
    ''' The comma-separated device ids of a list, each 1 to 999.
    ''' </summary>
    Private Function parsedevicelist(ByVal devicelist As String) As List(Of Short)
        ' Null or empty input gives an empty list. handlemediastorestats treats that empty list as
        ' "all devices", while the other callers then do nothing for any device.
        Dim devices As New List(Of Short)
        If String.IsNullOrEmpty(devicelist) Then Return devices
        ' For example, "3,x,3,0,12" gives [3, 12]. "x" fails to convert, the second 3 is a
        ' duplicate, and 0 is below the range. The kept ids stay in their first order.
        For Each item As String In devicelist.Split(","c)
            Dim ok As Boolean = True
            Dim deviceid As Short = Converter.ToShort(item, ok)
            ' ok is cleared by Converter when the item is not a number, so such items are dropped
            ' before the range test.
            If ok AndAlso deviceid >= 1 AndAlso deviceid <= MAXDEVICES AndAlso Not devices.Contains(deviceid) Then devices.Add(deviceid)
        Next
        Return devices
    End Function

    ''' <summary>
    ''' This is a linear scan over every connected client. Callers that get Nothing back either
    ''' return without answering or send an error answer.
    ''' </summary>
    Private Function getclientcontext(ByVal clientcontext As Short) As BaseClientContext
        ' clientcontext is the short connection number used by clientcommander. The first context
        ' whose number matches wins.
        For Each context As BaseClientContext In clientmainstore.Values
            If context.clientcontext = clientcontext Then Return context
        Next
        Return Nothing
    End Function

    Private Function isrecordercontext(ByVal recorderid As Integer) As Boolean
        ' The range test comes first and AndAlso short-circuits. Because of that, -1 or 255 never
        ' reaches the recorders array index.
        Return recorderid >= 0 AndAlso recorderid <= 4 AndAlso recorders(recorderid) IsNot Nothing
    End Function

    ''' <summary>
    ''' Sends the samples at timestamp to the replay context of a desktop connection. The
    ''' recorder is the one given, or the one that holds the time. Nothing is sent before the
    ''' user's record limit or the device's removal time, or inside a protected interval above
    ''' the user's level. Replays are logged every two minutes per connection.
    ''' </summary>
    Private Sub loadsamplecore(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal loadflags As Integer, ByVal replayparams As Integer, ByVal recorderid As Integer)

        ' Each rejection in this method returns silently and sends no answer to the client.
        If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse timestamp < 1 OrElse connectionid < 1 Then Return

        Dim replaycontext As MediaReplayContext = Nothing
        ' The context map is shared with handlemediaopen and handlemediaclose, which can run on
        ' other threads, so it is read under its lock.
        SyncLock clientreplaycontexts
            clientreplaycontexts.TryGetValue(connectionid, replaycontext)
        End SyncLock
        ' A sample is only loaded for a connection that handlemediaopen opened beforehand and that
        ' handlemediaclose has not removed since.
        If replaycontext Is Nothing OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Return

        ' A recorder id outside 0 to 4 (for example -1 from handlemedialoadsample) lets
        ' getrecordercontext pick the context that holds this device and timestamp.
        If Not isrecordercontext(recorderid) Then recorderid = getrecordercontext(deviceid, timestamp, True, True)
        ' 255 from getrecordercontext means no recorder context could be chosen.
        If recorderid = 255 Then Return
        ' getrecordminimum turns the user's record limit for this device into the earliest allowed
        ' timestamp. Any earlier timestamp is refused.
        If timestamp < getrecordminimum(deviceid, context.GetCameraRecordLimit(deviceid)) Then Return

        ' Protect controllers are indexed from 0, so device 1 uses slot 0. A device without a
        ' controller has no protected intervals.
        Dim checkprotection As ProtectController = baseprotectcontrollers(deviceid - 1)
        If checkprotection IsNot Nothing AndAlso checkprotection.ValidateTimestamp(timestamp, context.GetCameraProtectLevel(deviceid)) = False Then Return

        ' The Metadata permission is passed through as LoadSample's metadata flag. The check uses
        ' Nothing instead of dualloginmap.
        Dim loadmetadata As Boolean = context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Metadata, Nothing)
        ' replayparams packs the session above bit 8 and the direction in the low byte. For
        ' example, &H0305 gives session 3 and direction 5. A value of 0 keeps the session and
        ' direction set when the connection was opened.
        If replayparams <> 0 Then
            replaycontext.replaysession = replayparams >> 8
            replaycontext.replaydirection = replayparams And &HFF
        End If
        ' The replay context carries the media sender of the connection, so LoadSample is handed
        ' the target of the samples as well as what to load.
        recorders(recorderid).LoadSample(deviceid, timestamp, connectionid, loadflags, 0, 0, False, loadmetadata, replaycontext)

        ' lastmediaticks starts at whatever the new MediaReplayContext holds, and it only advances
        ' when a log entry is written. Requests arriving within REPLAYMINLOGINTERVAL of the last
        ' entry are not logged.
        Dim ticks As Long = DateTime.UtcNow.Ticks
        If ticks > replaycontext.lastmediaticks + REPLAYMINLOGINTERVAL Then
            replaycontext.lastmediaticks = ticks
            ' The log fields are server id, device, timestamp and connection, joined by
            ' StringHelper.SafeJoin.
            Dim rfclog As String = StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid), Converter.ToString(timestamp), Converter.ToString(connectionid)})
            sendlogitemtoadministrator(context.userid, context.userinternalid, "RECREPLAY", rfclog)
        End If

    End Sub

#End Region

#Region "replay"

    ''' <summary>
    ''' Opens replay on the client's media connection (connectionid): samples loaded for it go
    ''' to that connection. offset is the id offset under which the client lists this server's
    ''' devices.
    ''' </summary>
    Private Sub handlemediaopen(ByVal context As BaseClientContext, ByVal recorderid As Integer, ByVal cameraid As Long, ByVal deviceid As Short, ByVal connectionid As Long, ByVal session As Integer, ByVal direction As Integer, ByVal offset As Integer)

        ' The client numbers this server's devices from offset up. For example, with offset 1000,
        ' device 1003 becomes local device 3. The answer adds the offset back so the client can
        ' match it.
        deviceid = CShort(deviceid - offset)
        Dim result As String = "error"

        ' Opening only needs the Replay permission. The record limit and protection are checked
        ' later, on each sample load.
        If deviceid >= 1 AndAlso deviceid <= MAXDEVICES AndAlso connectionid > 0 AndAlso context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) Then
            Dim mediasender As cMediaSender = Nothing
            ' clientmediahandle is waited on and set around the lookup, which serialises access to
            ' clientmediasenders with the code that adds and removes desktop media connections.
            clientmediahandle.WaitOne()
            clientmediasenders.TryGetValue(connectionid, mediasender)
            clientmediahandle.Set()
            ' Without a registered media connection for connectionid the answer stays "error".
            If mediasender IsNot Nothing Then
                Dim replaycontext As New MediaReplayContext(mediasender)
                replaycontext.replaysession = session
                replaycontext.replaydirection = direction
                ' The recorder id given by the client is kept on the context as syncid.
                replaycontext.syncid = recorderid
                SyncLock clientreplaycontexts
                    ' Assigning by key replaces any replay context already open on the same
                    ' connection, so a second open restarts it with the new session and direction.
                    clientreplaycontexts(connectionid) = replaycontext
                End SyncLock
                result = "ok"
            End If
        End If

        ' The answer is always sent, with "ok" or "error" as the last field.
        clientcommander.SendCommand(New String() {"media", "openresult", Converter.ToString(cameraid), Converter.ToString(deviceid + offset), Converter.ToString(connectionid), result}, context.clientcontext)

    End Sub

    Private Sub handlemediaclose(ByVal clientcontext As Short, ByVal recorderid As Integer, ByVal cameraid As Long, ByVal deviceid As Short, ByVal connectionid As Long, ByVal session As Integer)

        Dim closed As Boolean
        SyncLock clientreplaycontexts
            Dim replaycontext As MediaReplayContext = Nothing
            ' Session 0 closes whatever is open on the connection. Any other session closes only a
            ' context opened with that same session, so a stale close cannot end a newer replay.
            If clientreplaycontexts.TryGetValue(connectionid, replaycontext) AndAlso (session = 0 OrElse replaycontext.replaysession = session) Then
                clientreplaycontexts.Remove(connectionid)
                closed = True
            End If
        End SyncLock

        ' Unlike the open answer, deviceid is echoed unchanged because no offset is applied here.
        clientcommander.SendCommand(New String() {"media", "closeresult", Converter.ToString(cameraid), Converter.ToString(deviceid), Converter.ToString(connectionid), If(closed, "ok", "error")}, clientcontext)

    End Sub

    Private Sub handlemedialoadsample(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal loadflags As Integer, ByVal replayparams As Integer, ByVal remoteoffset As Integer, ByVal cameraid As Long)
        ' Passing -1 as the recorder makes loadsamplecore choose the recorder context by time.
        loadsamplecore(context, CShort(deviceid - remoteoffset), timestamp, connectionid, loadflags, replayparams, -1)
    End Sub

    ''' <summary>
    ''' loadsample from a given recorder context.
    ''' </summary>
    Private Sub handlemedialoadsamplem(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal loadflags As Integer, ByVal replayparams As Integer, ByVal recorderid As Integer, ByVal remoteoffset As Integer, ByVal cameraid As Long)
        ' The id is shifted by the same client-side device offset as in handlemediaopen.
        loadsamplecore(context, CShort(deviceid - remoteoffset), timestamp, connectionid, loadflags, replayparams, recorderid)
    End Sub

    Private Sub handlemedialoadshort(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal loadflags As Integer)
        ' This form takes no device offset and no replay parameters. Passing 0 keeps the session
        ' and direction stored on the connection's replay context.
        loadsamplecore(context, deviceid, timestamp, connectionid, loadflags, 0, -1)
    End Sub

    ''' <summary>
    ''' One picture at the time, sent even when the connection already got it.
    ''' </summary>
    Private Sub handlemedialoadpreview(ByVal context As BaseClientContext, ByVal recorderid As Integer, ByVal cameraid As Long, ByVal deviceid As Short, ByVal connectionid As Long, ByVal timestamp As Long, ByVal loadflags As Integer, ByVal session As Long)
        ' The two FORCE flags are ORed onto whatever the client passed. This makes the loader send
        ' the picture even when the connection already got it.
        loadsamplecore(context, deviceid, timestamp, connectionid, loadflags Or LOADSAMPLEOPTIONS.FORCETIME Or LOADSAMPLEOPTIONS.FORCESAMPLE, 0, recorderid)
    End Sub

    ''' <summary>
    ''' Exports the devices of the list between the two times into the export folder, one file
    ''' per device; each ends with "loadresult". options bit 0 takes audio along.
    ''' </summary>
    Private Sub handlemediaload(ByVal context As BaseClientContext, ByVal recorderid As Integer, ByVal cameraid As Long, ByVal devicelist As String, ByVal starttime As Long, ByVal stoptime As Long, ByVal connectionid As Long, ByVal options As Integer, ByVal exportlabel As String, ByVal exportnote As String)

        ' An empty or reversed span is answered at once with a zero loadresult and starts no
        ' export.
        If starttime < 1 OrElse stoptime <= starttime Then
            clientcommander.SendCommand(New String() {"media", "loadresult", "0", "", "0", "0"}, context.clientcontext)
            Return
        End If

        ' Each device is handled on its own. A device that is refused is simply skipped and gets
        ' no answer of its own.
        For Each deviceid As Short In parsedevicelist(devicelist)

            If context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Export, dualloginmap) = False Then Continue For
            Dim first As Long = starttime
            Dim last As Long = stoptime
            Dim checkprotection As ProtectController = baseprotectcontrollers(deviceid - 1)
            If checkprotection IsNot Nothing Then
                ' ValidateInterval trims the span to what the user's protect level may see.
                ' Exactly one interval narrows the export to its bounds. Zero intervals, or a span
                ' split into several, skips the device.
                Dim intervals As List(Of ProtectInterval) = checkprotection.ValidateInterval(first, last, context.GetCameraProtectLevel(deviceid))
                If intervals.Count <> 1 Then Continue For
                first = intervals(0).starttime
                last = intervals(0).stoptime
            End If

            ' A valid recorder id wins. Otherwise the context is chosen from the first exported
            ' time. Here getrecordercontext is called with False as its third argument, unlike
            ' loadsamplecore.
            Dim context_recorder As Integer = If(isrecordercontext(recorderid), recorderid, getrecordercontext(deviceid, first, False, True))
            ' A result of -1 falls back to context 0.
            If context_recorder = -1 Then context_recorder = 0
            If recorders(context_recorder) Is Nothing Then Continue For

            Dim remval As Long
            ' remval stays 0 when there is no removal store or no entry for the device.
            If recordremovalstore IsNot Nothing Then recordremovalstore.TryGetValue(deviceid, remval)
            Dim maskzones As Boolean = context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Metadata, Nothing)
            ' options bit 0 selects audio: options 3 takes audio, options 2 does not. maskzones
            ' reuses the Metadata permission.
            Dim exporttask As New MediaExportTask(httpexportpath, deviceid, first, last, context.GetCameraRecordLimit(deviceid), remval, (options And 1) = 1, maskzones)
            exporttask.SetContext(context)
            ' The export runs inside the recorder, and mediaexporttaskcallback receives its
            ' outcome. This method returns once the task has been handed over.
            exporttask.SetCallback(AddressOf mediaexporttaskcallback)
            recorders(context_recorder).Export(exporttask)

            ' The log is written when the export is queued, not when it ends, and it records the
            ' narrowed span.
            Dim rfclog As String = StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid), Converter.ToString(first), Converter.ToString(last), exportlabel, exportnote})
            sendlogitemtoadministrator(context.userid, context.userinternalid, "RECDOWNLOAD", rfclog)

        Next

    End Sub

    ''' <summary>
    ''' Recorded events (deviceid, timestamp, eventid, type, data) of the devices between the two
    ''' times, at most limit per device; filter is a comma list of event types (empty: all).
    ''' </summary>
    Private Sub handlemedialoadevents(ByVal clientcontext As Short, ByVal devicelist As String, ByVal starttime As Long, ByVal stoptime As Long, ByVal limit As Integer, ByVal filter As String, ByVal recorderid As Integer, ByVal cameraid As Long)
        ' An unknown client context gets no answer at all.
        Dim context As BaseClientContext = getclientcontext(clientcontext)
        If context Is Nothing Then Return
        ' The set has five columns, matching the events row layout. An empty set is still sent
        ' when no device passes.
        Dim result As New SQLiteResultSet(5)
        For Each deviceid As Short In parsedevicelist(devicelist)
            If context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Continue For
            ' The start is raised to the record minimum. For example, a request from 1000 with a
            ' minimum of 5000 is queried from 5000. The stop time is left as given.
            loadeventscore(result, deviceid, Math.Max(starttime, getrecordminimum(deviceid, context.GetCameraRecordLimit(deviceid))), stoptime, limit, filter, recorderid)
        Next
        clientcommander.SendCommand(New String() {"media", "loadevents", Converter.ToString(cameraid), result.ToString()}, clientcontext)
    End Sub

    Private Sub handlemedialoadeventsm(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal starttime As Long, ByVal stoptime As Long, ByVal cameraid As Long)
        Dim context As BaseClientContext = getclientcontext(clientcontext)
        ' A device out of range or an unknown context returns without an answer. A missing Replay
        ' permission still answers, with an empty set.
        If context Is Nothing OrElse deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        Dim result As New SQLiteResultSet(5)
        If context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) Then
            ' This single-device form reads every recorder context with no row limit and no type
            ' filter.
            loadeventscore(result, deviceid, Math.Max(starttime, getrecordminimum(deviceid, context.GetCameraRecordLimit(deviceid))), stoptime, 0, "", -1)
        End If
        clientcommander.SendCommand(New String() {"media", "loadeventsm", Converter.ToString(cameraid), Converter.ToString(deviceid), result.ToString()}, clientcontext)
    End Sub

    ''' <summary>
    ''' Adds the events of one device from the given recorder context, or from all.
    ''' </summary>
    Private Sub loadeventscore(ByVal result As SQLiteResultSet, ByVal deviceid As Short, ByVal starttime As Long, ByVal stoptime As Long, ByVal limit As Integer, ByVal filter As String, ByVal recorderid As Integer)
        Dim types As New List(Of String)
        If Not String.IsNullOrEmpty(filter) Then types.AddRange(filter.Split(","c))
        ' A limit of 0 or less means no limit.
        If limit <= 0 Then limit = Integer.MaxValue
        ' Rows are appended context by context, 0 to 4. Each context is sorted by timestamp on its
        ' own, so the combined set is not sorted across contexts.
        For context As Integer = 0 To 4
            If isrecordercontext(recorderid) AndAlso context <> recorderid Then Continue For
            ' count has no initializer, so VB keeps its value from one context iteration to the
            ' next. The limit therefore caps the device's rows over all contexts: with limit 10
            ' and 7 rows from context 0, context 1 adds at most 3.
            Dim count As Integer
            Dim rows As SQLiteResultSet = runpreparedresult(recorddata(context), RECORDERQUERYEVENTSELECT, "SELECT deviceid,timestamp,eventid,type,data FROM events WHERE deviceid=? AND timestamp>=? AND timestamp<=? ORDER BY timestamp", CInt(deviceid), starttime, stoptime)
            While rows.Read() AndAlso count < limit
                ' The type is compared as text with the split filter items. Rows dropped by the
                ' filter do not count toward the limit.
                If types.Count > 0 AndAlso Not types.Contains(rows.Item(3)) Then Continue While
                result.AddRecord(New String() {rows.Item(0), rows.Item(1), rows.Item(2), rows.Item(3), rows.Item(4)})
                count += 1
            End While
        Next
    End Sub

    ''' <summary>
    ''' Bookmarks (id, deviceid, starttime, stoptime, name, description, type) of the devices that
    ''' touch the time span, at most limit per device; filter is part of the name (empty: all).
    ''' </summary>
    Private Sub handlemedialoadbookmarks(ByVal clientcontext As Short, ByVal devicelist As String, ByVal starttime As Long, ByVal stoptime As Long, ByVal limit As Integer, ByVal filter As String, ByVal recorderid As Integer, ByVal cameraid As Long)
        Dim context As BaseClientContext = getclientcontext(clientcontext)
        If context Is Nothing Then Return
        If limit <= 0 Then limit = Integer.MaxValue
        Dim result As New SQLiteResultSet(7)
        For Each deviceid As Short In parsedevicelist(devicelist)
            If context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Continue For
            Dim minimum As Long = getrecordminimum(deviceid, context.GetCameraRecordLimit(deviceid))
            ' The query keeps every bookmark that overlaps the span. For example, a bookmark from
            ' 100 to 200 matches a span from 150 to 300 because its stop time 200 is at least 150
            ' and its start 100 is at most 300.
            Dim rows As SQLiteResultSet = runpreparedresult(controldata, RECORDERQUERYBOOKMARKSELECT, "SELECT id,deviceid,starttime,stoptime,name,description,type FROM bookmarks WHERE deviceid=? AND stoptime>=? AND starttime<=? ORDER BY starttime", CInt(deviceid), Math.Max(starttime, minimum), stoptime)
            Dim count As Integer
            While rows.Read() AndAlso count < limit
                ' The filter is a case-insensitive substring test on the name column (index 4).
                ' Non-matching rows are read past without counting.
                If Not String.IsNullOrEmpty(filter) AndAlso rows.Item(4).IndexOf(filter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue While
                result.AddRecord(New String() {rows.Item(0), rows.Item(1), rows.Item(2), rows.Item(3), rows.Item(4), rows.Item(5), rows.Item(6)})
                count += 1
            End While
        Next
        clientcommander.SendCommand(New String() {"media", "loadbookmarks", Converter.ToString(cameraid), result.ToString()}, clientcontext)
    End Sub

    ''' <summary>
    ''' Record states (day, deviceid, h0 to h23) of the devices from the recorder(s), with the
    ''' limits ("deviceid:hours" pairs) and the removal times applied. ishex selects 60 hex digits
    ''' an hour, else a 32-bit decimal number an hour.
    ''' </summary>
    Private Sub handlemedialoadstats(ByVal clientcontext As Short, ByVal recorderid As Integer, ByVal cameraid As Long, ByVal ishex As Boolean, ByVal devicelist As String, ByVal limits As String)
        Dim context As BaseClientContext = getclientcontext(clientcontext)
        If context Is Nothing Then Return
        ' There are 26 columns: day, device, then one value for each of the 24 hours.
        Dim result As New SQLiteResultSet(26)
        For Each deviceid As Short In parsedevicelist(devicelist)
            If context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Continue For
            ' A firstday of 0 passes every day of the device to loadstatscore.
            loadstatscore(result, deviceid, recorderid, 0, ishex)
        Next
        ' The client's limits string is parsed into a per-device dictionary.
        ' applylimitstorecordings then applies it together with the server's own removal times to
        ' the rows already built.
        Dim removalstore As Dictionary(Of Short, Long) = parserecordlimits(limits)
        applylimitstorecordings(result, removalstore, recordremovalstore, ishex)
        ' The server's base UTC offset is sent with the rows.
        clientcommander.SendCommand(New String() {"media", "loadstats", Converter.ToString(cameraid), Converter.ToString(ServerTimeZoneInfo.GetBaseUTCOffset()), result.ToString()}, clientcontext)
    End Sub

    ''' <summary>
    ''' Record states of one device from firstday on, with the user's own record limit; format
    ''' "1" selects hex.
    ''' </summary>
    Private Sub handlemedialoadstatsm(ByVal clientcontext As Short, ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal firstday As Integer, ByVal firstdaylong As Long, ByVal format As String)
        ' Invalid input or a missing permission returns with no answer.
        If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Return
        Dim ishex As Boolean = format = "1"
        Dim result As New SQLiteResultSet(26)
        loadstatscore(result, deviceid, -1, firstdaylong, ishex)
        ' The user's own limit is turned into the same "deviceid:hours" text the multi-device form
        ' takes. For example, device 7 with limit 48 gives "7:48", so parserecordlimits can be
        ' reused.
        Dim removalstore As Dictionary(Of Short, Long) = parserecordlimits(Converter.ToString(deviceid) & ":" & Converter.ToString(context.GetCameraRecordLimit(deviceid)))
        applylimitstorecordings(result, removalstore, recordremovalstore, ishex)
        clientcommander.SendCommand(New String() {"media", "loadstatsm", Converter.ToString(deviceid), Converter.ToString(ServerTimeZoneInfo.GetBaseUTCOffset()), result.ToString()}, clientcontext)
    End Sub

    ''' <summary>
    ''' Adds one row per recorded day of the device, the days of all contexts (or the given one)
    ''' ORed together.
    ''' </summary>
    Private Sub loadstatscore(ByVal result As SQLiteResultSet, ByVal deviceid As Short, ByVal recorderid As Integer, ByVal firstday As Long, ByVal ishex As Boolean)
        ' The sorted list keeps the output days in ascending key order, whichever context reported
        ' them first.
        Dim days As New SortedList(Of Long, Byte())
        For context As Integer = 0 To 4
            ' A context without a recorder is skipped. With a valid recorderid, every other
            ' context is skipped too.
            If recorders(context) Is Nothing OrElse (isrecordercontext(recorderid) AndAlso context <> recorderid) Then Continue For
            For Each day As KeyValuePair(Of Long, Byte()) In recorders(context).GetRecordingStates(deviceid)
                ' Days before firstday are dropped.
                If day.Key < firstday Then Continue For
                Dim bits() As Byte = Nothing
                ' When a day is already present from an earlier context, its bits are ORed in byte
                ' by byte. A quarter-hour recorded in any context then shows as recorded.
                If days.TryGetValue(day.Key, bits) Then
                    For n As Integer = 0 To bits.Length - 1
                        bits(n) = bits(n) Or day.Value(n)
                    Next
                Else
                    days.Add(day.Key, day.Value)
                End If
            Next
        Next
        For Each day As KeyValuePair(Of Long, Byte()) In days
            Dim record(25) As String
            record(0) = Converter.ToString(day.Key)
            record(1) = Converter.ToString(deviceid)
            For hour As Integer = 0 To 23
                If ishex Then
                    ' Each hour is 30 bytes (240 bits of 15 s) at offset hour*30. For example,
                    ' hour 2 starts at byte 60. Printed without dashes, those bytes give 60 hex
                    ' digits.
                    record(2 + hour) = BitConverter.ToString(day.Value, hour * 30, 30).Replace("-", "")
                Else
                    ' 32 slots of 112.5 s: a slot is set when any of its 15 s bits is.
                    Dim number As UInteger = 0
                    For bit As Integer = 0 To 239
                        ' Bits are read most-significant first. Bit n maps to slot n*32\240: bit 7
                        ' goes to slot 0, bit 8 to slot 1, and bit 239 to slot 31. A slot spans
                        ' 7.5 bits, so a bit that straddles two slots sets only the lower one.
                        If (day.Value(hour * 30 + bit \ 8) And (&H80 >> (bit Mod 8))) <> 0 Then number = number Or (1UI << (bit * 32 \ 240))
                    Next
                    record(2 + hour) = Converter.ToString(number)
                End If
            Next
            result.AddRecord(record)
        Next
    End Sub

    ''' <summary>
    ''' Records a file of samples from the import folder (as edge downloads are written) into a
    ''' recorder; the answer gives the count of samples taken.
    ''' </summary>
    Private Sub handlemediaupload(ByVal context As BaseClientContext, ByVal filename As String, ByVal connectionid As Long, ByVal recorderid As Integer)
        ' The caller must be an admin for the RECORDINGS section and must name a concrete recorder
        ' context. Otherwise the answer is "error" and no work starts.
        If Not context.IsAdminFor(ADMINSECTION.RECORDINGS) OrElse Not isrecordercontext(recorderid) OrElse String.IsNullOrEmpty(filename) Then
            clientcommander.SendCommand(New String() {"media", "uploadresult", Converter.ToString(connectionid), "error"}, context.clientcontext)
            Return
        End If
        ' Path.GetFileName drops any directory part the client sent. For example, "..\x\a.bin"
        ' becomes a.bin inside importpath.
        Dim file As String = Path.Combine(importpath, Path.GetFileName(filename))
        ' The connection number and the recorder are read before queueing so the worker needs
        ' nothing else from this call.
        Dim clientcontext As Short = context.clientcontext
        Dim recorder As MediaRecorder = recorders(recorderid)
        ' The import runs on a thread-pool thread, and its answer is sent when it ends. A count of
        ' 0 or less is reported as "error".
        ThreadPool.QueueUserWorkItem(Sub(state)
                                         Dim count As Integer = recorder.ImportFile(file)
                                         clientcommander.SendCommand(New String() {"media", "uploadresult", Converter.ToString(connectionid), If(count > 0, "ok", "error"), Converter.ToString(count)}, clientcontext)
                                     End Sub)
    End Sub

#End Region

#Region "smart search"

    Private Sub sendsmartresult(ByVal context As BaseClientContext, ByVal kind As String, ByVal deviceid As Short, ByVal timestamp As Long)
        ' -1 means nothing was found. A hit older than the user's record minimum is also reported
        ' as -1, so searching cannot reveal times the user may not replay.
        If timestamp <> -1 AndAlso timestamp < getrecordminimum(deviceid, context.GetCameraRecordLimit(deviceid)) Then timestamp = -1
        clientcommander.SendCommand(New String() {"media", "smart", kind, Converter.ToString(deviceid), Converter.ToString(timestamp)}, context.clientcontext)
    End Sub

    ''' <summary>
    ''' The time of the next (forward) or previous recorded event of the type (0: any).
    ''' </summary>
    Private Sub handlemediasmartevent(ByVal context As BaseClientContext, ByVal recorderid As Integer, ByVal deviceid As Short, ByVal eventtype As Integer, ByVal forward As Boolean, ByVal timestamp As Long)
        ' An invalid device or a missing permission returns with no answer.
        If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Return
        Dim found As Long = -1
        For ctx As Integer = 0 To 4
            If isrecordercontext(recorderid) AndAlso ctx <> recorderid Then Continue For
            Dim rows As SQLiteResultSet
            If forward Then
                ' The type is bound twice: eventtype 0 makes "?=0" true, so any type matches. MIN
                ' over no rows yields NULL, which comes back as an empty item.
                rows = runpreparedresult(recorddata(ctx), RECORDERQUERYEVENTNEXT, "SELECT MIN(timestamp) FROM events WHERE deviceid=? AND timestamp>? AND (?=0 OR type=?)", CInt(deviceid), timestamp, eventtype, eventtype)
            Else
                rows = runpreparedresult(recorddata(ctx), RECORDERQUERYEVENTPREVIOUS, "SELECT MAX(timestamp) FROM events WHERE deviceid=? AND timestamp<? AND (?=0 OR type=?)", CInt(deviceid), timestamp, eventtype, eventtype)
            End If
            ' Across contexts, the nearest hit wins. Searching forward from 100 with hits at 500
            ' and 300 gives 300, and searching backward gives the largest time below the start.
            If rows.Read() AndAlso rows.Item(0) <> "" Then
                Dim value As Long = Converter.ToLong(rows.Item(0), True)
                If found = -1 OrElse (forward AndAlso value < found) OrElse (Not forward AndAlso value > found) Then found = value
            End If
        Next
        sendsmartresult(context, "event", deviceid, found)
    End Sub

    Private Sub handlemediasmartbookmark(ByVal context As BaseClientContext, ByVal recorderid As Integer, ByVal deviceid As Short, ByVal forward As Boolean, ByVal timestamp As Long)
        If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Return
        Dim rows As SQLiteResultSet
        If forward Then
            ' Bookmarks live in the single controldata table, so there is no per-context loop. The
            ' comparison is strict, so a bookmark starting exactly at timestamp is skipped and
            ' repeated searches move on.
            rows = runpreparedresult(controldata, RECORDERQUERYBOOKMARKNEXT, "SELECT MIN(starttime) FROM bookmarks WHERE deviceid=? AND starttime>?", CInt(deviceid), timestamp)
        Else
            rows = runpreparedresult(controldata, RECORDERQUERYBOOKMARKPREVIOUS, "SELECT MAX(starttime) FROM bookmarks WHERE deviceid=? AND starttime<?", CInt(deviceid), timestamp)
        End If
        Dim found As Long = -1
        ' An empty MIN/MAX result leaves found at -1.
        If rows.Read() AndAlso rows.Item(0) <> "" Then found = Converter.ToLong(rows.Item(0), True)
        sendsmartresult(context, "bookmark", deviceid, found)
    End Sub

    ''' <summary>
    ''' The next or previous recorded picture of the device.
    ''' </summary>
    Private Sub handlemediasmarttimestamp(ByVal context As BaseClientContext, ByVal recorderid As Integer, ByVal deviceid As Short, ByVal forward As Boolean, ByVal timestamp As Long)
        If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Return
        Dim found As Long = -1
        For ctx As Integer = 0 To 4
            If recorders(ctx) Is Nothing OrElse (isrecordercontext(recorderid) AndAlso ctx <> recorderid) Then Continue For
            ' FindTimestamp returns -1 when the recorder has no picture in that direction. Such
            ' contexts are skipped before the nearest one is chosen.
            Dim value As Long = recorders(ctx).FindTimestamp(deviceid, timestamp, forward)
            If value = -1 Then Continue For
            If found = -1 OrElse (forward AndAlso value < found) OrElse (Not forward AndAlso value > found) Then found = value
        Next
        sendsmartresult(context, "timestamp", deviceid, found)
    End Sub

#End Region

#Region "media stores"

    ''' <summary>
    ''' Creates a media store for recorder context recorderid (0 to 4) at path with the size in
    ''' bytes; the recorder creates it in the background ("mediastore asyncstatus" polls it) and
    ''' records into it once created. One store job runs at a time.
    ''' </summary>
    Private Sub handlemediastorecreate(ByVal context As BaseClientContext, ByVal path As String, ByVal size As Long, ByVal recorderid As Integer, ByVal options As Integer, ByVal broadcast As Boolean)

        ' The answer is "busy" while mediastorelock is set and "error" for bad input. The lock is
        ' tested before anything else changes.
        If mediastorelock OrElse Not isrecordercontext(recorderid) OrElse String.IsNullOrEmpty(path) OrElse size <= 0 Then
            clientcommander.SendCommand(New String() {"mediastore", "createresult", path, If(mediastorelock, "busy", "error")}, context.clientcontext)
            Return
        End If

        ' The lock is taken before the recorder starts the background creation. It is cleared here
        ' only when the recorder refuses the job, so another create or remove is refused until it
        ' is cleared.
        mediastorelock = True
        ' A refusal by the recorder is reported as "busy", and no MEDIASTORES row is written.
        If Not recorders(recorderid).CreateMediaStore(path, size) Then
            mediastorelock = False
            clientcommander.SendCommand(New String() {"mediastore", "createresult", path, "busy"}, context.clientcontext)
            Return
        End If

        ' The id comes from getnewmaxid on MEDIASTORES.id. The table row is written only after the
        ' recorder accepted the job.
        Dim id As Integer = getnewmaxid("MEDIASTORES", "id", "")
        runpreparedquery(serverdata, RECORDERQUERYSTOREINSERT, "INSERT INTO MEDIASTORES(id,recorderid,path,size,options) VALUES(?,?,?,?,?)", id, recorderid, path, size, options)
        ' The in-memory server dataset is refreshed from the table after each MEDIASTORES change.
        refreshserverdataset("MEDIASTORES", "id", "")

        ' Other clients are told only when broadcast is set. The caller always gets createresult.
        If broadcast Then clientcommander.SendCommandToAll(New String() {"mediastore", "create", Converter.ToString(id), path, Converter.ToString(size), Converter.ToString(recorderid), Converter.ToString(options)})
        clientcommander.SendCommand(New String() {"mediastore", "createresult", path, "ok", Converter.ToString(id)}, context.clientcontext)
        ' Store changes are logged with user id 0 and the caller's internal id.
        sendlogitemtoadministrator(0, context.userinternalid, "STOREADD", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), path}))

    End Sub

    Private Sub handlemediastoreupdate(ByVal context As BaseClientContext, ByVal id As Integer, ByVal size As Long, ByVal recorderid As Integer, ByVal options As Integer)

        ' The stored row supplies the previous recorder and the path. The path itself cannot be
        ' changed through an update.
        Dim rows As SQLiteResultSet = runpreparedresult(serverdata, RECORDERQUERYSTORESELECT, "SELECT recorderid,path FROM MEDIASTORES WHERE id=?", id)
        ' An unknown id, an invalid new recorder or a size of 0 or less answers "error" and
        ' changes nothing.
        If Not rows.Read() OrElse Not isrecordercontext(recorderid) OrElse size <= 0 Then
            clientcommander.SendCommand(New String() {"mediastore", "updateresult", Converter.ToString(id), "error"}, context.clientcontext)
            Return
        End If
        Dim oldrecorderid As Integer = Converter.ToInteger(rows.Item(0), True)
        Dim path As String = rows.Item(1)

        runpreparedquery(serverdata, RECORDERQUERYSTOREUPDATE, "UPDATE MEDIASTORES SET size=?,recorderid=?,options=? WHERE id=?", size, recorderid, options, id)
        refreshserverdataset("MEDIASTORES", "id", "")

        ' A store moved to another recorder leaves the old one and records for the new one.
        If oldrecorderid <> recorderid Then
            ' The old recorder only releases the store when its id is still a valid context.
            If isrecordercontext(oldrecorderid) Then recorders(oldrecorderid).RemoveMediaStore(path)
            recorders(recorderid).AttachMediaStore(path)
        End If

        ' Unlike creation, updates are always broadcast to all clients.
        clientcommander.SendCommandToAll(New String() {"mediastore", "update", Converter.ToString(id), path, Converter.ToString(size), Converter.ToString(recorderid), Converter.ToString(options)})
        clientcommander.SendCommand(New String() {"mediastore", "updateresult", Converter.ToString(id), "ok"}, context.clientcontext)
        sendlogitemtoadministrator(0, context.userinternalid, "STOREUPDATE", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), path}))

    End Sub

    ''' <summary>
    ''' Removes the store from its recorder and deletes its recordings in the background.
    ''' </summary>
    Private Sub handlemediastoreremove(ByVal context As BaseClientContext, ByVal id As Integer)

        Dim rows As SQLiteResultSet = runpreparedresult(serverdata, RECORDERQUERYSTORESELECT, "SELECT recorderid,path FROM MEDIASTORES WHERE id=?", id)
        ' A store job in progress blocks removal with "busy". An unknown id answers "error".
        If mediastorelock OrElse Not rows.Read() Then
            clientcommander.SendCommand(New String() {"mediastore", "removeresult", Converter.ToString(id), If(mediastorelock, "busy", "error")}, context.clientcontext)
            Return
        End If
        Dim recorderid As Integer = Converter.ToInteger(rows.Item(0), True)
        Dim path As String = rows.Item(1)

        ' The lock is taken only when the store belongs to a valid recorder context, and only held
        ' while the recorder accepts the background deletion.
        If isrecordercontext(recorderid) Then
            mediastorelock = True
            If Not recorders(recorderid).DeleteMediaStore(path) Then mediastorelock = False
        End If

        ' The row is deleted and the removal broadcast whatever DeleteMediaStore returned.
        runpreparedquery(serverdata, RECORDERQUERYSTOREDELETE, "DELETE FROM MEDIASTORES WHERE id=?", id)
        refreshserverdataset("MEDIASTORES", "id", "")

        clientcommander.SendCommandToAll(New String() {"mediastore", "remove", Converter.ToString(id)})
        clientcommander.SendCommand(New String() {"mediastore", "removeresult", Converter.ToString(id), "ok"}, context.clientcontext)
        sendlogitemtoadministrator(0, context.userinternalid, "STOREREMOVE", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), path}))

    End Sub

    ''' <summary>
    ''' Which store holds path: its id, recorder context and size, with the drive's total and free
    ''' bytes (id -1 when no store is there).
    ''' </summary>
    Private Sub handlemediastoremap(ByVal clientcontext As Short, ByVal path As String)
        Dim id As String = "-1"
        Dim recorderid As String = "-1"
        Dim size As String = "0"
        ' The path must equal a stored path exactly. Otherwise id and recorder stay "-1" and the
        ' size stays "0".
        Dim rows As SQLiteResultSet = runpreparedresult(serverdata, RECORDERQUERYSTOREPATH, "SELECT id,recorderid,size FROM MEDIASTORES WHERE path=?", path)
        If rows.Read() Then
            id = rows.Item(0)
            recorderid = rows.Item(1)
            size = rows.Item(2)
        End If
        Dim total, free As Long
        Try
            ' System.IO.Path is written out because the parameter named path hides the Path class
            ' in VB. An existing directory is measured itself, and anything else by the root of
            ' its full path.
            Dim drive As New DriveInfo(If(Directory.Exists(path), path, System.IO.Path.GetPathRoot(System.IO.Path.GetFullPath(path))))
            total = drive.TotalSize
            free = drive.AvailableFreeSpace
        Catch ex As Exception
        End Try
        clientcommander.SendCommand(New String() {"mediastore", "mapresult", path, id, recorderid, size, Converter.ToString(total), Converter.ToString(free)}, clientcontext)
    End Sub

    ''' <summary>
    ''' Per device of the list (empty: all): first and last recorded time and bytes in the
    ''' recorder context; the bytes are kept in mediastorestatdictionary.
    ''' </summary>
    Private Sub handlemediastorestats(ByVal clientcontext As Short, ByVal recorderid As Integer, ByVal devicelist As String, ByVal timestamp As Long)
        If Not isrecordercontext(recorderid) Then
            clientcommander.SendCommand(New String() {"mediastore", "statsresult", Converter.ToString(recorderid), "error"}, clientcontext)
            Return
        End If
        Dim devices As List(Of Short) = parsedevicelist(devicelist)
        ' An empty or fully invalid list means every device in the DEVICES table, in id order.
        If devices.Count = 0 Then
            For Each devicerow As MainServerDataSet.DEVICESRow In serverdataset.DEVICES.Select("", "id")
                devices.Add(CShort(devicerow.id))
            Next
        End If
        Dim result As New SQLiteResultSet(4)
        For Each deviceid As Short In devices
            Dim first, last As Long
            ' Devices with no recording range in this context are left out of the result.
            If Not recorders(recorderid).GetRecordingRange(deviceid, first, last) Then Continue For
            ' A positive timestamp keeps only devices whose last recording is at or after it.
            If timestamp > 0 AndAlso last < timestamp Then Continue For
            Dim bytes As Long = recorders(recorderid).GetRecordingSize(deviceid)
            ' The dictionary is created on first use. Each call overwrites the bytes of the
            ' devices it measures and leaves the others in place.
            If mediastorestatdictionary Is Nothing Then mediastorestatdictionary = New Dictionary(Of Short, Long)
            mediastorestatdictionary(deviceid) = bytes
            result.AddRecord(New String() {Converter.ToString(deviceid), Converter.ToString(first), Converter.ToString(last), Converter.ToString(bytes)})
        Next
        clientcommander.SendCommand(New String() {"mediastore", "statsresult", Converter.ToString(recorderid), "ok", result.ToString()}, clientcontext)
    End Sub

#End Region

#Region "bookmarks"

    Private Sub handlebookmarkcreate(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal starttime As Long, ByVal stoptime As Long, ByVal name As String, ByVal description As String, ByVal bookmarktype As Integer)

        Dim context As BaseClientContext = getclientcontext(clientcontext)
        ' stoptime may equal starttime, which makes a bookmark for a single moment.
        If context Is Nothing OrElse deviceid < 1 OrElse deviceid > MAXDEVICES OrElse starttime < 1 OrElse stoptime < starttime OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then
            clientcommander.SendCommand(New String() {"bookmark", "createresult", "error"}, clientcontext)
            Return
        End If

        Dim id As Long
        ' The lock on clientreplaycontexts also guards the bookmark id counter, so two creates
        ' cannot get the same id.
        SyncLock clientreplaycontexts
            ' The counter is seeded once from the table's MAX(id). For example, a maximum of 41
            ' makes the first new id 42. Later ids count up in memory without reading the table.
            If bookmarkid = 0 Then
                Dim rows As SQLiteResultSet = runpreparedresult(controldata, RECORDERQUERYBOOKMARKMAX, "SELECT MAX(id) FROM bookmarks")
                If rows.Read() Then bookmarkid = Converter.ToLong(rows.Item(0), True)
            End If
            bookmarkid += 1
            id = bookmarkid
        End SyncLock

        ' A failed insert is answered with "error". The id it drew is not handed out again.
        If Not runpreparedquery(controldata, RECORDERQUERYBOOKMARKINSERT, "INSERT INTO bookmarks(id,deviceid,starttime,stoptime,name,description,type) VALUES(?,?,?,?,?,?,?)", id, CInt(deviceid), starttime, stoptime, name, description, bookmarktype) Then
            clientcommander.SendCommand(New String() {"bookmark", "createresult", "error"}, clientcontext)
            Return
        End If

        ' All clients get the new bookmark, including the creator, which also gets createresult
        ' with the id.
        clientcommander.SendCommandToAll(New String() {"bookmark", "create", Converter.ToString(id), Converter.ToString(deviceid), Converter.ToString(starttime), Converter.ToString(stoptime), name, description, Converter.ToString(bookmarktype)})
        clientcommander.SendCommand(New String() {"bookmark", "createresult", "ok", Converter.ToString(id)}, clientcontext)
        sendlogitemtoadministrator(context.userid, context.userinternalid, "BOOKMARKADD", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid), Converter.ToString(starttime), name}))

    End Sub

    Private Sub handlebookmarkdelete(ByVal clientcontext As Short, ByVal id As Long, ByVal deviceid As Short, ByVal timestamp As Long)

        Dim context As BaseClientContext = getclientcontext(clientcontext)
        If context Is Nothing OrElse deviceid < 1 OrElse deviceid > MAXDEVICES OrElse context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then
            clientcommander.SendCommand(New String() {"bookmark", "deleteresult", "error"}, clientcontext)
            Return
        End If

        ' Both id and device must match, so a bookmark cannot be deleted through a device the
        ' caller holds no permission for.
        runpreparedquery(controldata, RECORDERQUERYBOOKMARKDELETE, "DELETE FROM bookmarks WHERE id=? AND deviceid=?", id, CInt(deviceid))

        ' The delete is broadcast and answered "ok" whether or not a row matched. timestamp is
        ' only passed through to the clients.
        clientcommander.SendCommandToAll(New String() {"bookmark", "delete", Converter.ToString(id), Converter.ToString(deviceid), Converter.ToString(timestamp)})
        clientcommander.SendCommand(New String() {"bookmark", "deleteresult", "ok"}, clientcontext)
        sendlogitemtoadministrator(context.userid, context.userinternalid, "BOOKMARKREMOVE", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid), Converter.ToString(id)}))

    End Sub

#End Region

#Region "backup tasks"

    Private Sub handlebackuptaskcreate(ByVal clientcontext As Short, ByVal name As String, ByVal target As String, ByVal username As String, ByVal password As String, ByVal schedule As Integer, ByVal firstdate As Date, ByVal firsttime As Integer, ByVal lastdate As Date, ByVal lasttime As Integer, ByVal period As Integer, ByVal retention As Integer, ByVal options As Integer, ByVal devices As String)

        ' The new id comes from getnewmaxid on BACKUPTASK.id. Dates are stored as their Ticks
        ' values.
        Dim id As Integer = getnewmaxid("BACKUPTASK", "id", "")
        If Not runpreparedquery(serverdata, RECORDERQUERYBACKUPINSERT, "INSERT INTO BACKUPTASK(id,name,target,username,password,schedule,firstdate,firsttime,lastdate,lasttime,period,retention,options,devices) VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?)", id, name, target, username, password, schedule, firstdate.Ticks, firsttime, lastdate.Ticks, lasttime, period, retention, options, devices) Then
            clientcommander.SendCommand(New String() {"backuptask", "createresult", name, "error"}, clientcontext)
            Return
        End If
        ' The dataset is refreshed before runbackuptasks so the new task is in it when tasks are
        ' run.
        refreshserverdataset("BACKUPTASK", "id", "")
        runbackuptasks()

        ' The broadcast carries every field except the password.
        clientcommander.SendCommandToAll(New String() {"backuptask", "create", Converter.ToString(id), name, target, username, Converter.ToString(schedule), Converter.ToString(firstdate), Converter.ToString(firsttime), Converter.ToString(lastdate), Converter.ToString(lasttime), Converter.ToString(period), Converter.ToString(retention), Converter.ToString(options), devices})
        clientcommander.SendCommand(New String() {"backuptask", "createresult", name, "ok", Converter.ToString(id)}, clientcontext)
        ' getclientinternalid gives 0 when the client context is gone.
        sendlogitemtoadministrator(0, getclientinternalid(clientcontext), "BACKUPADD", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), name}))

    End Sub

    Private Sub handlebackuptaskupdate(ByVal clientcontext As Short, ByVal id As Integer, ByVal name As String, ByVal target As String, ByVal username As String, ByVal password As String, ByVal schedule As Integer, ByVal firstdate As Date, ByVal firsttime As Integer, ByVal lastdate As Date, ByVal lasttime As Integer, ByVal period As Integer, ByVal retention As Integer, ByVal options As Integer, ByVal devices As String)

        ' OrElse short-circuits, so the UPDATE only runs when the id exists in the in-memory
        ' dataset. A missing id or a failed update gives "error".
        If serverdataset.BACKUPTASK.Select("id=" & Converter.ToString(id)).Length = 0 OrElse
           Not runpreparedquery(serverdata, RECORDERQUERYBACKUPUPDATE, "UPDATE BACKUPTASK SET name=?,target=?,username=?,password=?,schedule=?,firstdate=?,firsttime=?,lastdate=?,lasttime=?,period=?,retention=?,options=?,devices=? WHERE id=?", name, target, username, password, schedule, firstdate.Ticks, firsttime, lastdate.Ticks, lasttime, period, retention, options, devices, id) Then
            clientcommander.SendCommand(New String() {"backuptask", "updateresult", Converter.ToString(id), "error"}, clientcontext)
            Return
        End If
        refreshserverdataset("BACKUPTASK", "id", "")
        ' The id is taken out of backuptasksdone under its lock before runbackuptasks runs with
        ' the changed settings.
        SyncLock backuptasksdone
            backuptasksdone.Remove(id)
        End SyncLock
        runbackuptasks()

        clientcommander.SendCommandToAll(New String() {"backuptask", "update", Converter.ToString(id), name, target, username, Converter.ToString(schedule), Converter.ToString(firstdate), Converter.ToString(firsttime), Converter.ToString(lastdate), Converter.ToString(lasttime), Converter.ToString(period), Converter.ToString(retention), Converter.ToString(options), devices})
        clientcommander.SendCommand(New String() {"backuptask", "updateresult", Converter.ToString(id), "ok"}, clientcontext)
        sendlogitemtoadministrator(0, getclientinternalid(clientcontext), "BACKUPUPDATE", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), name}))

    End Sub

    Private Sub handlebackuptaskremove(ByVal clientcontext As Short, ByVal id As Integer)

        ' The delete is not checked. An unknown id is still broadcast and answered "ok".
        runpreparedquery(serverdata, RECORDERQUERYBACKUPDELETE, "DELETE FROM BACKUPTASK WHERE id=?", id)
        refreshserverdataset("BACKUPTASK", "id", "")

        clientcommander.SendCommandToAll(New String() {"backuptask", "remove", Converter.ToString(id)})
        clientcommander.SendCommand(New String() {"backuptask", "removeresult", Converter.ToString(id), "ok"}, clientcontext)
        sendlogitemtoadministrator(0, getclientinternalid(clientcontext), "BACKUPREMOVE", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(id)}))

    End Sub

    ''' <summary>
    ''' Backup task handlers use this helper to get the internal id for logging. An unknown
    ''' connection gives 0.
    ''' </summary>
    Private Function getclientinternalid(ByVal clientcontext As Short) As Long
        Dim context As BaseClientContext = getclientcontext(clientcontext)
        Return If(context Is Nothing, 0, context.userinternalid)
    End Function

#End Region

End Class
