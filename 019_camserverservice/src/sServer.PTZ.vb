Imports System.Threading
Imports belnotec
Imports solrenor
Imports priraren

''' <summary>
''' Client commands for PTZ cameras (moves, presets, tours, special functions), outputs, the
''' discovery list and mobile cameras. The desktop client sends the user's id, internal id and
''' PTZ priority with every PTZ command; the user's context (rights) is looked up by the
''' internal id.
''' </summary>
Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region " PTZ "

    ''' <summary>
    ''' The user's context when the user may steer the camera, and the device that holds its
    ''' driver (a virtual device steers the PTZ driver of the device it names).
    ''' </summary>
    Private Function getptzcontext(ByVal deviceid As Short, ByVal userinternalid As Long, ByRef context As BaseClientContext, ByRef ptzdeviceid As Short) As Boolean
        ' Devices are numbered from 1 up to MAXDEVICES, and every per-device array is read at
        ' deviceid - 1. An id outside that range is rejected before any array is touched.
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return False
        ' The rights come from the context stored under the internal id. The desktop client's user
        ' id plays no part in this permission check.
        If Not clientmainstore.TryGetValue(userinternalid, context) Then Return False
        ' The PTZ right is checked on the device the client named. It is not checked on the device
        ' that is finally steered.
        If Not context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.PTZ, Nothing) Then Return False
        ptzdeviceid = deviceid
        ' The named device needs both a descriptor and a PTZ driver slot, even when it only points
        ' at another device.
        If basedevicedescriptors(ptzdeviceid - 1) Is Nothing OrElse baseptzdrivers(ptzdeviceid - 1) Is Nothing Then Return False
        ' A non-zero ptzdeviceid in the descriptor moves the command to that device. For example,
        ' device 4 whose descriptor names 9 is steered through driver slot 8, and ptzdeviceid
        ' returns as 9.
        If basedevicedescriptors(ptzdeviceid - 1).ptzdeviceid <> 0 Then
            ptzdeviceid = CShort(basedevicedescriptors(ptzdeviceid - 1).ptzdeviceid)
            ' The target device is checked again, against the same range and for both entries.
            ' Only one step of pointing is followed, so the target's own ptzdeviceid is not looked
            ' at.
            If ptzdeviceid < 1 OrElse ptzdeviceid > MAXDEVICES Then Return False
            If basedevicedescriptors(ptzdeviceid - 1) Is Nothing OrElse baseptzdrivers(ptzdeviceid - 1) Is Nothing Then Return False
        End If
        Return True
    End Function

    Private Sub logptzcore(ByVal userid As Integer, ByVal userinternalid As Long, ByVal deviceid As Short)
        ' The log detail joins the server's real id and the device id at level 0. Callers pass the
        ' resolved PTZ device, not the one the client named.
        sendlogitemtoadministrator(userid, userinternalid, "PTZCORE", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid)}))
    End Sub

    Private Sub handleptzpantilt(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal pan As Integer, ByVal tilt As Integer, ByVal userid As Integer, ByVal userinternalid As Long, ByVal ptzpriority As Integer)
        ' The bound check reuses the symmetric range -PTZMAXTOURS..PTZMAXTOURS for both axes. A
        ' value outside it drops the command silently, with no reply to the client.
        If pan < -PTZMAXTOURS OrElse pan > PTZMAXTOURS OrElse tilt < -PTZMAXTOURS OrElse tilt > PTZMAXTOURS Then Exit Sub
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        If Not getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then Exit Sub
        Dim manual As Boolean
        ' A False result ends the command before the driver moves. The manual value set by this
        ' call decides whether the move is logged.
        If Not commonptzhandlerex(ptzdeviceid, userinternalid, ptzpriority, 0, True, manual, False) Then Exit Sub
        ' The driver slot is chosen by the resolved device, so a virtual camera moves the physical
        ' driver it names.
        baseptzdrivers(ptzdeviceid - 1).PanTilt(pan, tilt)
        If manual Then logptzcore(userid, userinternalid, ptzdeviceid)
    End Sub

    Private Sub handleptzzoom(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal zoom As Integer, ByVal userid As Integer, ByVal userinternalid As Long, ByVal ptzpriority As Integer)
        ' Zoom speed uses the same symmetric bound as pan and tilt. It is checked before any
        ' context lookup.
        If zoom < -PTZMAXTOURS OrElse zoom > PTZMAXTOURS Then Exit Sub
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        If Not getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then Exit Sub
        Dim manual As Boolean
        If Not commonptzhandlerex(ptzdeviceid, userinternalid, ptzpriority, 0, True, manual, False) Then Exit Sub
        baseptzdrivers(ptzdeviceid - 1).Zoom(zoom)
        If manual Then logptzcore(userid, userinternalid, ptzdeviceid)
    End Sub

    Private Sub handleptzfocus(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal speed As Integer, ByVal userid As Integer, ByVal userinternalid As Long, ByVal ptzpriority As Integer)
        ' Focus speed shares the symmetric bound and the silent exit of the other continuous
        ' moves.
        If speed < -PTZMAXTOURS OrElse speed > PTZMAXTOURS Then Exit Sub
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        If Not getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then Exit Sub
        Dim manual As Boolean
        If Not commonptzhandlerex(ptzdeviceid, userinternalid, ptzpriority, 0, True, manual, False) Then Exit Sub
        baseptzdrivers(ptzdeviceid - 1).Focus(speed)
        If manual Then logptzcore(userid, userinternalid, ptzdeviceid)
    End Sub

    ''' <summary>
    ''' Moves to a preset at once, or after delay milliseconds when delay is above 0.
    ''' </summary>
    Private Sub handleptzgotopreset(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal presetid As Integer, ByVal speed As Integer, ByVal delay As Integer, ByVal userid As Integer, ByVal userinternalid As Long, ByVal ptzpriority As Integer)
        ' Preset and speed must both lie in 1..PTZMAXTOURS. A negative delay is refused, and a
        ' delay of 0 means at once.
        If presetid < 1 OrElse presetid > PTZMAXTOURS OrElse speed < 1 OrElse speed > PTZMAXTOURS OrElse delay < 0 Then Exit Sub
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        If Not getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then Exit Sub
        Dim manual As Boolean
        ' Unlike the continuous moves, the preset id is handed to commonptzhandlerex together with
        ' False in place of True.
        If Not commonptzhandlerex(ptzdeviceid, userinternalid, ptzpriority, presetid, False, manual, False) Then Exit Sub
        ' For example, delay 5000 calls GotoPresetIn with 5000, while delay 0 calls GotoPreset.
        If delay > 0 Then
            baseptzdrivers(ptzdeviceid - 1).GotoPresetIn(presetid, speed, delay)
        Else
            baseptzdrivers(ptzdeviceid - 1).GotoPreset(presetid, speed)
        End If
        ' Preset states and the log go out whether or not commonptzhandlerex reported a manual
        ' action. This differs from the plain moves, which log only when manual is set.
        sendpresetstates(-1, ptzdeviceid)
        sendlogitemtoadministrator(userid, userinternalid, "PTZGOPRESET", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(ptzdeviceid), Converter.ToString(presetid)}))
    End Sub

    ''' <summary>
    ''' Starts (state 1) or stops (state 0) the regular tour of the camera.
    ''' </summary>
    Private Sub handleptzruntour(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal state As Integer, ByVal userid As Integer, ByVal userinternalid As Long, ByVal ptzpriority As Integer)
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        If Not getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then Exit Sub
        ' The tour slot is read for the resolved PTZ device. A device without a regular tour ends
        ' the command with no state sent and no log written.
        Dim tour As PTZTour = baseregulartours(ptzdeviceid - 1)
        If tour Is Nothing Then Exit Sub
        ' Any non-zero state resumes the tour, so 2 acts like 1. Resuming skips
        ' commonptzhandlerex, so only the PTZ right is needed to start a tour.
        If state <> 0 Then
            tour.SmartResume()
        Else
            Dim manual As Boolean
            ' Only pausing goes through commonptzhandlerex. A refusal there leaves the tour
            ' running and sends no states.
            If Not commonptzhandlerex(ptzdeviceid, userinternalid, ptzpriority, 0, True, manual, False) Then Exit Sub
            tour.SmartPause(True)
        End If
        sendtourstates(-1, ptzdeviceid)
        ' The log records the state exactly as the client sent it, not reduced to 0 or 1.
        sendlogitemtoadministrator(userid, userinternalid, "PTZTOUR", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(ptzdeviceid), Converter.ToString(state)}))
    End Sub

    ''' <summary>
    ''' Keeps the user's PTZ lock on the camera without moving it.
    ''' </summary>
    Private Sub handleptznoop(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal userid As Integer, ByVal userinternalid As Long, ByVal ptzpriority As Integer)
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        If Not getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then Exit Sub
        Dim manual As Boolean
        ' The result is ignored on purpose, since there is nothing to skip afterwards. The call's
        ' effect is all this command does.
        commonptzhandlerex(ptzdeviceid, userinternalid, ptzpriority, 0, True, manual, False)
    End Sub

    Private Sub handleptzautofocus(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal status As Boolean, ByVal userid As Integer, ByVal userinternalid As Long, ByVal ptzpriority As Integer)
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        If Not getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then Exit Sub
        Dim manual As Boolean
        If Not commonptzhandlerex(ptzdeviceid, userinternalid, ptzpriority, 0, True, manual, False) Then Exit Sub
        ' The status flag is passed through unchanged. Logging follows the same manual rule as the
        ' moves.
        baseptzdrivers(ptzdeviceid - 1).AutoFocus(status)
        If manual Then logptzcore(userid, userinternalid, ptzdeviceid)
    End Sub

    ''' <summary>
    ''' Zooms onto a point of the picture: center and sizes as the client's view shows them.
    ''' </summary>
    Private Sub handleptzareazoom(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal centerx As Integer, ByVal centery As Integer, ByVal zoomfactor As Double, ByVal nativewidth As Integer, ByVal nativeheight As Integer, ByVal userid As Integer, ByVal userinternalid As Long, ByVal relativewidth As Integer, ByVal relativeheight As Integer, ByVal ptzpriority As Integer)
        ' Only the sizes are bounded, to be above zero. The center and the zoom factor go to the
        ' driver unchecked.
        If nativewidth <= 0 OrElse nativeheight <= 0 OrElse relativewidth <= 0 OrElse relativeheight <= 0 Then Exit Sub
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        If Not getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then Exit Sub
        Dim manual As Boolean
        If Not commonptzhandlerex(ptzdeviceid, userinternalid, ptzpriority, 0, True, manual, False) Then Exit Sub
        ' Both the native size and the client's displayed size are passed, so the driver can map
        ' the clicked point between them.
        baseptzdrivers(ptzdeviceid - 1).AreaZoom(centerx, centery, zoomfactor, nativewidth, nativeheight, relativewidth, relativeheight)
        If manual Then logptzcore(userid, userinternalid, ptzdeviceid)
    End Sub

    ''' <summary>
    ''' Special camera functions: 1 auto tracking, 2 patrolling (value 0 off, else on).
    ''' </summary>
    Private Sub handleptzspecialfunction(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal functionid As Integer, ByVal value As Integer, ByVal userid As Integer, ByVal userinternalid As Long, ByVal ptzpriority As Integer)
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        If Not getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then Exit Sub
        Dim manual As Boolean
        ' The handler runs before functionid is examined. An unknown id still passes through
        ' commonptzhandlerex, then leaves without sending states or a log.
        If Not commonptzhandlerex(ptzdeviceid, userinternalid, ptzpriority, 0, True, manual, False) Then Exit Sub
        Select Case functionid
            ' A value of 0 switches the function off, and any other value switches it on.
            Case 1 : baseptzdrivers(ptzdeviceid - 1).AutoTracking(value <> 0)
            Case 2 : baseptzdrivers(ptzdeviceid - 1).Patrolling(value <> 0)
            Case Else : Exit Sub
        End Select
        sendpresetstates(-1, ptzdeviceid)
        sendlogitemtoadministrator(userid, userinternalid, "PTZSPECIAL", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(ptzdeviceid), Converter.ToString(functionid), Converter.ToString(value)}))
    End Sub

    ''' <summary>
    ''' Stores the camera's current position as a preset and keeps its name and type.
    ''' </summary>
    Private Sub handleptzconfigsetpreset(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal presetid As Integer, ByVal presettype As Integer, ByVal name As String, ByVal userid As Integer, ByVal userinternalid As Long)
        Dim result As String = "error"
        Dim context As BaseClientContext = Nothing
        Dim ptzdeviceid As Short
        ' This command carries no PTZ priority and skips commonptzhandlerex. Only the preset range
        ' and getptzcontext gate it.
        If presetid >= 1 AndAlso presetid <= PTZMAXTOURS AndAlso getptzcontext(deviceid, userinternalid, context, ptzdeviceid) Then
            ' The camera stores its position first. The data set row is written only after that.
            baseptzdrivers(ptzdeviceid - 1).SetPreset(presetid)

            ' Presets are keyed by the resolved device and the preset id, so a virtual camera's
            ' presets live under the device it names.
            Dim rows() As MainServerDataSet.PRESETSRow = serverdataset.PRESETS.Select("deviceid=" & Converter.ToString(ptzdeviceid) & " AND id=" & Converter.ToString(presetid))
            Dim row As MainServerDataSet.PRESETSRow
            If rows.Length = 0 Then
                ' A new row gets its keys here. It is added to the table only after name and type
                ' are also set.
                row = serverdataset.PRESETS.NewPRESETSRow()
                row.deviceid = ptzdeviceid
                row.id = presetid
            Else
                row = rows(0)
            End If
            ' A null name is stored as an empty string. The broadcast below sends this stored
            ' name.
            row.name = If(name, "")
            row.type = presettype
            If rows.Length = 0 Then serverdataset.PRESETS.AddPRESETSRow(row)
            ' The row is saved, then the PRESETS table is reloaded sorted by deviceid,id.
            saveserverrows(row)
            refreshserverdataset("PRESETS", "deviceid,id", "")

            ' Every client hears of the change under the resolved device id, before the requester
            ' gets its own result.
            clientcommander.SendCommandToAll(New String() {"ptzconfig", "setpreset", Converter.ToString(ptzdeviceid), Converter.ToString(presetid), Converter.ToString(presettype), row.name}, Nothing)
            sendlogitemtoadministrator(userid, userinternalid, "PTZSETPRESET", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(ptzdeviceid), Converter.ToString(presetid)}))
            result = "ok"
        End If
        ' The result echoes the device id the client sent, not the resolved one. It is "error"
        ' whenever the range or the context check failed.
        clientcommander.SendCommand(New String() {"ptzconfig", "setpresetresult", Converter.ToString(deviceid), Converter.ToString(presetid), result}, clientcontext, 0, False, 0, Nothing)
    End Sub

