Imports System.IO
Imports System.Text
Imports solrenor
Imports belnotec
Imports pelverex
Imports drasario

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ' Client commands of the add-ons (plates, wagon numbers), metadata, object data,
    ' transactions and counters.

    ' Keys of the prepared statements of this file (server database, metadata database and the
    ' transaction split database).
    Private Const QUERYLPROPTIONSELECT As Integer = 9501
    Private Const QUERYLPROPTIONSAVE As Integer = 9502
    Private Const QUERYLPROPTIONDELETE As Integer = 9503
    ''' <summary>
    ''' The UIC keys mirror the LPR keys. readaddonoptions, addondeviceoptions and addondeviceremove
    ''' choose between the two sets by table name.
    ''' </summary>
    Private Const QUERYUICOPTIONSELECT As Integer = 9504
    Private Const QUERYUICOPTIONSAVE As Integer = 9505
    Private Const QUERYUICOPTIONDELETE As Integer = 9506
    Private Const QUERYLPRMASKSELECT As Integer = 9507
    Private Const QUERYLPRMASKSAVE As Integer = 9508
    ''' <summary>
    ''' Both threshold saves run this key with the same UPDATE text and differ only in the variable
    ''' parameter, so one prepared statement serves LPR and UIC.
    ''' </summary>
    Private Const QUERYSYSTEMSAVE As Integer = 9509
    Private Const QUERYMOTIONSELECT As Integer = 9510
    ''' <summary>
    ''' Used only as the statement key in handletransactload's RunResult call on transactsplitdata.
    ''' </summary>
    Private Const QUERYTRANSACTLOAD As Integer = 9530

    ''' <summary>
    ''' Matches the seven columns threshold…framerate of LPROPTION and UICOPTION and the
    ''' seven-element arrays built by the device handlers.
    ''' </summary>
    Private Const ADDONOPTIONCOUNT As Integer = 7

#Region " prepared statements "

    ''' <summary>
    ''' Prepares and runs a statement in one call. The PrepareQuery result is ignored, so later
    ''' calls reuse the statement. Each key here is used with a single query text; that is why
    ''' queries that splice a table name choose their key from the table. A missing database gives
    ''' False.
    ''' </summary>
    Private Function runpreparedquery(ByVal data As SQLiteData, ByVal key As Integer, ByVal query As String, ByVal ParamArray params() As Object) As Boolean
        If data Is Nothing Then Return False
        ' PrepareQuery answers False once the key holds this statement already.
        data.PrepareQuery(key, query)
        Return data.RunOnce(key, params)
    End Function

    ''' <summary>
    ''' Same pattern, returning a result set. The callers in this file check ColumnCount = 0 before
    ''' Read and treat it as failure.
    ''' </summary>
    Private Function runpreparedresult(ByVal data As SQLiteData, ByVal key As Integer, ByVal query As String, ByVal ParamArray params() As Object) As SQLiteResultSet
        If data Is Nothing Then Return SQLiteResultSet.Error()
        data.PrepareQuery(key, query)
        Return data.RunResult(Nothing, key, Nothing, params)
    End Function

    ''' <summary>
    ''' LPROPTION / UICOPTION of a device: threshold, minwidth, maxwidth, angle, validate, delta,
    ''' frame rate. Nothing when the device has no row.
    ''' </summary>
    Private Function readaddonoptions(ByVal table As String, ByVal deviceid As Short) As Integer()
        ' Any table other than UICOPTION selects the LPROPTION key; callers pass only these two
        ' names.
        Dim key As Integer = If(table = "UICOPTION", QUERYUICOPTIONSELECT, QUERYLPROPTIONSELECT)
        Dim result As SQLiteResultSet = runpreparedresult(serverdata, key, "SELECT threshold,minwidth,maxwidth,angle,validate,delta,framerate FROM " & table & " WHERE id=?", CInt(deviceid))
        ' Nothing means the query failed or the device has no row. handleaddonlprmask relies on
        ' this to decide whether the engine knows the device.
        If result.ColumnCount = 0 OrElse Not result.Read() Then Return Nothing
        Dim options(ADDONOPTIONCOUNT - 1) As Integer
        For i As Integer = 0 To ADDONOPTIONCOUNT - 1
            options(i) = Converter.ToInteger(result.Item(i), True)
        Next
        Return options
    End Function

    Private Function readlprmask(ByVal deviceid As Short) As Byte()
        Dim result As SQLiteResultSet = runpreparedresult(serverdata, QUERYLPRMASKSELECT, "SELECT mask FROM LPRMASK WHERE id=?", CInt(deviceid))
        If result.ColumnCount = 0 OrElse Not result.Read() Then Return Nothing
        ' The mask is stored as Base64 text.
        Return decodemask(result.Item(0))
    End Function

    Private Function decodemask(ByVal maskdata As String) As Byte()
        ' An empty, missing or malformed Base64 value gives Nothing instead of an exception, so a
        ' damaged stored mask reads as no mask.
        If maskdata Is Nothing OrElse maskdata = "" Then Return Nothing
        Try
            Return Convert.FromBase64String(maskdata)
        Catch ex As FormatException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' MOTIONCONFIGURATION of a device: sensitivity, threshold, adaptation, frame rate.
    ''' </summary>
    Private Function readmotionoptions(ByVal deviceid As Short) As Integer()
        ' Defaults (sensitivity 50, threshold 10, adaptation 50, frame rate 5) are returned
        ' unchanged when the query fails or the device has no row.
        Dim options() As Integer = {50, 10, 50, 5}
        Dim result As SQLiteResultSet = runpreparedresult(serverdata, QUERYMOTIONSELECT, "SELECT sensitivity,threshold,adaptation,framerate FROM MOTIONCONFIGURATION WHERE id=?", CInt(deviceid))
        If result.ColumnCount > 0 AndAlso result.Read() Then
            For i As Integer = 0 To 3
                options(i) = Converter.ToInteger(result.Item(i), True)
            Next
            ' Only the frame rate is guarded: a stored 0 or negative becomes 5. The other three
            ' values are kept as stored.
            If options(3) <= 0 Then options(3) = 5
        End If
        Return options
    End Function

