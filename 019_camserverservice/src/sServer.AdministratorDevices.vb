Imports System.IO
Imports System.Xml
Imports System.Threading
Imports belnotec
Imports solrenor
Imports pelverex

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region "Administrator device commands"

    ''' <summary>
    ''' The administrator links one of its devices (id objectid) to a device of a server; the link
    ''' is kept in AKVDEVICE (serverid, deviceid), which the device removal clears again.
    ''' </summary>
    Private Sub handleadmindeviceadd(ByVal objectid As Long, ByVal serverid As Short, ByVal name As String, ByVal address As String, ByVal publicid As String, ByVal deviceid As Short, ByVal userid As Integer)
        If administratordataset.AKVDEVICE.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid)).Length > 0 Then Exit Sub
        Dim row As MainAdministratorDataSet.AKVDEVICERow = administratordataset.AKVDEVICE.NewAKVDEVICERow
        row.serverid = serverid
        row.deviceid = deviceid
        administratordataset.AKVDEVICE.AddAKVDEVICERow(row)
    End Sub

    Private Sub handleadmindevicedelete(ByVal objectid As Long, ByVal serverid As Short, ByVal deviceid As Short)
        For Each row As MainAdministratorDataSet.AKVDEVICERow In administratordataset.AKVDEVICE.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid))
            administratordataset.AKVDEVICE.RemoveAKVDEVICERow(row)
        Next
    End Sub

    ''' <summary>
    ''' A changed setup keeps (or re-creates) the link of the device.
    ''' </summary>
    Private Sub handleadmindevicesetup(ByVal objectid As Long, ByVal serverid As Short, ByVal deviceid As Short, ByVal model As String, ByVal title As String, ByVal options As String, ByVal configuration As String, ByVal userid As String, ByVal parameters As String)
        handleadmindeviceadd(objectid, serverid, title, "", "", deviceid, Converter.ToInteger(userid, True))
    End Sub

#End Region

#Region "Cluster"

    ' The devices the failover attached here (ids this server did not hold itself).
    Private ReadOnly clusterdeviceids As New List(Of Short)

    ''' <summary>
    ''' This server takes over the devices of the failed cluster member serverid: the member's
    ''' configuration (its server dataset XML, kept by the administrator) is read into
    ''' clusterdataset and its devices are attached here.
    ''' </summary>
    Private Sub handleclusterfailover(ByVal serverid As Short, ByVal configuration As String)
        If serverid = serverrealid OrElse clusterserverid <> 0 Then Exit Sub
        Dim dataset As New MainServerDataSet
        Try
            dataset.ReadXml(New StringReader(configuration))
        Catch ex As Exception
            writeloginfo("Cluster failover refused - " & ex.Message, EventLogEntryType.Warning)
            Exit Sub
        End Try
        clusterdataset = dataset
        clusterserverid = serverid
        clusterresumecore(serverid)
        writeloginfo("Cluster failover for server " & Converter.ToString(serverid), EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' The failed member is back: the devices its failover attached leave this server again.
    ''' </summary>
    Private Sub handleclusterresume(ByVal serverid As Short)
        If serverid <> clusterserverid Then Exit Sub
        For Each deviceid As Short In clusterdeviceids
            If serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid)).Length = 0 Then Continue For
            detachdeviceparsers(deviceid)
            removedevicedata(deviceid)
        Next
        clusterdeviceids.Clear()
        refreshdevicetables()
        clusterserverid = 0
        clusterdataset = Nothing
        sendrecorderstates(-1)
        writeloginfo("Cluster resume for server " & Converter.ToString(serverid), EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Copies the devices of the cluster member (from clusterdataset) into the server tables and
    ''' attaches those not attached yet; also run again after each identification while the
    ''' failover lasts.
    ''' </summary>
    Private Sub clusterresumecore(ByVal serverid As Short)
        If clusterdataset Is Nothing OrElse serverid <> clusterserverid Then Exit Sub
        Dim merged As New MainServerDataSet
        merged.EnforceConstraints = False
        For Each table As DataTable In clusterdataset.Tables
            Dim target As DataTable = serverdataset.Tables(table.TableName)
            If target Is Nothing Then Continue For
            For Each row As DataRow In table.Rows
                Try
                    target.ImportRow(row)
                    merged.Tables(table.TableName).ImportRow(row)
                    If table.TableName = "DEVICES" Then clusterdeviceids.Add(CShort(row("id")))
                Catch ex As ConstraintException
                    ' a row that this server holds already stays as it is
                End Try
            Next
        Next
        savedataset(merged)
        attachbasedevices(True)
        sendrecorderstates(-1)
    End Sub

#End Region

#Region "Device removal"

    ''' <summary>
    ''' A client removes a batch of devices (comma list of ids; count is how many it sent). Each is
    ''' detached and its rows deleted; the administrator and the clients are told.
    ''' </summary>
    Private Sub handleserverdeviceremovebatch(ByVal context As BaseClientContext, ByVal deviceids As String, ByVal count As Integer)
        Dim removed As New List(Of String)
        For Each item As String In deviceids.Split(","c)
            Dim ok As Boolean = True
            Dim deviceid As Short = Converter.ToShort(item, ok)
            If Not ok OrElse deviceid < 1 OrElse deviceid > MAXDEVICES Then Continue For
            If serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid)).Length = 0 Then Continue For
            detachdeviceparsers(deviceid)
            removedevicedata(deviceid)
            removed.Add(Converter.ToString(deviceid))
        Next

        Dim result As String = If(removed.Count = count, "ok", If(removed.Count = 0, "error", "part"))
        clientcommander.SendCommand(New String() {"device", "removebatchresult", result}, context.clientcontext, 0, False, 0, Nothing)
        If removed.Count = 0 Then Exit Sub

        refreshdevicetables()
        Dim removedlist As String = String.Join(",", removed)
        handleadmindeviceremovebatch(serverrealid, removedlist, 0)
        updateusercontextsecurity(0L)

        administratorcommander.SendCommand(New String() {"device", "removebatch", Converter.ToString(serverrealid), removedlist, Converter.ToString(context.userid)}, 0, 0, False, 0, Nothing)
        clientcommander.SendCommandToAll(New String() {"device", "removebatch", removedlist}, Nothing)
        sendrecorderstates(-1)
        updatelicensestatus()

        For Each deviceid As String In removed
            sendlogitemtoadministrator(context.userid, context.userinternalid, "DEVICEREMOVE", StringHelper.SafeJoin(0, Converter.ToString(serverrealid), deviceid))
        Next
    End Sub

    ''' <summary>
    ''' Stops everything attached for one device (late bound: the parser classes differ) and drops
    ''' its descriptor.
    ''' </summary>
    Private Sub detachdeviceparsers(ByVal deviceid As Short)
        Dim index As Integer = deviceid - 1
        Dim detachables As New List(Of Object)
        For slot As Integer = 0 To 1
            If slot <= basemjpegparsers.GetUpperBound(1) Then detachables.Add(basemjpegparsers(index, slot)) : basemjpegparsers(index, slot) = Nothing
            If slot <= baseaudioparsers.GetUpperBound(1) Then detachables.Add(baseaudioparsers(index, slot)) : baseaudioparsers(index, slot) = Nothing
            If slot <= basertspparsers.GetUpperBound(1) Then detachables.Add(basertspparsers(index, slot)) : basertspparsers(index, slot) = Nothing
            If slot <= baseonvifrtspparsers.GetUpperBound(1) Then detachables.Add(baseonvifrtspparsers(index, slot)) : baseonvifrtspparsers(index, slot) = Nothing
            If slot <= basefileparsers.GetUpperBound(1) Then detachables.Add(basefileparsers(index, slot)) : basefileparsers(index, slot) = Nothing
            If slot <= basecaptureparsers.GetUpperBound(1) Then detachables.Add(basecaptureparsers(index, slot)) : basecaptureparsers(index, slot) = Nothing
        Next
        detachables.Add(baseioparsers(index)) : baseioparsers(index) = Nothing
        detachables.Add(baseeventparsers(index)) : baseeventparsers(index) = Nothing
        For Each item As Object In detachables
            If item Is Nothing Then Continue For
            Try
                item.Detach()
            Catch ex As Exception
            End Try
        Next

        Dim closables As New List(Of Object) From {baseptzdrivers(index), baseregulartours(index), baseeventtours(index), baseippings(index), basedataconnectors(index), baseonvifobjectparsers(index), basenativeedgestorage(index), baseonvifedgestorage(index)}
        baseptzdrivers(index) = Nothing
        baseregulartours(index) = Nothing
        baseeventtours(index) = Nothing
        baseippings(index) = Nothing
        basedataconnectors(index) = Nothing
        baseonvifobjectparsers(index) = Nothing
        basenativeedgestorage(index) = Nothing
        baseonvifedgestorage(index) = Nothing
        For Each item As Object In closables
            If item Is Nothing Then Continue For
            Try
                item.Close()
            Catch ex As Exception
            End Try
        Next

        basedevicedescriptors(index) = Nothing
    End Sub

    Private Sub refreshdevicetables()
        refreshserverdataset("DEVICES", "id", "")
        refreshserverdataset("PRESETS", "deviceid,id", "")
        refreshserverdataset("EVENTSOURCES", "id", "active=1")
        refreshserverdataset("SYMBOLICNAMES", "id", "")
        refreshserverdataset("TOURS", "id", "")
        refreshserverdataset("TOURACTIONS", "tourid,actionid", "")
        refreshserverdataset("STREAMS", "deviceid,streamid", "")
        refreshserverdataset("SECONDSTREAM", "deviceid", "")
        refreshserverdataset("MOTIONCONFIGURATION", "id", "")
        refreshserverdataset("DYNAMICTYPES", "id", "")
        refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")
        refreshserverdataset("DYNAMICVERSION", "id", "")
        refreshserverdataset("DYNAMICADDRESS", "id", "")
        refreshserverdataset("DYNAMICEVENT", "deviceid,sourceid", "")
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")
        refreshserverdataset("COMPLEXEVENT", "deviceid,sourceid", "")
        refreshserverdataset("TRANSACT", "id", "")
        refreshserverdataset("OBJECTDATA", "deviceid,streamid", "")
        refreshserverdataset("LPRMASK", "id", "")
        refreshserverdataset("DEVICEPROP", "id", "")
        refreshserverdataset("NEURALZONE", "deviceid,zoneid", "")
        refreshserverdataset("NEURALSOURCE", "deviceid,sourceid", "")
        refreshserverdataset("NEURALANONYM", "deviceid,sourceid", "")
        refreshserverdataset("LPROPTION", "id", "")
        refreshserverdataset("DEVICECERT", "id", "")
        refreshserverdataset("UICOPTION", "id", "")
    End Sub