#End Region

#Region " PTZ tours "

    ''' <summary>
    ''' Tour text: level 0 random|resumetime|actions, the actions a level 1 list of level 2
    ''' triples presetid|speed|delay.
    ''' </summary>
    Private Function parsetouractions(ByVal actiontext As String) As List(Of Integer())
        Dim actions As New List(Of Integer())
        ' Null or empty text yields an empty list. An empty list makes writetouractions leave the
        ' tour with no actions.
        If String.IsNullOrEmpty(actiontext) Then Return actions
        For Each item As String In StringHelper.SafeSplit(1, actiontext)
            Dim parts() As String = StringHelper.SafeSplit(2, item)
            ' Items with fewer than three parts are skipped, and any parts after the third are
            ' ignored.
            If parts.Length < 3 Then Continue For
            ' One ok flag is handed to all three conversions and checked once after them, so a
            ' triple is dropped unless ok is still True.
            Dim ok As Boolean = True
            Dim presetid As Integer = Converter.ToInteger(parts(0), ok)
            Dim speed As Integer = Converter.ToInteger(parts(1), ok)
            Dim delay As Integer = Converter.ToInteger(parts(2), ok)
            ' Only the preset id is range checked. Speed and delay are kept as parsed, so a triple
            ' with preset 0 is dropped while a negative delay is kept.
            If Not ok OrElse presetid < 1 OrElse presetid > PTZMAXTOURS Then Continue For
            actions.Add(New Integer() {presetid, speed, delay})
        Next
        Return actions
    End Function

    ''' <summary>
    ''' Replaces the actions of a tour in the data set and the database.
    ''' </summary>
    Private Sub writetouractions(ByVal tourid As Integer, ByVal deviceid As Short, ByVal actions As List(Of Integer()))
        ' All existing actions of the tour are deleted from the database before the new ones are
        ' written. Writing fewer actions therefore never leaves old ones behind.
        runpreparedquery(serverdata, QUERYDEVICETOURACTIONSDELETE, "DELETE FROM TOURACTIONS WHERE tourid=?", tourid)
        ' The new rows go into a separate data set that holds only them, which is then saved as a
        ' whole.
        Dim saved As New MainServerDataSet
        For index As Integer = 0 To actions.Count - 1
            Dim actionrow As MainServerDataSet.TOURACTIONSRow = saved.TOURACTIONS.NewTOURACTIONSRow()
            actionrow.tourid = tourid
            ' Action ids are renumbered from 1 in list order. For example, three parsed triples
            ' become actions 1, 2 and 3.
            actionrow.actionid = index + 1
            actionrow.deviceid = deviceid
            actionrow.presetid = actions(index)(0)
            actionrow.speed = actions(index)(1)
            actionrow.delay = actions(index)(2)
            saved.TOURACTIONS.AddTOURACTIONSRow(actionrow)
        Next
        savedataset(saved)
        ' The shared TOURACTIONS table is reloaded after the save, so serverdataset matches the
        ' database.
        refreshserverdataset("TOURACTIONS", "tourid,actionid", "")
    End Sub

    ''' <summary>
    ''' Opens the regular tour of a device again after its tour rows changed.
    ''' </summary>
    Private Sub reattachtour(ByVal deviceid As Short)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Exit Sub
        ' The handler is removed before Close, so the closing tour no longer reaches
        ' touractionhandler. The slot is then cleared.
        If baseregulartours(deviceid - 1) IsNot Nothing Then
            RemoveHandler baseregulartours(deviceid - 1).Action, AddressOf touractionhandler
            baseregulartours(deviceid - 1).Close()
            baseregulartours(deviceid - 1) = Nothing
        End If
        ' Without a descriptor the device stays without a tour and no state is sent.
        If basedevicedescriptors(deviceid - 1) Is Nothing Then Exit Sub
        Dim devicerows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
        ' A tour is attached only when the device row names a tourid above 0. A device whose tour
        ' was removed therefore ends up with none.
        If devicerows.Length > 0 AndAlso devicerows(0).tourid > 0 Then attachtour(devicerows(0))
        ' Tour states are sent even when no tour was attached, so clients see the tour as gone.
        sendtourstates(-1, deviceid)
    End Sub

    Private Function istouradmin(ByVal clientcontext As Short) As Boolean
        ' Contexts are scanned for the one with the given client context number, and the first
        ' match decides. With no match the client is not an admin.
        For Each context As BaseClientContext In clientmainstore.Values
            If context.clientcontext = clientcontext Then Return context.IsAdminFor(ADMINSECTION.DEVICES)
        Next
        Return False
    End Function

    Private Sub handleptztouradd(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal tourtext As String)
        ' Level 0 splits the text into random, resume time and the action list. A null text splits
        ' like an empty one.
        Dim parts() As String = StringHelper.SafeSplit(0, If(tourtext, ""))
        Dim devicerows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
        ' The device must exist, the text must have at least three parts, and the client must be a
        ' devices admin. Otherwise only an error result is sent.
        If devicerows.Length = 0 OrElse parts.Length < 3 OrElse Not istouradmin(clientcontext) Then
            clientcommander.SendCommand(New String() {"ptztour", "addresult", Converter.ToString(deviceid), "error"}, clientcontext, 0, False, 0, Nothing)
            Exit Sub
        End If

        ' The new tour id comes from getnewmaxid over TOURS.id.
        Dim tourid As Integer = getnewmaxid("TOURS", "id", "")
        Dim saved As New MainServerDataSet
        Dim tourrow As MainServerDataSet.TOURSRow = saved.TOURS.NewTOURSRow()
        tourrow.id = tourid
        tourrow.deviceid = deviceid
        ' Random and resume time are converted with True as the second argument. Unlike the
        ' actions, the result here has no ok check.
        tourrow.random = Converter.ToInteger(parts(0), True)
        tourrow.resumetime = Converter.ToInteger(parts(1), True)
        saved.TOURS.AddTOURSRow(tourrow)
        savedataset(saved)
        refreshserverdataset("TOURS", "id", "")
        ' The tour row is saved and refreshed before its actions are written under the new id.
        writetouractions(tourid, deviceid, parsetouractions(parts(2)))

        ' The broadcast carries the tour text as received, not the filtered actions. The new tour
        ' is not attached to any device here.
        clientcommander.SendCommandToAll(New String() {"ptztour", "add", Converter.ToString(tourid), Converter.ToString(deviceid), tourtext}, Nothing)
        clientcommander.SendCommand(New String() {"ptztour", "addresult", Converter.ToString(deviceid), "ok", Converter.ToString(tourid)}, clientcontext, 0, False, 0, Nothing)
    End Sub

    Private Sub handleptztourremove(ByVal clientcontext As Short, ByVal tourid As Integer, ByVal deviceid As Short)
        ' The tour must exist under both the given id and the given device before an admin may
        ' remove it.
        If serverdataset.TOURS.Select("id=" & Converter.ToString(tourid) & " AND deviceid=" & Converter.ToString(deviceid)).Length = 0 OrElse Not istouradmin(clientcontext) Then
            clientcommander.SendCommand(New String() {"ptztour", "removeresult", Converter.ToString(tourid), "error"}, clientcontext, 0, False, 0, Nothing)
            Exit Sub
        End If

        ' Both the tour and its actions are deleted from the database before the data set is
        ' touched.
        runpreparedquery(serverdata, QUERYDEVICETOURDELETE, "DELETE FROM TOURS WHERE id=?", tourid)
        runpreparedquery(serverdata, QUERYDEVICETOURACTIONSDELETE, "DELETE FROM TOURACTIONS WHERE tourid=?", tourid)
        ' A device that ran this tour runs none now.
        Dim devicerows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("tourid=" & Converter.ToString(tourid))
        For Each devicerow As MainServerDataSet.DEVICESRow In devicerows
            ' Each device row that ran the tour is reset to 0 and saved one by one.
            devicerow.tourid = 0
            saveserverrows(devicerow)
        Next
        ' All three tables are reloaded before reattaching, so reattachtour reads a tourid of 0
        ' and closes the old tour without attaching a new one.
        refreshserverdataset("TOURS", "id", "")
        refreshserverdataset("TOURACTIONS", "tourid,actionid", "")
        refreshserverdataset("DEVICES", "id", "")
        For Each devicerow As MainServerDataSet.DEVICESRow In devicerows
            ' The rows selected before the reload are still used here, but only for their ids.
            reattachtour(CShort(devicerow.id))
        Next

        clientcommander.SendCommandToAll(New String() {"ptztour", "remove", Converter.ToString(tourid), Converter.ToString(deviceid)}, Nothing)
        clientcommander.SendCommand(New String() {"ptztour", "removeresult", Converter.ToString(tourid), "ok"}, clientcontext, 0, False, 0, Nothing)
    End Sub

    Private Sub handleptztourupdate(ByVal clientcontext As Short, ByVal tourid As Integer, ByVal deviceid As Short, ByVal actiontext As String, ByVal random As Integer, ByVal resumetime As Integer)
        ' The update also requires the tour to belong to the given device, just as removal does.
        Dim tourrows() As MainServerDataSet.TOURSRow = serverdataset.TOURS.Select("id=" & Converter.ToString(tourid) & " AND deviceid=" & Converter.ToString(deviceid))
        If tourrows.Length = 0 OrElse Not istouradmin(clientcontext) Then
            clientcommander.SendCommand(New String() {"ptztour", "updateresult", Converter.ToString(tourid), "error"}, clientcontext, 0, False, 0, Nothing)
            Exit Sub
        End If

        ' Random and resume time are taken as sent, with no range check.
        tourrows(0).random = random
        tourrows(0).resumetime = resumetime
        saveserverrows(tourrows(0))
        refreshserverdataset("TOURS", "id", "")
        ' Actions are replaced from the new text. Every device running this tour is then
        ' reattached, so its open tour picks up the new rows.
        writetouractions(tourid, deviceid, parsetouractions(actiontext))
        For Each devicerow As MainServerDataSet.DEVICESRow In serverdataset.DEVICES.Select("tourid=" & Converter.ToString(tourid))
            reattachtour(CShort(devicerow.id))
        Next

        ' The broadcast repeats the client's action text unchanged, including any triples the
        ' parser dropped.
        clientcommander.SendCommandToAll(New String() {"ptztour", "update", Converter.ToString(tourid), Converter.ToString(deviceid), actiontext, Converter.ToString(random), Converter.ToString(resumetime)}, Nothing)
        clientcommander.SendCommand(New String() {"ptztour", "updateresult", Converter.ToString(tourid), "ok"}, clientcontext, 0, False, 0, Nothing)
    End Sub

