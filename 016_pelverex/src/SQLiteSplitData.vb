' Spreads one table across many SQLite files, one per UTC day and per part of that day, named
' template-YYYYMMDD-split.db inside datapath & dataname, each new file copied from datapath &
' template.db. Opened files are cached as SplitContext entries keyed day * 100 + split; every use
' takes a context through lockdayandsplitcontext and returns it through unlockdayandsplitcontext,
' with an AutoResetEvent guarding the cache. Query methods turn a timestamp range into a range of
' files and pass one result set through each file in turn so the rows collect. PeriodicFreeContext
' closes contexts idle past their expiry, and PeriodicClearData deletes files from earlier days.
' Queries must be registered before a file is opened, since they are prepared only at open.
Imports dalbemex
Imports solrenor

Public Class SQLiteSplitData
    ''' <summary>
    ''' Added to globaltimer.GetRelativeTimeStamp when the last lock is released;
    ''' PeriodicFreeContext closes the context once it is given a timestamp beyond that sum.
    ''' </summary>
    Private Const SPLITUNLOCKTIME As Long = 1200000000
    Private globaltimer As MainTimer
    Private datapath As String
    Private datatemplate As String
    Private dataname As String
    Private datasplit As Integer
    ''' <summary>
    ''' Key to SQL text; Add throws on a duplicate key, and files already open do not get queries
    ''' registered later.
    ''' </summary>
    Private queries As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Key is day * 100 + split, e.g. day 20211018 and split 2 give 2021101802.
    ''' </summary>
    Private splitcontextstore As New Dictionary(Of Integer, SplitContext) '20211018YYYYMMDDsplit
    ''' <summary>
    ''' Starts signaled, so the first WaitOne passes; WaitOne then Set works as a lock over the
    ''' cache and lock counters, and every exit path must call Set or all later callers block.
    ''' </summary>
    Private splitcontexthandle As New Threading.AutoResetEvent(True)
    Private extraoptionfloattohalf As Boolean

    Private Class SplitContext
        Public baseday As Integer
        Public basesplit As Integer
        Public basekey As Integer
        Public coredata As SQLiteData
        Public lockcounter As Integer
        ''' <summary>
        ''' Long.MaxValue while locked; after the last unlock it is the time after which
        ''' PeriodicFreeContext may close the file.
        ''' </summary>
        Public lockfreetimestamp As Long
        ''' <summary>
        ''' Set when the file's day is due for deletion while the context is still cached;
        ''' lockdayandsplitcontext then refuses it.
        ''' </summary>
        Public flaginvalid As Boolean
        ''' <summary>
        ''' Set by PeriodicFreeContext on a closed, invalid context so the next PeriodicClearData
        ''' deletes its file and drops the entry.
        ''' </summary>
        Public flagdelete As Boolean
    End Class
    ''' <summary>
    ''' split is the number of parts per day; each part covers 24 \ split hours, so it must lie
    ''' between 1 and 24.
    ''' </summary>
    Public Sub New(timer As MainTimer, path As String, template As String, name As String, split As Integer)
        globaltimer = timer
        datapath = path
        datatemplate = template
        dataname = name
        datasplit = split
    End Sub
    Public Sub SetExtraOption(extraoption As SQLITEEXTRAOPTION, value As Boolean)
        Select Case extraoption
            Case SQLITEEXTRAOPTION.FLOATTOHALF
                extraoptionfloattohalf = value
        End Select
    End Sub
    Public Sub RegisterQuery(key As Integer, query As String)
        queries.Add(key, query)
    End Sub
    ''' <summary>
    ''' Opens with write True, so a missing file is first created from the template; returns False
    ''' if no context could be had.
    ''' </summary>
    Public Function RunOnce(timestamp As Long, key As Integer, ParamArray params() As Object) As Boolean
        Dim myday As Integer, mysplit As Integer
        Dim currentcontext As SplitContext
        converttimestamptodayandsplit(timestamp, myday, mysplit)
        currentcontext = lockdayandsplitcontext(myday, mysplit, True)
        Dim result = False
        If currentcontext IsNot Nothing Then
            result = currentcontext.coredata.RunOnce(key, params)
            unlockdayandsplitcontext(currentcontext)
        End If
        Return result
    End Function
    ''' <summary>
    ''' The first file that exists gets firstquery and every later one otherquery; a callback that
    ''' sets Cancel ends the walk early with the rows read so far.
    ''' </summary>
    Public Function RunResult(columns As Integer, firststamp As Long, laststamp As Long, firstquery As String, otherquery As String, callback As TextDataCallback) As SQLiteResultSet
        Dim firstday As Integer, firstsplit As Integer, lastday As Integer, lastsplit As Integer 'from base date, first start throw date away, avoid TMI drift
        Dim currentcontext As SplitContext
        converttimestamptodayandsplit(firststamp, firstday, firstsplit)
        converttimestamptodayandsplit(laststamp, lastday, lastsplit)
        Dim result As New SQLiteResultSet(columns)
        Dim firstpass As Boolean = True
        ' Days run as plain YYYYMMDD integers, so numbers that are not dates are tried too and
        ' skipped because no file has them; 20211231 to 20220101 visits 8871 values.
        For i = firstday To lastday '20211018YYYYMMDDsplit
            ' Only the first day starts at firstsplit and only the last day ends at lastsplit;
            ' with 4 splits, 07:00 one day to 13:00 the next reads splits 1 to 3, then 0 to 2.
            Dim firstj As Integer = If(i = firstday, firstsplit, 0)
            Dim lastj As Integer = If(i = lastday, lastsplit, datasplit - 1)
            For j = firstj To lastj
                ' firstpass clears after the file check, so the first file found gets firstquery
                ' and every later file gets otherquery.
                Dim currentquery As String = If(firstpass, firstquery, otherquery)
                currentcontext = lockdayandsplitcontext(i, j, False)
                If currentcontext Is Nothing Then Continue For
                firstpass = False
                ' The set is passed in and handed back, so rows from every file land in one
                ' result.
                result = currentcontext.coredata.RunResult(result, currentquery, callback)
                unlockdayandsplitcontext(currentcontext)
                ' A zero-column set from any file discards all rows gathered so far.
                If result.ColumnCount = 0 Then Return SQLiteResultSet.Error 'bubble up the error
                If result.Cancel Then Return result
            Next

        Next
        Return result
    End Function
    ''' <summary>
    ''' Stops once RowCount reaches limit, with limit 0 or less meaning none; the check runs after a
    ''' whole file, so the result can exceed limit.
    ''' </summary>
    Public Function RunResult(columns As Integer, firststamp As Long, laststamp As Long, firstquery As String, otherquery As String, limit As Integer) As SQLiteResultSet
        Dim firstday As Integer, firstsplit As Integer, lastday As Integer, lastsplit As Integer 'from base date, first start throw date away, avoid TMI drift
        Dim currentcontext As SplitContext
        converttimestamptodayandsplit(firststamp, firstday, firstsplit)
        converttimestamptodayandsplit(laststamp, lastday, lastsplit)
        Dim result As New SQLiteResultSet(columns)
        Dim firstpass As Boolean = True
        For i = firstday To lastday '20211018YYYYMMDDsplit
            Dim firstj As Integer = If(i = firstday, firstsplit, 0)
            Dim lastj As Integer = If(i = lastday, lastsplit, datasplit - 1)
            For j = firstj To lastj
                Dim currentquery As String = If(firstpass, firstquery, otherquery)
                currentcontext = lockdayandsplitcontext(i, j, False)
                If currentcontext Is Nothing Then Continue For
                firstpass = False
                result = currentcontext.coredata.RunResult(result, currentquery, Nothing)
                unlockdayandsplitcontext(currentcontext)
                If result.ColumnCount = 0 Then Return SQLiteResultSet.Error 'bubble up the error
                If limit > 0 AndAlso result.RowCount >= limit Then Return result
            Next

        Next
        Return result
    End Function
    ''' <summary>
    ''' Runs the registered query key with the same params on every file in the range, with no
    ''' first-file query.
    ''' </summary>
    Public Function RunResult(columns As Integer, firststamp As Long, laststamp As Long, key As Integer, limit As Integer, ParamArray params() As Object) As SQLiteResultSet
        Dim firstday As Integer, firstsplit As Integer, lastday As Integer, lastsplit As Integer 'from base date, first start throw date away, avoid TMI drift
        Dim currentcontext As SplitContext
        converttimestamptodayandsplit(firststamp, firstday, firstsplit)
        converttimestamptodayandsplit(laststamp, lastday, lastsplit)
        Dim result As New SQLiteResultSet(columns)
        For i = firstday To lastday '20211018YYYYMMDDsplit
            Dim firstj As Integer = If(i = firstday, firstsplit, 0)
            Dim lastj As Integer = If(i = lastday, lastsplit, datasplit - 1)
            For j = firstj To lastj
                currentcontext = lockdayandsplitcontext(i, j, False)
                If currentcontext Is Nothing Then Continue For
                result = currentcontext.coredata.RunResult(result, key, Nothing, params)
                unlockdayandsplitcontext(currentcontext)
                If result.ColumnCount = 0 Then Return SQLiteResultSet.Error 'bubble up the error
                If limit > 0 AndAlso result.RowCount >= limit Then Return result
            Next

        Next
        Return result
    End Function
    ''' <summary>
    ''' Item rows instead of text; blobtype and callback go to each file's query, and Cancel stops
    ''' the walk.
    ''' </summary>
    Public Function RunResultItem(columns As Integer, firststamp As Long, laststamp As Long, key As Integer, blobtype As Integer, callback As ItemDataCallback, ParamArray params() As Object) As SQLiteItemSet
        Dim firstday As Integer, firstsplit As Integer, lastday As Integer, lastsplit As Integer 'from base date, first start throw date away, avoid TMI drift
        Dim currentcontext As SplitContext
        converttimestamptodayandsplit(firststamp, firstday, firstsplit)
        converttimestamptodayandsplit(laststamp, lastday, lastsplit)
        Dim result As New SQLiteItemSet(columns)
        For i = firstday To lastday '20211018YYYYMMDDsplit
            Dim firstj As Integer = If(i = firstday, firstsplit, 0)
            Dim lastj As Integer = If(i = lastday, lastsplit, datasplit - 1)
            For j = firstj To lastj
                currentcontext = lockdayandsplitcontext(i, j, False)
                If currentcontext Is Nothing Then Continue For
                result = currentcontext.coredata.RunResultItem(result, key, blobtype, callback, params)
                unlockdayandsplitcontext(currentcontext)
                If result.ColumnCount = 0 Then Return SQLiteItemSet.Error 'bubble up the error
                If result.Cancel Then Return result
            Next

        Next
        Return result
    End Function
    ''' <summary>
    ''' direction False walks backwards, so firststamp must be the later time: days count down from
    ''' firstday to lastday and splits from firstsplit down; from day 20211018 split 2 to day
    ''' 20211017 split 1 it reads splits 2, 1, 0, then datasplit - 1 down to 1.
    ''' </summary>
    Public Function RunResultItem(columns As Integer, firststamp As Long, laststamp As Long, key As Integer, limit As Integer, direction As Boolean, ParamArray params() As Object) As SQLiteItemSet
        Dim firstday As Integer, firstsplit As Integer, lastday As Integer, lastsplit As Integer 'from base date, first start throw date away, avoid TMI drift
        Dim currentcontext As SplitContext
        converttimestamptodayandsplit(firststamp, firstday, firstsplit)
        converttimestamptodayandsplit(laststamp, lastday, lastsplit)
        Dim result As New SQLiteItemSet(columns)
        If direction Then
            For i = firstday To lastday
                Dim firstj As Integer = If(i = firstday, firstsplit, 0)
                Dim lastj As Integer = If(i = lastday, lastsplit, datasplit - 1)
                For j = firstj To lastj
                    currentcontext = lockdayandsplitcontext(i, j, False)
                    If currentcontext Is Nothing Then Continue For
                    result = currentcontext.coredata.RunResultItem(result, key, 0, Nothing, params)
                    unlockdayandsplitcontext(currentcontext)
                    If result.ColumnCount = 0 Then Return SQLiteItemSet.Error 'bubble up the error
                    If limit > 0 AndAlso result.RowCount >= limit Then Return result
                Next

            Next
        Else
            For i = firstday To lastday Step -1
                Dim firstj As Integer = If(i = firstday, firstsplit, datasplit - 1)
                Dim lastj As Integer = If(i = lastday, lastsplit, 0)
                For j = firstj To lastj Step -1
                    currentcontext = lockdayandsplitcontext(i, j, False)
                    If currentcontext Is Nothing Then Continue For
                    result = currentcontext.coredata.RunResultItem(result, key, 0, Nothing, params)
                    unlockdayandsplitcontext(currentcontext)
                    If result.ColumnCount = 0 Then Return SQLiteItemSet.Error 'bubble up the error
                    If limit > 0 AndAlso result.RowCount >= limit Then Return result
                Next
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns the first cell of the first row from the newest file that yields one, as a Long; 0
    ''' when the folder, the files or any row is missing.
    ''' </summary>
    Public Function GetMaxValue(query As String) As Long
        Dim myday As Integer, mysplit As Integer
        Dim currentcontext As SplitContext
        If Not IO.Directory.Exists(datapath & dataname) Then Return 0
        Dim datafiles() As String
        Try
            datafiles = IO.Directory.GetFiles(datapath & dataname, "*.db")
        Catch ex As Exception
            Return 0
        End Try
        If datafiles.Length = 0 Then Return 0
        ' Names share the template prefix and hold a fixed 8-digit date and one split digit, so a
        ' name sort is a time sort and the loop starts at the newest.
        Array.Sort(datafiles)
        For i = datafiles.Length - 1 To 0 Step -1
            getdayandsplitfromfile(datafiles(i), myday, mysplit)
            ' A name that does not parse gives day 0 and is skipped.
            If myday <= 0 Then Continue For
            currentcontext = lockdayandsplitcontext(myday, mysplit, False)
            Dim result As SQLiteResultSet = Nothing
            If currentcontext IsNot Nothing Then
                result = currentcontext.coredata.RunResult(query)
                unlockdayandsplitcontext(currentcontext)
                If result.Read Then
                    Return Converter.ToLong(result.Item(0))
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Deletes every split file of each day before the timestamp's day; the current day and later
    ''' stay.
    ''' </summary>
    Public Sub PeriodicClearData(timestamp As Long)
        If Not IO.Directory.Exists(datapath & dataname) Then Exit Sub
        Dim datafiles() As String
        Try
            datafiles = IO.Directory.GetFiles(datapath & dataname, "*.db")
        Catch ex As Exception
            Exit Sub
        End Try
        Dim myday As Integer, mysplit As Integer
        Dim currentcontext As SplitContext
        converttimestamptodayandsplit(timestamp, myday, mysplit)
        Dim deletelist As New List(Of Integer)
        Dim fileday As Integer
        For i = 0 To datafiles.Length - 1
            Dim targetfile = datafiles(i)
            Dim filesplit As Integer = 0
            getdayandsplitfromfile(targetfile, fileday, filesplit) 'could ignore filesplit. They only differ in lock key usage
            If fileday = 0 Then Continue For
            If fileday >= myday Then Continue For
            ' A day appears once per file found, so it may repeat; File.Delete does not throw on a
            ' missing file, so repeats do no harm.
            deletelist.Add(fileday) 'to avoid enumerable collection modification
        Next
        currentcontext = Nothing
        ' The lock is held through all deletions so no context can be opened on a file being
        ' removed.
        splitcontexthandle.WaitOne()
        For i = 0 To deletelist.Count - 1
            fileday = deletelist(i)
            For j = 0 To datasplit - 1
                Dim currentkey = fileday * 100 + j
                ' A cached context not yet closed keeps its file: it is marked invalid so no new
                ' lock takes it, and once PeriodicFreeContext closes it and sets flagdelete, a
                ' later pass deletes the file.
                If splitcontextstore.TryGetValue(currentkey, currentcontext) AndAlso Not currentcontext.flagdelete Then
                    currentcontext.flaginvalid = True
                    Continue For
                End If
                Dim targetfile = datapath & dataname & "\" & datatemplate & "-" & Converter.ToString(fileday) & "-" & Converter.ToString(j) & ".db"
                Try
                    IO.File.Delete(targetfile)
                    IO.File.Delete(targetfile & "-wal")
                Catch ex As Exception

                End Try
                ' TryGetValue resets currentcontext to Nothing when the key is absent, so only
                ' entries that existed are removed.
                If currentcontext IsNot Nothing Then splitcontextstore.Remove(currentkey)
            Next
        Next
        splitcontexthandle.Set()
    End Sub
    ''' <summary>
    ''' Closes each context whose expiry is before timestamp; a locked context holds Long.MaxValue
    ''' and is never closed here. Invalid contexts stay cached with flagdelete so PeriodicClearData
    ''' can finish them.
    ''' </summary>
    Public Sub PeriodicFreeContext(timestamp As Long)
        Dim deletelist As New List(Of Integer)
        splitcontexthandle.WaitOne()
        For Each kvp As KeyValuePair(Of Integer, SplitContext) In splitcontextstore
            If timestamp > kvp.Value.lockfreetimestamp Then
                kvp.Value.coredata.Close()
                If Not kvp.Value.flaginvalid Then
                    deletelist.Add(kvp.Key)
                Else
                    kvp.Value.flagdelete = True
                End If
            End If
        Next
        ' Removal waits until after the loop because changing a Dictionary during For Each throws.
        deletelist.ForEach(Sub(key) splitcontextstore.Remove(key))
        splitcontexthandle.Set()
    End Sub
    ''' <summary>
    ''' Closes every cached file and empties the cache; a later lock reopens files from disk.
    ''' </summary>
    Public Sub Close()
        For Each kvp As KeyValuePair(Of Integer, SplitContext) In splitcontextstore
            kvp.Value.coredata.Close()
        Next
        splitcontextstore.Clear()
    End Sub
    Private Sub converttimestamptodayandsplit(timestamp As Long, ByRef day As Integer, ByRef split As Integer)
        ' timestamp is a Windows file time, 100 ns ticks since 1601 UTC, so days follow UTC dates.
        Dim converteddate = DateTime.FromFileTimeUtc(timestamp) 'dont care if errors in deep past
        day = converteddate.Year * 10000 + converteddate.Month * 100 + converteddate.Day
        ' Each split spans 24 \ datasplit hours and the last absorbs the remainder: with 5 splits
        ' each is 4 hours, and hour 22 gives 5, capped to 4.
        split = Math.Min(converteddate.Hour \ (24 \ datasplit), datasplit - 1)
    End Sub
    ''' <summary>
    ''' Returns a cached or newly opened context with its lock count raised, or Nothing when reading
    ''' a missing file, when the context is invalid, or when the folder, template copy or open
    ''' fails; each non-Nothing result must be paired with unlockdayandsplitcontext.
    ''' </summary>
    Private Function lockdayandsplitcontext(day As Integer, split As Integer, write As Boolean) As SplitContext
        Dim currentkey = day * 100 + split
        Dim currentcontext As SplitContext = Nothing
        splitcontexthandle.WaitOne()
        If Not splitcontextstore.TryGetValue(currentkey, currentcontext) Then
            currentcontext = New SplitContext With {.baseday = day, .basesplit = split, .basekey = currentkey, .coredata = New SQLiteData}
            currentcontext.coredata.SetExtraOption(SQLITEEXTRAOPTION.FLOATTOHALF, extraoptionfloattohalf)
            Dim dirname As String = datapath & dataname
            Dim filename As String = datapath & dataname & "\" & datatemplate & "-" & Converter.ToString(day) & "-" & Converter.ToString(split) & ".db"
            If Not IO.File.Exists(filename) Then
                If Not write Then
                    splitcontexthandle.Set()
                    Return Nothing 'let it fallthrough. We have nothing to read, and made no changes to the global scope (except the short lock out)
                End If
                'we want to write, but we cant' we have no working database to use as a container
                If Not IO.Directory.Exists(dirname) Then
                    Try
                        IO.Directory.CreateDirectory(dirname)
                    Catch ex As Exception
                        splitcontexthandle.Set()
                        Return Nothing 'bad...
                    End Try
                End If
                'finally we copy the template over
                Try
                    IO.File.Copy(datapath & datatemplate & ".db", filename)
                Catch ex As Exception
                    splitcontexthandle.Set()
                    Return Nothing 'bad ...
                End Try

            End If
            ' On failure the context is not cached, so the next call tries again; a template copy
            ' made above stays on disk.
            If Not currentcontext.coredata.Open(filename) Then
                splitcontexthandle.Set()
                Return Nothing
            End If
            ' Every registered query is prepared under its key so keyed RunOnce and RunResult
            ' calls work on this file.
            For Each kvp As KeyValuePair(Of Integer, String) In queries
                currentcontext.coredata.PrepareQuery(kvp.Key, kvp.Value)
            Next
            splitcontextstore.Add(currentkey, currentcontext)
        Else
            If currentcontext.flaginvalid Then
                splitcontexthandle.Set()
                Return Nothing
            End If
        End If
        currentcontext.lockcounter += 1
        ' Long.MaxValue keeps PeriodicFreeContext from closing a file while anyone holds it.
        currentcontext.lockfreetimestamp = Long.MaxValue
        splitcontexthandle.Set()
        Return currentcontext
    End Function
    Private Sub unlockdayandsplitcontext(context As SplitContext)
        splitcontexthandle.WaitOne()
        context.lockcounter -= 1
        ' Only the last release sets an expiry; without a timer the value stays Long.MaxValue and
        ' PeriodicFreeContext never closes the file.
        If context.lockcounter = 0 AndAlso globaltimer IsNot Nothing Then
            context.lockfreetimestamp = globaltimer.GetRelativeTimeStamp + SPLITUNLOCKTIME
        End If
        splitcontexthandle.Set()
    End Sub
    ''' <summary>
    ''' Reads day and split back from a name like data-20211018-2.db; any mismatch leaves both 0,
    ''' and only one split digit is accepted, so splits 0 to 9.
    ''' </summary>
    Private Sub getdayandsplitfromfile(file As String, ByRef day As Integer, ByRef split As Integer)
        day = 0
        split = 0
        'Microsoft hardcode the .db extension; making this bit a tad awkward
        Dim index As Integer = file.LastIndexOf(IO.Path.DirectorySeparatorChar)
        index = file.IndexOf("-"c, index + 1)
        Dim limit As Integer = file.IndexOf("."c, index + 1)
        If index = -1 OrElse limit = -1 OrElse limit <= index Then Exit Sub
        ' The text between the first '-' after the folder and the next '.' is "20211018-2" in that
        ' example.
        Dim filenameonly = file.Substring(index + 1, limit - index - 1)
        index = filenameonly.IndexOf("-"c)
        If index = -1 Then Exit Sub
        Dim date_s = filenameonly.Substring(0, index)
        Dim split_s = filenameonly.Substring(index + 1)
        Dim temp_day As Integer, temp_split As Integer
        If date_s.Length <> 8 OrElse Not Integer.TryParse(date_s, temp_day) Then Exit Sub
        If split_s.Length <> 1 OrElse Not Integer.TryParse(split_s, temp_split) Then Exit Sub
        day = temp_day
        split = temp_split
    End Sub
End Class