#End Region

#Region "Device import helpers"

    ''' <summary>
    ''' Rows of one device in a sent table: the key column moves to the new id, the row goes into
    ''' the received and the server table, and the sent row gets its old id back.
    ''' </summary>
    Private Sub importhelperimportserverrows(ByVal senttable As DataTable, ByVal keycolumn As String, ByVal deviceid As Short, ByVal importid As Short, ByVal receivedtable As DataTable, ByVal servertable As DataTable)
        For Each row As DataRow In senttable.Select(keycolumn & "=" & Converter.ToString(deviceid))
            row(keycolumn) = importid
            receivedtable.ImportRow(row)
            servertable.ImportRow(row)
            row(keycolumn) = deviceid
        Next
    End Sub

    ''' <summary>
    ''' Tours get new ids after the highest one held here; tourtable maps old to new ids for the
    ''' devices and the PTZ event rows.
    ''' </summary>
    Private Sub importhelperimporttourrows(ByVal sent As MainServerDataSet, ByVal deviceid As Short, ByVal importid As Short, ByVal received As MainServerDataSet, ByVal server As MainServerDataSet, ByVal tourtable As Dictionary(Of Integer, Integer))
        Dim nexttourid As Integer = maxcolumnvalue(server.TOURS, "id") + 1
        For Each tourrow As MainServerDataSet.TOURSRow In sent.TOURS.Select("deviceid=" & Converter.ToString(deviceid))
            Dim oldtourid As Integer = tourrow.id
            Dim newtourid As Integer = nexttourid
            nexttourid += 1
            tourtable(oldtourid) = newtourid

            tourrow.id = newtourid
            tourrow.deviceid = importid
            received.TOURS.ImportRow(tourrow)
            server.TOURS.ImportRow(tourrow)
            tourrow.id = oldtourid
            tourrow.deviceid = deviceid

            For Each actionrow As MainServerDataSet.TOURACTIONSRow In sent.TOURACTIONS.Select("tourid=" & Converter.ToString(oldtourid))
                actionrow.tourid = newtourid
                actionrow.deviceid = importid
                received.TOURACTIONS.ImportRow(actionrow)
                server.TOURACTIONS.ImportRow(actionrow)
                actionrow.tourid = oldtourid
                actionrow.deviceid = deviceid
            Next
        Next
    End Sub

    Private Sub importhelperimportsymbolicrows(ByVal sent As MainServerDataSet, ByVal deviceid As Short, ByVal importid As Short, ByVal received As MainServerDataSet, ByVal server As MainServerDataSet)
        Dim nextid As Integer = maxcolumnvalue(server.SYMBOLICNAMES, "id") + 1
        For Each row As MainServerDataSet.SYMBOLICNAMESRow In sent.SYMBOLICNAMES.Select("deviceid=" & Converter.ToString(deviceid))
            Dim oldid As Integer = row.id
            row.id = nextid
            row.deviceid = importid
            nextid += 1
            received.SYMBOLICNAMES.ImportRow(row)
            server.SYMBOLICNAMES.ImportRow(row)
            row.id = oldid
            row.deviceid = deviceid
        Next
    End Sub

    ''' <summary>
    ''' Device event sources carry server and device id in their id: those of the sent device are
    ''' re-keyed to this server and the new device id.
    ''' </summary>
    Private Sub importhelperimporteventsourcerows(ByVal sent As MainServerDataSet, ByVal deviceid As Short, ByVal importid As Short, ByVal received As MainServerDataSet, ByVal server As MainServerDataSet)
        For Each row As MainServerDataSet.EVENTSOURCESRow In sent.EVENTSOURCES.Select()
            If Not CommonShared.IsEventSourceDevice(row.id) Then Continue For
            Dim sourceserverid As Short
            Dim sourcedeviceid As Short
            Dim devicesource As DEVICESOURCE
            CommonShared.ParseDeviceEventSource(row.id, sourceserverid, sourcedeviceid, devicesource)
            If sourcedeviceid <> deviceid Then Continue For
            Dim oldid As Integer = row.id
            row.id = CommonShared.GetDeviceEventSource(serverrealid, importid, devicesource)
            received.EVENTSOURCES.ImportRow(row)
            server.EVENTSOURCES.ImportRow(row)
            row.id = oldid
        Next
    End Sub

    ''' <summary>
    ''' The extra recording rules of the device; a rule this server lacks falls back to 0.
    ''' </summary>
    Private Sub importhelperimportdevicerecordingrows(ByVal sent As MainServerDataSet, ByVal deviceid As Short, ByVal importid As Short, ByVal received As MainServerDataSet, ByVal server As MainServerDataSet)
        For Each row As MainServerDataSet.DEVICERECORDINGRULERow In sent.DEVICERECORDINGRULE.Select("deviceid=" & Converter.ToString(deviceid))
            Dim saved() As Integer = {row.recordingruleid2, row.recordingruleid3, row.recordingruleid4, row.recordingruleid5}
            row.deviceid = importid
            If row.recordingruleid2 > 0 AndAlso Not importhelpercheckrecordingrule(row.recordingruleid2) Then row.recordingruleid2 = 0
            If row.recordingruleid3 > 0 AndAlso Not importhelpercheckrecordingrule(row.recordingruleid3) Then row.recordingruleid3 = 0
            If row.recordingruleid4 > 0 AndAlso Not importhelpercheckrecordingrule(row.recordingruleid4) Then row.recordingruleid4 = 0
            If row.recordingruleid5 > 0 AndAlso Not importhelpercheckrecordingrule(row.recordingruleid5) Then row.recordingruleid5 = 0
            received.DEVICERECORDINGRULE.ImportRow(row)
            server.DEVICERECORDINGRULE.ImportRow(row)
            row.deviceid = deviceid
            row.recordingruleid2 = saved(0)
            row.recordingruleid3 = saved(1)
            row.recordingruleid4 = saved(2)
            row.recordingruleid5 = saved(3)
        Next
    End Sub

    ''' <summary>
    ''' User restrictions on the device, only for users this administrator knows.
    ''' </summary>
    Private Sub importhelperimportrestrictionrows(ByVal sent As MainServerDataSet, ByVal deviceid As Short, ByVal importid As Short, ByVal received As MainServerDataSet, ByVal server As MainServerDataSet)
        For Each row As MainServerDataSet.RESTRICTIONSRow In sent.RESTRICTIONS.Select("deviceid=" & Converter.ToString(deviceid))
            If administratordataset.USERS.Select("internalid=" & Converter.ToString(row.userinternalid)).Length = 0 Then Continue For
            row.deviceid = importid
            Try
                received.RESTRICTIONS.ImportRow(row)
                server.RESTRICTIONS.ImportRow(row)
            Catch ex As ConstraintException
            End Try
            row.deviceid = deviceid
        Next
    End Sub

    Private Function importhelpercheckrecordingrule(ByVal recordingruleid As Integer) As Boolean
        Return serverdataset.RECORDINGRULES.Select("id=" & Converter.ToString(recordingruleid)).Length > 0
    End Function

    Private Function importhelpercheckdewarptype(ByVal dewarptype As Integer) As Boolean
        Return administratordataset.DEWARP.Select("id=" & Converter.ToString(dewarptype)).Length > 0
    End Function

    ''' <summary>
    ''' Event action rows (mail, output, URL, reset) of the imported devices: moved to this server,
    ''' the new device ids and, for device event sources, the re-keyed source; new row ids follow
    ''' the highest one of the administrator table.
    ''' </summary>
    Private Sub importhelperimportadminrows(ByVal senttable As DataTable, ByVal receivedtable As DataTable, ByVal admintable As DataTable, ByVal deviceidtable As Dictionary(Of Short, Short))
        importhelperimportadminrowscore(senttable, receivedtable, admintable, deviceidtable, Nothing)
    End Sub

    ''' <summary>
    ''' As importhelperimportadminrows; a PTZ action that runs a tour (presetid names a tour of the
    ''' device) follows the tour to its new id.
    ''' </summary>
    Private Sub importhelperimporteventptzrows(ByVal senttable As DataTable, ByVal receivedtable As DataTable, ByVal admintable As DataTable, ByVal deviceidtable As Dictionary(Of Short, Short), ByVal tourtable As Dictionary(Of Integer, Integer))
        importhelperimportadminrowscore(senttable, receivedtable, admintable, deviceidtable, tourtable)
    End Sub

    Private Sub importhelperimporteventdevicerows(ByVal senttable As DataTable, ByVal receivedtable As DataTable, ByVal admintable As DataTable, ByVal deviceidtable As Dictionary(Of Short, Short))
        importhelperimportadminrowscore(senttable, receivedtable, admintable, deviceidtable, Nothing)
    End Sub

    Private Sub importhelperimportadminrowscore(ByVal senttable As DataTable, ByVal receivedtable As DataTable, ByVal admintable As DataTable, ByVal deviceidtable As Dictionary(Of Short, Short), ByVal tourtable As Dictionary(Of Integer, Integer))
        Dim hasid As Boolean = senttable.Columns.Contains("id")
        Dim nextid As Integer = If(hasid, maxcolumnvalue(admintable, "id") + 1, 0)

        For Each row As DataRow In senttable.Select()
            Dim olddeviceid As Short = CShort(row("deviceid"))
            Dim newdeviceid As Short
            Dim eventsourceid As Integer = CInt(row("eventsourceid"))
            Dim neweventsourceid As Integer = eventsourceid

            ' The source may be a device of the import while the action targets another device.
            If CommonShared.IsEventSourceDevice(eventsourceid) Then
                Dim sourceserverid As Short
                Dim sourcedeviceid As Short
                Dim devicesource As DEVICESOURCE
                CommonShared.ParseDeviceEventSource(eventsourceid, sourceserverid, sourcedeviceid, devicesource)
                Dim newsourcedeviceid As Short
                If deviceidtable.TryGetValue(sourcedeviceid, newsourcedeviceid) Then neweventsourceid = CommonShared.GetDeviceEventSource(serverrealid, newsourcedeviceid, devicesource)
            End If

            If Not deviceidtable.TryGetValue(olddeviceid, newdeviceid) Then Continue For

            Dim saved() As Object = row.ItemArray
            row("serverid") = serverrealid
            row("deviceid") = newdeviceid
            row("eventsourceid") = neweventsourceid
            If hasid Then
                row("id") = nextid
                nextid += 1
            End If
            If tourtable IsNot Nothing Then
                Dim presetid As Integer = CInt(row("presetid"))
                Dim newtourid As Integer
                If presetid < 0 AndAlso tourtable.TryGetValue(-presetid, newtourid) Then row("presetid") = -newtourid
            End If
            receivedtable.ImportRow(row)
            admintable.ImportRow(row)
            row.ItemArray = saved
        Next
    End Sub

    Private Function maxcolumnvalue(ByVal table As DataTable, ByVal column As String) As Integer
        Dim maxvalue As Integer = 0
        For Each row As DataRow In table.Rows
            If row.RowState = DataRowState.Deleted OrElse IsDBNull(row(column)) Then Continue For
            Dim value As Integer = CInt(row(column))
            If value > maxvalue Then maxvalue = value
        Next
        Return maxvalue
    End Function

    ''' <summary>
    ''' Administrator rows that another server imported: each table is merged by its key.
    ''' </summary>
    Private Sub mergeimportdataset(ByVal target As MainAdministratorDataSet, ByVal importdataset As MainAdministratorDataSet)
        target.EnforceConstraints = False
        target.Merge(importdataset, False, MissingSchemaAction.Ignore)
        Try
            target.EnforceConstraints = True
        Catch ex As ConstraintException
            writeloginfo("Imported administrator rows conflict - " & ex.Message, EventLogEntryType.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Drops groupid from a comma list of group ids. True when the list changed; an empty list
    ''' becomes "EMPTY".
    ''' </summary>
    Private Function resetgroupid(ByRef groupids As String, ByVal groupid As String) As Boolean
        Dim items As New List(Of String)(groupids.Split(","c))
        If items.RemoveAll(Function(item As String) item.Trim() = groupid) = 0 Then Return False
        groupids = If(items.Count = 0, "EMPTY", String.Join(",", items))
        Return True
    End Function

#End Region

#Region "Dynamic schedules, objects, guards and event channels"

    ''' <summary>
    ''' Switches one dynamic schedule on or off (the administrator sends the toggle); with notify
    ''' the clients are told. Event sources on the schedule follow at their next check.
    ''' </summary>
    Private Sub handledynamicscheduleupdate(ByVal id As Integer, ByVal userid As Integer, ByVal notify As Boolean)
        Dim active As Boolean
        If dynamicschedules.ContainsKey(id) Then
            dynamicschedules.Remove(id)
            active = False
        Else
            dynamicschedules.Add(id, userid)
            active = True
        End If
        If notify Then clientcommander.SendCommandToAll(New String() {"dynamicschedule", "update", Converter.ToString(id), If(active, "1", "0"), Converter.ToString(userid)}, Nothing)
    End Sub

    ''' <summary>
    ''' The whole set of active dynamic schedules (comma list of ids, "" for none).
    ''' </summary>
    Private Sub handledynamicscheduleupdateall(ByVal ids As String)
        Dim previous As New Dictionary(Of Integer, Integer)(dynamicschedules)
        dynamicschedules.Clear()
        For Each item As String In ids.Split(","c)
            Dim ok As Boolean = True
            Dim id As Integer = Converter.ToInteger(item, ok)
            If Not ok OrElse id = 0 OrElse dynamicschedules.ContainsKey(id) Then Continue For
            Dim userid As Integer = 0
            previous.TryGetValue(id, userid)
            dynamicschedules.Add(id, userid)
        Next
        clientcommander.SendCommandToAll(New String() {"dynamicschedule", "updateall", ids}, Nothing)
    End Sub

    Private Sub handleobjectremove(ByVal id As Integer)
        For Each row As MainAdministratorDataSet.OBJECTSRow In administratordataset.OBJECTS.Select("id=" & Converter.ToString(id))
            administratordataset.OBJECTS.RemoveOBJECTSRow(row)
        Next
        ' outputs of the removed object no longer fire
        For Each row As MainAdministratorDataSet.EVENTOUTPUTRow In administratordataset.EVENTOUTPUT.Select("objectid=" & Converter.ToString(id))
            administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(row)
        Next
    End Sub

    Private Sub handleobjectelementremove(ByVal id As Integer, ByVal controllerid As Integer)
        For Each row As MainAdministratorDataSet.OBJECTELEMENTSRow In administratordataset.OBJECTELEMENTS.Select("id=" & Converter.ToString(id))
            administratordataset.OBJECTELEMENTS.RemoveOBJECTELEMENTSRow(row)
        Next
        For Each row As MainAdministratorDataSet.EVENTOUTPUTRow In administratordataset.EVENTOUTPUT.Select("objectid=" & Converter.ToString(controllerid) & " AND elementid=" & Converter.ToString(id))
            administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(row)
        Next
    End Sub

    ''' <summary>
    ''' Sends a command to every client session of one user.
    ''' </summary>
    Private Sub sendtouser(ByVal userid As Integer, ByVal command() As String)
        For Each context As BaseClientContext In clientmainstore.Values
            If context.userid = userid Then clientcommander.SendCommand(command, context.clientcontext, 0, False, 0, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' The guard table the administrator keeps for a user goes to that user's clients.
    ''' </summary>
    Private Sub handleguardtable(ByVal userid As Integer, ByVal guardchannel As String)
        sendtouser(userid, New String() {"guard", "table", guardchannel})
    End Sub

    ''' <summary>
    ''' A user opened an event channel at the administrator (an event object shown with the live
    ''' stream of a camera): the user's clients get the channel to open.
    ''' </summary>
    Private Sub handleeventchannelopen(ByVal userid As Integer, ByVal eventobjectid As Integer, ByVal cameraid As Integer, ByVal password As String, ByVal rtspuri As String, ByVal rtspusername As String, ByVal rtsppassword As String)
        sendtouser(userid, New String() {"eventchannel", "open", Converter.ToString(eventobjectid), Converter.ToString(cameraid), password, rtspuri, rtspusername, rtsppassword})
    End Sub

    Private Sub handleeventchannelclose(ByVal userid As Integer)
        sendtouser(userid, New String() {"eventchannel", "close"})
    End Sub

    Private Sub handleeventchannelsetup(ByVal userid As Integer, ByVal guardchannels As String)
        sendtouser(userid, New String() {"eventchannel", "setup", guardchannels})
    End Sub

#End Region

#Region "Ids and addresses"

    ''' <summary>
    ''' Next free value of column in a server table: one above the highest row matching filter
    ''' ("column=value" terms joined by AND, or ""). The query carries no values; the filter is
    ''' applied to the rows read.
    ''' </summary>
    Private Function getnewmaxid(ByVal table As String, ByVal column As String, ByVal filter As String) As Integer
        Dim terms As New List(Of KeyValuePair(Of String, String))
        If filter <> "" Then
            For Each term As String In filter.Split(New String() {" AND ", " and "}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts() As String = term.Split("="c)
                terms.Add(New KeyValuePair(Of String, String)(parts(0).Trim(), parts(1).Trim().Trim("'"c)))
            Next
        End If

        Dim columns As New List(Of String) From {column}
        For Each term As KeyValuePair(Of String, String) In terms
            columns.Add(term.Key)
        Next

        Dim maxvalue As Integer = 0
        Dim resultset As SQLiteResultSet = serverdata.RunResult("SELECT " & String.Join(",", columns) & " FROM " & table)
        While resultset.Read()
            Dim matches As Boolean = True
            For index As Integer = 0 To terms.Count - 1
                If Convert.ToString(resultset.Item(index + 1)) <> terms(index).Value Then matches = False : Exit For
            Next
            If Not matches Then Continue While
            Dim value As Integer = Converter.ToInteger(resultset.Item(0), True)
            If value > maxvalue Then maxvalue = value
        End While
        Return maxvalue + 1
    End Function

    ''' <summary>
    ''' Lowest device id from initialid (at least 1) that no device uses; 1000 when all are taken.
    ''' </summary>
    Private Function getfreedeviceid(ByVal initialid As Short) As Short
        Dim used As New HashSet(Of Integer)
        For Each row As MainServerDataSet.DEVICESRow In serverdataset.DEVICES.Select()
            used.Add(row.id)
        Next
        For id As Integer = Math.Max(1, CInt(initialid)) To MAXDEVICES
            If Not used.Contains(id) Then Return CShort(id)
        Next
        Return 1000
    End Function

    ''' <summary>
    ''' True when another device (id other than deviceid) has the same address (scheme and path
    ''' ignored, case-insensitive), TLS port and port.
    ''' </summary>
    Private Function isaddressduplicate(ByVal deviceid As Short, ByVal address As String, ByVal devices As MainServerDataSet.DEVICESDataTable, ByVal usessl As Integer, ByVal port As Integer) As Boolean
        Dim baseaddress As String = CommonShared.GetBaseAddress(address.ToLowerInvariant())
        For Each row As MainServerDataSet.DEVICESRow In devices.Select()
            If row.id = deviceid Then Continue For
            If row.usessl <> usessl OrElse row.port <> port Then Continue For
            If CommonShared.GetBaseAddress(row.address.ToLowerInvariant()) = baseaddress Then Return True
        Next
        Return False
    End Function

#End Region

#Region "ONVIF attribute clean-up"

    ''' <summary>
    ''' The extra attributes a camera returns (AnyAttr) may hold namespace declarations and empty
    ''' slots; the serializer would write them twice or fail. They are dropped before the objects
    ''' are serialized for the clients.
    ''' </summary>
    Private Sub xmlupdateattributes(ByRef attributes() As XmlAttribute)
        If attributes Is Nothing Then Exit Sub
        Dim kept As New List(Of XmlAttribute)
        For Each attribute As XmlAttribute In attributes
            If attribute Is Nothing Then Continue For
            If attribute.NamespaceURI = "http://www.w3.org/2000/xmlns/" OrElse attribute.Name = "xmlns" OrElse attribute.Prefix = "xmlns" Then Continue For
            kept.Add(attribute)
        Next
        attributes = If(kept.Count = 0, Nothing, kept.ToArray())
    End Sub

    ''' <summary>
    ''' The same for a whole profile: every AnyAttr in the object tree (profiles, configurations
    ''' and their parts) is cleaned.
    ''' </summary>
    Private Sub xmlupdateattributes(ByVal item As Object)
        xmlupdateattributestree(item, New HashSet(Of Object)(ReferenceEqualityComparer.Instance))
    End Sub

    Private Sub xmlupdateattributestree(ByVal item As Object, ByVal visited As HashSet(Of Object))
        If item Is Nothing Then Exit Sub
        Dim itemtype As Type = item.GetType()
        If itemtype.IsPrimitive OrElse itemtype.IsEnum OrElse TypeOf item Is String OrElse TypeOf item Is XmlNode Then Exit Sub
        If Not visited.Add(item) Then Exit Sub

        If TypeOf item Is Array Then
            For Each element As Object In CType(item, Array)
                xmlupdateattributestree(element, visited)
            Next
            Exit Sub
        End If

        For Each prop As Reflection.PropertyInfo In itemtype.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            If prop.GetIndexParameters().Length > 0 OrElse Not prop.CanRead Then Continue For
            If prop.PropertyType Is GetType(XmlAttribute()) Then
                If Not prop.CanWrite Then Continue For
                Dim attributes() As XmlAttribute = CType(prop.GetValue(item, Nothing), XmlAttribute())
                xmlupdateattributes(attributes)
                prop.SetValue(item, attributes, Nothing)
            ElseIf Not prop.PropertyType.IsValueType AndAlso prop.PropertyType IsNot GetType(String) AndAlso prop.PropertyType.Namespace IsNot Nothing AndAlso prop.PropertyType.Namespace.StartsWith("Onvif") Then
                xmlupdateattributestree(prop.GetValue(item, Nothing), visited)
            ElseIf prop.PropertyType.IsArray AndAlso prop.PropertyType.GetElementType().Namespace IsNot Nothing AndAlso prop.PropertyType.GetElementType().Namespace.StartsWith("Onvif") Then
                xmlupdateattributestree(prop.GetValue(item, Nothing), visited)
            End If
        Next
    End Sub

    Private NotInheritable Class ReferenceEqualityComparer
        Implements IEqualityComparer(Of Object)
        Public Shared ReadOnly Instance As New ReferenceEqualityComparer
        Public Shadows Function Equals(ByVal x As Object, ByVal y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return x Is y
        End Function
        Public Shadows Function GetHashCode(ByVal obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

#End Region

End Class
