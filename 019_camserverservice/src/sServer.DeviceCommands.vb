Imports System.Threading
Imports belnotec
Imports solrenor
Imports priraren

''' <summary>
''' Client commands that detect, add and change devices, their event sources, dynamic events and
''' manual recordings, and the administrator's custom event sources. A change is written to the
''' server database (savedataset, or a prepared statement with parameters), the server data set
''' is reloaded, the device is attached again where its parsers depend on the change, every
''' client is told, the asking client gets a result and the administrator a log line and the new
''' configuration.
''' </summary>
Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    Private Const QUERYDEVICETOURDELETE As Integer = 9401
    Private Const QUERYDEVICETOURACTIONSDELETE As Integer = 9402
    ''' <summary>
    ''' Each statement run in this file through runpreparedquery is passed with its own id constant
    ''' from this list and its SQL text.
    ''' </summary>
    Private Const QUERYDEVICESYMBOLICDELETE As Integer = 9403
    Private Const QUERYDEVICEOBJECTDATADELETE As Integer = 9404
    Private Const QUERYDEVICECERTSET As Integer = 9405
    Private Const QUERYDEVICECERTDELETE As Integer = 9406
    Private Const QUERYDEVICEDYNAMICEVENTDELETE As Integer = 9407
    Private Const QUERYDEVICEDYNAMICPROFILEDELETE As Integer = 9409

#Region " helpers "

    ''' <summary>
    ''' Writes the given rows of the server data set to the database (insert or replace).
    ''' </summary>
    Private Sub saveserverrows(ByVal ParamArray rows() As DataRow)
        ' A fresh data set holds only the rows to write, so savedataset sees just these rows and
        ' not the whole server data set.
        Dim saved As New MainServerDataSet
        ' Turned off so ImportRow can add rows of unrelated tables, or a child row without its
        ' parent, without the typed set checking keys and relations against the few rows it holds.
        saved.EnforceConstraints = False
        For Each row As DataRow In rows
            ' Nothing entries are skipped, so a caller can pass an optional row without checking
            ' it first.
            If row Is Nothing Then Continue For
            ' The target table is found by the source table's name, so every row must come from a
            ' table that MainServerDataSet also has. ImportRow copies the values and the row
            ' state.
            saved.Tables(row.Table.TableName).ImportRow(row)
        Next
        savedataset(saved)
    End Sub

    ''' <summary>
    ''' The connected client of a command connection.
    ''' </summary>
    Private Function getcommandcontext(ByVal clientcontext As Short) As BaseClientContext
        ' A linear search over every connected client; the first context whose clientcontext
        ' matches wins. Nothing when that connection has gone, and callers then log with user ids
        ' 0.
        For Each context As BaseClientContext In clientmainstore.Values
            If context.clientcontext = clientcontext Then Return context
        Next
        Return Nothing
    End Function

    Private Function getdevicerow(ByVal deviceid As Integer) As MainServerDataSet.DEVICESRow
        ' Ids outside 1 to MAXDEVICES give Nothing without running a query, so callers may pass
        ' any number, including 0 or negative ids.
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return Nothing
        ' The lookup runs as a DataTable filter expression on the in-memory server data set, not
        ' on the database.
        Dim rows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
        Return If(rows.Length > 0, rows(0), Nothing)
    End Function

    ''' <summary>
    ''' Device ids from a level 1 list; ids of devices this server does not hold are left out.
    ''' </summary>
    Private Function getdeviceidlist(ByVal deviceids As String) As List(Of Short)
        Dim result As New List(Of Short)
        ' A Nothing list is split as an empty string.
        For Each item As String In StringHelper.SafeSplit(1, If(deviceids, ""))
            Dim ok As Boolean = True
            ' ok reports whether the item parsed as a Short; items that fail are dropped.
            Dim deviceid As Short = Converter.ToShort(item, ok)
            ' Only devices this server holds are kept, and repeats are dropped in first-seen
            ' order: a list with 3, 3 and 7, where both devices exist, gives {3, 7}.
            If ok AndAlso getdevicerow(deviceid) IsNot Nothing AndAlso Not result.Contains(deviceid) Then result.Add(deviceid)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Stops what runs for the device and attaches it again from the server data set.
    ''' </summary>
    Private Sub reattachdevice(ByVal deviceid As Short)
        ' basedevicedescriptors is indexed by deviceid - 1, so ids outside the range must stop
        ' here.
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Exit Sub
        ' Parsers are detached only when the device has a descriptor, that is when it is attached
        ' now.
        If basedevicedescriptors(deviceid - 1) IsNot Nothing Then detachdeviceparsers(deviceid)
        ' attachbasedevices reads the server data set, so every caller reloads the changed tables
        ' with refreshserverdata set before it calls this method, or the device would attach with
        ' its old settings.
        attachbasedevices(True)
        ' The recorder, tour and preset states go out again because the attach above can change
        ' them.
        sendrecorderstates(-1)
        sendtourstates(-1, deviceid)
        sendpresetstates(-1, deviceid)
    End Sub

    ''' <summary>
    ''' The common end of a device change: every client is told, the asking client gets the result,
    ''' the administrator a log line and the configuration.
    ''' </summary>
    Private Sub senddeviceupdate(ByVal clientcontext As Short, ByVal what As String, ByVal deviceid As Integer, ByVal ok As Boolean, ByVal ParamArray values() As String)
        ' Only a change that succeeded reaches other clients, the administrator log and the
        ' uploaded configuration; a refused change only answers the asking client.
        If ok Then
            ' Message layout: "device", "update", the kind of change, the device id (0 for changes
            ' to a device list), then the values the caller passes.
            Dim command As New List(Of String) From {"device", "update", what, Converter.ToString(deviceid)}
            command.AddRange(values)
            clientcommander.SendCommandToAll(command.ToArray(), Nothing)
            Dim context As BaseClientContext = getcommandcontext(clientcontext)
            ' Without a connected client the log line carries user id 0 and internal id 0.
            sendlogitemtoadministrator(If(context Is Nothing, 0, context.userid), If(context Is Nothing, 0L, context.userinternalid), "DEVICEUPDATE", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid), what}))
            uploadconfiguration()
        End If
        ' The asking client gets an updateresult in every case, with "ok" or "error", after the
        ' broadcast, so the broadcast reaches it first.
        clientcommander.SendCommand(New String() {"device", "updateresult", what, Converter.ToString(deviceid), If(ok, "ok", "error")}, clientcontext, 0, False, 0, Nothing)
    End Sub

#End Region

