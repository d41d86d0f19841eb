Imports System.IO
Imports System.Threading
Imports solrenor
Imports belnotec
Imports privaza
Imports pelverex

Partial Public Class sServer
    Inherits ServiceProcess.ServiceBase

    ''' <summary>
    ''' Recorder side: the record streams of the matrix follow the recording rules, the recorder
    ''' events reach the log and the clients, and record limits, exports, drives and edge
    ''' storage are served from here. Recorder contexts are 0 to 4 (recorders, recorddata); the
    ''' clients see them as 1 to 5.
    ''' </summary>

    Private recorderstatusticks(4) As Long
    Private recordertimestampticks As New Dictionary(Of Short, Long)

    Private Const RECORDERLOGINTERVAL As Long = 600000000L

#Region "record streams"

    ''' <summary>
    ''' Gives every attached device's record and pre-alarm streams the rates its rules set for
    ''' this day and quarter, in each recorder context that has a recorder (context 0 takes the
    ''' device's rule, 1 to 4 its DEVICERECORDINGRULE row). A rule with usesecondary records the
    ''' second stream. When a record event starts while a pre-alarm buffer runs, the buffer is
    ''' handed to the recording (flush mode 2).
    ''' </summary>
    Private Sub managerecordstreams(ByVal dayindex As Integer, ByVal quarterindex As Integer)

        If basematrix Is Nothing OrElse basedevicedescriptors Is Nothing Then Exit Sub

        recordertimehandle.WaitOne()

        Try
            For Each devicerow As MainServerDataSet.DEVICESRow In serverdataset.DEVICES.Select("", "id")

                Dim deviceid As Short = CShort(devicerow.id)
                If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse basedevicedescriptors(deviceid - 1) Is Nothing Then Continue For

                Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid) & " AND streamid=1")
                Dim streamrow As MainServerDataSet.STREAMSRow = If(streamrows.Length > 0, streamrows(0), Nothing)
                Dim hasrules As Boolean = serverdataset.DEVICERECORDINGRULE.Select("deviceid=" & Converter.ToString(deviceid)).Length > 0
                Dim eventisactive As Boolean = basedevicedescriptors(deviceid - 1).recordeventcounterlist.Count > 0
                ' The record events (event sources) that the recorded pictures carry to the recorders.
                Dim eventlist As New SortedList(Of Integer, Integer)
                For Each eventsourceid As Integer In basedevicedescriptors(deviceid - 1).recordeventcounterlist
                    If eventsourceid > 0 Then eventlist(eventsourceid) = 0
                Next

                Dim status As DeviceRecordingStatus = Nothing
                If Not recorderstates.TryGetValue(deviceid, status) Then
                    status = New DeviceRecordingStatus(deviceid)
                    recorderstates.Add(deviceid, status)
                End If

                For context As Integer = 0 To 4

                    If recorders(context) Is Nothing Then Continue For
                    If context > 0 AndAlso Not hasrules Then Continue For

                    Dim framerate, ishigh, preframerate, preishigh, preduration, recordaudio, usesecondary As Integer
                    getrecordparameters(context, devicerow, streamrow, devicerow.recordingruleid, dayindex, quarterindex, framerate, ishigh, preframerate, preishigh, preduration, recordaudio, usesecondary)

                    Dim index As Integer = If(usesecondary = 1, 1, 0)
                    Dim framerates() As Double = {-1, -1}
                    Dim ishighs() As Integer = {0, 0}
                    Dim preframerates() As Double = {-1, -1}
                    Dim preishighs() As Integer = {0, 0}
                    framerates(index) = torecordframerate(framerate)
                    ishighs(index) = ishigh
                    preframerates(index) = torecordframerate(preframerate)
                    preishighs(index) = preishigh

                    Dim flushstream As Integer = 0
                    If eventisactive AndAlso Not status.eventactive AndAlso status.preduration(context) > 0 Then
                        flushstream = 2
                        preduration = status.preduration(context)
                    End If

                    basematrix.UpdateRecordStreams(context, deviceid, framerates, ishighs, preframerates, preishighs, preduration, recordaudio, flushstream, eventlist)
                    status.Update(context, framerate, ishigh, preframerate, If(eventisactive, 0, preduration), recordaudio)

                Next

                status.eventactive = eventisactive

            Next
        Finally
            recordertimehandle.Set()
        End Try

    End Sub

    ''' <summary>
    ''' Rule rates are frames per minute, as the stream rates are; -1 (none) and 9999 (every
    ''' frame) pass as they are.
    ''' </summary>
    Private Function torecordframerate(ByVal framerate As Integer) As Double
        If framerate < 0 OrElse framerate = 9999 Then Return framerate
        Return framerate / 60.0
    End Function

    ''' <summary>
    ''' The recorder context that holds the device's recording at timestamp. strict: only one
    ''' whose recording spans timestamp, else 255. Otherwise the one whose recording lies nearest,
    ''' else -1. searchall False looks at context 0 and, when the device has extra rules, the
    ''' others.
    ''' </summary>
    Private Function getrecordercontext(ByVal deviceid As Short, ByVal timestamp As Long, ByVal strict As Boolean, ByVal searchall As Boolean) As Integer

        Dim nearest As Integer = -1
        Dim nearestdistance As Long = Long.MaxValue
        Dim hasrules As Boolean = searchall OrElse serverdataset.DEVICERECORDINGRULE.Select("deviceid=" & Converter.ToString(deviceid)).Length > 0

        For context As Integer = 0 To 4
            If recorders(context) Is Nothing Then Continue For
            If context > 0 AndAlso Not hasrules Then Continue For
            Dim firsttimestamp, lasttimestamp As Long
            If Not recorders(context).GetRecordingRange(deviceid, firsttimestamp, lasttimestamp) Then Continue For
            If timestamp >= firsttimestamp AndAlso timestamp <= lasttimestamp Then Return context
            Dim distance As Long = If(timestamp < firsttimestamp, firsttimestamp - timestamp, timestamp - lasttimestamp)
            If distance < nearestdistance Then
                nearestdistance = distance
                nearest = context
            End If
        Next

        Return If(strict, 255, nearest)

    End Function

    ''' <summary>
    ''' The devices (one, or all for deviceid 0) whose recordings the user may search, each with
    ''' the earliest time the user may see: the record limit in hours back from now, or the
    ''' removal time of the device when later.
    ''' </summary>
    Private Function getsearchdevicestore(ByVal context As BaseClientContext, ByVal deviceid As Short) As SortedList(Of Short, Long)

        Dim store As New SortedList(Of Short, Long)

        For Each devicerow As MainServerDataSet.DEVICESRow In serverdataset.DEVICES.Select("", "id")
            Dim id As Short = CShort(devicerow.id)
            If deviceid <> 0 AndAlso id <> deviceid Then Continue For
            If context.GetCameraPermission(id, SecurityCommon.CameraPermissions.Replay, dualloginmap) = False Then Continue For
            store(id) = getrecordminimum(id, context.GetCameraRecordLimit(id))
        Next

        Return store

    End Function

    ''' <summary>
    ''' The earliest timestamp a user with this record limit (hours, 0 = none) may load.
    ''' </summary>
    Private Function getrecordminimum(ByVal deviceid As Short, ByVal recordlimit As Integer) As Long
        Dim minimum As Long
        If recordlimit > 0 Then minimum = DateTime.UtcNow.AddHours(-recordlimit).ToFileTimeUtc()
        Dim removal As Long
        If recordremovalstore IsNot Nothing AndAlso recordremovalstore.TryGetValue(deviceid, removal) AndAlso removal > minimum Then minimum = removal
        Return minimum
    End Function

#End Region

#Region "record limits"

    ''' <summary>
    ''' Reads "deviceid:hours" pairs separated by commas into the earliest timestamp each device
    ''' may show (now less the hours). Pairs with 0 hours or that do not parse are left out.
    ''' </summary>
    Private Function parserecordlimits(ByVal limits As String) As Dictionary(Of Short, Long)

        Dim store As New Dictionary(Of Short, Long)
        If String.IsNullOrEmpty(limits) Then Return store

        For Each pair As String In limits.Split(","c)
            Dim parts() As String = pair.Split(":"c)
            If parts.Length <> 2 Then Continue For
            Dim ok As Boolean = True
            Dim deviceid As Short = Converter.ToShort(parts(0), ok)
            Dim hours As Integer = Converter.ToInteger(parts(1), ok)
            If Not ok OrElse deviceid < 1 OrElse hours <= 0 Then Continue For
            store(deviceid) = DateTime.UtcNow.AddHours(-hours).ToFileTimeUtc()
        Next

        Return store

    End Function

    ''' <summary>
    ''' Clears, in record state rows (day, deviceid, h0 to h23), the bits of the time before the
    ''' later of the two limits of the row's device. day counts days from 1601-01-01 UTC, as
    ''' file times do. ishex: each hour is 60 hex digits (240 bits of 15 s, first bit first);
    ''' otherwise a 32-bit decimal number (bit 0 first).
    ''' </summary>
    Private Sub applylimitstorecordings(ByVal states As SQLiteResultSet, ByVal removalstore As Dictionary(Of Short, Long), ByVal recordremovalstore As Dictionary(Of Short, Long), ByVal ishex As Boolean)

        Dim bits As Integer = If(ishex, 240, 32)
        Dim slot As Long = TimeSpan.TicksPerHour \ bits

        states.ReadIndex = -1
        While states.Read()

            Dim deviceid As Short = CShort(Converter.ToInteger(states.Item(1), True))
            Dim limit, value As Long
            If removalstore IsNot Nothing AndAlso removalstore.TryGetValue(deviceid, value) Then limit = value
            If recordremovalstore IsNot Nothing AndAlso recordremovalstore.TryGetValue(deviceid, value) AndAlso value > limit Then limit = value
            If limit <= 0 Then Continue While

            Dim daystart As Long = Converter.ToLong(states.Item(0), True) * TimeSpan.TicksPerDay
            For hour As Integer = 0 To 23
                Dim hourstart As Long = daystart + hour * TimeSpan.TicksPerHour
                If limit <= hourstart Then Exit For
                Dim cleared As Integer = CInt(Math.Min(bits, (limit - hourstart + slot - 1) \ slot))
                states.UpdateRecord(2 + hour, clearrecordbits(states.Item(2 + hour), cleared, ishex))
            Next

        End While

        states.ReadIndex = -1

    End Sub

    Private Function clearrecordbits(ByVal data As String, ByVal count As Integer, ByVal ishex As Boolean) As String

        If ishex Then
            If data.Length < 60 Then Return data
            Dim digits() As Char = data.ToCharArray()
            For position As Integer = 0 To 59
                Dim first As Integer = position * 4
                If first >= count Then Exit For
                Dim keep As Integer = Math.Max(0, first + 4 - count)
                Dim mask As Integer = (1 << keep) - 1
                Dim digit As Integer = Convert.ToInt32(digits(position).ToString(), 16) And mask
                digits(position) = Hex(digit)(0)
            Next
            Return New String(digits)
        End If

        Dim number As UInteger = Converter.ToUInteger(data)
        If count >= 32 Then
            number = 0
        Else
            number = number And Not CUInt((1L << count) - 1)
        End If
        Return Converter.ToString(number)

    End Function

#End Region

#Region "recorder events"

    Private Function getrecorderindex(ByVal sender As MediaRecorder) As Integer
        Return Array.IndexOf(recorders, sender)
    End Function

    ''' <summary>
    ''' A failed write: logged and told to the clients at most every minute per recorder.
    ''' </summary>
    Private Sub recorderdiskstatushandler(ByVal sender As MediaRecorder, ByVal path As String, ByVal status As Integer)
        Dim index As Integer = getrecorderindex(sender)
        If index < 0 Then Exit Sub
        Dim ticks As Long = DateTime.UtcNow.Ticks
        SyncLock recorderstatusticks
            If ticks - recorderstatusticks(index) < RECORDERLOGINTERVAL Then Exit Sub
            recorderstatusticks(index) = ticks
        End SyncLock
        writeloginfo("Recorder " & Converter.ToString(index + 1) & " cannot write to the media store " & path, EventLogEntryType.Error)
        If clientcommander IsNot Nothing Then clientcommander.SendCommandToAll(New String() {"mediastore", "diskstatus", Converter.ToString(index + 1), path, Converter.ToString(status)})
    End Sub

    ''' <summary>
    ''' A live sample older than the device's last recorded one (the camera's clock went back):
    ''' logged at most every minute per device.
    ''' </summary>
    Private Sub recorderverifytimestamphandler(ByVal sender As MediaRecorder, ByVal deviceid As Short, ByVal timestamp As Long, ByVal lasttimestamp As Long)
        Dim ticks As Long = DateTime.UtcNow.Ticks
        SyncLock recordertimestampticks
            Dim last As Long
            recordertimestampticks.TryGetValue(deviceid, last)
            If ticks - last < RECORDERLOGINTERVAL Then Exit Sub
            recordertimestampticks(deviceid) = ticks
        End SyncLock
        writeloginfo("Device " & Converter.ToString(deviceid) & " sent a sample " & Converter.ToString((lasttimestamp - timestamp) \ 10000) & " ms older than its last recorded one; it was not recorded", EventLogEntryType.Warning)
    End Sub

    ''' <summary>
    ''' A record event in the recorder's index database: a row at its start (the event source as
    ''' eventid, its DEVICESOURCE as type), whose data takes the stop time at its stop.
    ''' </summary>
    Private Sub recorderrecordeventhandler(ByVal sender As MediaRecorder, ByVal deviceid As Short, ByVal eventid As Integer, ByVal starttimestamp As Long, ByVal stoptimestamp As Long)
        Dim index As Integer = getrecorderindex(sender)
        If index < 0 Then Exit Sub
        If stoptimestamp = -1 Then
            Dim serverid, sourcedeviceid As Short
            Dim source As DEVICESOURCE
            CommonShared.ParseDeviceEventSource(eventid, serverid, sourcedeviceid, source)
            runpreparedquery(recorddata(index), RECORDERQUERYEVENTINSERT, "INSERT INTO events(deviceid,timestamp,eventid,type,data) VALUES(?,?,?,?,?)", CInt(deviceid), starttimestamp, eventid, CInt(source), "")
        Else
            runpreparedquery(recorddata(index), RECORDERQUERYEVENTSTOP, "UPDATE events SET data=? WHERE deviceid=? AND timestamp=? AND eventid=?", Converter.ToString(stoptimestamp), CInt(deviceid), starttimestamp, eventid)
        End If
    End Sub

    Private Sub recordermediastoreattachinghandler(ByVal sender As MediaRecorder, ByVal path As String)
        Dim index As Integer = getrecorderindex(sender)
        writeloginfo("Recorder " & Converter.ToString(index + 1) & " records to the media store " & path, EventLogEntryType.Information)
        If clientcommander IsNot Nothing Then clientcommander.SendCommandToAll(New String() {"mediastore", "attaching", Converter.ToString(index + 1), path})
    End Sub

    Private Sub recordermediastoreremovinghandler(ByVal sender As MediaRecorder, ByVal path As String)
        Dim index As Integer = getrecorderindex(sender)
        writeloginfo("Recorder " & Converter.ToString(index + 1) & " leaves the media store " & path, EventLogEntryType.Information)
        If clientcommander IsNot Nothing Then clientcommander.SendCommandToAll(New String() {"mediastore", "removing", Converter.ToString(index + 1), path})
    End Sub

    ''' <summary>
    ''' Ends the store job: a created store becomes the recorder's store.
    ''' </summary>
    Private Sub recordermediastorecreatedhandler(ByVal sender As MediaRecorder, ByVal path As String, ByVal result As Boolean)
        Dim index As Integer = getrecorderindex(sender)
        mediastorelock = False
        If result Then
            sender.AttachMediaStore(path)
        Else
            writeloginfo("The media store " & path & " could not be created", EventLogEntryType.Error)
        End If
        If clientcommander IsNot Nothing Then clientcommander.SendCommandToAll(New String() {"mediastore", "created", Converter.ToString(index + 1), path, Converter.ToString(result)})
    End Sub

    Private Sub recordermediastoredeletedhandler(ByVal sender As MediaRecorder, ByVal path As String, ByVal result As Boolean)
        Dim index As Integer = getrecorderindex(sender)
        mediastorelock = False
        If Not result Then writeloginfo("The media store " & path & " could not be deleted", EventLogEntryType.Error)
        If clientcommander IsNot Nothing Then clientcommander.SendCommandToAll(New String() {"mediastore", "deleted", Converter.ToString(index + 1), path, Converter.ToString(result)})
    End Sub

#End Region

#Region "backup, export, drives, edge"

    ''' <summary>
    ''' Gives a re-attached device the record events it held before.
    ''' </summary>
    Private Sub setbackupdescriptor(ByVal descriptor As DeviceDescriptor, ByVal backup As BackupDescriptor)
        If backup.recordeventcounterlist IsNot Nothing Then descriptor.recordeventcounterlist = backup.recordeventcounterlist
    End Sub

    ''' <summary>
    ''' An export has ended: a web client gets "exportstop" with the file name under the export
    ''' folder (empty when nothing was written) and may start the next one; a desktop client gets
    ''' "loadresult".
    ''' </summary>
    Private Sub mediaexporttaskcallback(ByVal task As MediaExportTask)
        Dim context As BaseClientContext = task.clientcontext
        If context Is Nothing Then Exit Sub
        Dim values() As String = New String() {Converter.ToString(task.exportdeviceid), task.exportname, Converter.ToString(task.byteswritten), Converter.ToString(task.firsttimestamp)}
        If context.websocket IsNot Nothing Then
            context.webdatadownload = 0
            websocketserver.QueueCommand(context.websocket, New String() {"media", "exportstop", values(0), values(1), values(2), values(3)})
        ElseIf clientcommander IsNot Nothing Then
            clientcommander.SendCommand(New String() {"media", "loadresult", values(0), values(1), values(2), values(3)}, context.clientcontext)
        End If
    End Sub

    ''' <summary>
    ''' Lists the ready drives (name, type, total and free bytes) to the client.
    ''' </summary>
    Private Sub asynchandlestoragegetdrives(ByVal state As Object)
        Dim clientcontext As Short = CShort(state)
        Dim entries As New List(Of String)
        Try
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                Try
                    If Not drive.IsReady Then Continue For
                    entries.Add(StringHelper.SafeJoin(0, drive.Name, drive.DriveType.ToString(), Converter.ToString(drive.TotalSize), Converter.ToString(drive.AvailableFreeSpace)))
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        If clientcommander IsNot Nothing Then clientcommander.SendCommand(New String() {"storage", "getdrivesresult", StringHelper.SafeJoin(1, entries.ToArray())}, clientcontext)
    End Sub

    ''' <summary>
    ''' Starts pulling the camera's own recordings into the edge folder: Axis through its record
    ''' CGI, ONVIF through the recording, search and replay services (at the device service
    ''' address). Each downloaded file is recorded by recorder 1 and then deleted.
    ''' </summary>
    Private Sub attachedgestorage(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal streamrow As MainServerDataSet.STREAMSRow, ByVal dynamicaddressrow As MainServerDataSet.DYNAMICADDRESSRow, ByVal devicetype As MainDeviceType, ByVal store As Dictionary(Of String, EdgeDownloadContext))

        Dim deviceid As Short = CShort(devicerow.id)
        Dim allowaudio As Boolean = devicerow.audiomode > 0
        Dim deviceports As Integer
        If devicetype.ports > 1 Then deviceports = devicerow.port
        If deviceports = 0 AndAlso streamrow IsNot Nothing AndAlso streamrow.virtual > 0 Then deviceports = streamrow.virtual

        Select Case devicetype.brandid
            Case 0
                Dim storage As New ONVIFEdgeStorage(edgepath, serverrealid, deviceid, devicerow.address, devicerow.username, devicerow.password, devicerow.usessl, AddressOf devicecertificatevalidationcallback, deviceports, allowaudio, devicetype.authtype, store)
                storage.globaltimer = globaltimer
                storage.spacechecker = spacechecker
                If dynamicaddressrow IsNot Nothing Then storage.SetServices(dynamicaddressrow.deviceservice, dynamicaddressrow.deviceservice, dynamicaddressrow.deviceservice)
                AddHandler storage.UploadMedia, AddressOf edgeuploadmediahandler
                baseonvifedgestorage(deviceid - 1) = storage
            Case 1
                Dim storage As New AxisEdgeStorage(edgepath, serverrealid, deviceid, devicerow.address, devicerow.username, devicerow.password, devicerow.usessl, AddressOf devicecertificatevalidationcallback, deviceports, allowaudio)
                storage.globaltimer = globaltimer
                storage.spacechecker = spacechecker
                AddHandler storage.UploadMedia, AddressOf edgeuploadmediahandler
                basenativeedgestorage(deviceid - 1) = storage
        End Select

    End Sub

    Private Const RECORDERQUERYBACKUPSELECT As Integer = 2933
    Private backuptasksdone As New HashSet(Of Integer)

    ''' <summary>
    ''' Runs every backup task whose time (first date and time to last date and time, times in
    ''' seconds of the day) has passed and that has not run since the service started: each
    ''' device of its list is written by the recorder that holds its recording at the start, in
    ''' half-hour backup files under the target (MediaBackupTask). retention is the task's day
    ''' limit; options bits 0 to 3 the naming (server name and camera name in the folders, both
    ''' in the file name, date folder above the camera); a password encrypts the files (128 bit).
    ''' Called every minute and when a task is created or updated, once the devices are attached.
    ''' </summary>
    Private Sub runbackuptasks()
        If Not startupcompleted Then Exit Sub
        Dim rows As SQLiteResultSet = runpreparedresult(serverdata, RECORDERQUERYBACKUPSELECT, "SELECT id,target,password,firstdate,firsttime,lastdate,lasttime,retention,options,devices FROM BACKUPTASK")
        While rows.Read()
            Dim id As Integer = Converter.ToInteger(rows.Item(0), True)
            Dim first As Date = New Date(Converter.ToLong(rows.Item(3), True)).AddSeconds(Converter.ToInteger(rows.Item(4), True))
            Dim last As Date = New Date(Converter.ToLong(rows.Item(5), True)).AddSeconds(Converter.ToInteger(rows.Item(6), True))
            If last <= first OrElse last > Now Then Continue While
            Dim isnew As Boolean
            SyncLock backuptasksdone
                isnew = backuptasksdone.Add(id)
            End SyncLock
            If Not isnew Then Continue While

            Dim options As Integer = Converter.ToInteger(rows.Item(8), True)
            Dim naming As String = Converter.ToString(options And 1) & " " & Converter.ToString((options >> 1) And 1) & " " & Converter.ToString((options >> 2) And 1) & " " & Converter.ToString((options >> 3) And 1)
            Dim password As String = rows.Item(2)
            For Each deviceid As Short In parsedevicelist(rows.Item(9))
                Dim devicerows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
                If devicerows.Length = 0 Then Continue For
                Dim context As Integer = getrecordercontext(deviceid, first.ToUniversalTime().ToFileTimeUtc(), False, True)
                If context = -1 Then Continue For
                Dim task As New MediaBackupTask(serverrealid, id, rows.Item(1), password, deviceid, first, CInt((last - first).TotalSeconds), 0, Converter.ToInteger(rows.Item(7), True), "", If(password = "", 0, 2), naming)
                task.SetNames(servername, devicerows(0).name)
                task.SetCallback(AddressOf backuptaskcallback)
                recorders(context).Backup(task, serveraeskey128, serveraeskey192, serveraeskey256)
            Next
        End While
    End Sub

    Private Sub backuptaskcallback(ByVal task As MediaBackupTask)
        If task.writeerror Then
            writeloginfo("Backup task " & Converter.ToString(task.basetaskid) & " could not write device " & Converter.ToString(task.basedeviceid) & " to " & task.basetargetpath, EventLogEntryType.Error)
        Else
            writeloginfo("Backup task " & Converter.ToString(task.basetaskid) & " wrote device " & Converter.ToString(task.basedeviceid) & " to " & task.basetargetpath, EventLogEntryType.Information)
        End If
    End Sub

    Private Sub edgeuploadmediahandler(ByVal filelist As List(Of String))
        Dim files As New List(Of String)(filelist)
        ThreadPool.QueueUserWorkItem(Sub(state)
                                         For Each file As String In files
                                             If recorders(0) IsNot Nothing Then recorders(0).ImportFile(file)
                                             Try
                                                 IO.File.Delete(file)
                                             Catch ex As Exception
                                             End Try
                                         Next
                                     End Sub)
    End Sub

#End Region

End Class