#End Region

#Region " outputs, discovery, mobile cameras "

    ''' <summary>
    ''' Switches an output of the device: pulse -1 off, 0 on, else on for pulse seconds.
    ''' </summary>
    Private Sub handleoutputpulse(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal output As Integer, ByVal pulse As Integer)
        Dim result As String = "error"
        ' Outputs 1..8 and pulse -1..300 are accepted. The user needs the output right, and the
        ' device needs either a file parser in its first slot or an I/O parser.
        If deviceid >= 1 AndAlso deviceid <= MAXDEVICES AndAlso output >= 1 AndAlso output <= 8 AndAlso pulse >= -1 AndAlso pulse <= 300 AndAlso
           context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Output, Nothing) AndAlso
           (basefileparsers(deviceid - 1, 0) IsNot Nothing OrElse baseioparsers(deviceid - 1) IsNot Nothing) Then

            Dim devicerows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
            ' A devicetypeid of 0 or less skips the device type's output count. Otherwise the
            ' output must not exceed it, so output 5 is refused on a type with 4 outputs.
            If devicerows.Length > 0 AndAlso (devicerows(0).devicetypeid <= 0 OrElse output <= getdevicetype(devicerows(0)).outputs) Then
                ' The file parser takes precedence. It gets the zero-based output (output 3
                ' becomes 2) and ignores pulse altogether.
                If basefileparsers(deviceid - 1, 0) IsNot Nothing Then
                    basefileparsers(deviceid - 1, 0).Control(output - 1)
                Else
                    Select Case pulse
                        ' Off and steady on both pass Integer.MaxValue as the time.
                        Case -1 : baseioparsers(deviceid - 1).Deactivate(output, Integer.MaxValue)
                        Case 0 : baseioparsers(deviceid - 1).Activate(output, Integer.MaxValue)
                        ' A pulse is given in seconds and sent in milliseconds. For example, pulse
                        ' 5 becomes 5000, and the largest pulse, 300, becomes 300000.
                        Case Else : baseioparsers(deviceid - 1).Activate(output, pulse * 1000)
                    End Select
                End If
                sendlogitemtoadministrator(context.userid, context.userinternalid, "OUTPUT", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid), Converter.ToString(output), Converter.ToString(pulse)}))
                result = "ok"
            End If
        End If
        ' The reply goes to the context's own client context number. It carries "error" when any
        ' check failed.
        clientcommander.SendCommand(New String() {"output", "pulseresult", Converter.ToString(deviceid), Converter.ToString(output), result}, context.clientcontext, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Sends the devices the ONVIF, UPnP and DNS-SD searchers have found: uuid, name and addresses of each,
    ''' a level 1 list of level 2 items
    ''' (addresses joined by commas).
    ''' </summary>
    Private Sub handlediscoverygetall(ByVal clientcontext As Short)
        Dim entries As New Dictionary(Of String, CommonSearchEntry)
        ' The three searchers are read in order. A missing searcher, or one that returns Nothing,
        ' is skipped.
        For Each found As Dictionary(Of String, CommonSearchEntry) In {If(searcher1 IsNot Nothing, searcher1.GetSearchDictionary(), Nothing), If(searcher2 IsNot Nothing, searcher2.GetSearchDictionary(), Nothing), If(searcher3 IsNot Nothing, searcher3.GetSearchDictionary(), Nothing)}
            If found Is Nothing Then Continue For
            For Each pair As KeyValuePair(Of String, CommonSearchEntry) In found
                ' On a duplicate key the first searcher's entry wins, and later ones are dropped.
                If Not entries.ContainsKey(pair.Key) Then entries.Add(pair.Key, pair.Value)
            Next
        Next

        Dim items As New List(Of String)
        For Each entry As CommonSearchEntry In entries.Values
            ' A null address list becomes an empty string, and null uuid or name become empty
            ' fields.
            Dim addresses As String = If(entry.addresslist Is Nothing, "", String.Join(",", entry.addresslist))
            items.Add(StringHelper.SafeJoin(2, {If(entry.uuid, ""), If(entry.name, ""), addresses}))
        Next
        ' The item count is sent beside the level 1 list, so an empty result still sends "0".
        clientcommander.SendCommand(New String() {"discovery", "getall", Converter.ToString(items.Count), StringHelper.SafeJoin(1, items.ToArray())}, clientcontext, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' A mobile client that streams its own camera asks which device of this server stands for it
    ''' (the device whose address is the camera's uuid).
    ''' </summary>
    Private Function getmobiledeviceid(ByVal uuid As String) As Short
        ' 0 means no device. It is also returned for a null or empty uuid.
        If String.IsNullOrEmpty(uuid) Then Return 0
        For Each devicerow As MainServerDataSet.DEVICESRow In serverdataset.DEVICES.Select()
            ' The address is compared with the uuid ignoring case, and the first matching row
            ' wins.
            If String.Equals(devicerow.address, uuid, StringComparison.OrdinalIgnoreCase) Then Return CShort(devicerow.id)
        Next
        Return 0
    End Function

    Private Sub handlecameraprepare(ByVal clientcontext As Short, ByVal uuid As String)
        Dim deviceid As Short = getmobiledeviceid(uuid)
        ' The uuid is echoed back. On failure the device id is 0 and the result is "error".
        clientcommander.SendCommand(New String() {"camera", "prepareresult", uuid, Converter.ToString(deviceid), If(deviceid > 0, "ok", "error")}, clientcontext, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Binds the device to the client's connection while the client streams; another client's
    ''' binding is refused.
    ''' </summary>
    Private Sub handlecameraopen(ByVal clientcontext As Short, ByVal uuid As String, ByVal deviceid As Short, ByVal connectionid As Long, ByVal parameters As String)
        Dim result As String = "error"
        Dim owner As Short
        ' The device id must still be the one the uuid maps to, so a client cannot open any other
        ' device this way.
        If deviceid > 0 AndAlso getmobiledeviceid(uuid) = deviceid Then
            ' mobilecameramap is locked for both the check and the write, and handlecameraclose
            ' uses the same lock.
            SyncLock mobilecameramap
                ' A free device or one already bound to this same client succeeds, so reopening by
                ' the owner is allowed.
                If Not mobilecameramap.TryGetValue(deviceid, owner) OrElse owner = clientcontext Then
                    mobilecameramap(deviceid) = clientcontext
                    result = "ok"
                End If
            End SyncLock
        End If
        ' The connection id and parameters are echoed unchanged, with null parameters sent as
        ' empty.
        clientcommander.SendCommand(New String() {"camera", "openresult", uuid, Converter.ToString(deviceid), Converter.ToString(connectionid), result, If(parameters, "")}, clientcontext, 0, False, 0, Nothing)
    End Sub

    Private Sub handlecameraclose(ByVal clientcontext As Short, ByVal uuid As String, ByVal deviceid As Short)
        Dim result As String = "error"
        Dim owner As Short
        SyncLock mobilecameramap
            ' Only the bound client may release the device, and the uuid is not checked here. Any
            ' other caller, or an unbound device, gets "error".
            If mobilecameramap.TryGetValue(deviceid, owner) AndAlso owner = clientcontext Then
                mobilecameramap.Remove(deviceid)
                result = "ok"
            End If
        End SyncLock
        clientcommander.SendCommand(New String() {"camera", "closeresult", uuid, Converter.ToString(deviceid), result}, clientcontext, 0, False, 0, Nothing)
    End Sub

#End Region

End Class