#Region " detect and add "

    ''' <summary>
    ''' Starts the detection of a device at address; the result goes to the asking client and is
    ''' kept (detectorparams) for the device add that follows.
    ''' </summary>
    Private Sub handledevicedetect(ByVal clientcontext As Short, ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal prioritizeonvif As Boolean, ByVal createuser As Boolean, ByVal usehttps As Boolean)
        ' The detector checks a device's TLS certificate through
        ' devicecertificatevalidationcallback.
        Dim detector As New HTTPDetector(AddressOf devicecertificatevalidationcallback)
        AddHandler detector.DeviceDetected, AddressOf devicedetectedhandler
        ' Interlocked gives each detection its own id even when two clients start detections at
        ' once; the detection results carry a dynamicid, and handledeviceadd and
        ' handledeviceupdateconfiguration use stored results only when that dynamicid matches the
        ' one the client sends.
        Dim id As Long = Interlocked.Increment(detectordynamicid)
        ' Returns at once; the result comes back later through DeviceDetected to
        ' devicedetectedhandler, with the asking client's connection.
        detector.StartDetectDevice(id, clientcontext, address, username, password, timeout, administratordataset.DEVICETYPES, prioritizeonvif, createuser, usehttps)
    End Sub

    Private Sub devicedetectedhandler(ByVal sender As HTTPDetector, ByVal clientcontext As Short, ByVal params As AsyncDetectorParams)
        ' Each detection has its own detector, so the handler is unhooked and the detector closed
        ' after its one result.
        RemoveHandler sender.DeviceDetected, AddressOf devicedetectedhandler
        sender.Close()
        ' When the central lock cannot be taken the result is dropped: detectorparams stays as it
        ' was and the client gets no detectresult.
        If Not centrallock() Then Exit Sub
        Try
            ' detectorparams holds only the latest detection; a later detection by any client
            ' replaces it, which is why later commands compare its dynamicid before using it.
            detectorparams = params
            Dim profiles As New List(Of String)
            If params.outdynamicprofiles IsNot Nothing Then
                For Each profile As AsyncDynamicProfile In params.outdynamicprofiles
                    If profile Is Nothing Then Continue For
                    ' Each profile becomes a level 2 list of id, token and name, with Nothing as
                    ' empty text; the profiles then go out as one level 1 list, the last field of
                    ' the reply.
                    profiles.Add(StringHelper.SafeJoin(2, {Converter.ToString(profile.id), If(profile.token, ""), If(profile.name, "")}))
                Next
            End If
            ' Field order of the reply: result, dynamic id, address, native type, name, brand,
            ' ONVIF, RTSP, inputs, outputs, virtual ports, video format, resolution, profiles.
            clientcommander.SendCommand(New String() {"device", "detectresult", Converter.ToString(params.basicresult), Converter.ToString(params.dynamicid),
                                                      params.detectaddress, Converter.ToString(params.outnativetypeid), If(params.propname, ""),
                                                      Converter.ToString(params.propbrandid), Converter.ToString(params.basicisonvif), Converter.ToString(params.basicisrtsp),
                                                      Converter.ToString(params.propinputs), Converter.ToString(params.propoutputs), Converter.ToString(params.propvirtualports),
                                                      params.propvideoformat, params.propvideoresolution, StringHelper.SafeJoin(1, profiles.ToArray())}, clientcontext, 0, False, 0, Nothing)
        Finally
            ' Unlocked in Finally so an exception while building the reply does not leave the
            ' central lock held.
            centralunlock()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a device. With the id of the last detection (dynamicid) the detected ONVIF services,
    ''' profiles and video format are stored with it and a type 999999 device reads its type from
    ''' them. Ids already in use give the next free id.
    ''' </summary>
    Private Sub handledeviceadd(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal name As String, ByVal devicetypeid As Integer, ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal dynamicid As Long, ByVal usessl As Integer, ByVal params As AsyncDetectorParams)
        ' An id below 1 or already in use is replaced by getfreedeviceid, searching from the asked
        ' id: 0 searches from 1, a taken 5 searches from 5.
        If deviceid < 1 OrElse getdevicerow(deviceid) IsNot Nothing Then deviceid = getfreedeviceid(Math.Max(CShort(1), deviceid))
        ' Refused when the resulting id is above 999 or when the licensed number GetLicensedNumber
        ' returns has reached serverdevices; nothing is written then.
        If deviceid > 999 OrElse belnotec.CommonShared.GetLicensedNumber(serverdataset, 3, False) >= serverdevices Then
            clientcommander.SendCommand(New String() {"device", "addresult", "error", "0"}, context.clientcontext, 0, False, 0, Nothing)
            Exit Sub
        End If
        ' Results of another detection are dropped, so a device never stores services or profiles
        ' detected at a different address.
        If params IsNot Nothing AndAlso params.dynamicid <> dynamicid Then params = Nothing

        ' All new rows are built in a fresh set and written by one savedataset call below.
        Dim saved As New MainServerDataSet
        Dim devicerow As MainServerDataSet.DEVICESRow = saved.DEVICES.NewDEVICESRow()
        devicerow.id = deviceid
        devicerow.name = If(name, "")
        devicerow.address = If(address, "")
        devicerow.port = port
        devicerow.username = If(username, "")
        devicerow.password = If(password, "")
        devicerow.usessl = usessl
        devicerow.devicetypeid = devicetypeid
        ' The remaining settings start at 0 or empty; the client changes them later through
        ' handledeviceupdateconfiguration.
        devicerow.ptz = 0
        devicerow.audiomode = 0
        devicerow.audiodeviceid = 0
        devicerow.detailoffset = 0
        devicerow.recordoffset = 0
        devicerow.dewarptype = 0
        devicerow.encrypt = 0
        devicerow.iomodel = 0
        devicerow.persistent = 0
        devicerow.recordingruleid = 0
        devicerow.siaaccount = ""
        devicerow.siadevice = 0
        devicerow.syncedge = 0
        devicerow.tourid = 0

        Dim streamrow As MainServerDataSet.STREAMSRow = saved.STREAMS.NewSTREAMSRow()
        ' Every column gets "" or a 0 converted to the column's type, so no column of the new
        ' stream row is left DBNull before the named columns are set.
        For Each column As DataColumn In saved.STREAMS.Columns
            streamrow(column) = If(column.DataType Is GetType(String), CObj(""), Convert.ChangeType(0, column.DataType))
        Next
        streamrow.deviceid = deviceid
        streamrow.streamid = 1
        ' Both frame rates start from the system defaults in atssystem; framerate takes the
        ' primary one.
        streamrow.framerate = atssystem.primaryframerate
        streamrow.primaryframerate = atssystem.primaryframerate
        streamrow.secondaryframerate = atssystem.secondaryframerate

        ' Every device holds one SECONDSTREAM row; STREAMS.secondstream (0) switches it off.
        Dim secondstreamrow As MainServerDataSet.SECONDSTREAMRow = saved.SECONDSTREAM.NewSECONDSTREAMRow()
        For Each column As DataColumn In saved.SECONDSTREAM.Columns
            ' Filled the same way as the stream row; only deviceid is set after it.
            secondstreamrow(column) = If(column.DataType Is GetType(String), CObj(""), Convert.ChangeType(0, column.DataType))
        Next
        secondstreamrow.deviceid = deviceid

        If params IsNot Nothing Then
            ' An ONVIF device added without a type (0 or below) takes type 999999, whose settings
            ' come from the DYNAMICTYPES row written below.
            If params.basicisonvif AndAlso devicetypeid <= 0 Then devicerow.devicetypeid = 999999
            ' PTZ is switched on when the detection reported PTZ.
            If params.propautptz > 0 Then devicerow.ptz = 1

            ' The ONVIF service addresses are kept under the device id, one row per device.
            Dim addressrow As MainServerDataSet.DYNAMICADDRESSRow = saved.DYNAMICADDRESS.NewDYNAMICADDRESSRow()
            addressrow.id = deviceid
            addressrow.deviceservice = params.outdynamicdeviceaddress
            addressrow.eventservice = params.outdynamiceventaddress
            addressrow.imagingservice = params.outdynamicimagingservice
            addressrow.mediaservice = params.outdynamicmediaaddress
            addressrow.media2service = params.outdynamicmedia2address
            addressrow.ptzservice = params.outdynamicptzaddress
            saved.DYNAMICADDRESS.AddDYNAMICADDRESSRow(addressrow)

            ' The type the ONVIF detection read from the device, under the device id.
            If devicerow.devicetypeid = 999999 AndAlso params.outdynamictype IsNot Nothing Then
                Dim typerow As MainServerDataSet.DYNAMICTYPESRow = saved.DYNAMICTYPES.NewDYNAMICTYPESRow()
                typerow.id = deviceid
                ' Copies by reflection every public instance field of MainDeviceType whose name
                ' matches a DYNAMICTYPES column; fields without a column are skipped and Nothing
                ' values become DBNull.
                For Each field As Reflection.FieldInfo In GetType(MainDeviceType).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                    If saved.DYNAMICTYPES.Columns.Contains(field.Name) Then typerow(field.Name) = If(field.GetValue(params.outdynamictype), DBNull.Value)
                Next
                ' The detected type can also switch PTZ on, even when the basic detection did not
                ' report it.
                If params.outdynamictype.autptz > 0 Then devicerow.ptz = 1
                saved.DYNAMICTYPES.AddDYNAMICTYPESRow(typerow)
            End If

            ' One DYNAMICPROFILE row per detected profile, none removed; Nothing entries are
            ' skipped.
            If params.outdynamicprofiles IsNot Nothing Then
                For Each profile As AsyncDynamicProfile In params.outdynamicprofiles
                    If profile Is Nothing Then Continue For
                    Dim profilerow As MainServerDataSet.DYNAMICPROFILERow = saved.DYNAMICPROFILE.NewDYNAMICPROFILERow()
                    profilerow.deviceid = deviceid
                    profilerow.profileid = profile.id
                    profilerow.token = If(profile.token, "")
                    profilerow.name = If(profile.name, "")
                    profilerow.removed = 0
                    saved.DYNAMICPROFILE.AddDYNAMICPROFILERow(profilerow)
                Next
                ' The primary stream uses the token of the first detected profile; with no
                ' profiles it keeps the empty token set above.
                If params.outdynamicprofiles.Length > 0 AndAlso params.outdynamicprofiles(0) IsNot Nothing Then streamrow.token = If(params.outdynamicprofiles(0).token, "")
            End If

            ' DEVICEPROP keeps the detected video format, empty when none was reported.
            Dim proprow As MainServerDataSet.DEVICEPROPRow = saved.DEVICEPROP.NewDEVICEPROPRow()
            proprow.id = deviceid
            proprow.videoformat = If(params.propvideoformat, "")
            saved.DEVICEPROP.AddDEVICEPROPRow(proprow)
        End If

        ' The device, stream and second stream rows are added last, after the detection may have
        ' changed devicetypeid, ptz and the stream token.
        saved.DEVICES.AddDEVICESRow(devicerow)
        saved.STREAMS.AddSTREAMSRow(streamrow)
        saved.SECONDSTREAM.AddSECONDSTREAMRow(secondstreamrow)
        ' One write for every table filled above.
        savedataset(saved)

        ' The device tables are reloaded before attachbasedevices, which reads them to attach the
        ' new device.
        refreshdevicetables()

        attachbasedevices(True)
        ' Every user's security is recomputed, so permissions cover the new device.
        updateusercontextsecurity(0L)
        sendrecorderstates(-1)

        ' Every client gets the new rows as XML from the saved set.
        clientcommander.SendCommandToAll(New String() {"device", "add", saved.GetXml()}, Nothing)
        clientcommander.SendCommand(New String() {"device", "addresult", "ok", Converter.ToString(deviceid)}, context.clientcontext, 0, False, 0, Nothing)
        ' The log line holds the server id and the id the device got, which can differ from the
        ' asked one.
        sendlogitemtoadministrator(context.userid, context.userinternalid, "DEVICEADD", StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(deviceid)))
        uploadconfiguration()
    End Sub

    ''' <summary>
    ''' Adds the next port of a multi-port encoder as a device of its own: same address, type and
    ''' credentials, its stream marked virtual with the next stream index.
    ''' </summary>
    Private Sub handledevicevirtualport(ByVal clientcontext As Short, ByVal deviceid As Short)
        Dim sourcerow As MainServerDataSet.DEVICESRow = getdevicerow(deviceid)
        ' Sorted by streamid, so index 0 is the source device's primary stream.
        Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid), "streamid")
        ' The new id is taken before the checks; an id above 999 makes the request fail below.
        Dim newid As Short = getfreedeviceid(1)
        Dim ports As Integer = 0
        If sourcerow IsNot Nothing Then
            Dim devicetype As MainDeviceType = getdevicetype(sourcerow)
            ' The port count is the larger of the type's ports and virtual ports; an unknown
            ' source device keeps 0, and the request fails below.
            ports = Math.Max(devicetype.ports, devicetype.virtualports)
        End If

        ' The ports in use: every device on the same address, port and type.
        Dim used As New List(Of Integer)
        If sourcerow IsNot Nothing Then
            For Each row As MainServerDataSet.DEVICESRow In serverdataset.DEVICES.Select()
                ' Devices on the same address, port and type count as ports of one encoder, the
                ' source device included.
                If row.address <> sourcerow.address OrElse row.port <> sourcerow.port OrElse row.devicetypeid <> sourcerow.devicetypeid Then Continue For
                For Each stream As MainServerDataSet.STREAMSRow In serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(row.id))
                    used.Add(stream.streamindex)
                Next
            Next
        End If
        ' The lowest stream index not in use: with indexes 0, 1 and 3 in use the new device gets
        ' 2.
        Dim streamindex As Integer = 0
        While used.Contains(streamindex)
            streamindex += 1
        End While

        ' Refused when the source device or its stream is unknown, no id up to 999 is free, every
        ' port is in use (4 ports with indexes 0 to 3 taken gives 4, not below 4) or the licensed
        ' number is reached.
        If sourcerow Is Nothing OrElse streamrows.Length = 0 OrElse newid > 999 OrElse streamindex >= ports OrElse belnotec.CommonShared.GetLicensedNumber(serverdataset, 3, False) >= serverdevices Then
            clientcommander.SendCommand(New String() {"device", "virtualportresult", Converter.ToString(deviceid), "error", "0"}, clientcontext, 0, False, 0, Nothing)
            Exit Sub
        End If

        Dim saved As New MainServerDataSet
        saved.EnforceConstraints = False
        ' The new device starts as a copy of the source row, so address, port, type, credentials
        ' and other settings are the source device's.
        saved.DEVICES.ImportRow(sourcerow)
        ' Index 0 is the only row imported into the fresh set.
        saved.DEVICES(0).id = newid
        ' The name gets the port number from 1: source "Encoder" with stream index 2 gives
        ' "Encoder 3".
        saved.DEVICES(0).name = sourcerow.name & " " & Converter.ToString(streamindex + 1)
        ' The tour and audio device are not shared with the new device.
        saved.DEVICES(0).tourid = 0
        saved.DEVICES(0).audiodeviceid = 0
        ' Only the primary stream is copied; it is marked virtual and gets the free stream index.
        saved.STREAMS.ImportRow(streamrows(0))
        saved.STREAMS(0).deviceid = newid
        saved.STREAMS(0).virtual = 1
        saved.STREAMS(0).streamindex = streamindex
        ' The dynamic rows of the source device are copied under the new id; Count - 1 is the row
        ' just imported.
        For Each addressrow As MainServerDataSet.DYNAMICADDRESSRow In serverdataset.DYNAMICADDRESS.Select("id=" & Converter.ToString(deviceid))
            saved.DYNAMICADDRESS.ImportRow(addressrow)
            saved.DYNAMICADDRESS(saved.DYNAMICADDRESS.Count - 1).id = newid
        Next
        For Each typerow As MainServerDataSet.DYNAMICTYPESRow In serverdataset.DYNAMICTYPES.Select("id=" & Converter.ToString(deviceid))
            saved.DYNAMICTYPES.ImportRow(typerow)
            saved.DYNAMICTYPES(saved.DYNAMICTYPES.Count - 1).id = newid
        Next
        For Each secondrow As MainServerDataSet.SECONDSTREAMRow In serverdataset.SECONDSTREAM.Select("deviceid=" & Converter.ToString(deviceid))
            saved.SECONDSTREAM.ImportRow(secondrow)
            saved.SECONDSTREAM(saved.SECONDSTREAM.Count - 1).deviceid = newid
        Next
        ' One write for all copied rows.
        savedataset(saved)

        ' Same order as in handledeviceadd: reload, attach, recompute security, recorder states.
        refreshdevicetables()
        attachbasedevices(True)
        updateusercontextsecurity(0L)
        sendrecorderstates(-1)

        clientcommander.SendCommandToAll(New String() {"device", "add", saved.GetXml()}, Nothing)
        clientcommander.SendCommand(New String() {"device", "virtualportresult", Converter.ToString(deviceid), "ok", Converter.ToString(newid)}, clientcontext, 0, False, 0, Nothing)
        ' The context is looked up only for the log line; without a connected client the line
        ' carries user ids 0.
        Dim context As BaseClientContext = getcommandcontext(clientcontext)
        sendlogitemtoadministrator(If(context Is Nothing, 0, context.userid), If(context Is Nothing, 0L, context.userinternalid), "DEVICEADD", StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(newid)))
        uploadconfiguration()
    End Sub

#End Region

#Region " device updates "

    ''' <summary>
    ''' Names of the device's inputs, outputs and sources: names and groups are level 1 lists in the
    ''' same order, the position being the name id (from 1).
    ''' </summary>
    Private Sub handledeviceupdatesymbolicnames(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal names As String, ByVal groups As String)
        ' An unknown device gets the error result and nothing is deleted.
        If getdevicerow(deviceid) Is Nothing Then senddeviceupdate(clientcontext, "symbolicnames", deviceid, False) : Exit Sub
        Dim namelist() As String = StringHelper.SafeSplit(1, If(names, ""))
        Dim grouplist() As String = StringHelper.SafeSplit(1, If(groups, ""))
        ' The stored names of the device are deleted first, so the sent lists replace them as a
        ' whole.
        runpreparedquery(serverdata, QUERYDEVICESYMBOLICDELETE, "DELETE FROM SYMBOLICNAMES WHERE deviceid=?", CInt(deviceid))
        ' Ids run on from the number getnewmaxid returns: starting at 40, three names get ids 40,
        ' 41 and 42 and name ids 1, 2 and 3.
        Dim nextid As Integer = getnewmaxid("SYMBOLICNAMES", "id", "")
        Dim saved As New MainServerDataSet
        For index As Integer = 0 To namelist.Length - 1
            Dim row As MainServerDataSet.SYMBOLICNAMESRow = saved.SYMBOLICNAMES.NewSYMBOLICNAMESRow()
            row.id = nextid + index
            row.deviceid = deviceid
            row.nameid = index + 1
            row.name = namelist(index)
            ' A name without a group at its position gets an empty group; groups beyond the last
            ' name are ignored.
            row.group = If(index < grouplist.Length, grouplist(index), "")
            saved.SYMBOLICNAMES.AddSYMBOLICNAMESRow(row)
        Next
        savedataset(saved)
        ' The whole SYMBOLICNAMES table is reloaded, so the rows deleted above leave the server
        ' data set too.
        refreshserverdataset("SYMBOLICNAMES", "id", "")
        senddeviceupdate(clientcontext, "symbolicnames", deviceid, True, names, groups)
    End Sub

    ''' <summary>
    ''' The primary stream of the device (STREAMS columns in their order, neural settings left
    ''' as they are) and its video format.
    ''' </summary>
    Private Sub handledeviceupdatevideostream(ByVal clientcontext As Short, ByVal deviceid As Integer, ByVal videoformat As String, ByVal mediatypeid As Integer, ByVal resolutionid As Integer, ByVal framerate As Integer, ByVal primaryframerate As Integer, ByVal secondaryframerate As Integer, ByVal compression As Integer, ByVal profile As String, ByVal bitrate As Integer, ByVal maxbitrate As Integer, ByVal bitratepriority As Integer, ByVal rotation As Integer, ByVal custom As Integer, ByVal virtualstream As Integer, ByVal token As String, ByVal buffer As Integer, ByVal noaspect As Integer, ByVal ignoregpu As Integer, ByVal secondstream As Integer, ByVal streamindex As Integer)
        ' Sorted by streamid, so index 0 is the primary stream, the only one this command changes.
        Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid), "streamid")
        If getdevicerow(deviceid) Is Nothing OrElse streamrows.Length = 0 Then senddeviceupdate(clientcontext, "videostream", deviceid, False) : Exit Sub
        ' The row is changed in place in the server data set and then written by saveserverrows.
        Dim row As MainServerDataSet.STREAMSRow = streamrows(0)
        row.mediatypeid = mediatypeid
        row.resolutionid = resolutionid
        row.framerate = framerate
        row.primaryframerate = primaryframerate
        row.secondaryframerate = secondaryframerate
        row.compression = compression
        row.profile = If(profile, "")
        row.bitrate = bitrate
        row.maxbitrate = maxbitrate
        row.bitratepriority = bitratepriority
        row.rotation = rotation
        ' custom and virtual take Short values in the row.
        row.custom = CShort(custom)
        row.virtual = CShort(virtualstream)
        row.token = If(token, "")
        row.buffer = buffer
        row.noaspect = noaspect
        row.ignoregpu = ignoregpu
        row.secondstream = secondstream
        row.streamindex = streamindex

        ' The DEVICEPROP row is created when the device has none, so the video format can always
        ' be kept.
        Dim proprows() As MainServerDataSet.DEVICEPROPRow = serverdataset.DEVICEPROP.Select("id=" & Converter.ToString(deviceid))
        Dim proprow As MainServerDataSet.DEVICEPROPRow
        If proprows.Length > 0 Then
            proprow = proprows(0)
        Else
            proprow = serverdataset.DEVICEPROP.NewDEVICEPROPRow()
            proprow.id = deviceid
        End If
        proprow.videoformat = If(videoformat, "")
        If proprows.Length = 0 Then serverdataset.DEVICEPROP.AddDEVICEPROPRow(proprow)

        ' Stream and property rows are written together in one savedataset call.
        saveserverrows(row, proprow)
        refreshserverdataset("STREAMS", "deviceid,streamid", "")
        refreshserverdataset("DEVICEPROP", "id", "")
        ' Stream settings are read when the device is attached, so it is attached again.
        reattachdevice(CShort(deviceid))
        senddeviceupdate(clientcontext, "videostream", deviceid, True)
    End Sub

    ''' <summary>
    ''' The second stream of the device; enabled "0" switches it off (STREAMS.secondstream), "1"
    ''' on. The SECONDSTREAM row stays; custom and stream index are kept.
    ''' </summary>
    Private Sub handledeviceupdatesecondstream(ByVal clientcontext As Short, ByVal deviceid As Integer, ByVal enabled As String, ByVal mediatypeid As Integer, ByVal resolutionid As Integer, ByVal framerate As Integer, ByVal primaryframerate As Integer, ByVal secondaryframerate As Integer, ByVal compression As Integer, ByVal bitrate As Integer, ByVal maxbitrate As Integer, ByVal bitratepriority As Integer, ByVal rotation As Integer, ByVal token As String, ByVal buffer As Integer, ByVal noaspect As Integer, ByVal ignoregpu As Integer)
        ' Sorted by streamid; index 0 is the primary stream, whose secondstream flag turns the
        ' second stream off or on.
        Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid), "streamid")
        If getdevicerow(deviceid) Is Nothing OrElse streamrows.Length = 0 Then senddeviceupdate(clientcontext, "secondstream", deviceid, False) : Exit Sub
        ' Only "0" switches off; any other text, including empty or Nothing, switches on.
        streamrows(0).secondstream = If(enabled = "0", 0, 1)
        If enabled = "0" Then
            ' Switching off saves only the flag; the SECONDSTREAM settings stay as they were,
            ' ready for switching on again.
            saveserverrows(streamrows(0))
        Else
            Dim rows() As MainServerDataSet.SECONDSTREAMRow = serverdataset.SECONDSTREAM.Select("deviceid=" & Converter.ToString(deviceid))
            Dim row As MainServerDataSet.SECONDSTREAMRow
            If rows.Length > 0 Then
                row = rows(0)
            Else
                ' A missing SECONDSTREAM row is created with custom and stream index 0; an
                ' existing row keeps both.
                row = serverdataset.SECONDSTREAM.NewSECONDSTREAMRow()
                row.deviceid = deviceid
                row.custom = 0
                row.streamindex = 0
            End If
            row.mediatypeid = mediatypeid
            row.resolutionid = resolutionid
            row.framerate = framerate
            row.primaryframerate = primaryframerate
            row.secondaryframerate = secondaryframerate
            row.compression = compression
            row.bitrate = bitrate
            row.maxbitrate = maxbitrate
            row.bitratepriority = bitratepriority
            row.rotation = rotation
            row.token = If(token, "")
            row.buffer = buffer
            row.noaspect = noaspect
            row.ignoregpu = ignoregpu
            If rows.Length = 0 Then serverdataset.SECONDSTREAM.AddSECONDSTREAMRow(row)
            ' The second stream settings and the flag on the primary stream are written together.
            saveserverrows(row, streamrows(0))
        End If
        refreshserverdataset("STREAMS", "deviceid,streamid", "")
        refreshserverdataset("SECONDSTREAM", "deviceid", "")
        ' The stream set of the device changes, so it is attached again.
        reattachdevice(CShort(deviceid))
        senddeviceupdate(clientcontext, "secondstream", deviceid, True, enabled)
    End Sub

    ''' <summary>
    ''' The device's own settings. dynamicid names a detection of the device whose services and
    ''' profiles replace the stored ones (0: none). A changed address that another device already
    ''' uses is refused.
    ''' </summary>
    Private Sub handledeviceupdateconfiguration(ByVal context As BaseClientContext, ByVal deviceid As Integer, ByVal name As String, ByVal address As String, ByVal port As Integer, ByVal usessl As Integer, ByVal devicetypeid As Integer, ByVal ptz As Integer, ByVal videoformat As String, ByVal audiomode As Integer, ByVal dynamicid As Long, ByVal audiodeviceid As Integer, ByVal detailoffset As Integer, ByVal recordoffset As Integer, ByVal dewarptype As Integer, ByVal encrypt As Integer, ByVal iomodel As Integer, ByVal persistent As Integer, ByVal recordingruleid As Integer, ByVal syncedge As Integer, ByVal tourid As Integer, ByVal recordingruleid2 As Integer, ByVal recordingruleid3 As Integer, ByVal recordingruleid4 As Integer, ByVal siaaccount As String, ByVal siadevice As Integer)
        Dim row As MainServerDataSet.DEVICESRow = getdevicerow(deviceid)
        ' Refused when the device is unknown, when a tour (above 0) is given that does not belong
        ' to this device, or when another device already uses the address with this port and SSL
        ' setting.
        If row Is Nothing OrElse (tourid > 0 AndAlso serverdataset.TOURS.Select("id=" & Converter.ToString(tourid) & " AND deviceid=" & Converter.ToString(deviceid)).Length = 0) OrElse
           isaddressduplicate(CShort(deviceid), address, serverdataset.DEVICES, usessl, port) Then
            senddeviceupdate(context.clientcontext, "configuration", deviceid, False)
            Exit Sub
        End If

        row.name = If(name, "")
        row.address = If(address, "")
        row.port = port
        row.usessl = usessl
        row.devicetypeid = devicetypeid
        row.ptz = ptz
        row.audiomode = audiomode
        row.audiodeviceid = audiodeviceid
        row.detailoffset = detailoffset
        row.recordoffset = recordoffset
        row.dewarptype = dewarptype
        row.encrypt = encrypt
        row.iomodel = iomodel
        row.persistent = persistent
        ' The first recording rule lives on DEVICES; rules 2 to 4 are kept in DEVICERECORDINGRULE
        ' below.
        row.recordingruleid = recordingruleid
        row.syncedge = syncedge
        row.tourid = tourid
        row.siaaccount = If(siaaccount, "")
        row.siadevice = siadevice

        Dim rulerows() As MainServerDataSet.DEVICERECORDINGRULERow = serverdataset.DEVICERECORDINGRULE.Select("deviceid=" & Converter.ToString(deviceid))
        Dim rulerow As MainServerDataSet.DEVICERECORDINGRULERow
        ' A new DEVICERECORDINGRULE row starts with rule 5 at 0; an existing row keeps its rule 5,
        ' which this command does not send.
        If rulerows.Length > 0 Then
            rulerow = rulerows(0)
        Else
            rulerow = serverdataset.DEVICERECORDINGRULE.NewDEVICERECORDINGRULERow()
            rulerow.deviceid = deviceid
            rulerow.recordingruleid5 = 0
        End If
        rulerow.recordingruleid2 = recordingruleid2
        rulerow.recordingruleid3 = recordingruleid3
        rulerow.recordingruleid4 = recordingruleid4
        If rulerows.Length = 0 Then serverdataset.DEVICERECORDINGRULE.AddDEVICERECORDINGRULERow(rulerow)

        Dim proprows() As MainServerDataSet.DEVICEPROPRow = serverdataset.DEVICEPROP.Select("id=" & Converter.ToString(deviceid))
        Dim proprow As MainServerDataSet.DEVICEPROPRow
        If proprows.Length > 0 Then
            proprow = proprows(0)
        Else
            proprow = serverdataset.DEVICEPROP.NewDEVICEPROPRow()
            proprow.id = deviceid
        End If
        proprow.videoformat = If(videoformat, "")
        If proprows.Length = 0 Then serverdataset.DEVICEPROP.AddDEVICEPROPRow(proprow)

        ' Device, rule and property rows go to the database in one write.
        saveserverrows(row, rulerow, proprow)

        ' A local copy of detectorparams, since a later detection replaces the field.
        Dim params As AsyncDetectorParams = detectorparams
        ' The stored services and profiles are replaced only for the detection the client names;
        ' dynamicid 0 or any other detection leaves them as they are.
        If dynamicid <> 0 AndAlso params IsNot Nothing AndAlso params.dynamicid = dynamicid Then
            Dim addressrows() As MainServerDataSet.DYNAMICADDRESSRow = serverdataset.DYNAMICADDRESS.Select("id=" & Converter.ToString(deviceid))
            ' A missing DYNAMICADDRESS row is created and added below.
            Dim addressrow As MainServerDataSet.DYNAMICADDRESSRow = If(addressrows.Length > 0, addressrows(0), serverdataset.DYNAMICADDRESS.NewDYNAMICADDRESSRow())
            addressrow.id = deviceid
            addressrow.deviceservice = params.outdynamicdeviceaddress
            addressrow.eventservice = params.outdynamiceventaddress
            addressrow.imagingservice = params.outdynamicimagingservice
            addressrow.mediaservice = params.outdynamicmediaaddress
            addressrow.media2service = params.outdynamicmedia2address
            addressrow.ptzservice = params.outdynamicptzaddress
            If addressrows.Length = 0 Then serverdataset.DYNAMICADDRESS.AddDYNAMICADDRESSRow(addressrow)
            saveserverrows(addressrow)

            ' Profiles are replaced only when the detection found a list; without one the stored
            ' profiles stay.
            If params.outdynamicprofiles IsNot Nothing Then
                ' Deleted first, so the detected profiles replace the stored ones as a whole, with
                ' no row left from before.
                runpreparedquery(serverdata, QUERYDEVICEDYNAMICPROFILEDELETE, "DELETE FROM DYNAMICPROFILE WHERE deviceid=?", deviceid)
                Dim saved As New MainServerDataSet
                For Each profile As AsyncDynamicProfile In params.outdynamicprofiles
                    If profile Is Nothing Then Continue For
                    Dim profilerow As MainServerDataSet.DYNAMICPROFILERow = saved.DYNAMICPROFILE.NewDYNAMICPROFILERow()
                    profilerow.deviceid = deviceid
                    profilerow.profileid = profile.id
                    profilerow.token = If(profile.token, "")
                    profilerow.name = If(profile.name, "")
                    profilerow.removed = 0
                    saved.DYNAMICPROFILE.AddDYNAMICPROFILERow(profilerow)
                Next
                savedataset(saved)
            End If
            ' Reloaded after the writes so the server data set shows the deleted and new profile
            ' rows.
            refreshserverdataset("DYNAMICADDRESS", "id", "")
            refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "")
        End If

        refreshserverdataset("DEVICES", "id", "")
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")
        refreshserverdataset("DEVICEPROP", "id", "")
        ' Address, type, streams and rules can all change here, so the device is attached again.
        reattachdevice(CShort(deviceid))
        ' The new name goes to every client with the update.
        senddeviceupdate(context.clientcontext, "configuration", deviceid, True, row.name)
    End Sub

    ''' <summary>
    ''' The event source settings (EVENTSOURCES columns) of one source on each listed device;
    ''' count must match the number of ids in the list.
    ''' </summary>
    Private Sub handledeviceupdateeventsource(ByVal clientcontext As Short, ByVal deviceids As String, ByVal devicesource As DEVICESOURCE, ByVal count As Integer, ByVal schedule0 As String, ByVal schedule1 As String, ByVal schedule2 As String, ByVal schedule3 As String, ByVal schedule4 As String, ByVal schedule5 As String, ByVal schedule6 As String, ByVal usermessage As String, ByVal condition As Integer, ByVal dynamicschedule As Integer, ByVal dynamicsource As Integer, ByVal eventdelay As Integer, ByVal eventduration As Integer, ByVal eventresettime As Integer, ByVal extendedhandling As Integer, ByVal hidden As Integer, ByVal siaalarm As Integer, ByVal active As Integer)
        Dim ids As List(Of Short) = getdeviceidlist(deviceids)
        ' count must equal the number of distinct, known devices in the list, so an unknown or
        ' repeated id refuses all: "2, 5, 9" with device 9 unknown and count 3 gives 2 ids and
        ' fails. DEVICESOURCE.NONE is refused too.
        If ids.Count = 0 OrElse ids.Count <> count OrElse devicesource = DEVICESOURCE.NONE Then senddeviceupdate(clientcontext, "eventsource", 0, False) : Exit Sub

        Dim saved As New MainServerDataSet
        For Each deviceid As Short In ids
            Dim row As MainServerDataSet.EVENTSOURCESRow = saved.EVENTSOURCES.NewEVENTSOURCESRow()
            ' Each device's event source id is built from the server id, the device id and the
            ' source, so the same source on every listed device is written.
            row.id = CommonShared.GetDeviceEventSource(serverrealid, deviceid, devicesource)
            row.condition = condition
            row.dynamicschedule = dynamicschedule
            row.dynamicsource = dynamicsource
            row.eventdelay = eventdelay
            row.eventduration = eventduration
            row.eventresettime = eventresettime
            row.extendedhandling = extendedhandling
            row.hidden = hidden
            row.schedule0 = If(schedule0, "")
            row.schedule1 = If(schedule1, "")
            row.schedule2 = If(schedule2, "")
            row.schedule3 = If(schedule3, "")
            row.schedule4 = If(schedule4, "")
            row.schedule5 = If(schedule5, "")
            row.schedule6 = If(schedule6, "")
            row.siaalarm = siaalarm
            row.usermessage = If(usermessage, "")
            row.active = active
            saved.EVENTSOURCES.AddEVENTSOURCESRow(row)
        Next
        ' One write for the rows of all listed devices.
        savedataset(saved)
        ' EVENTSOURCES is reloaded with the filter text active=1, where other reloads pass an
        ' empty text.
        refreshserverdataset("EVENTSOURCES", "id", "active=1")
        ' The event sources of this server are set up again from the reloaded table.
        updateeventsources(serverrealid)
        ' Device id 0 because the change covers a list; the list, the source and the active flag
        ' go out as values.
        senddeviceupdate(clientcontext, "eventsource", 0, True, deviceids, Converter.ToString(CInt(devicesource)), Converter.ToString(active))
    End Sub

    ''' <summary>
    ''' Where the device is on the map: map level, latitude and longitude (DEVICEGEO).
    ''' </summary>
    Private Sub handledeviceupdategeolocation(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal geolevel As Integer, ByVal latitude As Double, ByVal longitude As Double)
        ' Refused for an unknown device or a position outside latitude -90 to 90 or longitude -180
        ' to 180: latitude 91 fails.
        If getdevicerow(deviceid) Is Nothing OrElse latitude < -90 OrElse latitude > 90 OrElse longitude < -180 OrElse longitude > 180 Then senddeviceupdate(clientcontext, "geolocation", deviceid, False) : Exit Sub
        ' getgeorow adds a row to the server data set when the device has none.
        Dim row As MainServerDataSet.DEVICEGEORow = getgeorow(deviceid)
        row.geolevel = geolevel
        row.latitude = latitude
        row.longitude = longitude
        saveserverrows(row)
        refreshserverdataset("DEVICEGEO", "id", "")
        ' Written with the invariant culture, so 47.5 goes out as "47.5" whatever the server's
        ' locale.
        senddeviceupdate(clientcontext, "geolocation", deviceid, True, Converter.ToString(geolevel), latitude.ToString(Globalization.CultureInfo.InvariantCulture), longitude.ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' The symbol the maps draw for the device.
    ''' </summary>
    Private Sub handledeviceupdategeosymbol(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal symbol As String, ByVal userid As Integer, ByVal userinternalid As Long)
        If getdevicerow(deviceid) Is Nothing Then senddeviceupdate(clientcontext, "geosymbol", deviceid, False) : Exit Sub
        ' A device without a map place gets one at level 0 and position 0, 0 with the symbol.
        Dim row As MainServerDataSet.DEVICEGEORow = getgeorow(deviceid)
        row.symbol = If(symbol, "")
        saveserverrows(row)
        refreshserverdataset("DEVICEGEO", "id", "")
        ' Logged under the user ids the command carries, apart from the DEVICEUPDATE line
        ' senddeviceupdate writes.
        sendlogitemtoadministrator(userid, userinternalid, "DEVICEGEOSYMBOL", StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(deviceid)))
        senddeviceupdate(clientcontext, "geosymbol", deviceid, True, row.symbol)
    End Sub

    ''' <summary>
    ''' The device's map place.
    ''' </summary>
    Private Function getgeorow(ByVal deviceid As Short) As MainServerDataSet.DEVICEGEORow
        ' The existing row when the device has one, else a new row with zero position and no
        ' symbol.
        Dim rows() As MainServerDataSet.DEVICEGEORow = serverdataset.DEVICEGEO.Select("id=" & Converter.ToString(deviceid))
        If rows.Length > 0 Then Return rows(0)
        Dim row As MainServerDataSet.DEVICEGEORow = serverdataset.DEVICEGEO.NewDEVICEGEORow()
        row.id = deviceid
        row.geolevel = 0
        row.latitude = 0
        row.longitude = 0
        row.symbol = ""
        ' The new row is added to the server data set here; callers then write it with
        ' saveserverrows.
        serverdataset.DEVICEGEO.AddDEVICEGEORow(row)
        Return row
    End Function

    ''' <summary>
    ''' A new network address of the device (address and port text); deviceservice, when given, is
    ''' its new ONVIF device service. An address another device uses is refused.
    ''' </summary>
    Private Sub handledeviceupdateaddress(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal address As String, ByVal porttext As String, ByVal deviceservice As String, ByVal usehttps As Boolean)
        Dim row As MainServerDataSet.DEVICESRow = getdevicerow(deviceid)
        Dim ok As Boolean = True
        ' Empty port text gives port 0; text that does not parse sets ok to False and the change
        ' is refused.
        Dim port As Integer = If(String.IsNullOrEmpty(porttext), 0, Converter.ToInteger(porttext, ok))
        ' HTTPS keeps a stored SSL value above 0 and makes 0 into 1 (stored 2 stays 2); without
        ' HTTPS SSL is 0.
        Dim usessl As Integer = If(row Is Nothing, 0, If(usehttps, Math.Max(row.usessl, 1), 0))
        ' Refused for an unknown device, a bad port, an empty address or an address another device
        ' uses with this port and SSL setting.
        If row Is Nothing OrElse Not ok OrElse String.IsNullOrEmpty(address) OrElse isaddressduplicate(deviceid, address, serverdataset.DEVICES, usessl, port) Then
            senddeviceupdate(clientcontext, "address", deviceid, False)
            Exit Sub
        End If
        row.address = address
        row.port = port
        row.usessl = usessl
        saveserverrows(row)
        ' The device service is replaced only when the device has a DYNAMICADDRESS row; none is
        ' created here.
        If Not String.IsNullOrEmpty(deviceservice) Then
            Dim addressrows() As MainServerDataSet.DYNAMICADDRESSRow = serverdataset.DYNAMICADDRESS.Select("id=" & Converter.ToString(deviceid))
            If addressrows.Length > 0 Then
                addressrows(0).deviceservice = deviceservice
                saveserverrows(addressrows(0))
                refreshserverdataset("DYNAMICADDRESS", "id", "")
            End If
        End If
        refreshserverdataset("DEVICES", "id", "")
        ' The device is attached again on its new address.
        reattachdevice(deviceid)
        ' The reply echoes the port text as sent, not the parsed number.
        senddeviceupdate(clientcontext, "address", deviceid, True, address, porttext, Converter.ToString(usehttps))
    End Sub

    ''' <summary>
    ''' New user name and password for each listed device (level 1 list of ids).
    ''' </summary>
    Private Sub handledeviceupdatecredentials(ByVal context As BaseClientContext, ByVal deviceids As String, ByVal username As String, ByVal password As String)
        Dim ids As List(Of Short) = getdeviceidlist(deviceids)
        ' No known device in the list refuses the change.
        If ids.Count = 0 Then senddeviceupdate(context.clientcontext, "credentials", 0, False) : Exit Sub
        Dim rows As New List(Of DataRow)
        For Each deviceid As Short In ids
            ' getdeviceidlist kept only known devices, so every row is found.
            Dim row As MainServerDataSet.DEVICESRow = getdevicerow(deviceid)
            row.username = If(username, "")
            row.password = If(password, "")
            rows.Add(row)
        Next
        ' All changed device rows are written in one savedataset call.
        saveserverrows(rows.ToArray())
        refreshserverdataset("DEVICES", "id", "")
        ' Each device is attached again with its new credentials and logged on its own.
        For Each deviceid As Short In ids
            reattachdevice(deviceid)
            sendlogitemtoadministrator(context.userid, context.userinternalid, "DEVICECREDENTIALS", StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(deviceid)))
        Next
        ' The password goes to no client.
        senddeviceupdate(context.clientcontext, "credentials", 0, True, deviceids, If(username, ""))
    End Sub

    ''' <summary>
    ''' The second to fifth recording rule of each listed device (DEVICERECORDINGRULE).
    ''' </summary>
    Private Sub handledeviceupdaterecordingrules(ByVal clientcontext As Short, ByVal deviceids As String, ByVal recordingruleid2 As Integer, ByVal recordingruleid3 As Integer, ByVal recordingruleid4 As Integer, ByVal recordingruleid5 As Integer)
        Dim ids As List(Of Short) = getdeviceidlist(deviceids)
        ' Rule ids of 0 or below are not checked; a rule id above 0 that RECORDINGRULES does not
        ' hold empties the list, so the whole change is refused.
        For Each ruleid As Integer In {recordingruleid2, recordingruleid3, recordingruleid4, recordingruleid5}
            If ruleid > 0 AndAlso serverdataset.RECORDINGRULES.Select("id=" & Converter.ToString(ruleid)).Length = 0 Then ids.Clear()
        Next
        If ids.Count = 0 Then senddeviceupdate(clientcontext, "recordingrules", 0, False) : Exit Sub
        Dim saved As New MainServerDataSet
        For Each deviceid As Short In ids
            ' Every listed device gets all four rules, rule 5 included, in a new row the save
            ' writes over the stored one.
            Dim row As MainServerDataSet.DEVICERECORDINGRULERow = saved.DEVICERECORDINGRULE.NewDEVICERECORDINGRULERow()
            row.deviceid = deviceid
            row.recordingruleid2 = recordingruleid2
            row.recordingruleid3 = recordingruleid3
            row.recordingruleid4 = recordingruleid4
            row.recordingruleid5 = recordingruleid5
            saved.DEVICERECORDINGRULE.AddDEVICERECORDINGRULERow(row)
        Next
        savedataset(saved)
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")
        ' Recording rules change what is recorded, so recorder states go out again.
        sendrecorderstates(-1)
        senddeviceupdate(clientcontext, "recordingrules", 0, True, deviceids, Converter.ToString(recordingruleid2), Converter.ToString(recordingruleid3), Converter.ToString(recordingruleid4), Converter.ToString(recordingruleid5))
    End Sub

    ''' <summary>
    ''' The transaction (till text) connector of the device (TRANSACT); connector 0 removes it from
    ''' use.
    ''' </summary>
    Private Sub handledeviceupdatetransact(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal connector As Integer, ByVal networkname As String, ByVal networkport As Integer, ByVal transactstart As String, ByVal transactend As String, ByVal textencoding As Integer)
        If getdevicerow(deviceid) Is Nothing Then senddeviceupdate(clientcontext, "transact", deviceid, False) : Exit Sub
        Dim rows() As MainServerDataSet.TRANSACTRow = serverdataset.TRANSACT.Select("id=" & Converter.ToString(deviceid))
        ' A missing TRANSACT row is created under the device id and added to the server data set
        ' below.
        Dim row As MainServerDataSet.TRANSACTRow = If(rows.Length > 0, rows(0), serverdataset.TRANSACT.NewTRANSACTRow())
        row.id = deviceid
        row.connector = connector
        row.networkname = If(networkname, "")
        row.networkport = networkport
        row.transactstart = If(transactstart, "")
        row.transactend = If(transactend, "")
        row.textencoding = textencoding
        If rows.Length = 0 Then serverdataset.TRANSACT.AddTRANSACTRow(row)
        saveserverrows(row)
        refreshserverdataset("TRANSACT", "id", "")
        ' The connector is set up when the device is attached, so it is attached again.
        reattachdevice(deviceid)
        senddeviceupdate(clientcontext, "transact", deviceid, True, Converter.ToString(connector))
    End Sub

    ''' <summary>
    ''' The object data sources of the device: a level 1 list of level 2 items
    ''' streamid|address|user|password|param1|streamtype (OBJECTDATA).
    ''' </summary>
    Private Sub handledeviceupdateobjectdata(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal objectdatatext As String)
        If getdevicerow(deviceid) Is Nothing Then senddeviceupdate(clientcontext, "objectdata", deviceid, False) : Exit Sub
        Dim saved As New MainServerDataSet
        For Each item As String In StringHelper.SafeSplit(1, If(objectdatatext, ""))
            ' Each item is a level 2 list; items with fewer than six parts are skipped.
            Dim parts() As String = StringHelper.SafeSplit(2, item)
            If parts.Length < 6 Then Continue For
            Dim ok As Boolean = True
            Dim streamid As Integer = Converter.ToInteger(parts(0), ok)
            ' Both numbers share ok, so a bad stream id or a bad stream type skips the item.
            Dim streamtype As Integer = Converter.ToInteger(parts(5), ok)
            ' A stream id already taken by an earlier item is skipped: the first item for a stream
            ' wins.
            If Not ok OrElse saved.OBJECTDATA.Select("streamid=" & Converter.ToString(streamid)).Length > 0 Then Continue For
            Dim row As MainServerDataSet.OBJECTDATARow = saved.OBJECTDATA.NewOBJECTDATARow()
            row.deviceid = deviceid
            row.streamid = streamid
            row.address = parts(1)
            row.user = parts(2)
            row.password = parts(3)
            row.param1 = parts(4)
            row.streamtype = streamtype
            saved.OBJECTDATA.AddOBJECTDATARow(row)
        Next
        ' The stored sources are deleted after the list is built, so the sent list replaces them;
        ' an empty list removes all.
        runpreparedquery(serverdata, QUERYDEVICEOBJECTDATADELETE, "DELETE FROM OBJECTDATA WHERE deviceid=?", CInt(deviceid))
        savedataset(saved)
        refreshserverdataset("OBJECTDATA", "deviceid,streamid", "")
        reattachdevice(deviceid)
        ' The reply carries the number of sources kept after skipped items.
        senddeviceupdate(clientcontext, "objectdata", deviceid, True, Converter.ToString(saved.OBJECTDATA.Count))
    End Sub

    ''' <summary>
    ''' The certificate the device must present over TLS: its data (base64) or, without it, its
    ''' thumbprint is kept in DEVICECERT; neither removes the device's certificate.
    ''' </summary>
    Private Sub handledeviceupdatecert(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal subject As String, ByVal issuer As String, ByVal expiration As Long, ByVal thumbprint As String, ByVal certificatedata As String)
        If getdevicerow(deviceid) Is Nothing Then senddeviceupdate(clientcontext, "cert", deviceid, False) : Exit Sub
        ' The certificate data is kept when sent, else the thumbprint; with neither the stored
        ' certificate is deleted.
        Dim stored As String = If(Not String.IsNullOrEmpty(certificatedata), certificatedata, If(thumbprint, ""))
        Dim ok As Boolean
        If stored = "" Then
            ' ok reports whether the statement ran.
            ok = runpreparedquery(serverdata, QUERYDEVICECERTDELETE, "DELETE FROM DEVICECERT WHERE id=?", CInt(deviceid))
        Else
            ok = runpreparedquery(serverdata, QUERYDEVICECERTSET, "INSERT OR REPLACE INTO DEVICECERT(id,certificate) VALUES(?,?)", CInt(deviceid), stored)
        End If
        ' The table and certificate store are reloaded whether or not the statement ran.
        refreshserverdataset("DEVICECERT", "id", "")
        refreshservercertstore()
        ' The device is attached again only when the change was written, so its next TLS check
        ' uses it.
        If ok Then reattachdevice(deviceid)
        senddeviceupdate(clientcontext, "cert", deviceid, ok, If(subject, ""), If(issuer, ""), Converter.ToString(expiration), If(thumbprint, ""))
    End Sub

#End Region

#Region " event sources from the administrator "

    ''' <summary>
    ''' Custom event sources the administrator defines (DEVICEEVENTSOURCES). type is the event key
    ''' a device or API sends, options its filter; the code kept is "type:options" or "type".
    ''' </summary>
    Private Sub handledeviceeventsourceadd(ByVal id As Integer, ByVal name As String, ByVal type As String, ByVal options As String)
        ' Ids below 1 are ignored without a reply.
        If id < 1 Then Exit Sub
        Dim rows() As MainAdministratorDataSet.DEVICEEVENTSOURCESRow = administratordataset.DEVICEEVENTSOURCES.Select("id=" & Converter.ToString(id))
        Dim row As MainAdministratorDataSet.DEVICEEVENTSOURCESRow = If(rows.Length > 0, rows(0), administratordataset.DEVICEEVENTSOURCES.NewDEVICEEVENTSOURCESRow())
        row.id = id
        ' With options the code is "type:options", else type alone: type "A" with options "B"
        ' gives "A:B".
        row.code = If(String.IsNullOrEmpty(options), If(type, ""), type & ":" & options)
        If rows.Length = 0 Then administratordataset.DEVICEEVENTSOURCES.AddDEVICEEVENTSOURCESRow(row)
        ' The event codes are rebuilt from DEVICEEVENTSOURCES after the row changes.
        refresheventcodes()
        ' Every client gets the name, type and options as sent.
        clientcommander.SendCommandToAll(New String() {"deviceeventsource", "add", Converter.ToString(id), If(name, ""), If(type, ""), If(options, "")}, Nothing)
    End Sub

    ''' <summary>
    ''' A new name and key for a custom event source; its filter stays.
    ''' </summary>
    Private Sub handledeviceeventsourceedit(ByVal id As Integer, ByVal name As String, ByVal type As String)
        Dim rows() As MainAdministratorDataSet.DEVICEEVENTSOURCESRow = administratordataset.DEVICEEVENTSOURCES.Select("id=" & Converter.ToString(id))
        If rows.Length = 0 Then Exit Sub
        ' A null code counts as empty.
        Dim code As String = If(rows(0).IsNull("code"), "", rows(0).code)
        Dim separator As Integer = code.IndexOf(":"c)
        ' The text after the first colon, colon included, is kept: code "A:B" with type "C" gives
        ' "C:B"; a code without a colon becomes "C".
        rows(0).code = If(separator < 0, If(type, ""), type & code.Substring(separator))
        refresheventcodes()
        clientcommander.SendCommandToAll(New String() {"deviceeventsource", "edit", Converter.ToString(id), If(name, ""), If(type, "")}, Nothing)
    End Sub

    Private Sub handledeviceeventsourceremove(ByVal id As Integer)
        Dim rows() As MainAdministratorDataSet.DEVICEEVENTSOURCESRow = administratordataset.DEVICEEVENTSOURCES.Select("id=" & Converter.ToString(id))
        If rows.Length = 0 Then Exit Sub
        ' The row leaves DEVICEEVENTSOURCES and the event codes are rebuilt without it.
        administratordataset.DEVICEEVENTSOURCES.RemoveDEVICEEVENTSOURCESRow(rows(0))
        refresheventcodes()
        clientcommander.SendCommandToAll(New String() {"deviceeventsource", "remove", Converter.ToString(id)}, Nothing)
    End Sub