#End Region

#Region " add-ons "

    Private Sub handleaddonlprconfigurationread(ByVal clientcontext As Short)
        clientcommander.SendCommand(readaddonconfiguration("lpr", lprengine, atssystem.lprthreshold, atssystem.lprcodelist), clientcontext)
    End Sub

    Private Sub handleaddonuicconfigurationread(ByVal clientcontext As Short)
        clientcommander.SendCommand(readaddonconfiguration("uic", uicengine, atssystem.uicthreshold, ""), clientcontext)
    End Sub

    ''' <summary>
    ''' Builds the reply of fifteen fields: the four request fields, then product id, key, version,
    ''' demo digest and expiration, device count, attach state, ready flag and the two systems
    ''' lists. With no engine, the numbers stay 0, the texts empty and installed False. Every string
    ''' is guarded with If(…, "") so no element is Nothing.
    ''' </summary>
    Private Function readaddonconfiguration(ByVal name As String, ByVal engine As BaseLPREngine, ByVal threshold As Integer, ByVal codelist As String) As String()
        Dim productid As Integer = 0
        Dim productkey As String = ""
        Dim productversion As String = ""
        Dim demodigest As String = ""
        Dim demoexpiration As Long = 0
        Dim devicecount As Integer = 0
        Dim attached As Integer = 0
        Dim installed As Boolean = False
        Dim allsystems As String = ""
        Dim usedsystems As String = ""
        If engine IsNot Nothing Then
            engine.GetProduct(productid, productkey, productversion)
            engine.GetDemo(demodigest, demoexpiration)
            devicecount = engine.GetDeviceCount()
            attached = engine.attachstate
            ' A throw from any of these three calls keeps the values read before it; the rest stay
            ' at their defaults.
            Try
                engine.GetReadyState(installed)
                allsystems = engine.ReadAllSystemsData()
                usedsystems = engine.ReadUsedSystemsData()
            Catch ex As Exception
                ' An engine that is not installed has no systems to list.
            End Try
        End If
        Return New String() {"addon", name, "configuration", Converter.ToString(threshold), If(codelist, ""), Converter.ToString(productid), If(productkey, ""), If(productversion, ""), If(demodigest, ""), Converter.ToString(demoexpiration), Converter.ToString(devicecount), Converter.ToString(attached), Converter.ToString(installed), If(allsystems, ""), If(usedsystems, "")}
    End Function

    Private Sub handleaddonlprconfigurationsave(ByVal clientcontext As Short, ByVal threshold As Integer, ByVal systems As String)
        ' The running threshold and the engine change even when the UPDATE fails; only the reply
        ' reports the failure.
        Dim ok As Boolean = runpreparedquery(serverdata, QUERYSYSTEMSAVE, "UPDATE SYSTEM SET value=? WHERE variable=?", Converter.ToString(threshold), "LPRTHRESHOLD")
        atssystem.lprthreshold = threshold
        If lprengine IsNot Nothing Then
            lprengine.SetParams(threshold)
            ' The systems list is saved only when one is given. SaveUsedSystemsData sits before
            ' "AndAlso ok", so it runs even after a failed UPDATE.
            If systems IsNot Nothing AndAlso systems <> "" Then ok = lprengine.SaveUsedSystemsData(systems) AndAlso ok
        End If
        ' The requester gets the result first. Then every client, the requester included, gets the
        ' fresh configuration.
        clientcommander.SendCommand(New String() {"addon", "lpr", "configurationresult", If(ok, "ok", "error")}, clientcontext)
        clientcommander.SendCommandToAll(readaddonconfiguration("lpr", lprengine, atssystem.lprthreshold, atssystem.lprcodelist))
    End Sub

    Private Sub handleaddonuicconfigurationsave(ByVal clientcontext As Short, ByVal threshold As Integer)
        ' UIC has no systems list and no code list, so only the threshold is stored.
        Dim ok As Boolean = runpreparedquery(serverdata, QUERYSYSTEMSAVE, "UPDATE SYSTEM SET value=? WHERE variable=?", Converter.ToString(threshold), "UICTHRESHOLD")
        atssystem.uicthreshold = threshold
        If uicengine IsNot Nothing Then uicengine.SetParams(threshold)
        clientcommander.SendCommand(New String() {"addon", "uic", "configurationresult", If(ok, "ok", "error")}, clientcontext)
        clientcommander.SendCommandToAll(readaddonconfiguration("uic", uicengine, atssystem.uicthreshold, ""))
    End Sub

    Private Sub handleaddonlprdeviceadd(ByVal clientcontext As Short, ByVal deviceid As Short)
        ' Defaults for a newly added device: threshold 1, sizes, angle, validate and delta 0,
        ' frame rate 5. Because the save uses INSERT OR REPLACE, adding a device that is already
        ' present resets its options to these values.
        addondeviceoptions(clientcontext, "lpr", "LPROPTION", deviceid, New Integer() {1, 0, 0, 0, 0, 0, 5})
    End Sub

    Private Sub handleaddonuicdeviceadd(ByVal clientcontext As Short, ByVal deviceid As Short)
        addondeviceoptions(clientcontext, "uic", "UICOPTION", deviceid, New Integer() {1, 0, 0, 0, 0, 0, 5})
    End Sub

    Private Sub handleaddonlprdeviceoptions(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal threshold As Integer, ByVal minwidth As Integer, ByVal maxwidth As Integer, ByVal angle As Integer, ByVal validate As Integer, ByVal delta As Integer, ByVal framerate As Integer)
        addondeviceoptions(clientcontext, "lpr", "LPROPTION", deviceid, New Integer() {threshold, minwidth, maxwidth, angle, validate, delta, framerate})
    End Sub

    Private Sub handleaddonuicdeviceoptions(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal threshold As Integer, ByVal minwidth As Integer, ByVal maxwidth As Integer, ByVal angle As Integer, ByVal validate As Integer, ByVal delta As Integer, ByVal framerate As Integer)
        addondeviceoptions(clientcontext, "uic", "UICOPTION", deviceid, New Integer() {threshold, minwidth, maxwidth, angle, validate, delta, framerate})
    End Sub

    Private Sub handleaddonlprdeviceremove(ByVal clientcontext As Short, ByVal deviceid As Short)
        addondeviceremove(clientcontext, "lpr", "LPROPTION", deviceid)
    End Sub

    Private Sub handleaddonuicdeviceremove(ByVal clientcontext As Short, ByVal deviceid As Short)
        addondeviceremove(clientcontext, "uic", "UICOPTION", deviceid)
    End Sub

    Private Sub addondeviceoptions(ByVal clientcontext As Short, ByVal name As String, ByVal table As String, ByVal deviceid As Short, ByVal options() As Integer)
        ' The device id must lie in 1..MAXDEVICES and have a DEVICES row; otherwise nothing is
        ' written and only an error deviceresult is sent.
        Dim ok As Boolean = deviceid >= 1 AndAlso deviceid <= MAXDEVICES AndAlso serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid)).Length > 0
        If ok Then
            Dim key As Integer = If(table = "UICOPTION", QUERYUICOPTIONSAVE, QUERYLPROPTIONSAVE)
            ok = runpreparedquery(serverdata, key, "INSERT OR REPLACE INTO " & table & "(id,threshold,minwidth,maxwidth,angle,validate,delta,framerate) VALUES(?,?,?,?,?,?,?,?)", CInt(deviceid), options(0), options(1), options(2), options(3), options(4), options(5), options(6))
            ' The cached table is refreshed before updateaddondevice re-applies the device's plate
            ' and wagon sources. This runs whatever the INSERT returned.
            refreshserverdataset(table, "id", "")
            updateaddondevice(deviceid)
        End If
        Dim status As New List(Of String)({"addon", name, "device", Converter.ToString(deviceid)})
        For Each o As Integer In options
            status.Add(Converter.ToString(o))
        Next
        ' The broadcast carries the requested option values and is sent only on success. The
        ' requester always gets a deviceresult.
        If ok Then clientcommander.SendCommandToAll(status.ToArray())
        clientcommander.SendCommand(New String() {"addon", name, "deviceresult", Converter.ToString(deviceid), If(ok, "ok", "error")}, clientcontext)
    End Sub

    Private Sub addondeviceremove(ByVal clientcontext As Short, ByVal name As String, ByVal table As String, ByVal deviceid As Short)
        Dim key As Integer = If(table = "UICOPTION", QUERYUICOPTIONDELETE, QUERYLPROPTIONDELETE)
        ' Removal checks neither the id range nor the device row. The refresh and source update
        ' run even when the DELETE fails.
        Dim ok As Boolean = runpreparedquery(serverdata, key, "DELETE FROM " & table & " WHERE id=?", CInt(deviceid))
        refreshserverdataset(table, "id", "")
        updateaddondevice(deviceid)
        If ok Then clientcommander.SendCommandToAll(New String() {"addon", name, "deviceremove", Converter.ToString(deviceid)})
        clientcommander.SendCommand(New String() {"addon", name, "deviceresult", Converter.ToString(deviceid), If(ok, "ok", "error")}, clientcontext)
    End Sub

    Private Sub handleaddonlprmask(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal maskdata As String)
        ' The mask path checks only the id range, not whether the device exists.
        Dim ok As Boolean = deviceid >= 1 AndAlso deviceid <= MAXDEVICES
        If ok Then
            ' A missing mask is stored as an empty string, which decodemask later reads back as
            ' Nothing.
            ok = runpreparedquery(serverdata, QUERYLPRMASKSAVE, "INSERT OR REPLACE INTO LPRMASK(id,mask) VALUES(?,?)", CInt(deviceid), If(maskdata, ""))
            refreshserverdataset("LPRMASK", "id", "")
            ' A threshold of -1 keeps the device settings and replaces only the mask.
            If lprengine IsNot Nothing AndAlso readaddonoptions("LPROPTION", deviceid) IsNot Nothing Then
                lprengine.SetAllDevice(deviceid, -1, 0, 0, 0, 0, 0, decodemask(maskdata))
            End If
            ' This broadcast depends only on the range check; the INSERT's outcome reaches the
            ' requester only through maskresult.
            clientcommander.SendCommandToAll(New String() {"addon", "lpr", "mask", Converter.ToString(deviceid), If(maskdata, "")})
        End If
        clientcommander.SendCommand(New String() {"addon", "lpr", "maskresult", Converter.ToString(deviceid), If(ok, "ok", "error")}, clientcontext)
    End Sub

    Private Sub updateaddondevice(ByVal deviceid As Short)
        ' Nothing happens unless the device has both a DEVICES row and a STREAMS row. The first
        ' stream row is used, and the second stream is optional (Nothing when absent). Both source
        ' managers get the current day and quarter index from globaltimer.
        Dim devicerows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
        Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid))
        If devicerows.Length = 0 OrElse streamrows.Length = 0 Then Return
        Dim secondstreamrows() As MainServerDataSet.SECONDSTREAMRow = serverdataset.SECONDSTREAM.Select("deviceid=" & Converter.ToString(deviceid))
        Dim secondstreamrow As MainServerDataSet.SECONDSTREAMRow = If(secondstreamrows.Length > 0, secondstreamrows(0), Nothing)
        managelicenseplatesources(devicerows(0), streamrows(0), secondstreamrow, globaltimer.GetDayIndex, globaltimer.GetQuarterIndex)
        managewagonnumbersources(devicerows(0), streamrows(0), secondstreamrow, globaltimer.GetDayIndex, globaltimer.GetQuarterIndex)
    End Sub

