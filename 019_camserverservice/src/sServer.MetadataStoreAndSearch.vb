Imports System.IO
Imports System.Threading
Imports solrenor
Imports belnotec
Imports pelverex
Imports pelbera

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ' Stored metadata (plates, wagon numbers) and the searches over stored object data; counters;
    ' mail notifications; the external event API.

    Private Const QUERYMETADATAINSERT As Integer = 9521
    ''' <summary>
    ''' Keeps plate and wagon-number items in the metaitems table of the metadata database and, when
    ''' the server centralizes data, mirrors each item's start and stop to the administrator.
    ''' platedatastep pages stored plates to the administrator by plateoffset. Object and feature
    ''' searches run on a search thread over each device's stored scene data; they send results to
    ''' the client in batches and end with a status (0 done, 1 error, 2 paused). Counter values are
    ''' cached in complexcounters, loaded lazily from counterengine, and pushed to live subscribers,
    ''' web clients and the administrator on every change. System notifications are mailed per
    ''' ADMINEMAIL mask, and the external event API feeds device events and metadata in under the
    ''' central lock.
    ''' </summary>
    Private Const QUERYMETADATASTOP As Integer = 9522
    Private Const QUERYMETADATASELECT As Integer = 9523
    Private Const QUERYMETADATAROW As Integer = 9524
    Private Const QUERYMETADATAPLATES As Integer = 9525
    Private Const QUERYADMINEMAILSMTP As Integer = 9526
    ''' <summary>
    ''' Number of result lines a search buffers before flushing them to the client; both searches
    ''' flush at this size and once more at the end.
    ''' </summary>
    Private Const SEARCHRESULTBATCH As Integer = 50

    ''' <summary>
    ''' Set once the CREATE TABLE succeeds, so later calls skip it; it stays False, and the next
    ''' call retries, while metadata is Nothing or the statement fails.
    ''' </summary>
    Private metadatatableready As Boolean

#Region " stored metadata "

    ''' <summary>
    ''' Table metaitems of the metadata database: one row per plate or wagon number, with its
    ''' device source and the stop stamp of the event it raised.
    ''' </summary>
    Private Function ensuremetadatatable() As Boolean
        If metadatatableready Then Return True
        If metadata Is Nothing Then Return False
        metadatatableready = metadata.RunOnce("CREATE TABLE IF NOT EXISTS metaitems(id INTEGER PRIMARY KEY, deviceid INTEGER, source INTEGER, starttime INTEGER, stoptime INTEGER DEFAULT 0, text TEXT, data TEXT)")
        Return metadatatableready
    End Function

    ''' <summary>
    ''' Stores an item and sends it to the administrator when the server centralizes metadata.
    ''' Returns its id (0 when it could not be stored).
    ''' </summary>
    Private Function writemetadatastart(ByVal deviceid As Short, ByVal source As DEVICESOURCE, ByVal text As String, ByVal data As String, ByVal timestamp As Long) As Long
        If Not ensuremetadatatable() Then Return 0
        ' servermetadataid is seeded once from the highest stored id, so ids continue after a
        ' restart; for example, a highest stored id of 41 makes the next item 42.
        If servermetadataid = 0 Then
            Dim maxresult As SQLiteResultSet = metadata.RunResult("SELECT MAX(id) FROM metaitems")
            If maxresult.ColumnCount > 0 AndAlso maxresult.Read() Then servermetadataid = Converter.ToLong(maxresult.Item(0), True)
        End If
        ' The counter is raised before the insert, so an id whose insert fails is not handed out
        ' again.
        servermetadataid += 1
        Dim metadataid As Long = servermetadataid
        ' Nothing for text or data is stored as an empty string; a failed insert returns 0 and
        ' nothing is sent to the administrator.
        If Not runpreparedquery(metadata, QUERYMETADATAINSERT, "INSERT INTO metaitems(id,deviceid,source,starttime,text,data) VALUES(?,?,?,?,?,?)", metadataid, CInt(deviceid), CInt(source), timestamp, If(text, ""), If(data, "")) Then Return 0
        ' The start is reported with flag 1; writemetadatastop reports the same id with flag 0.
        If servercentralizedata > 0 AndAlso administratorcommander IsNot Nothing Then
            centralizemetadata(metadataid, source, deviceid, data, timestamp, 1)
        End If
        Return metadataid
    End Function

    Private Sub writemetadatastop(ByVal metadataid As Long, ByVal timestamp As Long)
        If Not ensuremetadatatable() Then Return
        ' The stop stamp is written by id only; an unknown id makes the UPDATE change no row.
        runpreparedquery(metadata, QUERYMETADATASTOP, "UPDATE metaitems SET stoptime=? WHERE id=?", timestamp, metadataid)
        If servercentralizedata > 0 AndAlso administratorcommander IsNot Nothing Then
            ' Device, source and data are read back from the stored row because the stop call
            ' carries only the id; if no row is found, nothing is sent to the administrator.
            Dim row As SQLiteResultSet = runpreparedresult(metadata, QUERYMETADATAROW, "SELECT deviceid,source,data FROM metaitems WHERE id=?", metadataid)
            If row.ColumnCount > 0 AndAlso row.Read() Then
                ' Columns are in SELECT order: 0 deviceid, 1 source, 2 data.
                centralizemetadata(metadataid, CType(Converter.ToInteger(row.Item(1), True), DEVICESOURCE), Converter.ToShort(row.Item(0), True), row.Item(2), timestamp, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rows id, deviceid, source, start, stop, text, data between the stamps, filtered by
    ''' a device list (comma separated, empty = all), a text part and a kind (L plates, W wagon
    ''' numbers, empty = all).
    ''' </summary>
    Private Function readmetadatarows(ByVal deviceids As String, ByVal pattern As String, ByVal token As String, ByVal firststamp As Long, ByVal laststamp As Long, ByVal offset As Integer, ByVal length As Integer) As List(Of String())
        Dim rows As New List(Of String())
        If Not ensuremetadatatable() Then Return rows
        ' A length of 0 or less means 1000 rows; a negative offset means 0.
        If length <= 0 Then length = 1000
        If offset < 0 Then offset = 0
        ' Blank parts, and parts Converter flags as not ok, are skipped; if none remain the set
        ' stays empty and every device passes. For example, "3, ,7" keeps 3 and 7.
        Dim devicefilter As New HashSet(Of Short)
        For Each part As String In If(deviceids, "").Split(","c)
            Dim ok As Boolean = True
            Dim id As Short = Converter.ToShort(part.Trim(), ok)
            If ok AndAlso part.Trim() <> "" Then devicefilter.Add(id)
        Next
        ' starttime must lie in the half-open range [firststamp, laststamp). The pattern is
        ' wrapped in % for a substring match, so an empty pattern matches any stored text.
        Dim result As SQLiteResultSet = runpreparedresult(metadata, QUERYMETADATASELECT, "SELECT id,deviceid,source,starttime,stoptime,text,data FROM metaitems WHERE starttime>=? AND starttime<? AND text LIKE ? ORDER BY starttime", firststamp, laststamp, "%" & If(pattern, "") & "%")
        If result.ColumnCount = 0 Then Return rows
        Dim skipped As Integer = 0
        While result.Read()
            Dim deviceid As Short = Converter.ToShort(result.Item(1), True)
            ' The device, kind and offset filters run here rather than in SQL, so offset counts
            ' only rows that pass them. For example, offset 2 and length 3 skip the first two
            ' matching rows and return the next three.
            If devicefilter.Count > 0 AndAlso Not devicefilter.Contains(deviceid) Then Continue While
            Dim data As String = result.Item(6)
            ' The kind is matched as a prefix of the data column, such as L or W.
            If token IsNot Nothing AndAlso token <> "" AndAlso Not data.StartsWith(token) Then Continue While
            If skipped < offset Then
                skipped += 1
                Continue While
            End If
            Dim row(6) As String
            For i As Integer = 0 To 6
                row(i) = result.Item(i)
            Next
            rows.Add(row)
            ' Reading stops as soon as length rows have been collected.
            If rows.Count >= length Then Exit While
        End While
        Return rows
    End Function

    ''' <summary>
    ''' Sends the administrator the next block of stored plates from plateoffset on; the
    ''' administrator acknowledges a block with its offset (lpr plate), which moves plateoffset on.
    ''' </summary>
    Private Sub platedatastep()
        ' plateoffset is not advanced here, so a call made before the administrator acknowledges
        ' resends the same block.
        If administratorcommander Is Nothing OrElse Not ensuremetadatatable() Then Return
        ' Only plate sources, LPRUNREGISTERED through LPRUSER2, are paged in id order. Each page
        ' holds PTZMAXTOURS rows and starts at plateoffset.
        Dim result As SQLiteResultSet = runpreparedresult(metadata, QUERYMETADATAPLATES, "SELECT id,deviceid,source,starttime,stoptime,text,data FROM metaitems WHERE source>=? AND source<=? ORDER BY id LIMIT ? OFFSET ?", CInt(DEVICESOURCE.LPRUNREGISTERED), CInt(DEVICESOURCE.LPRUSER2), PTZMAXTOURS, plateoffset)
        If result.ColumnCount = 0 Then Return
        Dim lines As New List(Of String)
        While result.Read()
            ' Each row becomes one level-0 joined line, and all lines are joined at level 1 into a
            ' single field.
            lines.Add(StringHelper.SafeJoin(0, result.Item(0), result.Item(1), result.Item(2), result.Item(3), result.Item(4), result.Item(5), result.Item(6)))
        End While
        ' The block is sent with the server id, its offset and its line count; an empty page still
        ' sends a count of 0.
        administratorcommander.SendCommand(New String() {"lpr", "plate", Converter.ToString(serverrealid), Converter.ToString(plateoffset), Converter.ToString(lines.Count), StringHelper.SafeJoin(1, lines.ToArray())}, 0, 0, False, 0, Nothing)
    End Sub

#End Region

#Region " searches over stored object data "

    ''' <summary>
    ''' Status codes sent by the searches: 0 finished, 1 error, 2 paused with more to come.
    ''' </summary>
    Private Sub sendobjectsearchstatus(ByVal clientcontext As Short, ByVal searchid As Long, ByVal status As Integer)
        clientcommander.SendCommand(New String() {"neural", "searchstatus", Converter.ToString(searchid), Converter.ToString(status)}, clientcontext)
    End Sub

    Private Sub sendfeaturesearchstatus(ByVal clientcontext As Short, ByVal searchid As Long, ByVal status As Integer)
        clientcommander.SendCommand(New String() {"face", "searchstatus", Converter.ToString(searchid), Converter.ToString(status)}, clientcontext)
    End Sub

    ''' <summary>
    ''' Runs on the search thread: replays the stored object data of the device through the
    ''' search's sources. One result per source event (events closer than resetinterval merge);
    ''' after searchcount results the search pauses (status 2) and a continue resumes it.
    ''' Status 0 ends it, 1 reports an error.
    ''' </summary>
    Private Sub objectsearchcore(ByVal context As ObjectSearchContext)
        ' Device ids are 1-based; the engine arrays are indexed by deviceid - 1.
        Dim deviceid As Short = context.deviceid
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then
            sendobjectsearchstatus(context.clientcontext, context.searchid, 1)
            Return
        End If
        ' A datacontext of 1 selects the pixel engine; any other value selects the neural engine.
        Dim engine As SceneEngine = If(context.datacontext = 1, basepixelengines(deviceid - 1), baseneuralengines(deviceid - 1))
        If engine Is Nothing Then
            sendobjectsearchstatus(context.clientcontext, context.searchid, 1)
            Return
        End If

        ' A result without columns from ReadData is reported as error status 1.
        Dim items As SQLiteItemSet = engine.ReadData(context.firststamp, context.laststamp)
        If items.ColumnCount = 0 Then
            sendobjectsearchstatus(context.clientcontext, context.searchid, 1)
            Return
        End If

        Dim results As New List(Of String)
        Dim found As Integer = 0
        Dim status As Integer = 0
        While items.Read()
            ' A stop request ends the thread at once, without flushing buffered results or sending
            ' a final status.
            If context.stopsearchhandle.WaitOne(0) Then Return
            Dim raw As Byte() = items.Item(1).rawdata
            ' Rows without raw data, and rows whose data fails to parse, are skipped.
            If raw Is Nothing Then Continue While
            Dim data As ObjectData
            Try
                data = ObjectData.FromBinaryData(raw)
            Catch ex As Exception
                Continue While
            End Try
            ' Frames without their own absolute stamp take the stamp stored in column 0 of the
            ' row.
            If data.absolutetimestamp = 0 Then data.absolutetimestamp = Converter.ToLong(items.Item(0).textdata, True)
            context.EmulateTracking(data)

            For Each source As NeuralSource In context.sourcestore.Values
                Dim count As Integer = countsourceobjects(source, context.zonestore, data)
                ' A source triggers only when at least max(1, sourceobjectcount) objects match.
                ' For example, sourceobjectcount 0 or 1 needs 1 object, and 3 needs 3.
                If count = 0 OrElse count < Math.Max(1, source.sourceobjectcount) Then Continue For
                Dim sourceevent As BaseObjectSource = Nothing
                ' A hit within resetinterval of the source's last hit only moves the event stamp
                ' forward. As a result, hits spaced closer than resetinterval stay one result
                ' however long they last.
                If context.eventstore.TryGetValue(source.sourceid, sourceevent) AndAlso data.absolutetimestamp - sourceevent.timestamp <= context.resetinterval Then
                    sourceevent.timestamp = data.absolutetimestamp
                    Continue For
                End If
                ' A new event replaces the source's entry, and its stamp is also appended to that
                ' source's list in datastore.
                context.eventstore(source.sourceid) = New BaseObjectSource With {.sourceid = source.sourceid, .timestamp = data.absolutetimestamp, .eventdata = source.sourcename}
                Dim times As List(Of String) = Nothing
                If Not context.datastore.TryGetValue(source.sourceid, times) Then
                    times = New List(Of String)
                    context.datastore(source.sourceid) = times
                End If
                times.Add(Converter.ToString(data.absolutetimestamp))
                results.Add(StringHelper.SafeJoin(0, Converter.ToString(data.absolutetimestamp), Converter.ToString(source.sourceid), Converter.ToString(count)))
                found += 1
            Next

            ' This is checked once per row, so a batch can exceed SEARCHRESULTBATCH by the hits of
            ' a single row.
            If results.Count >= SEARCHRESULTBATCH Then
                sendobjectsearchresults(context, results)
            End If
            ' found counts the results of this run only and is checked after the whole row, so one
            ' row can push it past searchcount.
            If found >= context.searchcount Then
                ' The next request continues after this entry.
                context.firststamp = data.absolutetimestamp + 1
                status = 2
                Exit While
            End If
        End While
        ' Remaining results are flushed before the final status, so the client receives all of
        ' them first.
        If results.Count > 0 Then sendobjectsearchresults(context, results)
        sendobjectsearchstatus(context.clientcontext, context.searchid, status)
    End Sub

    Private Sub sendobjectsearchresults(ByVal context As ObjectSearchContext, ByVal results As List(Of String))
        clientcommander.SendCommand(New String() {"neural", "searchresult", Converter.ToString(context.searchid), Converter.ToString(context.deviceid), StringHelper.SafeJoin(1, results.ToArray())}, context.clientcontext)
        ' Clearing the caller's list lets it keep filling the same list for the next batch.
        results.Clear()
    End Sub

    ''' <summary>
    ''' Runs on the search thread: compares the feature vector with the stored object features of
    ''' the devices (cosine similarity) and sends every match at or above the similarity. After
    ''' searchcount matches the search pauses (status 2) and a continue resumes it.
    ''' </summary>
    Private Sub processfeaturesearch(ByVal fscontext As FeatureSearchContext)
        Dim results As New List(Of String)
        ' The query norm is computed once and passed to featuresimilarity for every comparison.
        Dim vectornorm As Double = 0
        For Each v As Single In fscontext.vector
            vectornorm += v * v
        Next
        vectornorm = Math.Sqrt(vectornorm)
        ' An empty or all-zero query vector, or a missing device store, fails with status 1.
        If vectornorm = 0 OrElse fscontext.statedevicestore Is Nothing Then
            sendfeaturesearchstatus(fscontext.clientcontext, fscontext.searchid, 1)
            Return
        End If

        Dim status As Integer = 0
        ' The keys are copied because the loop writes back into statedevicestore.
        For Each deviceid As Short In New List(Of Short)(fscontext.statedevicestore.Keys)
            If deviceid < 1 OrElse deviceid > MAXDEVICES Then Continue For
            Dim engine As SceneEngine = baseneuralengines(deviceid - 1)
            If engine Is Nothing Then Continue For
            ' Each device resumes at its own saved stamp, but never earlier than firststamp.
            Dim startstamp As Long = Math.Max(fscontext.firststamp, fscontext.statedevicestore(deviceid))
            Dim items As SQLiteItemSet = engine.ReadData(startstamp, fscontext.laststamp)
            If items.ColumnCount = 0 Then Continue For
            ' lastmatch is rebuilt for each device in each run, so suppression carries neither
            ' across devices nor into a continue.
            Dim lastmatch As New Dictionary(Of Integer, Long)
            While items.Read()
                If fscontext.stopsearchhandle.WaitOne(0) Then Return
                Dim raw As Byte() = items.Item(1).rawdata
                If raw Is Nothing Then Continue While
                Dim data As ObjectData
                Try
                    data = ObjectData.FromBinaryData(raw)
                Catch ex As Exception
                    Continue While
                End Try
                For Each tracked As TrackedObject In data.trackedobjects
                    ' Only tracked objects that carry a float feature of the searched extratype
                    ' are compared.
                    If tracked.extradatafloat Is Nothing OrElse tracked.extratype <> fscontext.extratype Then Continue For
                    Dim similarity As Single = featuresimilarity(fscontext.vector, vectornorm, tracked.extradatafloat)
                    If similarity < fscontext.similarity Then Continue For
                    ' One match per tracked object within the reset interval.
                    Dim last As Long = 0
                    If lastmatch.TryGetValue(tracked.id, last) AndAlso data.absolutetimestamp - last <= fscontext.resetinterval Then Continue For
                    ' The stamp kept is that of the last reported match. For example, with
                    ' resetinterval 5 and matches at 0, 3 and 6, matches 0 and 6 are reported.
                    lastmatch(tracked.id) = data.absolutetimestamp
                    results.Add(StringHelper.SafeJoin(0, Converter.ToString(deviceid), Converter.ToString(data.absolutetimestamp), Converter.ToString(tracked.id), Converter.ToString(similarity)))
                    fscontext.stateresultcount += 1
                Next
                fscontext.staterowcount += 1
                fscontext.statetimestamp = data.absolutetimestamp
                If results.Count >= SEARCHRESULTBATCH Then sendfeaturesearchresults(fscontext, results)
                ' A searchcount of 0 or less never pauses. On a pause, the device resumes one
                ' stamp after this row, its id is recorded, and both loops are left.
                If fscontext.stateresultcount >= fscontext.searchcount AndAlso fscontext.searchcount > 0 Then
                    fscontext.statedevicestore(deviceid) = data.absolutetimestamp + 1
                    fscontext.statedeviceid = deviceid
                    status = 2
                    Exit For
                End If
            End While
            If status = 2 Then Exit For
            ' A device read to the end gets laststamp as its resume stamp, so in a later continue
            ' Math.Max starts it at laststamp.
            fscontext.statedevicestore(deviceid) = fscontext.laststamp
        Next
        If results.Count > 0 Then sendfeaturesearchresults(fscontext, results)
        ' The result count restarts at 0 only after a pause; a complete run keeps its total.
        If status = 2 Then fscontext.stateresultcount = 0
        sendfeaturesearchstatus(fscontext.clientcontext, fscontext.searchid, status)
    End Sub

    Private Function featuresimilarity(ByVal vector() As Single, ByVal vectornorm As Double, ByVal other() As Single) As Single
        ' Only the first min(length) components are compared, and both the dot product and the
        ' stored norm use just those. For example, query (1,0) against stored (1,1) gives 1 / (1 ×
        ' √2) ≈ 0.707.
        Dim n As Integer = Math.Min(vector.Length, other.Length)
        Dim dot As Double = 0
        Dim othernorm As Double = 0
        For i As Integer = 0 To n - 1
            dot += vector(i) * other(i)
            othernorm += other(i) * other(i)
        Next
        ' A zero stored vector yields similarity 0 instead of a division by zero.
        If othernorm = 0 Then Return 0
        Return CSng(dot / (vectornorm * Math.Sqrt(othernorm)))
    End Function

    Private Sub sendfeaturesearchresults(ByVal fscontext As FeatureSearchContext, ByVal results As List(Of String))
        clientcommander.SendCommand(New String() {"face", "searchresult", Converter.ToString(fscontext.searchid), StringHelper.SafeJoin(1, results.ToArray())}, fscontext.clientcontext)
        results.Clear()
    End Sub

#End Region

#Region " counters "

    ''' <summary>
    ''' Complex-event source number 1 maps to DEVICESOURCE.COMPLEXFIRST, 2 to the next value, and so
    ''' on; the result is combined with the server and device id.
    ''' </summary>
    Private Function getcountersource(ByVal deviceid As Short, ByVal sourceid As Integer) As Integer
        Return CommonShared.GetDeviceEventSource(serverrealid, deviceid, CType(DEVICESOURCE.COMPLEXFIRST + sourceid - 1, DEVICESOURCE))
    End Function

    ''' <summary>
    ''' The counter files sit beside the scene data; values are read back lazily per source
    ''' because the event source ids need the server id from the administrator.
    ''' </summary>
    Private Sub restorecounterdata()
        ' The cache is cleared after attaching, so values are read again from the newly attached
        ' files.
        counterengine.Attach(metascenepath)
        SyncLock complexcounters
            complexcounters.Clear()
        End SyncLock
        ' Without a server id no event source id can be built, so preloading is skipped and values
        ' load on first use.
        If serverrealid <= 0 Then Return
        For Each complexrow As MainServerDataSet.COMPLEXEVENTRow In serverdataset.COMPLEXEVENT.Select()
            getcountervalue(getcountersource(CShort(complexrow.deviceid), complexrow.sourceid))
        Next
    End Sub

    Private Function getcountervalue(ByVal eventsourceid As Integer) As Long
        SyncLock complexcounters
            Dim value As Long = 0
            ' A cache hit returns without touching the engine. A miss reads the stored value, or 0
            ' if there is none, and caches it; all of this happens under the lock.
            If complexcounters.TryGetValue(eventsourceid, value) Then Return value
            Dim serverid, deviceid As Short
            Dim source As DEVICESOURCE
            CommonShared.ParseDeviceEventSource(eventsourceid, serverid, deviceid, source)
            Dim stored As Long? = counterengine.ReadCounter(deviceid, eventsourceid, Long.MaxValue)
            value = If(stored.HasValue, stored.Value, 0)
            complexcounters(eventsourceid) = value
            Return value
        End SyncLock
    End Function

    Private Sub setcountervalue(ByVal eventsourceid As Integer, ByVal value As Long)
        Dim serverid, deviceid As Short
        Dim source As DEVICESOURCE
        CommonShared.ParseDeviceEventSource(eventsourceid, serverid, deviceid, source)
        SyncLock complexcounters
            complexcounters(eventsourceid) = value
        End SyncLock
        ' Only the cache update holds the lock; the save and all notifications run outside it.
        counterengine.SaveCounter(deviceid, eventsourceid, globaltimer.GetAbsoluteTimeStamp, value)

        Dim subscribers As HashSet(Of ConnectContext) = Nothing
        If countersubscribers.TryGetValue(eventsourceid, subscribers) Then
            For Each subscriber As ConnectContext In subscribers
                ' Live subscribers receive their connection id, the device and the 1-based complex
                ' source number (source - COMPLEXFIRST + 1).
                clientcommander.SendCommand(New String() {"counter", "live", Converter.ToString(subscriber.connection), Converter.ToString(deviceid), Converter.ToString(CInt(source) - DEVICESOURCE.COMPLEXFIRST + 1), Converter.ToString(value)}, subscriber.context)
            Next
        End If
        ' -1 broadcasts the value to every web subscriber.
        sendcounterwebvalue(eventsourceid, -1)
        sendcounteradminvalue(eventsourceid)
    End Sub

    Private Function getcounterdomid(ByVal eventsourceid As Integer) As String
        Dim serverid, deviceid As Short
        Dim source As DEVICESOURCE
        CommonShared.ParseDeviceEventSource(eventsourceid, serverid, deviceid, source)
        ' The row is matched by device and 1-based source number, and the first match's domid is
        ' used.
        Dim rows() As MainServerDataSet.COMPLEXEVENTRow = serverdataset.COMPLEXEVENT.Select("deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(CInt(source) - DEVICESOURCE.COMPLEXFIRST + 1))
        If rows.Length = 0 Then Return Nothing
        Return rows(0).domid
    End Function

    Private Sub sendcounteradminvalue(ByVal eventsourceid As Integer)
        If administratorcommander Is Nothing Then Return
        Dim domid As String = getcounterdomid(eventsourceid)
        ' Counters without a COMPLEXEVENT row are not sent. An empty domid is still sent here,
        ' whereas the web path drops it.
        If domid Is Nothing Then Return
        administratorcommander.SendCommand(New String() {"counter", "value", Converter.ToString(serverrealid), Converter.ToString(eventsourceid), domid, Converter.ToString(getcountervalue(eventsourceid))}, 0, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Sends a counter with a web element id to one web client, or to all of them for -1.
    ''' </summary>
    Private Sub sendcounterwebvalue(ByVal eventsourceid As Integer, ByVal clientcontext As Short)
        Dim domid As String = getcounterdomid(eventsourceid)
        If domid Is Nothing OrElse domid = "" Then Return
        Dim commanditem() As String = {"counter", "web", Converter.ToString(eventsourceid), domid, Converter.ToString(getcountervalue(eventsourceid))}
        ' A context of 0 or more sends to that one client only.
        If clientcontext >= 0 Then
            clientcommander.SendCommand(commanditem, clientcontext)
        Else
            ' ToArray snapshots the subscriber set before sending.
            For Each subscriber As Short In counterwebsubscribers.ToArray()
                clientcommander.SendCommand(commanditem, subscriber)
            Next
        End If
    End Sub

#End Region

#Region " mail "

    ''' <summary>
    ''' Mails a system notification (code 2001 and up) to every ADMINEMAIL account whose
    ''' notification mask holds it (bit code - 2001). The text comes from the mail template
    ''' "code.txt" of the language folder (first line subject, then body; %1 is replaced by
    ''' detail), else a plain line.
    ''' </summary>
    Private Sub runsystemnotifications(ByVal code As Integer, ByVal detail As String)
        ' Codes 2001 to 2031 map to mask bits 0 to 30; for example, code 2005 tests bit 4. Any
        ' other code sends nothing.
        Dim bit As Integer = code - 2001
        If bit < 0 OrElse bit > 30 Then Return
        Dim subject As String = servername & " - " & Converter.ToString(code)
        Dim body As String = If(detail, "")
        Dim template As String = mailpath & Converter.ToString(code) & ".txt"
        ' Template read errors are ignored, and the default subject (server name and code) and
        ' body (detail) are kept.
        Try
            If File.Exists(template) Then
                Dim lines() As String = File.ReadAllLines(template)
                If lines.Length > 0 Then subject = lines(0).Replace("%1", If(detail, ""))
                ' Lines after the first are joined with CRLF, and %1 is replaced in both subject
                ' and body.
                If lines.Length > 1 Then body = String.Join(vbCrLf, lines, 1, lines.Length - 1).Replace("%1", If(detail, ""))
            End If
        Catch ex As Exception
        End Try
        For Each emailrow As MainServerDataSet.ADMINEMAILRow In serverdataset.ADMINEMAIL.Select()
            If ((emailrow.notifications >> bit) And 1) = 0 Then Continue For
            ' Accounts without a recipient or server are skipped; matching messages are only
            ' queued here.
            If emailrow.addressto = "" OrElse emailrow.server = "" Then Continue For
            mailsender.QueueMessage(emailrow.addressto, subject, body, emailrow.server, emailrow.addressfrom, emailrow.username, emailrow.password, "", False, emailrow.tls)
        Next
    End Sub

    ''' <summary>
    ''' Mail accounts that use a central SMTP account of the administrator go back to their own
    ''' settings when the administrator no longer has that account.
    ''' </summary>
    Private Sub centralizesmtpstep()
        Dim changed As Boolean = False
        ' Only accounts that point at a central account (smtp > 0) are checked against the
        ' administrator's SMTP table.
        For Each emailrow As MainServerDataSet.ADMINEMAILRow In serverdataset.ADMINEMAIL.Select("smtp>0")
            If administratordataset.SMTP.Select("id=" & Converter.ToString(emailrow.smtp)).Length > 0 Then Continue For
            If runpreparedquery(serverdata, QUERYADMINEMAILSMTP, "UPDATE ADMINEMAIL SET smtp=0 WHERE id=?", emailrow.id) Then changed = True
        Next
        ' The dataset is refreshed once, after all updates, and only if at least one update
        ' succeeded.
        If changed Then refreshserverdataset("ADMINEMAIL", "id", "")
    End Sub

#End Region

#Region " external event API "

    ''' <summary>
    ''' The external event API listens on EVENTPORT (text in the EVENTENCODING code page).
    ''' </summary>
    Private Sub attachtcpreceiver()
        ' An existing receiver, or an event port of 0 or less, leaves everything unchanged.
        If tcpreceiver IsNot Nothing OrElse atssystem.eventport <= 0 Then Return
        tcpreceiver = New APITCPReceiver(APISERVERCONTEXT.SERVER)
        AddHandler tcpreceiver.IPFilter, AddressOf apiipfilterhandler
        AddHandler tcpreceiver.APIServerEvent, AddressOf apiservereventhandler
        AddHandler tcpreceiver.APIServerMeta, AddressOf apiservermetahandler
        ' A non-zero result from Open is logged as a warning. The receiver stays assigned, so
        ' later calls return early and do not retry.
        If tcpreceiver.Open(atssystem.eventport, atssystem.eventencoding, True) <> 0 Then
            writeloginfo("Event port " & Converter.ToString(atssystem.eventport) & " could not be opened.", EventLogEntryType.Warning)
        End If
    End Sub

    Private Sub apiipfilterhandler(ByVal address As String, ByRef allow As Boolean)
        ' Every address is accepted.
        allow = True
    End Sub

    Private Sub apiservereventhandler(ByVal status As Integer, ByVal deviceid As Short, ByVal eventcode As String, ByVal eventdata As String)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        ' Events are dropped when the central lock cannot be taken, and Finally releases the lock
        ' even if handling throws.
        If Not centrallock() Then Return
        Try
            customeventhandlercode(status, deviceid, eventcode, eventdata, True, 0)
        Finally
            centralunlock()
        End Try
    End Sub

    Private Sub apiservermetahandler(ByVal deviceid As Short, ByVal time As Long, ByVal eventcode As String, ByVal metatext As String)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        If Not centrallock() Then Return
        Try
            ' External metadata is stored with source NONE, the event code as text and the meta
            ' text as data. A time of 0 or less is replaced by the current absolute stamp.
            writemetadatastart(deviceid, DEVICESOURCE.NONE, If(eventcode, ""), If(metatext, ""), If(time > 0, time, globaltimer.GetAbsoluteTimeStamp))
        Finally
            centralunlock()
        End Try
    End Sub

#End Region

End Class