#End Region

#Region " dynamic events "

    ''' <summary>
    ''' Sends the device's dynamic events (sourceid, name, start and stop source, include) with
    ''' the request's stamp.
    ''' </summary>
    Private Sub handledevicedynamiceventload(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal requestid As Long)
        Dim items As New List(Of String)
        ' Read from the server data set in sourceid order; null columns become empty text, and
        ' include becomes 0.
        For Each row As MainServerDataSet.DYNAMICEVENTRow In serverdataset.DYNAMICEVENT.Select("deviceid=" & Converter.ToString(deviceid), "sourceid")
            ' Each event is a level 2 list of sourceid, name, start source, stop source, include
            ' and options.
            items.Add(StringHelper.SafeJoin(2, {Converter.ToString(row.sourceid), If(row.IsNull("name"), "", row.name),
                                                If(row.IsNull("startsource"), "", row.startsource), If(row.IsNull("stopsource"), "", row.stopsource),
                                                Converter.ToString(If(row.IsNull("include"), 0, row.include)), If(row.IsNull("options"), "", row.options)}))
        Next
        ' The request id goes back so the client can match the reply to its request; the events
        ' are one level 1 list.
        clientcommander.SendCommand(New String() {"device", "dynamicevent", "load", Converter.ToString(deviceid), Converter.ToString(requestid), StringHelper.SafeJoin(1, items.ToArray())}, clientcontext, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' A dynamic event of the device: name, the serialized start and stop sources, the namespace
    ''' its topic belongs to, include and options. sourceid 0 takes the next free one; at most as
    ''' many as the ONVIF source range holds.
    ''' </summary>
    Private Sub handledevicedynamiceventadd(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal name As String, ByVal startsource As String, ByVal stopsource As String, ByVal namespacename As String, ByVal include As Integer, ByVal options As String)
        ' The range counts both ends: ONVIFFIRST to ONVIFLAST holds LAST - FIRST + 1 source ids.
        Dim maxsources As Integer = DEVICESOURCE.ONVIFLAST - DEVICESOURCE.ONVIFFIRST + 1
        ' A sourceid of 0 or below takes the next id getnewmaxid gives among this device's events.
        If sourceid <= 0 Then sourceid = getnewmaxid("DYNAMICEVENT", "sourceid", "deviceid=" & Converter.ToString(deviceid))
        ' Refused for an unknown device, a sourceid above the range, an empty name or a sourceid
        ' the device already uses.
        If getdevicerow(deviceid) Is Nothing OrElse sourceid > maxsources OrElse String.IsNullOrEmpty(name) OrElse
           serverdataset.DYNAMICEVENT.Select("deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(sourceid)).Length > 0 Then
            clientcommander.SendCommand(New String() {"device", "dynamicevent", "addresult", Converter.ToString(deviceid), "error", "0"}, clientcontext, 0, False, 0, Nothing)
            Exit Sub
        End If
        ' A start source without its own namespace takes the one given.
        If Not String.IsNullOrEmpty(startsource) AndAlso Not String.IsNullOrEmpty(namespacename) Then
            ' A start source that does not deserialize gives Nothing and is stored as sent.
            Dim source As DynamicEventSource = DynamicEventSource.Deserialize(startsource)
            If source IsNot Nothing AndAlso String.IsNullOrEmpty(source.namespacename) Then
                source.namespacename = namespacename
                ' Stored again as text with the namespace filled in; a source with its own
                ' namespace stays as it was.
                startsource = source.Serialize()
            End If
        End If
        Dim saved As New MainServerDataSet
        Dim row As MainServerDataSet.DYNAMICEVENTRow = saved.DYNAMICEVENT.NewDYNAMICEVENTRow()
        row.deviceid = deviceid
        row.sourceid = sourceid
        row.name = name
        row.startsource = If(startsource, "")
        row.stopsource = If(stopsource, "")
        row.include = include
        row.options = If(options, "")
        saved.DYNAMICEVENT.AddDYNAMICEVENTRow(row)
        savedataset(saved)
        ' Dynamic events become parsers when the device is attached, so it is attached again after
        ' the reload.
        refreshserverdataset("DYNAMICEVENT", "deviceid,sourceid", "")
        reattachdevice(deviceid)
        ' Every client gets the new event, and the asking client its sourceid, which can be one
        ' the server chose.
        clientcommander.SendCommandToAll(New String() {"device", "dynamicevent", "add", Converter.ToString(deviceid), Converter.ToString(sourceid), name}, Nothing)
        clientcommander.SendCommand(New String() {"device", "dynamicevent", "addresult", Converter.ToString(deviceid), "ok", Converter.ToString(sourceid)}, clientcontext, 0, False, 0, Nothing)
    End Sub

    Private Sub handledevicedynamiceventupdate(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal name As String, ByVal stopsource As String, ByVal include As Integer)
        ' Name, stop source and include can change; the start source and options stay as stored.
        Dim rows() As MainServerDataSet.DYNAMICEVENTRow = serverdataset.DYNAMICEVENT.Select("deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(sourceid))
        ' An unknown event or an empty name is refused with the sourceid echoed.
        If rows.Length = 0 OrElse String.IsNullOrEmpty(name) Then
            clientcommander.SendCommand(New String() {"device", "dynamicevent", "updateresult", Converter.ToString(deviceid), "error", Converter.ToString(sourceid)}, clientcontext, 0, False, 0, Nothing)
            Exit Sub
        End If
        rows(0).name = name
        rows(0).stopsource = If(stopsource, "")
        rows(0).include = include
        ' The row is changed in place and written on its own.
        saveserverrows(rows(0))
        refreshserverdataset("DYNAMICEVENT", "deviceid,sourceid", "")
        reattachdevice(deviceid)
        clientcommander.SendCommandToAll(New String() {"device", "dynamicevent", "update", Converter.ToString(deviceid), Converter.ToString(sourceid), name}, Nothing)
        clientcommander.SendCommand(New String() {"device", "dynamicevent", "updateresult", Converter.ToString(deviceid), "ok", Converter.ToString(sourceid)}, clientcontext, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Removes the dynamic events sourceid to lastsourceid of the device.
    ''' </summary>
    Private Sub handledevicedynamiceventremove(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal lastsourceid As Integer)
        ' A last id below the first makes a range of one: 3 and 1 remove only 3.
        If lastsourceid < sourceid Then lastsourceid = sourceid
        Dim removed As New List(Of String)
        ' The rows are read from the server data set and deleted one statement each.
        For Each row As MainServerDataSet.DYNAMICEVENTRow In serverdataset.DYNAMICEVENT.Select("deviceid=" & Converter.ToString(deviceid) & " AND sourceid>=" & Converter.ToString(sourceid) & " AND sourceid<=" & Converter.ToString(lastsourceid))
            runpreparedquery(serverdata, QUERYDEVICEDYNAMICEVENTDELETE, "DELETE FROM DYNAMICEVENT WHERE deviceid=? AND sourceid=?", CInt(deviceid), row.sourceid)
            removed.Add(Converter.ToString(row.sourceid))
        Next
        ' When no event matched nothing is reloaded or broadcast and the client gets "error".
        If removed.Count > 0 Then
            refreshserverdataset("DYNAMICEVENT", "deviceid,sourceid", "")
            reattachdevice(deviceid)
            clientcommander.SendCommandToAll(New String() {"device", "dynamicevent", "remove", Converter.ToString(deviceid), StringHelper.SafeJoin(1, removed.ToArray())}, Nothing)
        End If
        clientcommander.SendCommand(New String() {"device", "dynamicevent", "removeresult", Converter.ToString(deviceid), If(removed.Count > 0, "ok", "error")}, clientcontext, 0, False, 0, Nothing)
    End Sub

#End Region


#Region " manual recording and motion "

    ''' <summary>
    ''' The timers of timed manual recordings, under getmanualtimerkey; a recording without a
    ''' duration has no entry.
    ''' </summary>
    Private ReadOnly manualrecordingtimers As New Dictionary(Of Long, Timer)

    ''' <summary>
    ''' The key a manual recording takes in the device's list of recording events: negative, so it
    ''' never meets an event source id.
    ''' </summary>
    Private Function getmanualrecordingkey(ByVal manualid As Integer) As Integer
        ' Always below 0, so it never meets an event source id: manualid 0 gives -1 and 5 gives
        ' -6; -5 gives -6 too.
        Return -Math.Abs(manualid) - 1
    End Function

    Private Function getmanualtimerkey(ByVal deviceid As Short, ByVal manualid As Integer) As Long
        ' Device id in the high 32 bits, manualid in the low ones; the mask keeps a negative
        ' manualid from filling the high bits. Device 3, manualid 7 gives 12884901895; manualid -1
        ' gives 17179869183.
        Return (CLng(deviceid) << 32) Or (CLng(manualid) And &HFFFFFFFFL)
    End Function

    ''' <summary>
    ''' Records the device as on an event (its rules' event rates) until stopped, or for duration
    ''' seconds when duration is above 0. manualid tells apart several manual recordings of one
    ''' device.
    ''' </summary>
    Private Sub handledevicemanualrecordingstart(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal manualid As Integer, ByVal duration As Integer, ByVal userid As Integer, ByVal userinternalid As Long)
        Dim context As BaseClientContext = Nothing
        ' The user context is found by internal id and must hold the camera action permission; the
        ' device must be in range and attached, and duration not negative. AndAlso keeps context
        ' unused when not found.
        Dim ok As Boolean = deviceid >= 1 AndAlso deviceid <= MAXDEVICES AndAlso duration >= 0 AndAlso clientmainstore.TryGetValue(userinternalid, context) AndAlso
                            basedevicedescriptors(deviceid - 1) IsNot Nothing AndAlso context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Action, Nothing)
        If ok Then
            Dim key As Integer = getmanualrecordingkey(manualid)
            Dim descriptor As DeviceDescriptor = basedevicedescriptors(deviceid - 1)
            ' The key is added once, so starting the same manual id again does not count twice.
            If Not descriptor.recordeventcounterlist.Contains(key) Then descriptor.recordeventcounterlist.Add(key)

            Dim timerkey As Long = getmanualtimerkey(deviceid, manualid)
            Dim running As Timer = Nothing
            ' A running timer is dropped, so a new start restarts the countdown, and a start with
            ' duration 0 turns a timed recording into one that runs until stopped.
            If manualrecordingtimers.TryGetValue(timerkey, running) Then
                running.Dispose()
                manualrecordingtimers.Remove(timerkey)
            End If
            If duration > 0 Then
                ' Runs on a timer thread, so it takes the central lock before touching shared
                ' state; when the lock cannot be taken the recording is not stopped.
                Dim callback As TimerCallback = Sub(state As Object)
                                                    If Not centrallock() Then Exit Sub
                                                    Try
                                                        stopmanualrecording(deviceid, manualid)
                                                    Finally
                                                        centralunlock()
                                                    End Try
                                                End Sub
                ' Fires once after duration seconds: the period is Infinite. CLng keeps duration *
                ' 1000 from overflowing Integer for long durations.
                manualrecordingtimers.Add(timerkey, New Timer(callback, Nothing, CLng(duration) * 1000L, Timeout.Infinite))
            End If

            ' The record streams are set up again for the current day and quarter so the device
            ' records at once.
            managerecordstreams(globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex())
            sendrecorderstates(-1)
            sendlogitemtoadministrator(userid, userinternalid, "MANUALRECORDING", StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(deviceid), "1"))
        End If
        clientcommander.SendCommand(New String() {"device", "manualrecordingresult", Converter.ToString(deviceid), Converter.ToString(manualid), If(ok, "ok", "error")}, clientcontext, 0, False, 0, Nothing)
    End Sub

    Private Sub handledevicemanualrecordingstop(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal manualid As Integer, ByVal userid As Integer, ByVal userinternalid As Long)
        Dim context As BaseClientContext = Nothing
        ' stopmanualrecording runs only after the permission check, and False from it, when no
        ' such recording ran, gives "error".
        Dim ok As Boolean = deviceid >= 1 AndAlso deviceid <= MAXDEVICES AndAlso clientmainstore.TryGetValue(userinternalid, context) AndAlso
                            context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Action, Nothing) AndAlso stopmanualrecording(deviceid, manualid)
        If ok Then sendlogitemtoadministrator(userid, userinternalid, "MANUALRECORDING", StringHelper.SafeJoin(0, Converter.ToString(serverrealid), Converter.ToString(deviceid), "0"))
        clientcommander.SendCommand(New String() {"device", "manualrecordingresult", Converter.ToString(deviceid), Converter.ToString(manualid), If(ok, "ok", "error")}, clientcontext, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Ends a manual recording (its timer too); False when none ran.
    ''' </summary>
    Private Function stopmanualrecording(ByVal deviceid As Short, ByVal manualid As Integer) As Boolean
        ' The timer is dropped first, even when the recording key is not found.
        Dim timerkey As Long = getmanualtimerkey(deviceid, manualid)
        Dim running As Timer = Nothing
        If manualrecordingtimers.TryGetValue(timerkey, running) Then
            running.Dispose()
            manualrecordingtimers.Remove(timerkey)
        End If
        Dim descriptor As DeviceDescriptor = basedevicedescriptors(deviceid - 1)
        ' False when the device has no descriptor or the key was not in its list; nothing else
        ' changes then.
        If descriptor Is Nothing OrElse Not descriptor.recordeventcounterlist.Remove(getmanualrecordingkey(manualid)) Then Return False
        ' The record streams are set up again without the manual recording.
        managerecordstreams(globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex())
        sendrecorderstates(-1)
        Return True
    End Function

    ''' <summary>
    ''' The motion detection settings of each listed device (MOTIONCONFIGURATION): sensitivity,
    ''' threshold, object size limits, the zones (level 1 list of areas), interval and mode.
    ''' </summary>
    Private Sub handledevicemotionconfigurationupdate(ByVal context As BaseClientContext, ByVal deviceids As String, ByVal sensitivity As Integer, ByVal threshold As Integer, ByVal minimumsize As Integer, ByVal maximumsize As Integer, ByVal zones As String, ByVal interval As Integer, ByVal mode As Integer)
        Dim ids As List(Of Short) = getdeviceidlist(deviceids)
        ' Needs known devices and a client that is administrator for the device section.
        If ids.Count = 0 OrElse Not context.IsAdminFor(ADMINSECTION.DEVICES) Then senddeviceupdate(context.clientcontext, "motionconfiguration", 0, False) : Exit Sub
        Dim saved As New MainServerDataSet
        ' Every listed device gets the same settings, in rows the save writes over the stored
        ' ones.
        For Each deviceid As Short In ids
            Dim row As MainServerDataSet.MOTIONCONFIGURATIONRow = saved.MOTIONCONFIGURATION.NewMOTIONCONFIGURATIONRow()
            row.id = deviceid
            row.sensitivity = sensitivity
            row.threshold = threshold
            row.minimumsize = minimumsize
            row.maximumsize = maximumsize
            row.zones = If(zones, "")
            row.interval = interval
            row.mode = mode
            saved.MOTIONCONFIGURATION.AddMOTIONCONFIGURATIONRow(row)
        Next
        savedataset(saved)
        refreshserverdataset("MOTIONCONFIGURATION", "id", "")
        ' Motion detection is set up at attach, so each device is attached again.
        For Each deviceid As Short In ids
            reattachdevice(deviceid)
        Next
        ' Device id 0 because the change covers a list; every setting goes out with the device
        ' list.
        senddeviceupdate(context.clientcontext, "motionconfiguration", 0, True, deviceids, Converter.ToString(sensitivity), Converter.ToString(threshold), Converter.ToString(minimumsize), Converter.ToString(maximumsize), If(zones, ""), Converter.ToString(interval), Converter.ToString(mode))
    End Sub

#End Region

End Class