#End Region

#Region " metadata "

    Private Sub handlemetadataattach(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal code As String)
        ' Only one metadata attachment is held: a new attach replaces any earlier client and
        ' device. The reply is always ok.
        metadataclientcontext = clientcontext
        metadatadeviceid = deviceid
        metadatacode = If(code, "")
        clientcommander.SendCommand(New String() {"metadata", "attachresult", Converter.ToString(deviceid), "ok"}, clientcontext)
    End Sub

    Private Sub handlemetadatadetach(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal code As String)
        ' The attachment is cleared only when both the client and the device match the current
        ' one, and code is not compared. The reply is ok either way.
        If metadataclientcontext = clientcontext AndAlso metadatadeviceid = deviceid Then
            metadataclientcontext = -1
            metadatadeviceid = 0
            metadatacode = ""
        End If
        clientcommander.SendCommand(New String() {"metadata", "detachresult", Converter.ToString(deviceid), "ok"}, clientcontext)
    End Sub

    ''' <summary>
    ''' Stored plates and wagon numbers of the listed devices (comma list, empty = all the client
    ''' may see) whose text contains pattern, of kind token (L, W or empty), from offset on.
    ''' </summary>
    Private Sub handlemetadatasearch(ByVal context As BaseClientContext, ByVal searchid As Long, ByVal deviceids As String, ByVal pattern As String, ByVal token As String, ByVal firststamp As Long, ByVal laststamp As Long, ByVal offset As Integer, ByVal length As Integer)
        ' Offset and length are applied when the rows are read, and the permission filter runs
        ' after that. A page can therefore hold fewer than length lines, and the count sent is the
        ' number that passed.
        Dim rows As List(Of String()) = readmetadatarows(deviceids, pattern, token, firststamp, laststamp, offset, length)
        Dim lines As New List(Of String)
        For Each row As String() In rows
            Dim deviceid As Short = Converter.ToShort(row(1), True)
            If Not context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Metadata, Nothing) Then Continue For
            ' Each row is joined at level 0 and the list at level 1, so the whole result travels
            ' as one nested field.
            lines.Add(StringHelper.SafeJoin(0, row))
        Next
        clientcommander.SendCommand(New String() {"metadata", "searchresult", Converter.ToString(searchid), Converter.ToString(lines.Count), StringHelper.SafeJoin(1, lines.ToArray())}, context.clientcontext)
    End Sub

    ''' <summary>
    ''' Writes the stored items whose text contains pattern, of kind token, as a CSV file into
    ''' the HTTP export folder; the requester (a client, or the administrator for -1, each naming
    ''' the requesting user) gets the file name and row count.
    ''' </summary>
    Private Sub handlemetadataexport(ByVal clientcontext As Short, ByVal exportid As Long, ByVal filename As String, ByVal pattern As String, ByVal token As String, ByVal firststamp As Long, ByVal laststamp As Long, ByVal offset As Integer, ByVal length As Integer, ByVal userid As String)
        ' Backslashes become slashes so that GetFileName drops any folder part: "..\x\a.csv" and
        ' "x/a.csv" both give "a.csv". An empty result falls back to "metadata-<exportid>.csv",
        ' e.g. "metadata-42.csv".
        Dim safename As String = Path.GetFileName(If(filename, "").Replace("\", "/"))
        If safename = "" Then safename = "metadata-" & Converter.ToString(exportid) & ".csv"
        ' The export reads every device ("") and checks no camera permission.
        Dim rows As List(Of String()) = readmetadatarows("", pattern, token, firststamp, laststamp, offset, length)
        Dim status As String = "ok"
        Try
            ' An existing file of that name is overwritten. httpexportpath is prefixed directly,
            ' so it must end with a path separator.
            Using writer As New StreamWriter(httpexportpath & safename, False, Encoding.UTF8)
                writer.WriteLine("id;device;source;start;stop;text;data")
                For Each row As String() In rows
                    Dim fields(row.Length - 1) As String
                    For i As Integer = 0 To row.Length - 1
                        ' Every field is quoted and inner quotes are doubled: ab"c becomes
                        ' "ab""c", and Nothing becomes "".
                        fields(i) = """" & If(row(i), "").Replace("""", """""") & """"
                    Next
                    writer.WriteLine(String.Join(";", fields))
                Next
            End Using
        Catch ex As Exception
            ' On a write failure the reply still gives the number of rows read, with status error.
            ' A partly written file may remain.
            status = "error"
        End Try
        Dim commanditem() As String = {"metadata", "exportresult", Converter.ToString(exportid), safename, Converter.ToString(rows.Count), status, If(userid, "")}
        ' Any negative clientcontext sends the reply to the administrator link, when one exists.
        If clientcontext >= 0 Then
            clientcommander.SendCommand(commanditem, clientcontext)
        ElseIf administratorcommander IsNot Nothing Then
            administratorcommander.SendCommand(commanditem, 0, 0, False, 0, Nothing)
        End If
    End Sub

#End Region

#Region " object data "

    Private Sub handleobjectdataopen(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal streamid As Integer, ByVal connection As Long)
        ' Opening requires an id in 1..MAXDEVICES and the Neural camera permission.
        Dim ok As Boolean = deviceid >= 1 AndAlso deviceid <= MAXDEVICES AndAlso context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Neural, Nothing)
        If ok Then
            SyncLock objectdatasubscribers
                Dim subscribers As HashSet(Of ConnectContext) = Nothing
                If Not objectdatasubscribers.TryGetValue(deviceid, subscribers) Then
                    subscribers = New HashSet(Of ConnectContext)
                    objectdatasubscribers.Add(deviceid, subscribers)
                End If
                Dim clientcontext As Short = context.clientcontext
                ' Removing the same client and connection before adding keeps a single entry per
                ' pair, so a repeated open replaces the old one instead of duplicating it.
                subscribers.RemoveWhere(Function(c As ConnectContext) c.context = clientcontext AndAlso c.connection = connection)
                subscribers.Add(New ConnectContext With {.context = clientcontext, .connection = connection})
            End SyncLock
        End If
        clientcommander.SendCommand(New String() {"objectdata", "openresult", Converter.ToString(connection), Converter.ToString(deviceid), Converter.ToString(streamid), If(ok, "ok", "error")}, context.clientcontext)
    End Sub

    ''' <summary>
    ''' Close checks no range or permission. A device whose last subscriber leaves is removed from
    ''' the dictionary.
    ''' </summary>
    Private Sub handleobjectdataclose(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal streamid As Integer, ByVal connection As Long)
        SyncLock objectdatasubscribers
            Dim subscribers As HashSet(Of ConnectContext) = Nothing
            If objectdatasubscribers.TryGetValue(deviceid, subscribers) Then
                subscribers.RemoveWhere(Function(c As ConnectContext) c.context = clientcontext AndAlso c.connection = connection)
                If subscribers.Count = 0 Then objectdatasubscribers.Remove(deviceid)
            End If
        End SyncLock
    End Sub

#End Region

#Region " transactions "

    ''' <summary>
    ''' Live transaction lines of a device go to the connection; a repeat of the same request
    ''' within the throttle interval is ignored.
    ''' </summary>
    Private Sub handletransactopen(ByVal clientcontext As Short, ByVal window As Integer, ByVal connection As Long, ByVal deviceid As Short, ByVal timestamp As Long, ByVal flags As Integer)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        ' Open passes window and close passes -window-1, so the throttle keeps them apart: window
        ' 0 maps to -1 and window 5 to -6, never a value an open can send. A throttled repeat gets
        ' no reply.
        If Not transactthrottle.AcceptRequest(clientcontext, deviceid, window, connection, timestamp) Then Return
        Dim subscribers As HashSet(Of ConnectContext) = Nothing
        If Not transactionsubscribers.TryGetValue(deviceid, subscribers) Then
            subscribers = New HashSet(Of ConnectContext)
            transactionsubscribers.Add(deviceid, subscribers)
        End If
        subscribers.RemoveWhere(Function(c As ConnectContext) c.context = clientcontext AndAlso c.connection = connection)
        subscribers.Add(New ConnectContext With {.context = clientcontext, .connection = connection})
        clientcommander.SendCommand(New String() {"transact", "openresult", Converter.ToString(connection), Converter.ToString(deviceid), "ok"}, clientcontext)
    End Sub

    Private Sub handletransactclose(ByVal clientcontext As Short, ByVal window As Integer, ByVal connection As Long, ByVal deviceid As Short, ByVal timestamp As Long, ByVal flags As Integer)
        If Not transactthrottle.AcceptRequest(clientcontext, deviceid, -window - 1, connection, timestamp) Then Return
        Dim subscribers As HashSet(Of ConnectContext) = Nothing
        If transactionsubscribers.TryGetValue(deviceid, subscribers) Then
            subscribers.RemoveWhere(Function(c As ConnectContext) c.context = clientcontext AndAlso c.connection = connection)
            If subscribers.Count = 0 Then transactionsubscribers.Remove(deviceid)
        End If
    End Sub

    ''' <summary>
    ''' Stored transaction lines of a device between two stamps (at most 1000).
    ''' </summary>
    Private Sub handletransactload(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long)
        Dim lines As New List(Of String)
        Dim status As String = "ok"
        ' The load fails when the client lacks Metadata permission on the device, when the
        ' metadata path is not attached, or when there is no split database.
        If Not context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Metadata, Nothing) OrElse Not metadatapathattached OrElse transactsplitdata Is Nothing Then
            status = "error"
        Else
            ' The last three arguments fill the statement's device and stamp parameters. The first
            ' four columns of each row form one line.
            Dim result As SQLiteResultSet = transactsplitdata.RunResult(4, firststamp, laststamp, QUERYTRANSACTLOAD, 1000, CInt(deviceid), firststamp, laststamp)
            If result.ColumnCount = 0 Then
                status = "error"
            Else
                While result.Read()
                    lines.Add(StringHelper.SafeJoin(0, result.Item(0), result.Item(1), result.Item(2), result.Item(3)))
                End While
            End If
        End If
        ' An error reply carries a count of 0 and an empty list.
        clientcommander.SendCommand(New String() {"transact", "loadresult", Converter.ToString(deviceid), status, Converter.ToString(lines.Count), StringHelper.SafeJoin(1, lines.ToArray())}, context.clientcontext)
    End Sub

