' Manages device data and event timing for the service. It deletes all of a device's rows inside
' one atomic block, loads SYSTEM name/value settings into atssystem, and refreshes the in-memory
' tables of serverdataset. It also works out recording frame rates from recording rules and
' quarter-hour schedule strings, and starts and stops event sources. eventstartcore registers an
' EventMainTimer in eventsourcetimers under the event source id. eventstopcore and
' eventhandletimerelapsedhandler later look it up by that id, send an "event" command to the
' administrator and to all clients, and call handleevent. The timer handlers do their work only
' after centrallock succeeds, and release it with centralunlock.
Imports System.Web.Services.Protocols
Imports belnotec
Imports pelverex
Imports System.IO
Imports System.Security.Cryptography
Imports solrenor
Imports zalvatra
Imports talrito
Imports pelbera
Imports seltanex
Imports selrorex
Imports belsarel
Imports jalderex
Imports privaza
Imports System.Net.Mail
Imports System.Collections.Generic
Imports System.ServiceProcess
Imports Microsoft.Web.Services3
Imports System.Drawing.Imaging
Imports System.Web.Services
Imports drasario
Imports atsonvif
Imports dalbemex

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region " the core global variables "
#End Region

#Region " the helper database handler code "
    ''' <summary>
    ''' Deletes every row tied to the device id from the dependent tables, then the DEVICES row
    ''' itself. Some tables key the device by "id" and others by "deviceid", so each statement names
    ''' the column that table uses.
    ''' </summary>
    Private Sub removedevicedata(ByVal deviceid As Short)
        ' All the statements below run between EnsureAtomicStart and EnsureAtomicStop, so the
        ' removal is grouped as one unit rather than as separate updates.
        serverdata.EnsureAtomicStart()
        ' Other devices that use this device as their audio device are pointed to audiodeviceid 0
        ' first, so no remaining DEVICES row refers to the removed id.
        serverdata.RunOnce("UPDATE DEVICES SET audiodeviceid=0 WHERE audiodeviceid=" + Converter.ToString(deviceid))
        Dim deviceidstring As String = Converter.ToString(deviceid)
        serverdata.RunOnce("DELETE FROM DYNAMICADDRESS WHERE id=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM DYNAMICVERSION WHERE id=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM DYNAMICTYPES WHERE id=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM DYNAMICPROFILE WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM DYNAMICEVENT WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM PRESETS WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM MOTIONCONFIGURATION WHERE id=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM TOURS WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM TOURACTIONS WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM EVENTSOURCES WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM SYMBOLICNAMES WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM STREAMS WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM SECONDSTREAM WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM DEVICERECORDINGRULE WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM COMPLEXEVENT WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM TRANSACT WHERE id=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM OBJECTDATA WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM LPRMASK WHERE id=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM DEVICEPROP WHERE id=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM NEURALZONE WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM NEURALSOURCE WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM NEURALANONYM WHERE deviceid=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM LPROPTION WHERE id=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM DEVICECERT WHERE id=" + deviceidstring)
        serverdata.RunOnce("DELETE FROM UICOPTION WHERE id=" + deviceidstring)
        ' The DEVICES row goes last, after every table that references the device by id has been
        ' cleared.
        serverdata.RunOnce("DELETE FROM DEVICES WHERE id=" + deviceidstring)
        serverdata.EnsureAtomicStop(False)
    End Sub
#End Region

#Region " system table handlers "
    ''' <summary>
    ''' SYSTEM is read as name/value pairs, with column 0 holding the setting name and column 1 its
    ''' value. Names not listed are ignored, and any setting missing from the table keeps whatever
    ''' value atssystem already had.
    ''' </summary>
    Private Sub readsystem()
        serverset = serverdata.RunResult("SELECT * FROM SYSTEM")
        While serverset.Read = True
            Select Case serverset.Item(0)
                Case "ADMINISTRATORPORT"
                    atssystem.administratorport = Converter.ToInteger(serverset.Item(1), True)
                Case "SERVERPORT"
                    atssystem.serverport = Converter.ToInteger(serverset.Item(1), True)
                Case "SERVERWEBPORT"
                    atssystem.serverwebport = Converter.ToInteger(serverset.Item(1), True)
                Case "MULTICASTMEDIAPORT"
                    atssystem.multicastmediaport = Converter.ToInteger(serverset.Item(1), True)
                Case "PRIMARYFRAMERATE"
                    atssystem.primaryframerate = Converter.ToInteger(serverset.Item(1), True)
                Case "SECONDARYFRAMERATE"
                    atssystem.secondaryframerate = Converter.ToInteger(serverset.Item(1), True)
                Case "VERSION"
                    atssystem.version = serverset.Item(1)
                Case "EVENTPORT"
                    atssystem.eventport = Converter.ToInteger(serverset.Item(1), True)
                Case "EVENTENCODING"
                    atssystem.eventencoding = Converter.ToInteger(serverset.Item(1), True)
                Case "LPRTHRESHOLD"
                    atssystem.lprthreshold = Converter.ToInteger(serverset.Item(1), True)
                Case "VIRTUALPORT"
                    atssystem.virtualport = Converter.ToInteger(serverset.Item(1), True)
                Case "FEATURELEVEL"
                    atssystem.featurelevel = Converter.ToInteger(serverset.Item(1), True)
                Case "DLNAPORT"
                    atssystem.dlnaport = Converter.ToInteger(serverset.Item(1), True)
                Case "CLOUDPORT"
                    atssystem.cloudport = Converter.ToInteger(serverset.Item(1), True)
                Case "LPRCODELIST"
                    atssystem.lprcodelist = serverset.Item(1)
                Case "UICTHRESHOLD"
                    atssystem.uicthreshold = Converter.ToInteger(serverset.Item(1), True)
                Case "TRIALID"
                    atssystem.trialid = Converter.ToInteger(serverset.Item(1), True)
            End Select
        End While
        ' Parsed after the loop, splitting the version text on "."; if several VERSION rows exist,
        ' the last one read wins.
        atssystem.systemversion = PlatformVersion.FromString(atssystem.version, "."c)
    End Sub

    ''' <summary>
    ''' Each call gives a table name, its key column or columns (comma separated for composite keys
    ''' such as "deviceid,id"), and a row filter, where "" loads all rows. EVENTSOURCES keeps only
    ''' active=1 rows, and SPECIALDATES and DYNAMICPROFILE keep only removed=0 rows.
    ''' </summary>
    Private Sub readserverdataset()
        refreshserverdataset("DEVICES", "id", "")
        refreshserverdataset("MEDIASTORES", "id", "")
        refreshserverdataset("PRESETS", "deviceid,id", "")
        refreshserverdataset("RECORDINGRULES", "id", "")
        refreshserverdataset("EVENTSOURCES", "id", "active=1")
        refreshserverdataset("SYMBOLICNAMES", "id", "")
        refreshserverdataset("RESTRICTIONS", "userinternalid", "")
        refreshserverdataset("TOURS", "id", "")
        refreshserverdataset("TOURACTIONS", "tourid,actionid", "")
        refreshserverdataset("STREAMS", "deviceid,streamid", "")
        refreshserverdataset("SECONDSTREAM", "deviceid", "")
        refreshserverdataset("ADMINEMAIL", "id", "")
        refreshserverdataset("NOTIFICATION", "id", "")
        refreshserverdataset("SYSTEM2", "variable", "")
        refreshserverdataset("SPECIALDATES", "id", "removed=0")
        refreshserverdataset("TIMESOURCE", "id", "")
        refreshserverdataset("MOTIONCONFIGURATION", "id", "")
        refreshserverdataset("DYNAMICTYPES", "id", "")
        refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")
        refreshserverdataset("DYNAMICVERSION", "id", "")
        refreshserverdataset("DYNAMICADDRESS", "id", "")
        refreshserverdataset("DYNAMICEVENT", "deviceid,sourceid", "")
        refreshserverdataset("BACKUPTASK", "id", "")
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")
        refreshserverdataset("COMPLEXEVENT", "deviceid,sourceid", "")
        refreshserverdataset("TRANSACT", "id", "")
        refreshserverdataset("OBJECTDATA", "deviceid,streamid", "")
        refreshserverdataset("LPRMASK", "id", "")
        refreshserverdataset("DEVICEPROP", "id", "")
        refreshserverdataset("NEURAL", "id", "")
        refreshserverdataset("NEURALZONE", "deviceid,zoneid", "")
        refreshserverdataset("NEURALSOURCE", "deviceid,sourceid", "")
        refreshserverdataset("NEURALANONYM", "deviceid,sourceid", "")
        refreshserverdataset("LPROPTION", "id", "")
        refreshserverdataset("DEVICECERT", "id", "")
        refreshserverdataset("UICOPTION", "id", "")
        refreshserverdataset("DEVICEGEO", "id", "")

        ' Runs only after every table above has been refreshed, followed by Watchout on the
        ' freshly loaded DEVICES table.
        restorecounterdata()
        serverdataset.DEVICES.Watchout()
    End Sub
#End Region

#Region " supporting data handling classes "
    ''' <summary>
    ''' Fills the ByRef recording outputs for one device and stream at a given weekday and
    ''' quarter-hour. framerate and preframerate start at -1 and the flags and durations at 0. They
    ''' keep these defaults when no rule id is found, when the rule row is missing, or when
    ''' streamrow is Nothing.
    ''' </summary>
    Private Sub getrecordparameters(ByVal context As Integer, ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal streamrow As MainServerDataSet.STREAMSRow, ByVal masterrecordingruleid As Integer, ByVal day As Integer, ByVal quarter As Integer, ByRef framerate As Integer, ByRef ishigh As Integer, ByRef preframerate As Integer, ByRef preishigh As Integer, ByRef preduration As Integer, ByRef recordaudio As Integer, ByRef usesecondary As Integer)
        Dim recordingruleid As Integer
        framerate = -1
        ishigh = 0
        preframerate = -1
        preishigh = 0
        preduration = 0
        recordaudio = 0
        usesecondary = 0

        Dim devicerowid As Short = devicerow.id
        Dim devicerecordingrulerows As MainServerDataSet.DEVICERECORDINGRULERow() = serverdataset.DEVICERECORDINGRULE.Select("deviceid=" + Converter.ToString(devicerow.id))
        ' Context 0, or a device whose recordingruleid2 is -1, falls back to the master rule.
        ' Contexts 1 to 4 pick recordingruleid2 to recordingruleid5. When context is not 0, a
        ' DEVICERECORDINGRULE row must exist for the device, because index 0 is read without a
        ' length check.
        If context = 0 OrElse devicerecordingrulerows(0).recordingruleid2 = -1 Then
            recordingruleid = masterrecordingruleid
        Else
            Select Case context
                Case 1
                    recordingruleid = devicerecordingrulerows(0).recordingruleid2
                Case 2
                    recordingruleid = devicerecordingrulerows(0).recordingruleid3
                Case 3
                    recordingruleid = devicerecordingrulerows(0).recordingruleid4
                Case 4
                    recordingruleid = devicerecordingrulerows(0).recordingruleid5
            End Select
        End If

        ' Rule id 0 means no recording rule: all outputs keep their defaults. A context outside 1
        ' to 4 also leaves the id at 0.
        If recordingruleid <> 0 Then
            Dim recordingrulerows As MainServerDataSet.RECORDINGRULESRow() = serverdataset.RECORDINGRULES.Select("id=" + Converter.ToString(recordingruleid))
            If Not streamrow Is Nothing AndAlso recordingrulerows.Length <> 0 Then
                Dim schedule As String
                ' Each weekday has its own schedule string with one digit per quarter-hour slot.
                Select Case day
                    Case 0
                        schedule = recordingrulerows(0).schedule0
                    Case 1
                        schedule = recordingrulerows(0).schedule1
                    Case 2
                        schedule = recordingrulerows(0).schedule2
                    Case 3
                        schedule = recordingrulerows(0).schedule3
                    Case 4
                        schedule = recordingrulerows(0).schedule4
                    Case 5
                        schedule = recordingrulerows(0).schedule5
                    Case 6
                        schedule = recordingrulerows(0).schedule6
                    Case Else
                        schedule = ""
                End Select

                ' The digit at position quarter is the record type. For example, a schedule of
                ' "0012" with quarter 3 gives record type 2.
                Dim recordtype As Integer = Converter.ToInteger(schedule.Substring(quarter, 1), True)
                Dim eventisactive As Boolean
                ' Device ids map to basedevicedescriptors at index id-1, so the ids are 1-based.
                ' An event counts as active while the device's recordeventcounterlist has any
                ' entries.
                If basedevicedescriptors(devicerowid - 1).recordeventcounterlist.Count > 0 Then
                    eventisactive = True
                Else
                    eventisactive = False
                End If

                ' Type 1 records at the low rate and type 2 at the average rate; both switch to
                ' high, with ishigh=1, when an event is active and speedup=1. Type 3 always
                ' records at high. Type 4 records at high only while an event is active. Any other
                ' value leaves framerate at -1.
                Select Case recordtype
                    Case 0
                        ' this won't ever happen, but is more descriptive here than just one generic "else" 
                    Case 1
                        framerate = recordingrulerows(0).low
                        If eventisactive AndAlso recordingrulerows(0).speedup = 1 Then
                            framerate = recordingrulerows(0).high
                            ishigh = 1
                        End If
                    Case 2
                        framerate = recordingrulerows(0).average
                        If eventisactive AndAlso recordingrulerows(0).speedup = 1 Then
                            framerate = recordingrulerows(0).high
                            ishigh = 1
                        End If
                    Case 3
                        framerate = recordingrulerows(0).high
                        ishigh = 1
                    Case 4
                        If eventisactive Then
                            framerate = recordingrulerows(0).high
                            ishigh = 1
                        End If
                End Select

                ' Pre-alarm values are set only when no event is active. prealarmrate 1, 2 and 3
                ' pick the low, average and high rates, and only 3 sets preishigh. Any other rate
                ' still sets preduration but leaves preframerate at -1.
                If recordingrulerows(0).prealarm = 1 AndAlso Not eventisactive Then
                    preduration = recordingrulerows(0).prealarmduration
                    Select Case recordingrulerows(0).prealarmrate
                        Case 1
                            preframerate = recordingrulerows(0).low
                        Case 2
                            preframerate = recordingrulerows(0).average
                        Case 3
                            preframerate = recordingrulerows(0).high
                            preishigh = 1
                    End Select
                End If

                ' Audio and the secondary-stream flag are copied whenever the rule and stream
                ' exist, whatever the record type.
                recordaudio = recordingrulerows(0).audio
                usesecondary = recordingrulerows(0).usesecondary


                ' A stored rate of 500 is passed on as 9999. For example, a rule with high=500 and
                ' record type 3 yields framerate 9999 and ishigh 1.
                If framerate = 500 Then
                    framerate = 9999
                End If
                If preframerate = 500 Then
                    preframerate = 9999
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts an event for one source. It resolves display names, creates and registers a reset
    ''' timer, optionally creates an extended event, sends the start command to the administrator
    ''' and all clients, and passes the event to handleevent. It returns the registered timer.
    ''' </summary>
    Private Function eventstartcore(ByVal eventtime As DateTime, ByVal eventsourceid As Integer, ByVal significancy As Integer, ByVal usermessage As String, ByVal resettime As Integer, ByVal duration As Integer, ByVal data As String, ByVal activesource As Boolean, ByVal extendedhandling As Integer, ByVal hidden As Boolean, ByVal streamid As Integer, ByVal siaparams As String, Optional ByVal uuid As String = "", Optional ByVal detailtext As String = "", Optional ByVal imagetext As String = "", Optional ByVal params As String = "") As EventMainTimer
        Dim sourcename As String = ""
        Dim devicename As String = ""
        Dim timereventid As String = ""
        ' For device sources, the id is parsed into server, device and device-source parts. The
        ' device name comes from DEVICES, and the source text from getdevicesourcetext. If the
        ' device row is missing, both names stay empty.
        If CommonShared.IsEventSourceDevice(eventsourceid) Then
            Dim serverid As Short
            Dim deviceid As Short
            Dim devicesource As DEVICESOURCE
            CommonShared.ParseDeviceEventSource(eventsourceid, serverid, deviceid, devicesource)
            Dim devicerows As MainServerDataSet.DEVICESRow() = serverdataset.DEVICES.Select("id=" + Converter.ToString(deviceid))
            If devicerows.Length > 0 Then
                sourcename = devicerows(0).name
                devicename = getdevicesourcetext(deviceid, devicesource)
            End If
        End If

        ' For time sources, the name is looked up in TIMESOURCE using the parsed timesource value.
        ' Sources of neither kind keep empty names.
        If CommonShared.IsEventSourceTime(eventsourceid) Then
            Dim timesourceid As Short
            Dim timesource As Integer
            CommonShared.ParseTimeEventSource(eventsourceid, timesourceid, timesource)
            Dim timesourcerows As MainServerDataSet.TIMESOURCERow() = serverdataset.TIMESOURCE.Select("id=" + Converter.ToString(timesource))
            If timesourcerows.Length > 0 Then
                sourcename = timesourcerows(0).name
            End If
        End If

        ' resettime is given in seconds and the timer takes milliseconds, so a resettime of 30
        ' becomes 30000.
        Dim timedeventsource As EventMainTimer = New EventMainTimer(resettime * 1000, eventsourceid, hidden)
        timedeventsource.SetNames(servername, sourcename, devicename)
        timedeventsource.SetSIAParams(siaparams)
        ' eventimageid rises by one for every started event. timerimageid joins serverrealid and
        ' that counter, so server 3 with counter 17 gives "3-17".
        eventimageid += 1
        Dim timerimageid As String = Convert.ToString(serverrealid) & "-" & Converter.ToString(eventimageid)
        timedeventsource.timerimageid = timerimageid
        AddHandler timedeventsource.Elapsed, AddressOf eventsourcetimerelapsedhandler
        ' Registered under the event source id; eventstopcore and the elapsed handlers find the
        ' timer again by this key.
        eventsourcetimers.Add(eventsourceid, timedeventsource)

        ' An extended event is created only for significancy 2 with extendedhandling 1, and only
        ' while eventdictionary holds fewer than 1000 entries. When the dictionary is full,
        ' extendedhandling drops to 0, and that lowered value goes into the command and into
        ' handleevent.
        If significancy = 2 AndAlso extendedhandling = 1 Then
            If eventdictionary.Count < 1000 Then
                timereventid = getservereventid()
                ' timereventid is stored on the timer only when creation succeeds. The broadcast
                ' command below carries the generated id in either case.
                If createextendedevent(eventsourceid, eventtime, significancy, usermessage, duration, resettime, servername, sourcename, devicename, data, timereventid, timerimageid, streamid) Then
                    timedeventsource.timereventid = timereventid
                End If
            Else
                extendedhandling = 0
            End If
        End If

        ' The start command has 21 fields; indices 19 and 20 hold detailtext and imagetext.
        Dim eventcommand As String() = New String() {"event", Converter.ToString(eventsourceid), Converter.ToString(eventtime), Converter.ToString(significancy), usermessage, Converter.ToString(duration), Converter.ToString(resettime), servername, sourcename, data, devicename, timereventid, Converter.ToString(extendedhandling), params, Converter.ToString(streamid), timerimageid, uuid, Converter.ToString(hidden), siaparams, detailtext, imagetext}
        ' The administrator send gets the index list {19, 20}, which names the two detail fields.
        administratorcommander.SendCommand(eventcommand, 0, 0, False, 0, New Integer() {19, 20})

        ' The detail fields are emptied only after the administrator send, so clients receive the
        ' same command with those two fields blank.
        eventcommand(19) = ""
        eventcommand(20) = ""
        clientcommander.SendCommandToAll(eventcommand, Nothing)

        handleevent(eventsourceid, eventtime, significancy, usermessage, duration, resettime, servername, sourcename, devicename, data, timereventid, extendedhandling, timerimageid, streamid, hidden, False)
        ' For a source that is not active, the reset timer starts here, and when it fires,
        ' eventsourcetimerelapsedhandler stops the event. For active sources the timer is left
        ' disabled by this method.
        If activesource = False Then
            eventsourcetimers.Item(eventsourceid).Enabled = True
        End If
        Return timedeventsource
    End Function

    ''' <summary>
    ''' Stops the event for a source that has a registered timer; unknown ids do nothing. With
    ''' testtimer True, as the elapsed handler passes it, the stop happens only if the timer is
    ''' still enabled. With False, the stop is forced.
    ''' </summary>
    Private Sub eventstopcore(ByVal eventsourceid As Integer, ByVal testtimer As Boolean)
        Dim timedeventsource As EventMainTimer = Nothing
        If eventsourcetimers.TryGetValue(eventsourceid, timedeventsource) Then
            If testtimer = False OrElse timedeventsource.Enabled Then
                Dim eventtime As DateTime = Now
                ' The handler is unhooked and the timer removed and closed before the stop is
                ' sent, so the same timer cannot trigger a second stop.
                RemoveHandler timedeventsource.Elapsed, AddressOf eventsourcetimerelapsedhandler
                eventsourcetimers.Remove(eventsourceid)
                timedeventsource.Close()
                ' The stop command uses an 11-field layout: significancy "0" at index 3, followed
                ' by the ids, hidden flag, three names and SIA parameters stored on the timer at
                ' start.
                Dim eventcommand As String() = New String() {"event", Converter.ToString(eventsourceid), Converter.ToString(eventtime), "0", timedeventsource.timerimageid, timedeventsource.timereventid, Converter.ToString(timedeventsource.timerhidden), timedeventsource.eventnames(0), timedeventsource.eventnames(1), timedeventsource.eventnames(2), timedeventsource.siaparams}

                administratorcommander.SendCommand(eventcommand, 0, 0, False, 0, Nothing)
                clientcommander.SendCommandToAll(eventcommand, Nothing)
                Dim extendedevent As MainEvent = Nothing
                ' Only an extended event created at start has a stop time to record. An empty
                ' timereventid skips this.
                If timedeventsource.timereventid <> "" AndAlso eventdictionary.TryGetValue(timedeventsource.timereventid, extendedevent) Then
                    extendedevent.stoptime = eventtime
                End If
                ' handleevent receives the stop as significancy 0 with empty names and data.
                handleevent(eventsourceid, eventtime, 0, "", 0, 0, "", "", "", "", "", 0, "", 0, False, False)
                ' A metadata stop is written only when the timer carries a positive metadata id.
                If timedeventsource.timermetadataid > 0 Then
                    writemetadatastop(timedeventsource.timermetadataid, globaltimer.GetAbsoluteTimeStamp)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Timer callback for reset timers. If centrallock fails, the tick is dropped; otherwise the
    ''' stop runs with testtimer True under the lock.
    ''' </summary>
    Private Sub eventsourcetimerelapsedhandler(ByVal sender As EventMainTimer)
        If centrallock() = True Then
            eventstopcore(sender.timereventsourceid, True)
            centralunlock()
        End If
    End Sub
#End Region

#Region " administrator file loading methods "
    ''' <summary>
    ''' Requests the administrator dataset by sending a three-part "dataset", "get", "administrator"
    ''' command; no reply is handled in this method.
    ''' </summary>
    Private Sub getadministratordataset()
        Dim administratortargetcommand() As String = New String(2) {}
        administratortargetcommand(0) = "dataset"
        administratortargetcommand(1) = "get"
        administratortargetcommand(2) = "administrator"
        administratorcommander.SendCommand(administratortargetcommand, 0, 0, False, 0, Nothing)
    End Sub
#End Region

#Region " device handlers "
    ''' <summary>
    ''' Runs each source manager for the device in a fixed order, all with the same day and quarter,
    ''' so each source type is re-evaluated for that time slot.
    ''' </summary>
    Private Sub updatedevice(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal streamrow As MainServerDataSet.STREAMSRow, ByVal secondstreamrow As MainServerDataSet.SECONDSTREAMRow, ByVal devicetype As MainDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        manageinputsources(devicerow, devicetype, day, quarter)
        managepingsources(devicerow, day, quarter)
        managelicenseplatesources(devicerow, streamrow, secondstreamrow, day, quarter)
        managewagonnumbersources(devicerow, streamrow, secondstreamrow, day, quarter)
        manageserveranalyticsources(devicerow, streamrow, secondstreamrow, devicetype, day, quarter)
        managedynamicsources(devicerow, devicetype, day, quarter)
        manageonvifsources(devicerow, devicetype, day, quarter)
        managequalitysources(devicerow, day, quarter)
        manageneuralsources(devicerow, streamrow, secondstreamrow, devicetype, day, quarter)
    End Sub
#End Region

#Region " general helper methods "
    ''' <summary>
    ''' Returns the significancy digit scheduled for an event source at the given day and quarter,
    ''' and fills the ByRef settings from its EVENTSOURCES row. It returns -1 when no row exists;
    ''' since EVENTSOURCES is loaded with active=1, that includes inactive sources.
    ''' </summary>
    Private Function getscheduledeventsignificancy(ByVal eventsourceid As Integer, ByVal basedate As DateTime, ByVal day As Integer, ByVal quarter As Integer, ByRef usermessage As String, ByRef condition As Integer, ByRef resettime As Integer, ByRef duration As Integer, ByRef dynamicsource As Integer, ByRef extendedhandling As Integer, ByRef eventdelay As Integer, ByRef hidden As Boolean, ByRef siaalarm As Integer) As Integer
        Dim row As MainServerDataSet.EVENTSOURCESRow = serverdataset.EVENTSOURCES.FindByid(eventsourceid)
        If row Is Nothing Then
            Return -1
        End If

        ' usermessage is overwritten only when the caller passes a non-Nothing string, so passing
        ' Nothing skips the message copy.
        If Not usermessage Is Nothing Then
            usermessage = row.usermessage
        End If
        condition = row.condition
        resettime = row.eventresettime
        duration = row.eventduration
        dynamicsource = row.dynamicsource
        extendedhandling = row.extendedhandling
        eventdelay = row.eventdelay
        hidden = row.hidden > 0
        siaalarm = row.siaalarm

        Dim significancy As Integer
        ' With no dynamic schedule, gettargetday resolves the day against specialdateeventstore,
        ' and the digit at position quarter of that day's schedule is the significancy. With a
        ' dynamic schedule, the result is 2 while dynamicschedules contains its key, and 0
        ' otherwise.
        If row.dynamicschedule = 0 Then
            day = gettargetday(basedate, day, specialdateeventstore)
            Dim schedule As String = ""
            Select Case day
                Case 0
                    schedule = row.schedule0
                Case 1
                    schedule = row.schedule1
                Case 2
                    schedule = row.schedule2
                Case 3
                    schedule = row.schedule3
                Case 4
                    schedule = row.schedule4
                Case 5
                    schedule = row.schedule5
                Case 6
                    schedule = row.schedule6
            End Select
            significancy = Converter.ToInteger(schedule.Substring(quarter, 1), True)
        Else
            If dynamicschedules.ContainsKey(row.dynamicschedule) Then
                significancy = 2
            Else
                significancy = 0
            End If
        End If

        ' Significancy 2 forces hidden off, and 1 forces siaalarm to 0. For example, a scheduled
        ' digit "1" with a stored siaalarm of 5 returns 1 with siaalarm 0.
        If significancy = 2 Then
            hidden = False
        End If
        If significancy = 1 Then
            siaalarm = 0
        End If
        Return significancy
    End Function
#End Region

#Region " event handlers "
    ''' <summary>
    ''' Timer callback that ends an event under centrallock. The timer's ids, hidden flag, names and
    ''' SIA parameters are copied before handleeventstop runs. If no timer is registered, the stop
    ''' command carries empty values.
    ''' </summary>
    Private Sub eventhandletimerelapsedhandler(ByVal sender As EventMainTimer)
        If centrallock() = True Then
            Dim eventstoptime As DateTime = Now
            Dim relatedeventsourceid As Integer = sender.timereventsourceid
            Dim timereventid As String = ""
            Dim timerimageid As String = ""
            Dim timerhidden As Boolean
            Dim eventnames As String() = New String() {"", "", ""}
            Dim siaparams As String = ""
            Dim timedeventsource As EventMainTimer = Nothing
            If eventsourcetimers.TryGetValue(sender.timereventsourceid, timedeventsource) Then
                timereventid = timedeventsource.timereventid
                timerimageid = timedeventsource.timerimageid
                timerhidden = timedeventsource.timerhidden
                eventnames = timedeventsource.eventnames
                siaparams = timedeventsource.siaparams
            End If

            handleeventstop(sender.timereventsourceid, True, eventstoptime)

            Dim deviceid As Short = 0
            Dim devicesource As DEVICESOURCE
            Dim needcomplexsourcereview As Boolean = False
            ' The second value parsed here, the slot eventstartcore reads as serverid, is stored
            ' in deviceid and compared with serverrealid below.
            If CommonShared.IsEventSourceDevice(relatedeventsourceid) Then
                Dim temporaryoutputid As Short = 0
                CommonShared.ParseDeviceEventSource(relatedeventsourceid, deviceid, temporaryoutputid, devicesource)
                ' Complex sources are reviewed again after a non-complex device source or an
                ' external source stops; a stopping complex source does not trigger this.
                If Not SourceHelper.IsComplexSource(devicesource) Then
                    needcomplexsourcereview = True
                End If
            ElseIf CommonShared.IsEventSourceExternal(relatedeventsourceid) Then
                needcomplexsourcereview = True
            End If

            If needcomplexsourcereview Then
                managecomplexsources(relatedeventsourceid, False, False)
            End If

            ' The stop command is sent only when the parsed server part equals serverrealid.
            ' Sources that are not device sources leave deviceid at 0, so they match only when
            ' serverrealid is 0.
            If serverrealid = deviceid Then
                Dim eventcommand As String() = New String() {"event", Converter.ToString(relatedeventsourceid), Converter.ToString(eventstoptime), "0", timerimageid, timereventid, Converter.ToString(timerhidden), eventnames(0), eventnames(1), eventnames(2), siaparams}
                administratorcommander.SendCommand(eventcommand, 0, 0, False, 0, Nothing)
                clientcommander.SendCommandToAll(eventcommand, Nothing)

                ' The extended event's stop time and the metadata stop are written only when a
                ' registered timer was found at the start of the handler.
                If Not timedeventsource Is Nothing Then
                    Dim extendedevent As MainEvent = Nothing
                    If timedeventsource.timereventid <> "" AndAlso eventdictionary.TryGetValue(timedeventsource.timereventid, extendedevent) Then
                        extendedevent.stoptime = eventstoptime
                    End If
                    If timedeventsource.timermetadataid > 0 Then
                        writemetadatastop(timedeventsource.timermetadataid, globaltimer.GetAbsoluteTimeStamp)
                    End If
                End If
            End If
            ' Releases the lock on the path where centrallock succeeded; when it fails, this
            ' handler does nothing.
            centralunlock()
        End If
    End Sub
#End Region

End Class
