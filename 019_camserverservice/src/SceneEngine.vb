' Stores timestamped binary scene records for one device in its own SQLite file, and reads them
' back either synchronously by time range or asynchronously per viewer context, reporting results
' through the ReadDataResult event. Every public method does nothing until Attach has set the
' path, and the file is opened lazily on the first save or read, with saves creating it from a
' scene.db template. Saves, deletes and context reads run on the thread pool, each holding an
' entry on the shared mutex until it finishes, and Close calls ReleaseWait on that mutex before
' closing the database. Each read context caches a window of rows around its last request, so
' nearby requests are answered from memory, and a save landing inside that window discards it.
Option Strict Off
Option Explicit On
Imports System.IO
Imports belnotec
Imports pelverex
Imports solrenor.Converter
Imports belnotec.ATSSystem
Imports pelverex.mASQL

Public Class SceneEngine

    ''' <summary>
    ''' Per-caller read state: the cached window [readfirststamp, readlaststamp) with its rows in
    ''' parallel ascending lists, the last request and response times, and the last save stamp
    ''' already checked.
    ''' </summary>
    Private Class ReadContext
        Public context As Integer
        Public reading As Boolean
        Public readlastrequesttime As Long
        Public readlastresponsetime As Long
        Public readlastemptytime As Long
        Public readfirststamp As Long
        Public readlaststamp As Long
        Public readtimelist As List(Of Long)
        Public readdatalist As List(Of Byte())
        Public readsceneid As Long
        Public readlastticks As Long
        Public readsavestamp As Long

        Public Sub New(ByVal context As Integer)
            readtimelist = New List(Of Long)
            readdatalist = New List(Of Byte())
            Me.context = context
        End Sub

        ''' <summary>
        ''' Appends each row's time, parsed from the first column's text, and its blob to the
        ''' parallel lists; rows without a blob are skipped so both lists stay the same length and
        ''' index-aligned.
        ''' </summary>
        Public Sub SceneDataCallback(ByVal row() As SQLiteItem, ByRef cancel As Boolean)
            If (row(1).rawdata IsNot Nothing) Then
                readtimelist.Add(ToLong(row(0).textdata, True))
                readdatalist.Add(row(1).rawdata)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Raised with the found row's time, or with the request time and the serialized empty object
    ''' when no row is close enough.
    ''' </summary>
    Public Event ReadDataResult(ByVal context As Integer, ByVal deviceid As Short, ByVal sceneid As Long, ByVal time As Long, ByVal data As Byte())
    Private scenepath As String
    Private scenedeviceid As Short
    ''' <summary>
    ''' Row cap for the window queries, appended as their LIMIT, and the count at which readdatatask
    ''' treats a window as truncated.
    ''' </summary>
    Private scenedatacount As Integer
    Private scenedatacontext As Integer
    Private scenedatafile As String
    Private scenepathattached As Boolean
    Private scenereadinitialized As Boolean
    Private scenewriteinitialized As Boolean
    Private scenedataopened As Boolean
    Private scenedata As SQLiteData
    Private mutex As New CommonSharedMutex
    Private Const INSERTQUERY As String = "INSERT INTO scene(time,data) VALUES(?,?)"
    Private Const DELETEQUERY As String = "DELETE FROM scene WHERE time<?"
    Private Const SELECTSINGLEQUERY1 As String = "SELECT time,data FROM scene WHERE time<=? ORDER BY time DESC LIMIT 1"
    Private Const SELECTSINGLEQUERY2 As String = "SELECT time,data FROM scene WHERE time>=? ORDER BY time LIMIT 1"
    Private Const SELECTMULTIQUERY As String = "SELECT time,data FROM scene WHERE time>=? AND time<? ORDER BY time LIMIT "
    Private Const SELECTMULTIQUERYDESC As String = "SELECT time,data FROM scene WHERE time>=? AND time<? ORDER BY time DESC LIMIT "
    ''' <summary>
    ''' With SECOND at 10,000,000 units, PRELOADACTIVATOR is 2 s, PRELOADINTERVAL 30 s,
    ''' INVALIDATEINTERVAL 1.5 s and KILLCONTEXTINTERVAL 120 s.
    ''' </summary>
    Private Const SECOND As Long = 10000000
    Private Const PRELOADACTIVATOR As Long = 20000000
    Private Const PRELOADINTERVAL As Long = 300000000
    Private Const INVALIDATEINTERVAL As Long = 15000000
    Private Const KILLCONTEXTINTERVAL As Long = 1200000000
    ''' <summary>
    ''' At most eight save tasks may be queued or running; further saves are dropped until one
    ''' completes.
    ''' </summary>
    Private Const MAXSAVESPENDING As Integer = 8
    Private Shared emptydata As New ObjectData
    Private Shared emptydataserialized As Byte() = emptydata.BinarySerialize(False, False, Nothing, Nothing)
    ''' <summary>
    ''' Guards savependingcounter and savelaststamp, which save tasks and ReadData share across
    ''' threads.
    ''' </summary>
    Private savehandle As New Threading.AutoResetEvent(True)
    Private savependingcounter As Integer
    Private savelaststamp As Long
    Private readcontextdictionary As New Dictionary(Of Integer, ReadContext)
    ''' <summary>
    ''' Serializes the lazy opening of the database between SaveData and both ReadData methods.
    ''' </summary>
    Private safehandle As New Threading.AutoResetEvent(True)

    Public Sub New(ByVal deviceid As Short, ByVal datacount As Integer, ByVal datacontext As Integer)
        scenedeviceid = deviceid
        scenedatacount = datacount
        scenedatacontext = datacontext
    End Sub

    Public Sub Attach(ByVal path As String)
        scenepath = path
        If (scenedatacontext = 0) Then
            ' The path is concatenated without a separator, so it must end with one; the suffix
            ' keeps the zero and non-zero data contexts in separate files.
            scenedatafile = scenepath + "data\" + solrenor.Converter.ToString(scenedeviceid) + "-n.db"
        Else
            scenedatafile = scenepath + "data\" + solrenor.Converter.ToString(scenedeviceid) + "-p.db"
        End If
        scenepathattached = True
    End Sub

    Public Sub Close()
        mutex.ReleaseWait()
        If (scenedataopened) Then
            scenedata.Close()
        End If
        ' Clearing the flags makes the next save or read run initializedata again.
        scenedataopened = False
        scenereadinitialized = False
        scenewriteinitialized = False
    End Sub

    Public Sub SaveData(ByVal time As Long, ByVal data As Byte())
        If (scenepathattached) Then
            safehandle.WaitOne()
            If (Not scenewriteinitialized) Then
                If (Not scenedataopened) Then
                    initializedata(True)
                End If
                ' Stays False when opening failed, so a later save retries creating and opening
                ' the file.
                scenewriteinitialized = scenedataopened
            End If
            safehandle.Set()
            If (scenedataopened) Then
                ' A save is dropped without notice if the mutex cannot be entered; when the
                ' pending cap is reached, the entry just taken is given back before returning.
                If (mutex.TryEnter()) Then
                    savehandle.WaitOne()
                    If (savependingcounter >= MAXSAVESPENDING) Then
                        savehandle.Set()
                        mutex.Leave()
                        Return
                    End If
                    savependingcounter += 1
                    savehandle.Set()
                    Threading.ThreadPool.QueueUserWorkItem(Sub() savedatatask(time, data))
                End If
            End If
        End If
    End Sub

    Private Sub savedatatask(ByVal time As Long, ByVal data As Byte())
        scenedata.RunOnce(100, time, data)
        savehandle.WaitOne()
        ' The stamp is published only after the insert has run, so ReadData sees the row in the
        ' database before it invalidates a cache for it.
        savelaststamp = time
        savependingcounter -= 1
        savehandle.Set()
        mutex.Leave()
    End Sub

    Public Sub DeleteData(ByVal time As Long)
        If (scenepathattached) Then
            If (scenedataopened) Then
                If (mutex.TryEnter()) Then
                    Threading.ThreadPool.QueueUserWorkItem(Sub() deletedatatask(time))
                End If
            End If
        End If
    End Sub

    Private Sub deletedatatask(ByVal time As Long)
        ' Prepared query 101 removes every row whose time is earlier than the given time.
        scenedata.RunOnce(101, time)
        mutex.Leave()
    End Sub

    ''' <summary>
    ''' Answers from the context's cache when possible; otherwise queues readdatatask, and either
    ''' path reports through ReadDataResult rather than a return value.
    ''' </summary>
    Public Sub ReadData(ByVal context As Integer, ByVal sceneid As Long, ByVal time As Long, ByVal direction As Boolean, ByVal ticks As Long)
        If (scenepathattached) Then
            safehandle.WaitOne()
            If (Not scenereadinitialized) Then
                If (Not scenedataopened) Then
                    initializedata(False)
                End If
                ' Marked done even if the file is missing, so reads stay unopened until a save
                ' creates and opens the file.
                scenereadinitialized = True
            End If
            safehandle.Set()
            If (scenedataopened) Then
                Dim readctx As ReadContext = Nothing
                If (Not readcontextdictionary.TryGetValue(context, readctx)) Then
                    readctx = New ReadContext(context)
                    ' The scene id is fixed when the context is created; later calls with another
                    ' id keep the first one.
                    readctx.readsceneid = sceneid
                    readcontextdictionary.Add(context, readctx)
                End If
                ' FreeContext ages contexts by this value.
                readctx.readlastticks = ticks
                ' A request arriving while this context's read is still in flight is dropped
                ' rather than queued.
                If (Not readctx.reading) Then
                    readctx.reading = True
                    If (readctx.readlastrequesttime = time) Then
                        readctx.reading = False
                        Return
                    End If
                    savehandle.WaitOne()
                    ' A save stamped inside this context's cached window [readfirststamp,
                    ' readlaststamp) makes the cache stale. Each context keeps the last save it
                    ' checked, so every context checks each save once.
                    Dim invalidatecache As Boolean = ((savelaststamp > 0) AndAlso (savelaststamp <> readctx.readsavestamp) AndAlso (savelaststamp >= readctx.readfirststamp) AndAlso (savelaststamp < readctx.readlaststamp))
                    readctx.readsavestamp = savelaststamp
                    savehandle.Set()
                    If (invalidatecache) Then
                        readctx.readfirststamp = 0
                        readctx.readlaststamp = 0
                    End If
                    If ((time >= readctx.readfirststamp) AndAlso (time < readctx.readlaststamp)) Then
                        ' Passed as True, the flag lets readfromcachedresult give up when time
                        ' lies past the cached rows in the travel direction; it then stays True
                        ' and the code below queries the database.
                        invalidatecache = True
                        readfromcachedresult(readctx, time, direction, invalidatecache)
                        If (Not invalidatecache) Then
                            readctx.readlastrequesttime = time
                            readctx.reading = False
                            Return
                        End If
                    End If
                    If (Not mutex.TryEnter()) Then
                        readctx.reading = False
                        Return
                    End If
                    Threading.ThreadPool.QueueUserWorkItem(Sub() readdatatask(readctx, time, direction))
                End If
            End If
        End If
    End Sub

    Private Sub readdatatask(ByVal readctx As ReadContext, ByVal time As Long, ByVal direction As Boolean)
        ' Requests within 2 s of the previous one count as playback and load a window; a farther
        ' jump is a seek. Example: last request at 100,000,000 and time 110,000,000 gives a
        ' forward window [90,000,000, 410,000,000).
        Dim presample As Boolean = (time >= readctx.readlastrequesttime)
        Dim loaddata As Boolean = (Math.Abs(time - readctx.readlastrequesttime) < PRELOADACTIVATOR)
        If (loaddata) Then
            If (presample) Then
                readctx.readfirststamp = time - PRELOADACTIVATOR
                readctx.readlaststamp = time + PRELOADINTERVAL
            Else
                readctx.readfirststamp = time - PRELOADINTERVAL
                readctx.readlaststamp = time + PRELOADACTIVATOR
            End If
        End If
        readctx.readtimelist.Clear()
        readctx.readdatalist.Clear()
        If (Not loaddata) Then
            ' A seek fetches one row: at or after time when direction is True (103), at or before
            ' it otherwise (102). Zeroing the window makes the next request miss the cache.
            scenedata.RunResultItem(If(direction, 103, 102), 0, AddressOf readctx.SceneDataCallback, time)
            readctx.readfirststamp = 0
            readctx.readlaststamp = 0
        Else
            scenedata.RunResultItem(If(presample, 104, 105), 0, AddressOf readctx.SceneDataCallback, readctx.readfirststamp, readctx.readlaststamp)
            If (Not presample) Then
                ' The descending query returns the rows nearest time first within the limit;
                ' reversing restores the ascending order BinarySearch needs.
                readctx.readtimelist.Reverse()
                readctx.readdatalist.Reverse()
            End If
            ' Hitting the query LIMIT means the window is truncated. Forward, laststamp is moved
            ' to the last returned row, and since the range check excludes it, reads at or past
            ' that row query again. Backward, firststamp is moved to the first returned row.
            If (readctx.readtimelist.Count >= scenedatacount) Then
                If (presample) Then
                    readctx.readlaststamp = readctx.readtimelist(readctx.readtimelist.Count - 1)
                Else
                    readctx.readfirststamp = readctx.readtimelist(0)
                End If
            End If
        End If
        readfromcachedresult(readctx, time, direction, False)
        readctx.readlastrequesttime = time
        readctx.reading = False
        mutex.Leave()
    End Sub

    Private Sub readfromcachedresult(ByVal readctx As ReadContext, ByVal time As Long, ByVal direction As Boolean, ByRef invalidatecache As Boolean)
        Dim datatime As Long
        Dim index As Integer
        If (readctx.readtimelist.Count > 0) Then
            ' BinarySearch returns the complement of the insertion point on a miss. Example: times
            ' 100,000,000 and 110,000,000 with time 105,000,000 give insertion point 1, so forward
            ' picks 110,000,000 and backward picks index 0, 100,000,000.
            index = readctx.readtimelist.BinarySearch(time)
            If (index < 0) Then
                index = Not (index)
                If (invalidatecache) Then
                    If ((direction AndAlso (index = readctx.readtimelist.Count)) OrElse ((Not direction) AndAlso (index = 0))) Then
                        Return
                    End If
                End If
                If (Not direction) Then
                    index -= 1
                End If
            End If
            If ((index >= 0) AndAlso (index < readctx.readtimelist.Count)) Then
                datatime = readctx.readtimelist(index)
            End If
        End If
        Dim data As Byte()
        ' A row more than 1.5 s from the requested time is treated as no data; an empty list
        ' leaves datatime 0 and lands here too.
        If ((datatime > 0) AndAlso (Math.Abs(time - datatime) < INVALIDATEINTERVAL)) Then
            data = readctx.readdatalist(index)
        Else
            data = emptydataserialized
            datatime = 0
        End If
        Dim loadresult As Boolean
        ' The event fires only when the answered row changes; repeated empty answers fire again
        ' only when the request time has moved more than 3 s from the last empty one.
        If (datatime <> readctx.readlastresponsetime) Then
            readctx.readlastresponsetime = datatime
            loadresult = True
        ElseIf (datatime = 0) AndAlso (Math.Abs(time - readctx.readlastemptytime) > 30000000) Then
            ' minimaze spam
            readctx.readlastemptytime = time
            loadresult = True
        End If
        If (loadresult) Then
            If (datatime = 0) Then
                datatime = time
            End If
            RaiseEvent ReadDataResult(readctx.context, scenedeviceid, readctx.readsceneid, datatime, data)
        End If
        ' Reaching here means the request was answered, so the caller must not query the database.
        invalidatecache = False
    End Sub

    Public Function ReadData(ByVal firststamp As Long, ByVal laststamp As Long) As SQLiteItemSet
        If (scenepathattached) Then
            safehandle.WaitOne()
            If (Not scenereadinitialized) Then
                If (Not scenedataopened) Then
                    initializedata(False)
                End If
                scenereadinitialized = True
            End If
            safehandle.Set()
            If (scenedataopened) Then
                ' No callback is given here, so the rows come back in the returned set.
                ' The mutex fails only once Close has begun; the read is then refused.
                If (Not mutex.TryEnter()) Then
                    Return SQLiteItemSet.Error()
                End If
                Try
                    ' Uses query 104, so at most scenedatacount rows in ascending time order are
                    ' returned from the start of the range.
                    ReadData = scenedata.RunResultItem(104, 0, Nothing, firststamp, laststamp)
                Finally
                    mutex.Leave()
                End Try
            Else
                ReadData = SQLiteItemSet.Error()
            End If
        Else
            ReadData = SQLiteItemSet.Error()
        End If
    End Function

    Public Sub FreeContext(ByVal currentticks As Long)
        Dim deletelist As List(Of Integer)
        If (scenepathattached) Then
            deletelist = New List(Of Integer)
            For Each ro As KeyValuePair(Of Integer, ReadContext) In readcontextdictionary
                ' Drops contexts whose last ticks are over 30 s ahead of currentticks or over 120
                ' s behind it.
                If (currentticks < ro.Value.readlastticks - PRELOADINTERVAL) OrElse (currentticks - ro.Value.readlastticks > KILLCONTEXTINTERVAL) Then
                    deletelist.Add(ro.Key)
                End If
            Next
            ' Keys are removed after the enumeration, since changing a Dictionary inside For Each
            ' throws.
            For Each ro As Integer In deletelist
                readcontextdictionary.Remove(ro)
            Next
        End If
    End Sub

    Private Sub initializedata(ByVal forcecreate As Boolean)
        If (Not File.Exists(scenedatafile)) Then
            If (Not forcecreate) Then
                Return
            End If
            Try
                ' A failed copy leaves the database unopened; the next save tries again.
                File.Copy(scenepath + "scene.db", scenedatafile)
            Catch ex As Exception
                Return
            End Try
        End If
        scenedata = New SQLiteData
        ' The ids prepared below are the ones the RunOnce and RunResultItem calls refer to: 100
        ' insert, 101 delete, 102 and 103 single rows, 104 and 105 ascending and descending
        ' windows.
        scenedataopened = scenedata.Open(scenedatafile, SQLiteOpenFlags.ReadWrite)
        If (scenedataopened) Then
            scenedata.PrepareQuery(100, INSERTQUERY)
            scenedata.PrepareQuery(101, DELETEQUERY)
            scenedata.PrepareQuery(102, SELECTSINGLEQUERY1)
            scenedata.PrepareQuery(103, SELECTSINGLEQUERY2)
            scenedata.PrepareQuery(104, SELECTMULTIQUERY + solrenor.Converter.ToString(scenedatacount))
            scenedata.PrepareQuery(105, SELECTMULTIQUERYDESC + solrenor.Converter.ToString(scenedatacount))
        End If
    End Sub

End Class