#End Region

#Region " counters "

    Private Sub handlecounteropen(ByVal clientcontext As Short, ByVal window As Integer, ByVal connection As Long, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal timestamp As Long, ByVal flags As Integer)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        If Not counterthrottle.AcceptRequest(clientcontext, deviceid, window, connection, timestamp) Then Return
        ' Counter subscriptions are keyed by the event source from getcountersource, not by device
        ' id. The open reply includes the current value, so the client starts with it.
        Dim eventsourceid As Integer = getcountersource(deviceid, sourceid)
        Dim subscribers As HashSet(Of ConnectContext) = Nothing
        If Not countersubscribers.TryGetValue(eventsourceid, subscribers) Then
            subscribers = New HashSet(Of ConnectContext)
            countersubscribers.Add(eventsourceid, subscribers)
        End If
        subscribers.RemoveWhere(Function(c As ConnectContext) c.context = clientcontext AndAlso c.connection = connection)
        subscribers.Add(New ConnectContext With {.context = clientcontext, .connection = connection})
        clientcommander.SendCommand(New String() {"counter", "live", Converter.ToString(connection), Converter.ToString(deviceid), Converter.ToString(sourceid), Converter.ToString(getcountervalue(eventsourceid))}, clientcontext)
    End Sub

    Private Sub handlecounterclose(ByVal clientcontext As Short, ByVal window As Integer, ByVal connection As Long, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal timestamp As Long, ByVal flags As Integer)
        ' Close uses the same -window-1 mapping as the transaction close and has no range check.
        If Not counterthrottle.AcceptRequest(clientcontext, deviceid, -window - 1, connection, timestamp) Then Return
        Dim eventsourceid As Integer = getcountersource(deviceid, sourceid)
        Dim subscribers As HashSet(Of ConnectContext) = Nothing
        If countersubscribers.TryGetValue(eventsourceid, subscribers) Then
            subscribers.RemoveWhere(Function(c As ConnectContext) c.context = clientcontext AndAlso c.connection = connection)
            If subscribers.Count = 0 Then countersubscribers.Remove(eventsourceid)
        End If
    End Sub

    ''' <summary>
    ''' The stored counter values at the two stamps (the last value saved at or before each).
    ''' </summary>
    Private Sub handlecounterload(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal firststamp As Long, ByVal laststamp As Long)
        Dim eventsourceid As Integer = getcountersource(deviceid, sourceid)
        ' ReadCounter may return no value. That is sent as an empty field, so a client can tell a
        ' missing value from 0.
        Dim firstvalue As Long? = counterengine.ReadCounter(deviceid, eventsourceid, firststamp)
        Dim lastvalue As Long? = counterengine.ReadCounter(deviceid, eventsourceid, laststamp)
        clientcommander.SendCommand(New String() {"counter", "loadresult", Converter.ToString(deviceid), Converter.ToString(sourceid), Converter.ToString(firststamp), If(firstvalue.HasValue, Converter.ToString(firstvalue.Value), ""), Converter.ToString(laststamp), If(lastvalue.HasValue, Converter.ToString(lastvalue.Value), "")}, context.clientcontext)
    End Sub

    ''' <summary>
    ''' Only the id range is checked. The given value is written as the new counter value, and the
    ''' reply is always ok.
    ''' </summary>
    Private Sub handlecounterreset(ByVal clientcontext As Short, ByVal deviceid As Short, ByVal sourceid As Integer, ByVal value As Integer)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        Dim eventsourceid As Integer = getcountersource(deviceid, sourceid)
        setcountervalue(eventsourceid, value)
        clientcommander.SendCommand(New String() {"counter", "resetresult", Converter.ToString(deviceid), Converter.ToString(sourceid), "ok"}, clientcontext)
    End Sub

    ''' <summary>
    ''' Web clients (status 1 subscribe, 0 leave) receive every counter that has a web element id.
    ''' </summary>
    Private Sub handlecounterweb(ByVal clientcontext As Short, ByVal status As Integer, ByVal connection As Long)
        ' Status 0 unsubscribes; any other value subscribes.
        If status = 0 Then
            counterwebsubscribers.Remove(clientcontext)
            Return
        End If
        ' The Contains check prevents a duplicate entry. Each subscribe, repeated or not, sends
        ' this client the current value of every COMPLEXEVENT row with a non-empty domid.
        If Not counterwebsubscribers.Contains(clientcontext) Then counterwebsubscribers.Add(clientcontext)
        For Each complexrow As MainServerDataSet.COMPLEXEVENTRow In serverdataset.COMPLEXEVENT.Select("domid<>''")
            sendcounterwebvalue(getcountersource(CShort(complexrow.deviceid), complexrow.sourceid), clientcontext)
        Next
    End Sub

#End Region

End Class
