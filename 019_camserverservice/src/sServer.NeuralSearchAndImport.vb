Imports System.IO
Imports System.Text
Imports System.Threading
Imports solrenor
Imports belnotec
Imports quavetra

Partial Public Class sServer
Inherits System.ServiceProcess.ServiceBase



    ''' <summary>
    ''' Updates one neural event source and its anonymization settings, rebuilds the device's neural
    ''' sources, broadcasts the new values to all clients and logs the change to the administrator.
    ''' The requester then gets an updateresult of ok or error; an out-of-range device id returns
    ''' without any reply.
    ''' </summary>
    Private Sub handleneuraleventsourceupdate(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal name As String, ByVal zoneid As Integer, ByVal level As Integer, ByVal objectdata As String, ByVal time As Integer, ByVal comparer As Integer, ByVal objectcount As Integer, ByVal window As Integer, ByVal colors As Integer, ByVal similarity As Integer, ByVal facegroup As Integer, ByVal anonymeffect As Integer, ByVal anonymlevel As Integer, ByVal anonymdelay As Integer, ByVal anonyminflate As Integer, ByVal moving As Integer, ByVal stoptime As Integer)

        If deviceid < 1 Or deviceid > MAXDEVICES Then
            Exit Sub
        End If

        Dim updatestatus As String = "ok"
        Dim device() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
        Dim stream() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid))

        ' A missing device, or a device type with fakevideo 1, is refused.
        If device.Length = 0 Then
            updatestatus = "error"
        ElseIf getdevicetype(device(0)).fakevideo = 1 Then
            updatestatus = "error"
        End If

        ' The array is sized for the 22-field broadcast and later resized for the 6-field reply.
        Dim send(21) As String

        If updatestatus = "ok" Then
            Dim neuralsource() As MainServerDataSet.NEURALSOURCERow = serverdataset.NEURALSOURCE.Select("deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(sourceid))
            Dim neuralzone() As MainServerDataSet.NEURALZONERow = serverdataset.NEURALZONE.Select("deviceid=" & Converter.ToString(deviceid) & " AND zoneid=" & Converter.ToString(zoneid))

            ' The source must exist. A zone id above 0 must also exist, while 0 or less is
            ' accepted without a zone.
            If neuralsource.Length = 0 OrElse (zoneid > 0 AndAlso neuralzone.Length = 0) Then
                updatestatus = "error"
            Else

                ' Both updates run between EnsureAtomicStart and EnsureAtomicStop, so the source
                ' and anonym rows change together.
                serverdata.EnsureAtomicStart()

                Dim sql As String

                ' Single quotes in name and objectdata are doubled for the SQL literals. window is
                ' not stored; it is only echoed to clients.
                sql = "UPDATE NEURALSOURCE SET name='" & name.Replace("'", "''") & "',zone=" & Converter.ToString(zoneid) & ",detectlevel=" & Converter.ToString(level) & ",objectdata='" & If(objectdata, "").Replace("'", "''") & "',detecttime=" & Converter.ToString(time) & ",comparer=" & Converter.ToString(comparer) & ",objectcount=" & Converter.ToString(objectcount) & ",colors=" & Converter.ToString(colors) & ",similarity=" & Converter.ToString(similarity) & ",facegroup=" & Converter.ToString(facegroup) & ",moving=" & Converter.ToString(moving) & ",stoptime=" & Converter.ToString(stoptime) & " WHERE deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(sourceid)
                serverdata.RunOnce(sql)

                sql = "UPDATE NEURALANONYM SET effect=" & Converter.ToString(anonymeffect) & ",level=" & Converter.ToString(anonymlevel) & ",delay=" & Converter.ToString(anonymdelay) & ",inflate=" & Converter.ToString(anonyminflate) & " WHERE deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(sourceid)
                serverdata.RunOnce(sql)

                serverdata.EnsureAtomicStop(False)

                ' The in-memory tables are reloaded from the database after the atomic block ends.
                refreshserverdataset("NEURALSOURCE", "deviceid,sourceid", "")
                refreshserverdataset("NEURALANONYM", "deviceid,sourceid", "")

                prepareneuralsources(device(0), stream(0))

                send(0) = "neural"
                send(1) = "eventsource"
                send(2) = "update"
                send(3) = Converter.ToString(deviceid)
                send(4) = Converter.ToString(sourceid)
                send(5) = name
                send(6) = Converter.ToString(zoneid)
                send(7) = Converter.ToString(level)
                send(8) = objectdata
                send(9) = Converter.ToString(time)
                send(10) = Converter.ToString(comparer)
                send(11) = Converter.ToString(objectcount)
                send(12) = Converter.ToString(window)
                send(13) = Converter.ToString(colors)
                send(14) = Converter.ToString(similarity)
                send(15) = Converter.ToString(facegroup)
                send(16) = Converter.ToString(anonymeffect)
                send(17) = Converter.ToString(anonymlevel)
                send(18) = Converter.ToString(anonymdelay)
                send(19) = Converter.ToString(anonyminflate)
                send(20) = Converter.ToString(moving)
                send(21) = Converter.ToString(stoptime)

                ' Every client, the requester included, receives the full settings, including
                ' window.
                clientcommander.SendCommandToAll(send, Nothing)

                Dim pid As String

                pid = StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(deviceid))
                sendlogitemtoadministrator(context.userid, context.userinternalid, "NEURALSOURCE", pid)

            End If
        End If

        ' ReDim without Preserve gives a fresh 6-element array for the requester's result.
        ReDim send(5)

        send(0) = "neural"
        send(1) = "eventsource"
        send(2) = "updateresult"
        send(3) = Converter.ToString(deviceid)
        send(4) = updatestatus
        send(5) = Converter.ToString(window)

        clientcommander.SendCommand(send, context.clientcontext, 0, False, 0, Nothing)

    End Sub

    ''' <summary>
    ''' Stops the running event first and removes its EVENTSOURCES row outside the atomic block,
    ''' then removes the neural source and anonym rows inside it. Sources are rebuilt only when
    ''' device, stream and second-stream rows all exist. Clients get a delete broadcast, and the
    ''' requester a deleteresult that is always ok.
    ''' </summary>
    Private Sub handleneuraleventsourcedelete(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal eventsourceid As Integer)

        If deviceid < 1 Or deviceid > MAXDEVICES Then
            Exit Sub
        End If

        eventstopcore(eventsourceid, False)

        serverdata.RunOnce("DELETE FROM EVENTSOURCES WHERE id=" & Converter.ToString(eventsourceid))

        serverdata.EnsureAtomicStart()

        Dim sql As String

        sql = "DELETE FROM NEURALSOURCE WHERE deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(sourceid)
        serverdata.RunOnce(sql)

        sql = "DELETE FROM NEURALANONYM WHERE deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(sourceid)
        serverdata.RunOnce(sql)

        serverdata.EnsureAtomicStop(False)

        ' EVENTSOURCES is reloaded with the active=1 filter.
        refreshserverdataset("EVENTSOURCES", "id", "active=1")
        refreshserverdataset("NEURALSOURCE", "deviceid,sourceid", "")
        refreshserverdataset("NEURALANONYM", "deviceid,sourceid", "")

        Dim device() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
        Dim stream() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid))
        Dim secondstream() As MainServerDataSet.SECONDSTREAMRow = serverdataset.SECONDSTREAM.Select("deviceid=" & Converter.ToString(deviceid))

        Dim devicetype As MainDeviceType
        Dim daycode As Integer
        Dim quartercode As Integer

        If device.Length > 0 AndAlso stream.Length > 0 AndAlso secondstream.Length > 0 Then
            devicetype = getdevicetype(device(0))

            ' The day and quarter indexes are taken from the global timer at the time of the
            ' delete.
            daycode = globaltimer.GetDayIndex()
            quartercode = globaltimer.GetQuarterIndex()

            ' manageneuralsources runs before prepareneuralsources.
            manageneuralsources(device(0), stream(0), secondstream(0), devicetype, daycode, quartercode)

            prepareneuralsources(device(0), stream(0))
        End If

        Dim send(5) As String

        send(0) = "neural"
        send(1) = "eventsource"
        send(2) = "delete"
        send(3) = Converter.ToString(deviceid)
        send(4) = Converter.ToString(sourceid)
        send(5) = Converter.ToString(eventsourceid)

        clientcommander.SendCommandToAll(send, Nothing)

        Dim pid As String

        pid = StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(deviceid))
        sendlogitemtoadministrator(context.userid, context.userinternalid, "NEURALSOURCE", pid)

        ReDim send(4)

        send(0) = "neural"
        send(1) = "eventsource"
        send(2) = "deleteresult"
        send(3) = Converter.ToString(deviceid)
        send(4) = "ok"

        clientcommander.SendCommand(send, context.clientcontext, 0, False, 0, Nothing)

    End Sub

    ''' <summary>
    ''' Starts or continues an object search for one client. The start stamp is clamped, any running
    ''' search of the client is stopped, and a new ObjectSearchContext runs on its own thread. A new
    ''' search builds one source per zone from the request; a continue (searchnew 0) reuses the
    ''' zones, sources, events and hit times of the stopped context.
    ''' </summary>
    Private Sub handleneuralsearch(ByVal context As BaseClientContext, ByVal searchnew As Integer, ByVal searchid As Long, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal reliability As Integer, ByVal detecttime As Integer, ByVal comparer As Integer, ByVal objectcount As Integer, ByVal resettime As Integer, ByVal objectdata As String, ByVal colors As Integer, ByVal zonedata As String, ByVal preset As Integer, ByVal similarity As Integer, ByVal data As String, ByVal moving As Integer, ByVal stoptime As Integer)

        Dim objectsearchcontext As ObjectSearchContext = Nothing

        Dim recordlimit As Integer

        recordlimit = context.GetCameraRecordLimit(deviceid)

        Dim recordremovalscheck As Long

        recordremovalstore.TryGetValue(deviceid, recordremovalscheck)

        Dim recordlimitcheck As Long

        ' The floor lies recordlimit hours back from now, in file-time units; for example, a limit
        ' of 24 gives the file time of now minus 24 hours. Without a limit the floor stays 0 and
        ' only the removal stamp applies.
        If recordlimit > 0 Then
            Dim destination As DateTime

            destination = DateTime.UtcNow

            destination = destination.AddHours(-recordlimit)

            recordlimitcheck = destination.ToFileTimeUtc()
        End If

        ' The later of the role limit and the device's recorded removal stamp is the floor.
        If recordremovalscheck > recordlimitcheck Then
            recordlimitcheck = recordremovalscheck
        End If

        If firststamp < recordlimitcheck Then
            firststamp = recordlimitcheck
        End If

        ' If raising the start to the floor leaves an empty range, the search fails with status 1.
        If firststamp >= laststamp Then
            sendobjectsearchstatus(context.clientcontext, searchid, 1)
            Exit Sub
        End If

        ' A client has at most one search: the running one is signalled to stop and removed before
        ' a new one is added.
        If objectsearchstore.TryGetValue(context.clientcontext, objectsearchcontext) Then
            objectsearchcontext.stopsearchhandle.Set()
            objectsearchstore.Remove(context.clientcontext)
        End If

        ' A continue needs a previous context from this client; without one it fails with status
        ' 1.
        If searchnew = 0 AndAlso objectsearchcontext Is Nothing Then
            sendobjectsearchstatus(context.clientcontext, searchid, 1)
            Exit Sub
        End If

        Dim i As Integer
        Dim zonedictionary As Dictionary(Of Integer, NeuralZone)
        Dim sourcedictionary As Dictionary(Of Integer, NeuralSource)
        Dim eventdictionary As Dictionary(Of Integer, BaseObjectSource)
        Dim datadictionary As Dictionary(Of Integer, List(Of String))

        If searchnew = 0 Then
            zonedictionary = objectsearchcontext.zonestore
            sourcedictionary = objectsearchcontext.sourcestore
            eventdictionary = objectsearchcontext.eventstore
            datadictionary = objectsearchcontext.datastore
        Else
            zonedictionary = New Dictionary(Of Integer, NeuralZone)
            ' zonedata splits at level 2 into zone strings, each keyed by its zone id; a repeated
            ' id makes Dictionary.Add throw.
            Dim zones() As String = StringHelper.SafeSplit(2, zonedata)
            Dim zone As NeuralZone

            For i = 0 To zones.Length - 1
                zone = NeuralZone.FromString(zones(i))
                zonedictionary.Add(zone.zoneid, zone)
            Next

            sourcedictionary = New Dictionary(Of Integer, NeuralSource)

            ' The requested object names are lower-cased and split on spaces, with empty entries
            ' dropped.
            Dim objsplit() As String = data.ToLower().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim source As NeuralSource
            Dim sourceid As Integer

            ' Source ids run 1, 2, 3 in zone dictionary order and are named S1, S2 and so on.
            ' Every source gets the same detection settings and differs only in its zone.
            sourceid = 1

            For Each zoneitem As KeyValuePair(Of Integer, NeuralZone) In zonedictionary
                source = New NeuralSource(sourceid, "S" & Converter.ToString(sourceid), zoneitem.Key, reliability, detecttime, comparer, objectcount, objectdata, colors, similarity, 0, moving, stoptime, objsplit)
                sourcedictionary.Add(sourceid, source)
                sourceid = sourceid + 1
            Next

            eventdictionary = New Dictionary(Of Integer, BaseObjectSource)
            datadictionary = New Dictionary(Of Integer, List(Of String))

        End If

        objectsearchcontext = New ObjectSearchContext() With
        {
            .clientcontext = context.clientcontext
        }

        ' objectdata "0" gives datacontext 1, which objectsearchcore maps to the pixel engine; any
        ' other value gives 0.
        objectsearchcontext.datacontext = If((objectdata = "0"), 1, 0)
        objectsearchcontext.searchid = searchid
        ' Each run stops and pauses after NEURALMAXGPUCOUNT results.
        objectsearchcontext.searchcount = NEURALMAXGPUCOUNT

        objectsearchcontext.deviceid = deviceid
        objectsearchcontext.firststamp = firststamp
        objectsearchcontext.laststamp = laststamp

        ' resettime is scaled by SECOND into stamp units.
        objectsearchcontext.resetinterval = resettime * SECOND

        objectsearchcontext.preset = preset

        objectsearchcontext.zonestore = zonedictionary
        objectsearchcontext.sourcestore = sourcedictionary
        objectsearchcontext.eventstore = eventdictionary
        objectsearchcontext.datastore = datadictionary

        ' The context is stored before its thread starts, so a stop request can find it.
        objectsearchstore.Add(context.clientcontext, objectsearchcontext)

        Dim searchthread As New Thread(AddressOf objectsearchcontext.runsearchcore)

        searchthread.Start()

    End Sub

    ''' <summary>
    ''' Stops the client's running search if it has one; searchid is not compared.
    ''' </summary>
    Private Sub handleneuralsearchstop(ByVal context As BaseClientContext, ByVal searchid As Long)

        Dim objectsearchcontext As ObjectSearchContext = Nothing

        If objectsearchstore.TryGetValue(context.clientcontext, objectsearchcontext) Then
            objectsearchcontext.stopsearchhandle.Set()
            objectsearchstore.Remove(context.clientcontext)
        End If

    End Sub

    ''' <summary>
    ''' Imports devices from a signed camera configuration whose version and feature level match
    ''' this server. Each sent device gets a free local id. A device is skipped when no id or
    ''' license is left, or when it duplicates an existing address and duplicates are not allowed.
    ''' Its dependent rows are copied under the new id into both the live dataset and a dataset of
    ''' received rows. Administrator event rows are then remapped through the old-to-new id table.
    ''' The received data is saved and sent out, and the requester gets ok, part or error.
    ''' </summary>
    Private Sub handledeviceimport(ByVal context As BaseClientContext, ByVal configuration As String, ByVal allowduplicates As Boolean, ByVal initialid As Short)

        Dim reply(2) As String
        Dim config As CameraConfig

        config = CameraConfig.FromJSON(configuration)

        ' Any failed check rejects the whole import with error before anything is changed.
        If config Is Nothing OrElse Not config.Verify() OrElse Not config.VerifySignature() OrElse config.Version <> atssystem.version OrElse Converter.ToInteger(config.FeatureLevel, True) > atssystem.featurelevel Then
            reply(0) = "device"
            reply(1) = "importresult"
            reply(2) = "error"
            clientcommander.SendCommand(reply, context.clientcontext, 0, False, 0, Nothing)
            Exit Sub
        End If

        Dim sentserverdataset As New MainServerDataSet
        Dim receivedserverdataset As New MainServerDataSet

        Dim sentadmindataset As New MainAdministratorDataSet
        Dim receivedadmindataset As New MainAdministratorDataSet

        ' Both payloads are decrypted to XML and loaded into fresh datasets.
        sentserverdataset.ReadXml(New StringReader(MainCrypt.DecryptStringToString(config.ServerData, Nothing, Nothing)))
        sentadmindataset.ReadXml(New StringReader(MainCrypt.DecryptStringToString(config.AdminData, Nothing, Nothing)))

        Dim deviceidtable As New Dictionary(Of Short, Short)
        Dim tourtable As New Dictionary(Of Integer, Integer)
        Dim devicerows() As MainServerDataSet.DEVICESRow

        Dim deviceid As Short
        Dim importid As Short
        Dim duplicate As Boolean
        Dim tourid As Integer
        Dim localtourid As Integer
        Dim audiodeviceid As Integer

        devicerows = sentserverdataset.DEVICES.Select()

        ' Constraints are turned off so the ids of the sent rows can be rewritten in the loop.
        sentserverdataset.EnforceConstraints = False
        sentadmindataset.EnforceConstraints = False

        For j As Integer = 0 To devicerows.Length - 1
            deviceid = CShort(devicerows(j).id)
            ' The search for a free id starts at initialid; an id above MAXDEVICES means the
            ' server is full, and the device is skipped.
            importid = getfreedeviceid(initialid)

            If importid > MAXDEVICES Then
                '' no more device space, import fails

                Continue For

            End If

            ' The duplicate check compares address, SSL use and port against the existing devices.
            duplicate = isaddressduplicate(0, devicerows(j).address, serverdataset.DEVICES, devicerows(j).usessl, devicerows(j).port)

            If Not allowduplicates AndAlso duplicate Then
                Continue For
            End If

            ' A duplicate address skips the license check; a new address needs the licensed count
            ' to be below serverdevices.
            If Not duplicate AndAlso belnotec.CommonShared.GetLicensedNumber(serverdataset, 3, False) >= serverdevices Then
                '' no more license, import fails

                Continue For

            End If

            ' This old-to-new mapping drives the remapping of administrator rows and the final
            ' ok/part decision.
            deviceidtable.Add(deviceid, importid)

            ' Each call copies the device's rows, matched on the named column, under importid into
            ' both the received and the live table.
            importhelperimportserverrows(sentserverdataset.DYNAMICADDRESS, "id", deviceid, importid, receivedserverdataset.DYNAMICADDRESS, serverdataset.DYNAMICADDRESS)
            importhelperimportserverrows(sentserverdataset.DYNAMICVERSION, "id", deviceid, importid, receivedserverdataset.DYNAMICVERSION, serverdataset.DYNAMICVERSION)
            importhelperimportserverrows(sentserverdataset.DYNAMICTYPES, "id", deviceid, importid, receivedserverdataset.DYNAMICTYPES, serverdataset.DYNAMICTYPES)
            importhelperimportserverrows(sentserverdataset.DYNAMICPROFILE, "deviceid", deviceid, importid, receivedserverdataset.DYNAMICPROFILE, serverdataset.DYNAMICPROFILE)
            importhelperimportserverrows(sentserverdataset.DYNAMICEVENT, "deviceid", deviceid, importid, receivedserverdataset.DYNAMICEVENT, serverdataset.DYNAMICEVENT)
            importhelperimportserverrows(sentserverdataset.PRESETS, "deviceid", deviceid, importid, receivedserverdataset.PRESETS, serverdataset.PRESETS)
            importhelperimportserverrows(sentserverdataset.MOTIONCONFIGURATION, "id", deviceid, importid, receivedserverdataset.MOTIONCONFIGURATION, serverdataset.MOTIONCONFIGURATION)
            importhelperimportserverrows(sentserverdataset.STREAMS, "deviceid", deviceid, importid, receivedserverdataset.STREAMS, serverdataset.STREAMS)
            importhelperimportserverrows(sentserverdataset.COMPLEXEVENT, "deviceid", deviceid, importid, receivedserverdataset.COMPLEXEVENT, serverdataset.COMPLEXEVENT)
            importhelperimportserverrows(sentserverdataset.TRANSACT, "id", deviceid, importid, receivedserverdataset.TRANSACT, serverdataset.TRANSACT)
            importhelperimportserverrows(sentserverdataset.OBJECTDATA, "deviceid", deviceid, importid, receivedserverdataset.OBJECTDATA, serverdataset.OBJECTDATA)
            importhelperimportserverrows(sentserverdataset.LPRMASK, "id", deviceid, importid, receivedserverdataset.LPRMASK, serverdataset.LPRMASK)
            importhelperimportserverrows(sentserverdataset.DEVICEPROP, "id", deviceid, importid, receivedserverdataset.DEVICEPROP, serverdataset.DEVICEPROP)
            importhelperimportserverrows(sentserverdataset.NEURALZONE, "deviceid", deviceid, importid, receivedserverdataset.NEURALZONE, serverdataset.NEURALZONE)
            importhelperimportserverrows(sentserverdataset.NEURALSOURCE, "deviceid", deviceid, importid, receivedserverdataset.NEURALSOURCE, serverdataset.NEURALSOURCE)
            importhelperimportserverrows(sentserverdataset.LPROPTION, "id", deviceid, importid, receivedserverdataset.LPROPTION, serverdataset.LPROPTION)
            importhelperimportserverrows(sentserverdataset.NEURALANONYM, "deviceid", deviceid, importid, receivedserverdataset.NEURALANONYM, serverdataset.NEURALANONYM)
            importhelperimportserverrows(sentserverdataset.DEVICECERT, "id", deviceid, importid, receivedserverdataset.DEVICECERT, serverdataset.DEVICECERT)
            importhelperimportserverrows(sentserverdataset.UICOPTION, "id", deviceid, importid, receivedserverdataset.UICOPTION, serverdataset.UICOPTION)
            importhelperimportserverrows(sentserverdataset.SECONDSTREAM, "deviceid", deviceid, importid, receivedserverdataset.SECONDSTREAM, serverdataset.SECONDSTREAM)

            ' Tours are copied first, so tourtable can map sent tour ids to local ones for the
            ' device row and for EVENTPTZ.
            importhelperimporttourrows(sentserverdataset, deviceid, importid, receivedserverdataset, serverdataset, tourtable)
            importhelperimportsymbolicrows(sentserverdataset, deviceid, importid, receivedserverdataset, serverdataset)
            importhelperimporteventsourcerows(sentserverdataset, deviceid, importid, receivedserverdataset, serverdataset)
            importhelperimportdevicerecordingrows(sentserverdataset, deviceid, importid, receivedserverdataset, serverdataset)
            importhelperimportrestrictionrows(sentserverdataset, deviceid, importid, receivedserverdataset, serverdataset)

            ' The sent row briefly gets the local id, the mapped tour and no audio device, is
            ' imported into both datasets, and then gets its originals back. For example, device 7
            ' with tour 3, mapped to 12 and tour 5, is imported as 12 with tour 5 and audio 0, and
            ' is left as 7 with tour 3.
            devicerows(j).id = importid

            ' An unknown recording rule falls back to 0, and an unknown dewarp type to 1.
            If devicerows(j).recordingruleid > 0 AndAlso Not importhelpercheckrecordingrule(devicerows(j).recordingruleid) Then
                devicerows(j).recordingruleid = 0
            End If

            If devicerows(j).dewarptype > 0 AndAlso Not importhelpercheckdewarptype(devicerows(j).dewarptype) Then
                devicerows(j).dewarptype = 1
            End If

            tourid = devicerows(j).tourid
            localtourid = 0

            If tourid > 0 Then
                ' A tour with no mapping becomes 0.
                tourtable.TryGetValue(tourid, localtourid)
            End If

            devicerows(j).tourid = localtourid
            audiodeviceid = devicerows(j).audiodeviceid
            devicerows(j).audiodeviceid = 0

            receivedserverdataset.DEVICES.ImportRow(devicerows(j))
            serverdataset.DEVICES.ImportRow(devicerows(j))

            devicerows(j).id = deviceid
            devicerows(j).tourid = tourid
            devicerows(j).audiodeviceid = audiodeviceid

        Next

        ' If no device was imported, the reply is part and nothing is saved or sent.
        If receivedserverdataset.DEVICES.Count = 0 Then
            '' when no device was imported

            reply(0) = "device"
            reply(1) = "importresult"
            reply(2) = "part"
            clientcommander.SendCommand(reply, context.clientcontext, 0, False, 0, Nothing)
            Exit Sub

        End If

        importhelperimportadminrows(sentadmindataset.EVENTMAIL, receivedadmindataset.EVENTMAIL, administratordataset.EVENTMAIL, deviceidtable)
        importhelperimportadminrows(sentadmindataset.EVENTOUTPUT, receivedadmindataset.EVENTOUTPUT, administratordataset.EVENTOUTPUT, deviceidtable)
        importhelperimportadminrows(sentadmindataset.EVENTURL, receivedadmindataset.EVENTURL, administratordataset.EVENTURL, deviceidtable)
        importhelperimportadminrows(sentadmindataset.EVENTRESET, receivedadmindataset.EVENTRESET, administratordataset.EVENTRESET, deviceidtable)
        importhelperimporteventptzrows(sentadmindataset.EVENTPTZ, receivedadmindataset.EVENTPTZ, administratordataset.EVENTPTZ, deviceidtable, tourtable)
        importhelperimporteventdevicerows(sentadmindataset.EVENTDEVICES, receivedadmindataset.EVENTDEVICES, administratordataset.EVENTDEVICES, deviceidtable)

        ' Empty tables are dropped so the saved and sent data hold only tables with imported rows.
        ' The removal is done after the loop because the collection cannot change while it is
        ' being enumerated.
        Dim rarray As New List(Of DataTable)

        For Each d As DataTable In receivedserverdataset.Tables
            If d.Rows.Count = 0 Then
                rarray.Add(d)
            End If
        Next

        rarray.ForEach(Sub(t As DataTable) receivedserverdataset.Tables.Remove(t))

        rarray.Clear()

        For Each d As DataTable In receivedadmindataset.Tables
            If d.Rows.Count = 0 Then
                rarray.Add(d)
            End If
        Next

        rarray.ForEach(Sub(t As DataTable) receivedadmindataset.Tables.Remove(t))

        ' Only the received server rows are saved here; the admin rows go to the administrator.
        savedataset(receivedserverdataset)

        refreshservercertstore()
        ' After the save, certificates, devices and user security are reloaded, and recorder, tour
        ' and preset states are resent to all clients (-1).
        attachbasedevices(True)
        updateusercontextsecurity(0L)
        sendrecorderstates(-1)
        sendtourstates(-1, 0)
        sendpresetstates(-1, 0)

        ReDim reply(3)

        reply(0) = "device"
        reply(1) = "import"
        reply(2) = Converter.ToString(serverrealid)
        reply(3) = receivedadmindataset.GetXml()

        ' The administrator gets the remapped admin rows with this server's id; all clients get
        ' the new server rows.
        administratorcommander.SendCommand(reply, 0, 0, False, 0, Nothing)

        ReDim reply(2)

        reply(0) = "device"
        reply(1) = "import"
        reply(2) = receivedserverdataset.GetXml()

        clientcommander.SendCommandToAll(reply, Nothing)

        Dim importstatus As String

        ' The result is ok only when every sent device was mapped; for example, 3 sent and 2
        ' imported gives part.
        If devicerows.Length = deviceidtable.Count Then
            importstatus = "ok"
        Else
            importstatus = "part"
        End If

        reply(0) = "device"
        reply(1) = "importresult"
        reply(2) = importstatus

        clientcommander.SendCommand(reply, context.clientcontext, 0, False, 0, Nothing)

        Dim adddevicerows() As MainServerDataSet.DEVICESRow = receivedserverdataset.DEVICES.Select()

        ' One DEVICEADD log item is sent per imported device, with user id 0 and the requester's
        ' internal id.
        For j As Integer = 0 To adddevicerows.Length - 1
            Dim adddeviceid As Short
            Dim adddevicepid As String

            adddeviceid = CShort(adddevicerows(j).id)
            adddevicepid = StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(adddeviceid))

            sendlogitemtoadministrator(0, context.userinternalid, "DEVICEADD", adddevicepid)
        Next

    End Sub

    ''' <summary>
    ''' Sends one command line to a device of type 10002 over a remote-control sender kept on its
    ''' descriptor, reconnecting when the sender is missing or dead. Use is logged to the
    ''' administrator at most once per MINUTES for each client.
    ''' </summary>
    Private Sub handleremotecontrol(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal input As String, ByVal param1 As String, ByVal param2 As String, ByVal param3 As String, ByVal param4 As String)

        Dim descriptor As DeviceDescriptor = basedevicedescriptors(deviceid - 1)

        If descriptor Is Nothing OrElse descriptor.devicetypeid <> 10002 Then
            Exit Sub
        End If

        ' A dead sender is closed before a new one is built from the device's address and
        ' credentials, with a keep-alive of 30000 that sends an ALIVE line.
        If descriptor.remotesender Is Nothing OrElse descriptor.remotesender.IsDead Then
            descriptor.remotesender?.Close(False)

            Dim devicedata() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
            descriptor.remotesender = New pelbera.RemoteControlSender(devicedata(0).address, devicedata(0).username, devicedata(0).password, 0)

            descriptor.remotesender.ActivateKeepAlive(30000, "ALIVE" & ControlChars.CrLf)
            descriptor.remotesender.Start()
        End If

        Dim sendstring As String

        ' The line is input,param1,param2,param3,param4 plus CRLF, encoded as UTF-8; for example,
        ' input PWR with empty parameters sends "PWR,,,,".
        sendstring = input & "," & param1 & "," & param2 & "," & param3 & "," & param4 & ControlChars.CrLf

        Dim senddata() As Byte

        senddata = Encoding.UTF8.GetBytes(sendstring)

        descriptor.remotesender.PassData(senddata, False)

        Dim timestamp As Long

        timestamp = globaltimer.GetRelativeTimeStamp()

        ' The client's remotelogtimestamp throttles logging on the relative timer, so a burst of
        ' commands is logged once.
        If (timestamp - context.remotelogtimestamp) > MINUTES Then
            context.remotelogtimestamp = timestamp

            Dim pid As String

            pid = StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(deviceid))
            sendlogitemtoadministrator(0, context.userinternalid, "REMOTECONTROL", pid)
        End If

    End Sub

    ''' <summary>
    ''' Keeps, per device, a list of the client windows that watch live face data. attach adds a
    ''' client and window pair once, and detach removes every matching pair. Any other action is
    ''' ignored, and an emptied list stays in the store.
    ''' </summary>
    Private Sub handlefacelive(ByVal clientcontext As Short, ByVal action As String, ByVal deviceid As Short, ByVal window As Integer)

        Dim livecontexts As List(Of FeatureLiveContext) = Nothing

        Select Case action
            Case "attach"
                If Not featurelivestore.TryGetValue(deviceid, livecontexts) Then
                    livecontexts = New List(Of FeatureLiveContext)
                    featurelivestore.Add(deviceid, livecontexts)
                End If

                ' Attaching the same client and window again does nothing.
                If livecontexts.FindIndex(Function(arg As FeatureLiveContext) arg.clientcontext = clientcontext AndAlso arg.window = window) <> -1 Then
                    Exit Sub
                End If

                livecontexts.Add(New FeatureLiveContext() With
                {
                    .deviceid = deviceid,
                    .clientcontext = clientcontext,
                    .window = window
                })
            Case "detach"
                If featurelivestore.TryGetValue(deviceid, livecontexts) Then
                    livecontexts.RemoveAll(Function(arg As FeatureLiveContext) arg.clientcontext = clientcontext AndAlso arg.window = window)
                End If
            Case Else
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' Sends one device's face list, starting at timestamp, to a client window, if the metadata
    ''' path is attached and the client has Execute permission on the camera. A start older than the
    ''' floor (the later of the role limit and the removal stamp) is not queried; a new
    ''' SQLiteItemSet(5) is used instead.
    ''' </summary>
    Private Sub handlefaceloadlist(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal window As Integer, ByVal timestamp As Long)

        If Not metadatapathattached OrElse Not context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Execute, dualloginmap) Then
            Exit Sub
        End If

        Dim recordlimit As Integer

        recordlimit = context.GetCameraRecordLimit(deviceid)

        Dim recordremovalscheck As Long

        recordremovalstore.TryGetValue(deviceid, recordremovalscheck)

        Dim recordlimitcheck As Long

        If recordlimit > 0 Then
            Dim destination As DateTime

            destination = DateTime.UtcNow

            destination = destination.AddHours(-recordlimit)

            recordlimitcheck = destination.ToFileTimeUtc()
        End If

        If recordremovalscheck > recordlimitcheck Then
            recordlimitcheck = recordremovalscheck
        End If

        Dim timelimit As Boolean

        timelimit = False

        If timestamp < recordlimitcheck Then
            timelimit = True
        End If

        Dim itemset As pelverex.SQLiteItemSet

        If Not timelimit Then
            Dim firststamp As Long
            Dim laststamp As Long

            firststamp = timestamp
            ' The list window runs 6000000000 forward from timestamp.
            laststamp = timestamp + 6000000000L

            itemset = facesplitdata.RunResultItem(5, firststamp, laststamp, 101, 30, True, firststamp, laststamp, deviceid, 30)
        Else
            itemset = New pelverex.SQLiteItemSet(5)
        End If

        ' A result without columns sends nothing.
        If itemset.ColumnCount = 0 Then
            Exit Sub
        End If

        Dim reply(4) As String

        reply(0) = "face"
        reply(1) = "loadlist"
        reply(2) = Converter.ToString(deviceid)
        reply(3) = Converter.ToString(window)
        reply(4) = itemset.ToString()

        clientcommander.SendCommand(reply, context.clientcontext, 0, False, 0, Nothing)

    End Sub

    ''' <summary>
    ''' Sends the single face item next to timestamp, going forward when direction is True and
    ''' backward otherwise, to a client window. A start older than the floor sends nothing.
    ''' </summary>
    Private Sub handlefaceloadone(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal window As Integer, ByVal timestamp As Long, ByVal direction As Boolean)

        If Not metadatapathattached OrElse Not context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Execute, dualloginmap) Then
            Exit Sub
        End If

        Dim recordlimit As Integer

        recordlimit = context.GetCameraRecordLimit(deviceid)

        Dim recordremovalscheck As Long

        recordremovalstore.TryGetValue(deviceid, recordremovalscheck)

        Dim recordlimitcheck As Long

        If recordlimit > 0 Then
            Dim destination As DateTime

            destination = DateTime.UtcNow

            destination = destination.AddHours(-recordlimit)

            recordlimitcheck = destination.ToFileTimeUtc()
        End If

        If recordremovalscheck > recordlimitcheck Then
            recordlimitcheck = recordremovalscheck
        End If

        If timestamp < recordlimitcheck Then
            Exit Sub
        End If

        Dim firststamp As Long
        Dim laststamp As Long

        firststamp = timestamp
        ' A backward window is cut at the floor; for example, with floor 100 and timestamp 150, a
        ' window reaching below 100 ends at 100.
        laststamp = If(direction, timestamp + 6000000000L, timestamp - 6000000000L)

        If Not direction AndAlso laststamp < recordlimitcheck Then
            laststamp = recordlimitcheck
        End If

        Dim itemset As pelverex.SQLiteItemSet

        ' Query code 101 is used forward and 102 backward, each for a single item.
        itemset = facesplitdata.RunResultItem(5, firststamp, laststamp, If(direction, 101, 102), 1, direction, firststamp, laststamp, deviceid, 1)

        If itemset.ColumnCount = 0 Then
            Exit Sub
        End If

        Dim reply(5) As String

        reply(0) = "face"
        reply(1) = "loadone"
        reply(2) = Converter.ToString(deviceid)
        reply(3) = Converter.ToString(window)
        ' direction is echoed back so the client can tell which way the item lies.
        reply(4) = Converter.ToString(direction)
        reply(5) = itemset.ToString()

        clientcommander.SendCommand(reply, context.clientcontext, 0, False, 0, Nothing)

    End Sub

End Class
