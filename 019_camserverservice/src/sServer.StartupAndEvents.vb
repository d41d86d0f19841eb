Imports System.IO
Imports System.Threading
Imports System.Text
Imports belnotec
Imports solrenor
Imports pelverex
Imports pelbera

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region "Administrator link"

    ''' <summary>
    ''' Builds a fresh administrator commander and wires its three events (the heartbeat and
    ''' dataset timers are made at the start, attachspecialtimers).
    ''' </summary>
    Private Sub openadministratorcommander()
        administratorcommander = New BaseCommander()
        AddHandler administratorcommander.Command, AddressOf administratorcommandhandler
        AddHandler administratorcommander.Connected, AddressOf administratorconnectedhandler
        AddHandler administratorcommander.Disconnected, AddressOf administratordisconnectedhandler
    End Sub

    ''' <summary>
    ''' Unwires and closes the current commander, if any. The field keeps the closed instance, so
    ''' the senders that run after a drop still find an object (a closed commander sends nothing).
    ''' </summary>
    Private Sub closeadministratorcommander()
        If administratorcommander Is Nothing Then Exit Sub
        RemoveHandler administratorcommander.Command, AddressOf administratorcommandhandler
        RemoveHandler administratorcommander.Connected, AddressOf administratorconnectedhandler
        RemoveHandler administratorcommander.Disconnected, AddressOf administratordisconnectedhandler
        administratorcommander.Close()
    End Sub

    ''' <summary>
    ''' Clean-up after the administrator dropped (queued by administratordisconnectedhandler, which
    ''' already stopped the heartbeat and dataset timers and armed the watchdog): the dead link is
    ''' closed so no command reaches this server through it any more, and the drop is logged. The
    ''' administrator dataset stays, so logins and event rules keep working until it reconnects.
    ''' </summary>
    Private Sub administratordisconnectedcleanup()
        If centrallock() Then
            closeadministratorcommander()
            centralunlock()
        End If
        writeloginfo("Administrator disconnected - " & keyadmin, EventLogEntryType.Warning)
    End Sub

#End Region

#Region "Start after the administrator dataset"

    ''' <summary>
    ''' Second start step, run once when the first administrator dataset arrived: the devices are
    ''' attached, the record streams computed and the clients told the states.
    ''' </summary>
    Private Sub completestartup()
        attachrecorders()
        attachmatrix()
        attachnetmanager()
        attachmetaengines(0)
        attachsearchers()
        attachbasedevices(False)
        If getsystemvalue(1, "DLNA") = Converter.ToString(True) Then attachdlnaserver()

        managerecordstreams(globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex())

        startupcompleted = True

        sendrecorderstates(-1)
        sendtourstates(-1, 0)
        sendpresetstates(-1, 0)

        writeloginfo("Devices attached - " & Converter.ToString(serverdataset.DEVICES.Count), EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Attaches every device of the DEVICES table (ids 1 to 999). With onlynew set, devices that
    ''' already hold a descriptor are left as they are (the import calls it so after adding rows).
    ''' </summary>
    Private Sub attachbasedevices(ByVal onlynew As Boolean)
        Dim devicerows() As MainServerDataSet.DEVICESRow = CType(serverdataset.DEVICES, AutoDataTable(Of MainServerDataSet.DEVICESRow)).Select("", "id")

        For Each devicerow As MainServerDataSet.DEVICESRow In devicerows
            Dim deviceid As Short = CShort(devicerow.id)
            If deviceid < 1 OrElse deviceid > MAXDEVICES Then Continue For
            If onlynew AndAlso basedevicedescriptors(deviceid - 1) IsNot Nothing Then Continue For

            Dim idfilter As String = "id=" & Converter.ToString(deviceid)
            Dim deviceidfilter As String = "deviceid=" & Converter.ToString(deviceid)

            Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select(deviceidfilter, "streamid")
            ' A device without a stream row has nothing to parse.
            If streamrows.Length = 0 Then Continue For

            Dim secondstreamrows() As MainServerDataSet.SECONDSTREAMRow = serverdataset.SECONDSTREAM.Select(deviceidfilter)
            Dim secondstreamrow As MainServerDataSet.SECONDSTREAMRow = If(secondstreamrows.Length > 0, secondstreamrows(0), Nothing)

            Dim audiodevicerow As MainServerDataSet.DEVICESRow = Nothing
            Dim audiodevicetype As MainDeviceType = Nothing
            If devicerow.audiodeviceid > 0 Then
                Dim audiorows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(devicerow.audiodeviceid))
                If audiorows.Length > 0 Then
                    audiodevicerow = audiorows(0)
                    audiodevicetype = getdevicetype(audiodevicerow)
                End If
            End If

            Dim dynamicaddressrows() As MainServerDataSet.DYNAMICADDRESSRow = serverdataset.DYNAMICADDRESS.Select(idfilter)
            Dim dynamicaddressrow As MainServerDataSet.DYNAMICADDRESSRow = If(dynamicaddressrows.Length > 0, dynamicaddressrows(0), Nothing)

            Dim transactrows() As MainServerDataSet.TRANSACTRow = serverdataset.TRANSACT.Select(idfilter)
            Dim transactrow As MainServerDataSet.TRANSACTRow = If(transactrows.Length > 0, transactrows(0), Nothing)

            Dim objectdatarows() As MainServerDataSet.OBJECTDATARow = serverdataset.OBJECTDATA.Select(deviceidfilter, "streamid")

            Try
                attachdevice(devicerow, streamrows(0), secondstreamrow, audiodevicerow, audiodevicetype, dynamicaddressrow, transactrow, objectdatarows, Nothing)
            Catch ex As Exception
                writeloginfo("Device " & Converter.ToString(deviceid) & " not attached - " & ex.Message, EventLogEntryType.Warning)
                ' What started stops and the device holds no descriptor: the matrix may have no channel for it.
                detachdeviceparsers(deviceid)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' At shutdown: the parsers of every attached device stop (a file device's replay thread would
    ''' keep the process alive).
    ''' </summary>
    Private Sub detachbasedevices()
        If basedevicedescriptors Is Nothing Then Exit Sub
        For index As Integer = 0 To basedevicedescriptors.Length - 1
            If basedevicedescriptors(index) IsNot Nothing Then detachdeviceparsers(CShort(index + 1))
        Next
    End Sub

#End Region

#Region "States and uploads"

    Private Sub sendtoclients(ByVal command() As String, ByVal clientcontext As Short)
        If clientcommander Is Nothing Then Exit Sub
        If clientcontext = -1 Then
            clientcommander.SendCommandToAll(command, Nothing)
        Else
            clientcommander.SendCommand(command, clientcontext, 0, False, 0, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Recording state of every attached device ("id:framerate" pairs, -1 = not recording) for
    ''' the schedule in force now. clientcontext -1 goes to all clients and the administrator.
    ''' </summary>
    Private Sub sendrecorderstates(ByVal clientcontext As Short)
        Dim dayindex As Integer = globaltimer.GetDayIndex()
        Dim quarterindex As Integer = globaltimer.GetQuarterIndex()
        Dim recordday As Integer = gettargetday(Now, dayindex, specialdaterecordstore)
        Dim states As New List(Of String)

        For Each devicerow As MainServerDataSet.DEVICESRow In serverdataset.DEVICES.Select("", "id")
            Dim deviceid As Short = CShort(devicerow.id)
            If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse basedevicedescriptors(deviceid - 1) Is Nothing Then Continue For
            Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid), "streamid")
            Dim framerate, ishigh, preframerate, preishigh, preduration, recordaudio, usesecondary As Integer
            getrecordparameters(0, devicerow, If(streamrows.Length > 0, streamrows(0), Nothing), devicerow.recordingruleid, recordday, quarterindex, framerate, ishigh, preframerate, preishigh, preduration, recordaudio, usesecondary)
            states.Add(Converter.ToString(deviceid) & ":" & Converter.ToString(framerate) & ":" & Converter.ToString(ishigh))
        Next

        Dim command() As String = {"recorder", "states", Converter.ToString(serverrealid), String.Join(",", states)}
        sendtoclients(command, clientcontext)
        If clientcontext = -1 AndAlso administratorcommander IsNot Nothing Then administratorcommander.SendCommand(command, 0, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Running state of the regular tours ("id:0|1"); deviceid 0 means every device.
    ''' </summary>
    Private Sub sendtourstates(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim states As New List(Of String)
        For index As Integer = 0 To baseregulartours.Length - 1
            If deviceid <> 0 AndAlso index <> deviceid - 1 Then Continue For
            If baseregulartours(index) Is Nothing Then Continue For
            states.Add(Converter.ToString(index + 1) & ":" & If(baseregulartours(index).IsRunning, "1", "0"))
        Next
        sendtoclients(New String() {"ptz", "tourstates", Converter.ToString(deviceid), String.Join(",", states)}, clientcontext)
    End Sub

    ''' <summary>
    ''' Current preset of each PTZ driver ("id:preset"); deviceid 0 means every device.
    ''' </summary>
    Private Sub sendpresetstates(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim states As New List(Of String)
        For index As Integer = 0 To baseptzdrivers.Length - 1
            If deviceid <> 0 AndAlso index <> deviceid - 1 Then Continue For
            If baseptzdrivers(index) Is Nothing Then Continue For
            states.Add(Converter.ToString(index + 1) & ":" & Converter.ToString(baseptzdrivers(index).CurrentPreset))
        Next
        sendtoclients(New String() {"ptz", "presetstates", Converter.ToString(deviceid), String.Join(",", states)}, clientcontext)
    End Sub

    ''' <summary>
    ''' One audit log line to the administrator, which keeps the log.
    ''' </summary>
    Private Sub sendlogitemtoadministrator(ByVal userid As Integer, ByVal userinternalid As Long, ByVal logtype As String, ByVal information As String)
        If administratorcommander Is Nothing Then Exit Sub
        administratorcommander.SendCommand(New String() {"log", "item", Converter.ToString(serverrealid), Converter.ToString(userid), Converter.ToString(userinternalid), logtype, information, Converter.ToString(DateTime.UtcNow.ToFileTimeUtc())}, 0, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Sends the server configuration (server dataset XML) to the administrator as its backup.
    ''' False when the link is down or the send fails, so the caller retries on the next dataset.
    ''' </summary>
    Private Function uploadconfiguration() As Boolean
        If administratorcommander Is Nothing OrElse Not administratorcommander.ServerConnected Then Return False
        Try
            administratorcommander.SendCommand(New String() {"system", "configuration", Converter.ToString(serverrealid), atssystem.version, serverdataset.GetXml()}, 0, 0, False, 0, Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The dynamic schedules active on this server ("id:userid"), so the administrator view
    ''' matches after a reconnect.
    ''' </summary>
    Private Sub uploaddynamicschedules()
        Dim items As New List(Of String)
        For Each item As KeyValuePair(Of Integer, Integer) In dynamicschedules
            items.Add(Converter.ToString(item.Key) & ":" & Converter.ToString(item.Value))
        Next
        administratorcommander.SendCommand(New String() {"dynamicschedule", "upload", Converter.ToString(serverrealid), String.Join(",", items)}, 0, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Every extended (confirmable) event still open here, one command each.
    ''' </summary>
    Private Sub uploadextendedalarms()
        For Each item As MainEvent In eventdictionary.Values
            administratorcommander.SendCommand(New String() {"eventex", "upload", Converter.ToString(serverrealid), item.eventid, Converter.ToString(item.eventsourceid), Converter.ToString(item.starttime), Converter.ToString(item.significancy), item.usermessage, item.name1, item.name2, item.name3, item.data, Converter.ToString(item.streamid), item.imageid, Converter.ToString(item.stoptime), item.accept}, 0, 0, False, 0, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Devices in use against the licensed count that the administrator reported; clients and the
    ''' administrator get both numbers.
    ''' </summary>
    Private Sub updatelicensestatus()
        Dim used As Integer = CommonShared.GetLicensedNumber(serverdataset, 3, False)
        Dim command() As String = {"system", "licensestatus", Converter.ToString(serverrealid), Converter.ToString(used), Converter.ToString(serverdevices), If(used > serverdevices, "exceeded", "ok")}
        administratorcommander.SendCommand(command, 0, 0, False, 0, Nothing)
        sendtoclients(command, -1)
    End Sub

    ''' <summary>
    ''' Event source ids carry the server id. After the administrator gave this server its id, the
    ''' stored device and time sources are re-keyed to it.
    ''' </summary>
    Private Sub updateeventsources(ByVal serverid As Short)
        Dim changes As New List(Of KeyValuePair(Of Integer, Integer))
        For Each row As MainServerDataSet.EVENTSOURCESRow In serverdataset.EVENTSOURCES.Select()
            Dim oldid As Integer = row.id
            Dim newid As Integer = oldid
            If CommonShared.IsEventSourceDevice(oldid) Then
                Dim sourceserverid As Short
                Dim deviceid As Short
                Dim devicesource As DEVICESOURCE
                CommonShared.ParseDeviceEventSource(oldid, sourceserverid, deviceid, devicesource)
                If sourceserverid <> serverid Then newid = CommonShared.GetDeviceEventSource(serverid, deviceid, devicesource)
            ElseIf CommonShared.IsEventSourceTime(oldid) Then
                Dim sourceserverid As Short
                Dim timeid As Integer
                CommonShared.ParseTimeEventSource(oldid, sourceserverid, timeid)
                If sourceserverid <> serverid Then newid = CommonShared.GetTimeEventSource(serverid, timeid)
            End If
            If newid <> oldid Then changes.Add(New KeyValuePair(Of Integer, Integer)(oldid, newid))
        Next

        If changes.Count = 0 Then Exit Sub

        Const UPDATEEVENTSOURCEKEY As Integer = 9301
        serverdata.PrepareQuery(UPDATEEVENTSOURCEKEY, "UPDATE EVENTSOURCES SET id=? WHERE id=?")
        serverdata.EnsureAtomicStart()
        For Each change As KeyValuePair(Of Integer, Integer) In changes
            serverdata.RunOnce(UPDATEEVENTSOURCEKEY, change.Value, change.Key)
        Next
        serverdata.EnsureAtomicStop(False)
        refreshserverdataset("EVENTSOURCES", "id", "active=1")
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Runs the administrator's actions for one event of any server (own events come from
    ''' eventstartcore/eventstopcore, others through the administrator). Significancy 0 ends the
    ''' event; 2 (alarm) starts the actions of the rows of this server: record on EVENTDEVICES rows
    ''' with recordview, PTZ presets (regular tours paused), outputs, URL calls, FTP uploads, mails
    ''' and resets of other sources. The handling timer ends them after the duration (or reset time).
    ''' </summary>
    Private Sub handleevent(ByVal eventsourceid As Integer, ByVal eventtime As DateTime, ByVal significancy As Integer, ByVal usermessage As String, ByVal duration As Integer, ByVal resettime As Integer, ByVal servername As String, ByVal sourcename As String, ByVal devicename As String, ByVal data As String, ByVal timereventid As String, ByVal extendedhandling As Integer, ByVal timerimageid As String, ByVal streamid As Integer, ByVal hidden As Boolean, ByVal test As Boolean)
        If significancy = 0 Then
            handleeventstop(eventsourceid, False, eventtime)
            Exit Sub
        End If

        If significancy <> 2 Then Exit Sub

        Dim sourcefilter As String = "eventsourceid=" & Converter.ToString(eventsourceid) & " AND serverid=" & Converter.ToString(serverrealid)

        Dim handletimer As EventMainTimer = Nothing
        If eventhandletimers.TryGetValue(eventsourceid, handletimer) Then
            ' A repeated start only extends the running actions.
            handletimer.Enabled = True
            Exit Sub
        End If

        Dim interval As Integer = If(duration > 0, duration, resettime) * 1000
        handletimer = New EventMainTimer(interval, eventsourceid, hidden)
        handletimer.timereventid = timereventid
        handletimer.timerimageid = timerimageid
        handletimer.SetNames(servername, sourcename, devicename)
        handletimer.eventmessage = usermessage
        handletimer.eventdata = data
        handletimer.eventdevicerows = administratordataset.EVENTDEVICES.Select(sourcefilter)
        handletimer.eventoutputrows = administratordataset.EVENTOUTPUT.Select(sourcefilter)
        handletimer.eventmailrows = administratordataset.EVENTMAIL.Select(sourcefilter)
        AddHandler handletimer.Elapsed, AddressOf eventhandletimerelapsedhandler
        eventhandletimers.Add(eventsourceid, handletimer)

        'record
        Dim recordchanged As Boolean = False
        For Each row As MainAdministratorDataSet.EVENTDEVICESRow In handletimer.eventdevicerows
            If row.recordview = 0 OrElse row.deviceid < 1 OrElse row.deviceid > MAXDEVICES Then Continue For
            Dim descriptor As DeviceDescriptor = basedevicedescriptors(row.deviceid - 1)
            If descriptor Is Nothing OrElse descriptor.recordeventcounterlist.Contains(eventsourceid) Then Continue For
            descriptor.recordeventcounterlist.Add(eventsourceid)
            recordchanged = True
        Next

        'ptz
        For Each row As MainAdministratorDataSet.EVENTPTZRow In administratordataset.EVENTPTZ.Select(sourcefilter)
            If row.deviceid < 1 OrElse row.deviceid > MAXDEVICES OrElse baseptzdrivers(row.deviceid - 1) Is Nothing Then Continue For
            Dim ptzdeviceid As Short = CShort(row.deviceid)
            If baseregulartours(ptzdeviceid - 1) IsNot Nothing AndAlso baseregulartours(ptzdeviceid - 1).SmartPause() Then
                handletimer.eventbrokentours.Add(ptzdeviceid)
            ElseIf Not handletimer.eventfinalpresets.ContainsKey(ptzdeviceid) Then
                handletimer.eventfinalpresets.Add(ptzdeviceid, baseptzdrivers(ptzdeviceid - 1).CurrentPreset)
            End If
            baseptzdrivers(ptzdeviceid - 1).GotoPreset(row.presetid, PTZDEFAULTSPEED)
        Next

        'outputs: pulse1 is the pulse length in seconds, 0 holds the output until the event ends
        For Each row As MainAdministratorDataSet.EVENTOUTPUTRow In handletimer.eventoutputrows
            If row.deviceid < 1 OrElse row.deviceid > MAXDEVICES Then Continue For
            If basefileparsers(row.deviceid - 1, 0) IsNot Nothing Then
                basefileparsers(row.deviceid - 1, 0).Control(row.output - 1)
            ElseIf baseioparsers(row.deviceid - 1) IsNot Nothing Then
                baseioparsers(row.deviceid - 1).Activate(row.output, If(row.pulse1 > 0, row.pulse1 * 1000, Integer.MaxValue))
            End If
        Next

        'urls
        For Each row As MainAdministratorDataSet.EVENTURLRow In administratordataset.EVENTURL.Select(sourcefilter)
            Dim urls As New List(Of String)
            For Each url As String In New String() {row.url0, row.url1, row.url2, row.url3, row.url4, row.url5, row.url6, row.url7, row.url8, row.url9}
                If Not String.IsNullOrEmpty(url) Then urls.Add(url)
            Next
            If urls.Count > 0 Then
                ThreadPool.QueueUserWorkItem(Sub()
                                                 For Each url As String In urls
                                                     Try
                                                         Using client As New Net.WebClient()
                                                             client.DownloadString(url)
                                                         End Using
                                                     Catch ex As Exception
                                                         writeloginfo("Event URL failed - " & ex.Message, EventLogEntryType.Warning)
                                                     End Try
                                                 Next
                                             End Sub)
            End If
            Dim ftpurls() As String = Array.FindAll(New String() {row.ftpurl0, row.ftpurl1, row.ftpurl2, row.ftpurl3}, Function(url) Not String.IsNullOrEmpty(url))
            If ftpurls.Length > 0 AndAlso row.ftpnumber > 0 Then openeventpictures(CShort(row.deviceid), row.ftpname, row.ftpnumber, row.ftpdelay, Sub(folder) uploadeventpictures(folder, ftpurls))
        Next

        'mails (those with sendonstop at the stop)
        For Each row As MainAdministratorDataSet.EVENTMAILRow In handletimer.eventmailrows
            If row.sendonstop = 0 Then sendeventmail(row, handletimer)
        Next

        'resets of other sources of this server
        For Each row As MainAdministratorDataSet.EVENTRESETRow In administratordataset.EVENTRESET.Select(sourcefilter)
            If row.resetline <> eventsourceid Then eventstopcore(row.resetline, False)
        Next

        handletimer.Enabled = True

        If recordchanged Then
            managerecordstreams(globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex())
            sendrecorderstates(-1)
        End If
    End Sub

    ''' <summary>
    ''' Ends the actions of one event: recording released, paused tours resumed (or the presets
    ''' left before the event restored), held outputs released, sendonstop mails sent. With
    ''' testtimer set a timer that was disabled meanwhile is left alone.
    ''' </summary>
    Private Sub handleeventstop(ByVal eventsourceid As Integer, ByVal testtimer As Boolean, ByVal stoptime As DateTime)
        Dim handletimer As EventMainTimer = Nothing
        If Not eventhandletimers.TryGetValue(eventsourceid, handletimer) Then Exit Sub
        If testtimer AndAlso Not handletimer.Enabled Then Exit Sub

        RemoveHandler handletimer.Elapsed, AddressOf eventhandletimerelapsedhandler
        eventhandletimers.Remove(eventsourceid)
        handletimer.Close()

        Dim recordchanged As Boolean = False
        If handletimer.eventdevicerows IsNot Nothing Then
            For Each row As MainAdministratorDataSet.EVENTDEVICESRow In handletimer.eventdevicerows
                If row.RowState = DataRowState.Detached OrElse row.RowState = DataRowState.Deleted Then Continue For
                If row.deviceid < 1 OrElse row.deviceid > MAXDEVICES Then Continue For
                Dim descriptor As DeviceDescriptor = basedevicedescriptors(row.deviceid - 1)
                If descriptor IsNot Nothing AndAlso descriptor.recordeventcounterlist.Remove(eventsourceid) Then recordchanged = True
            Next
        End If

        For Each ptzdeviceid As Short In handletimer.eventbrokentours
            If baseregulartours(ptzdeviceid - 1) IsNot Nothing Then baseregulartours(ptzdeviceid - 1).SmartResume()
        Next
        For Each item As KeyValuePair(Of Short, Integer) In handletimer.eventfinalpresets
            If item.Value > 0 AndAlso baseptzdrivers(item.Key - 1) IsNot Nothing Then baseptzdrivers(item.Key - 1).GotoPreset(item.Value, PTZDEFAULTSPEED)
        Next

        If handletimer.eventoutputrows IsNot Nothing Then
            For Each row As MainAdministratorDataSet.EVENTOUTPUTRow In handletimer.eventoutputrows
                If row.RowState = DataRowState.Detached OrElse row.RowState = DataRowState.Deleted Then Continue For
                If row.pulse1 > 0 OrElse row.deviceid < 1 OrElse row.deviceid > MAXDEVICES Then Continue For
                If baseioparsers(row.deviceid - 1) IsNot Nothing Then baseioparsers(row.deviceid - 1).Deactivate(row.output, Integer.MaxValue)
            Next
        End If

        If handletimer.eventmailrows IsNot Nothing Then
            For Each row As MainAdministratorDataSet.EVENTMAILRow In handletimer.eventmailrows
                If row.RowState = DataRowState.Detached OrElse row.RowState = DataRowState.Deleted Then Continue For
                If row.sendonstop <> 0 Then sendeventmail(row, handletimer)
            Next
        End If

        If recordchanged Then
            managerecordstreams(globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex())
            sendrecorderstates(-1)
        End If
    End Sub

    ''' <summary>
    ''' The mail of one EVENTMAIL row, through the administrator's SMTP account of the row (smtp):
    ''' the event's names as subject, its message as text, snapshotnumber pictures of the row's
    ''' device attached.
    ''' </summary>
    Private Sub sendeventmail(ByVal row As MainAdministratorDataSet.EVENTMAILRow, ByVal handletimer As EventMainTimer)
        Dim accounts() As MainAdministratorDataSet.SMTPRow = administratordataset.SMTP.Select("id=" & Converter.ToString(row.smtp))
        If accounts.Length = 0 OrElse String.IsNullOrEmpty(row.addressto) Then Exit Sub
        Dim mail() As String = {row.addressto, String.Join(" - ", handletimer.eventnames), EscapeHTML(If(handletimer.eventmessage, "")),
                                accounts(0).host & If(accounts(0).port > 0, ":" & Converter.ToString(accounts(0).port), ""), accounts(0).address, accounts(0).username, accounts(0).password}
        Dim send As Action(Of String) = Sub(folder) mailsender.QueueMessage(mail(0), mail(1), mail(2), mail(3), mail(4), mail(5), mail(6), folder, True, 0)
        If row.snapshotnumber > 0 Then
            openeventpictures(CShort(row.deviceid), handletimer.timerimageid, row.snapshotnumber, row.snapshotdelay, send)
        Else
            send("")
        End If
    End Sub

    ''' <summary>
    ''' number pictures of the device (the matrix's file stream of its primary stream: live JPEG
    ''' samples, decoded pictures otherwise) as name-server-device-n.jpg in a folder of their own,
    ''' the first delay ms from now, the others delay ms apart. done gets the folder
    ''' (matrixfiledatahandler), or "" when the device has no channel.
    ''' </summary>
    Private Sub openeventpictures(ByVal deviceid As Short, ByVal name As String, ByVal number As Integer, ByVal delay As Integer, ByVal done As Action(Of String))
        Dim opentimer As Timer = Nothing
        opentimer = New Timer(Sub(state As Object)
                                  Dim opened As Boolean = False
                                  Try
                                      opened = basedevicedescriptors(deviceid - 1) IsNot Nothing AndAlso basematrix.OpenFileStream(CShort(serverrealid), deviceid, 0, name, number, delay, done)
                                  Catch ex As Exception
                                  End Try
                                  If Not opened Then done("")
                                  opentimer.Dispose()
                              End Sub, Nothing, Math.Max(delay, 1), Timeout.Infinite)
    End Sub

    Private Sub matrixfiledatahandler(ByVal path As String, ByVal userdata As Object)
        DirectCast(userdata, Action(Of String))(path.Replace("\"c, IO.Path.DirectorySeparatorChar))
    End Sub

    ''' <summary>
    ''' The pictures of folder go through ftpuploader, each under its own name, to every FTP URL
    ''' (a folder: ftp://[user:password@]host[:port]/path/), each on its own; the folder is then removed.
    ''' </summary>
    Private Sub uploadeventpictures(ByVal folder As String, ByVal ftpurls() As String)
        If folder = "" Then Exit Sub
        Try
            Dim files() As String = Directory.GetFiles(folder, "*.jpg")
            Array.Sort(files)
            For Each picture As String In files
                Dim data() As Byte = File.ReadAllBytes(picture)
                For Each url As String In ftpurls
                    Try
                        Dim target As New Uri(url.TrimEnd("/"c) & "/" & Path.GetFileName(picture))
                        Dim login() As String = (target.UserInfo & ":").Split(":"c)
                        ftpuploader.QueueUpload(target.AbsoluteUri, Uri.UnescapeDataString(login(0)), Uri.UnescapeDataString(login(1)), data)
                    Catch ex As Exception
                        writeloginfo("Event FTP upload failed - " & ex.Message, EventLogEntryType.Warning)
                    End Try
                Next
            Next
            Directory.Delete(folder, True)
        Catch ex As Exception
            writeloginfo("Event FTP upload failed - " & ex.Message, EventLogEntryType.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' A user confirmed an extended event at the administrator: it leaves the open list and the
    ''' clients are told.
    ''' </summary>
    Private Sub handleeventexconfirm(ByVal eventid As String)
        Dim extendedevent As MainEvent = Nothing
        If Not eventdictionary.TryGetValue(eventid, extendedevent) Then Exit Sub
        eventdictionary.Remove(eventid)
        clientcommander.SendCommandToAll(New String() {"eventex", "confirm", eventid}, Nothing)
    End Sub

    ''' <summary>
    ''' The administrator asks for the open extended events, by start time ("1" = oldest first).
    ''' </summary>
    Private Sub handleeventlist(ByVal ascending As String)
        Dim items As New List(Of MainEvent)(eventdictionary.Values)
        items.Sort(Function(a As MainEvent, b As MainEvent) a.starttime.CompareTo(b.starttime))
        If ascending <> "1" AndAlso ascending.ToLowerInvariant() <> "true" Then items.Reverse()
        Dim ids As New List(Of String)
        For Each item As MainEvent In items
            ids.Add(item.eventid)
        Next
        administratorcommander.SendCommand(New String() {"eventlist", Converter.ToString(serverrealid), String.Join(",", ids)}, 0, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Next extended event id of this server: "serverid-counter".
    ''' </summary>
    Private Function getservereventid() As String
        eventservereventid += 1
        Return Converter.ToString(serverrealid) & "-" & Converter.ToString(eventservereventid)
    End Function

    Private Function createextendedevent(ByVal eventsourceid As Integer, ByVal eventtime As DateTime, ByVal significancy As Integer, ByVal usermessage As String, ByVal duration As Integer, ByVal resettime As Integer, ByVal servername As String, ByVal sourcename As String, ByVal devicename As String, ByVal data As String, ByVal eventid As String, ByVal imageid As String, ByVal streamid As Integer) As Boolean
        If eventdictionary.ContainsKey(eventid) Then Return False
        Dim extendedevent As New MainEvent
        With extendedevent
            .eventid = eventid
            .eventsourceid = eventsourceid
            .starttime = eventtime
            .significancy = significancy
            .usermessage = usermessage
            .duration = duration
            .resettime = resettime
            .name1 = servername
            .name2 = sourcename
            .name3 = devicename
            .data = data
            .imageid = imageid
            .streamid = streamid
            .accept = ""
            .timestamp = eventtime.ToFileTimeUtc()
        End With
        eventdictionary.Add(eventid, extendedevent)
        Return True
    End Function

    ''' <summary>
    ''' Custom event codes from the administrator (DEVICEEVENTSOURCES): "KEY:filter" or "KEY". Each
    ''' compiles to an expression for the custom source of its id (ids 1-50 and 51 up).
    ''' </summary>
    Private Sub refresheventcodes()
        eventcodestore.Clear()
        For Each row As MainAdministratorDataSet.DEVICEEVENTSOURCESRow In administratordataset.DEVICEEVENTSOURCES.Select()
            Dim code As String = If(IsDBNull(row("code")), "", row.code)
            If code = "" Then Continue For
            Dim separator As Integer = code.IndexOf(":"c)
            Dim key As String = If(separator < 0, code, code.Substring(0, separator)).ToUpperInvariant()
            Dim filter As String = If(separator < 0, "", code.Substring(separator + 1))

            Dim expression As New DynamicExpression
            expression.dynamicsourceid = If(row.id <= 50, DEVICESOURCE.CUSTOMFIRST + row.id - 1, DEVICESOURCE.CUSTOMFIRST2 + row.id - 51)
            expression.Parse(filter, True, True, False)
            expression.Compile()

            Dim expressions As List(Of DynamicExpression) = Nothing
            If Not eventcodestore.TryGetValue(key, expressions) Then
                expressions = New List(Of DynamicExpression)
                eventcodestore.Add(key, expressions)
            End If
            expressions.Add(expression)
        Next
    End Sub

    ''' <summary>
    ''' Tells the clients the event channels the administrator defines (EVENTCHANNEL ids).
    ''' </summary>
    Private Sub refresheventchannels()
        Dim ids As New List(Of String)
        For Each row As MainAdministratorDataSet.EVENTCHANNELRow In administratordataset.EVENTCHANNEL.Select("", "id")
            ids.Add(Converter.ToString(row.id))
        Next
        sendtoclients(New String() {"eventchannel", "list", String.Join(",", ids)}, -1)
    End Sub

#End Region

End Class
