Imports System.IO
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.Globalization
Imports belnotec
Imports pelverex
Imports dalbemex
Imports solrenor

''' <summary>
''' The start chain of the service (paths, databases, data set, timers and threads), its periodic
''' work and its shutdown.
''' </summary>
Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region " start constants "
    Private Const SCHEMAFOLDER As String = "schema\"
    Private Const LOGFILENAME As String = "service.log"
    Private Const LOGMAXSIZE As Long = 16 * MBSIZE
    Private Const SPLITPERDAY As Integer = 4
    Private Const TEMPFILEMAXHOURS As Integer = 24
    Private Const SPACEERRORLIMIT As Long = GBSIZE
    Private Const SPACEWARNINGPERCENT As Long = 5
    Private Const MAXDEVICES As Integer = 999
    Private Const MINWORKERTHREADS As Integer = 64
    Private Const QUERYSAVEBASE As Integer = 9000
#End Region

    Private logfilepath As String
    Private preparedsavequeries As New Dictionary(Of String, Integer)
    Private lastbaseutcoffset As Integer

#Region " central lock "
    ''' <summary>
    ''' Enters the service's central section: False once the service is stopping (the shared mutex
    ''' is released), else waits for the section.
    ''' </summary>
    Private Function centrallock() As Boolean
        If sharedmutex Is Nothing Then Interlocked.CompareExchange(sharedmutex, New CommonSharedMutex, Nothing)
        If Not sharedmutex.TryEnter() Then Return False
        centralhandle.WaitOne()
        Return True
    End Function

    Private Sub centralunlock()
        centralhandle.Set()
        sharedmutex.Leave()
    End Sub
#End Region

#Region " paths, files and databases "
    ' The folders of the service, all below the program's folder (rootpath). Joined with "\" as
    ' the rest of the code does (MONO_IOMAP=all under Mono).
    Private Sub preparepaths()
        If rootpath IsNot Nothing Then Return
        ' the folder of this assembly: under mono-service the domain's base folder is the host's
        exepath = programfolder()
        rootpath = exepath
        datapath = rootpath & "data\"
        mailpath = rootpath & "mail\"
        updatepath = rootpath & "update\"
        updatebinpath = updatepath & "bin\"
        addonlprpath = rootpath & "addon\lpr\"
        addonuicpath = rootpath & "addon\uic\"
        recordindexpathold = rootpath & "recordindex\"
        fakepath = rootpath & "fake\"
        importpath = rootpath & "import\"
        logpath = rootpath & "log\"
        httprootpath = rootpath & "http\"
        httpexportpath = httprootpath & "export\"
        sslcertificatespath = rootpath & "ssl\"
        dnnpath = rootpath & "dnn\"
        dnnbenchmarkpath = dnnpath & "benchmark\"
        connectpath = rootpath & "connect\"
        edgepath = rootpath & "edge\"
        recoverpath = rootpath & "recover\"
        diagpath = rootpath & "diag\"
        setmetapaths(rootpath & "meta\")
        logfilepath = logpath & LOGFILENAME
    End Sub

    Private Shared Function programfolder() As String
        Return Path.GetDirectoryName(GetType(sServer).Assembly.Location) & Path.DirectorySeparatorChar
    End Function

    Private Sub setmetapaths(ByVal metaroot As String)
        If Not metaroot.EndsWith("\") AndAlso Not metaroot.EndsWith("/") Then metaroot &= "\"
        metascenepath = metaroot & "scene\"
        metafacepath = metaroot & "face\"
        metapersonpath = metaroot & "person\"
        metavehiclepath = metaroot & "vehicle\"
        metatransactpath = metaroot & "transact\"
    End Sub

    ''' <summary>
    ''' The databases of a new data folder are made from the schema files beside the program; an
    ''' existing database keeps its rows.
    ''' </summary>
    Private Function checkdbdata() As Boolean
        preparepaths()
        Try
            Directory.CreateDirectory(datapath)
            If Not createdatabase(datapath & "server.db", "server.sql") Then Return False
            If Not createdatabase(datapath & "control.db", "control.sql") Then Return False
            If Not createdatabase(datapath & "metadata.db", "metadata.sql") Then Return False
            If Not createdatabase(datapath & "webclient.db", "webclient.sql") Then Return False
            For n As Integer = 0 To 4
                If Not createdatabase(datapath & "recordindex" & Converter.ToString(n) & ".db", "recordindex.sql") Then Return False
            Next
        Catch e As Exception
            writeloginfo("Check data: " & e.Message, EventLogEntryType.Error)
            Return False
        End Try
        Return True
    End Function

    Private Function createdatabase(ByVal filename As String, ByVal schemaname As String) As Boolean
        If File.Exists(filename) Then Return True
        Dim script As String
        Try
            script = File.ReadAllText(exepath & SCHEMAFOLDER & schemaname)
        Catch e As Exception
            writeloginfo("Schema " & schemaname & ": " & e.Message, EventLogEntryType.Error)
            Return False
        End Try
        Dim data As New SQLiteData
        If Not data.Open(filename, SQLiteOpenFlags.ReadWrite) Then
            writeloginfo("Database " & filename & " cannot be created.", EventLogEntryType.Error)
            Return False
        End If
        data.EnsureAtomicStart()
        Dim created As Boolean = data.RunOnce(script)
        data.EnsureAtomicStop(True)
        data.Close()
        If Not created Then
            writeloginfo("Database " & filename & ": schema " & schemaname & " failed.", EventLogEntryType.Error)
            Try
                File.Delete(filename)
            Catch
            End Try
        End If
        Return created
    End Function

    ''' <summary>
    ''' The folders the service writes to, the mail languages and the schema files.
    ''' </summary>
    Private Function checkfiles() As Boolean
        preparepaths()
        Try
            For Each folder As String In New String() {datapath, mailpath, updatepath, updatebinpath, addonlprpath, addonuicpath,
                                                     fakepath, importpath, logpath, httprootpath, httpexportpath, sslcertificatespath,
                                                     dnnpath, dnnbenchmarkpath, connectpath, edgepath, recoverpath, diagpath,
                                                     rootpath & "license\"}
                Directory.CreateDirectory(folder)
            Next
            ' the languages of the mail templates: a folder per language code under mail\
            Dim codes As New List(Of String) From {"en"}
            For Each folder As String In Directory.GetDirectories(mailpath.Replace("\"c, Path.DirectorySeparatorChar))
                Dim code As String = Path.GetFileName(folder).ToLowerInvariant()
                If code <> "" AndAlso Not codes.Contains(code) Then codes.Add(code)
            Next
            keylanguagecodes = codes.ToArray()
            Directory.CreateDirectory(mailpath & "en\")
            For Each schemaname As String In New String() {"server.sql", "control.sql", "metadata.sql", "recordindex.sql", "scene.sql",
                                                           "face.sql", "person.sql", "vehicle.sql", "transact.sql", "webclient.sql"}
                If Not File.Exists(exepath & SCHEMAFOLDER & schemaname) Then
                    writeloginfo("Missing schema file " & schemaname & ".", EventLogEntryType.Error)
                    Return False
                End If
            Next
        Catch e As Exception
            writeloginfo("Check files: " & e.Message, EventLogEntryType.Error)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens the server, metadata, control and record-index databases, and loads the recording
    ''' protection of every camera.
    ''' </summary>
    Private Sub attachdbdata()
        serverdata = opendatabase(datapath & "server.db")
        metadata = opendatabase(datapath & "metadata.db")
        controldata = opendatabase(datapath & "control.db")
        For n As Integer = 0 To 4
            recorddata(n) = opendatabase(datapath & "recordindex" & Converter.ToString(n) & ".db")
        Next

        serverdataset = New MainServerDataSet
        administratordataset = New MainAdministratorDataSet

        ReDim baseprotectcontrollers(MAXDEVICES - 1)
        Dim protectset As SQLiteResultSet = controldata.RunResult("SELECT id,lockdata FROM protection")
        While protectset.Read()
            Dim deviceid As Integer = Converter.ToInteger(protectset.Item(0), True)
            If deviceid < 1 OrElse deviceid > MAXDEVICES Then Continue While
            Dim controller As ProtectController = ProtectController.FromString(protectset.Item(1))
            If Not controller.IsEmpty Then baseprotectcontrollers(deviceid - 1) = controller
        End While
    End Sub

    Private Function opendatabase(ByVal filename As String) As SQLiteData
        Dim data As New SQLiteData
        If Not data.Open(filename, SQLiteOpenFlags.ReadWrite) Then
            writeloginfo("Database " & filename & " cannot be opened.", EventLogEntryType.Error)
        End If
        Return data
    End Function

    ''' <summary>
    ''' The prepared statements that save the rows of each server data set table (savedataset), and
    ''' the stores of the media stores' state. The statements of the split databases are registered
    ''' when the metadata path is attached.
    ''' </summary>
    Private Sub preparedataqueries()
        For Each table As DataTable In serverdataset.Tables
            preparesavequery(table)
        Next
        mediastorestatdictionary = New Dictionary(Of Short, Long)
        recordremovalstore = New Dictionary(Of Short, Long)
    End Sub

    Private Sub registersplitqueries()
        For Each split As SQLiteSplitData In New SQLiteSplitData() {facesplitdata, personsplitdata, vehiclesplitdata}
            Dim table As String = If(split Is facesplitdata, "face", If(split Is personsplitdata, "person", "vehicle"))
            split.RegisterQuery(101, "SELECT id,time,deviceid,objectid,data FROM " & table & " WHERE time>=? AND time<? AND deviceid=? ORDER BY time LIMIT ?")
            split.RegisterQuery(102, "SELECT id,time,deviceid,objectid,data FROM " & table & " WHERE time<=? AND time>? AND deviceid=? ORDER BY time DESC LIMIT ?")
        Next
        transactsplitdata.RegisterQuery(PTZMAXTOURS, "INSERT INTO transact(id,time,deviceid) VALUES(?,?,?)")
        transactsplitdata.RegisterQuery(101, "INSERT INTO transactline(id,offset,deviceid,time,text) VALUES(?,?,?,?,?)")
        transactsplitdata.RegisterQuery(QUERYTRANSACTLOAD, "SELECT id,offset,time,text FROM transactline WHERE deviceid=? AND time>=? AND time<? ORDER BY time LIMIT 1000")
    End Sub

    ''' <summary>
    ''' Opens the metadata folders (the METADATAPATH of server.ini, else meta\ under the root) with
    ''' their templates and split data.
    ''' </summary>
    Private Sub attachmetadatapath()
        If keymetadatapath <> "" Then setmetapaths(keymetadatapath)
        Try
            For Each folder As String In New String() {metascenepath, metafacepath, metapersonpath, metavehiclepath, metatransactpath}
                Directory.CreateDirectory(folder)
                Directory.CreateDirectory(folder & "data\")
            Next
            If Not createdatabase(metascenepath & "scene.db", "scene.sql") Then Return
            If Not createdatabase(metafacepath & "face.db", "face.sql") Then Return
            If Not createdatabase(metapersonpath & "person.db", "person.sql") Then Return
            If Not createdatabase(metavehiclepath & "vehicle.db", "vehicle.sql") Then Return
            If Not createdatabase(metatransactpath & "transact.db", "transact.sql") Then Return
        Catch e As Exception
            writeloginfo("Metadata path " & metascenepath & ": " & e.Message, EventLogEntryType.Warning)
            Return
        End Try
        facesplitdata = New SQLiteSplitData(globaltimer, metafacepath, "face", "data", SPLITPERDAY)
        personsplitdata = New SQLiteSplitData(globaltimer, metapersonpath, "person", "data", SPLITPERDAY)
        vehiclesplitdata = New SQLiteSplitData(globaltimer, metavehiclepath, "vehicle", "data", SPLITPERDAY)
        transactsplitdata = New SQLiteSplitData(globaltimer, metatransactpath, "transact", "data", SPLITPERDAY)
        registersplitqueries()
        metadatapathattached = True
    End Sub

    ''' <summary>
    ''' Removes the files of the temporary folders: all of them at start (0), else those older than
    ''' maxhours hours.
    ''' </summary>
    Private Sub cleartempfolders(ByVal maxhours As Integer)
        Dim limit As Date = Date.UtcNow.AddHours(-maxhours)
        For Each folder As String In New String() {httpexportpath, importpath, updatebinpath}
            If folder Is Nothing OrElse Not Directory.Exists(folder) Then Continue For
            Try
                For Each filename As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                    Try
                        If maxhours = 0 OrElse File.GetLastWriteTimeUtc(filename) < limit Then File.Delete(filename)
                    Catch e As Exception
                        ' a file still open stays for the next round
                    End Try
                Next
            Catch e As Exception
                writeloginfo("Temporary folder " & folder & ": " & e.Message, EventLogEntryType.Warning)
            End Try
        Next
    End Sub
#End Region

#Region " server data set "
    ''' <summary>
    ''' Reloads a table of the server data set from the server database: rows are matched by the
    ''' key columns (comma separated), changed in place, added or removed, so the rows the service
    ''' holds stay valid. filter limits the rows loaded (an SQL condition).
    ''' </summary>
    Private Sub refreshserverdataset(ByVal tablename As String, ByVal keys As String, ByVal filter As String)
        Dim table As DataTable = serverdataset.Tables(tablename)
        If table Is Nothing Then Return
        Dim columns As New List(Of String)
        For Each column As DataColumn In table.Columns
            columns.Add("""" & column.ColumnName & """")
        Next
        Dim query As String = "SELECT " & String.Join(",", columns) & " FROM " & tablename
        If filter <> "" Then query &= " WHERE " & filter
        Dim resultset As SQLiteResultSet = serverdata.RunResult(query)
        If resultset.ColumnCount = 0 Then
            writeloginfo("Refresh of " & tablename & " failed.", EventLogEntryType.Warning)
            Return
        End If

        Dim keyindexes As New List(Of Integer)
        For Each key As String In keys.Split(","c)
            Dim index As Integer = table.Columns.IndexOf(key.Trim())
            If index >= 0 Then keyindexes.Add(index)
        Next

        ' A key may hold several rows (RESTRICTIONS by user): they are taken over in order.
        Dim existing As New Dictionary(Of String, Queue(Of DataRow))
        For Each row As DataRow In table.Rows
            If row.RowState = DataRowState.Deleted Then Continue For
            Dim rowkey As String = getrowkey(row, keyindexes)
            If Not existing.ContainsKey(rowkey) Then existing.Add(rowkey, New Queue(Of DataRow))
            existing(rowkey).Enqueue(row)
        Next

        Dim values(table.Columns.Count - 1) As Object
        While resultset.Read()
            For i As Integer = 0 To table.Columns.Count - 1
                values(i) = convertcolumnvalue(resultset.Item(i), table.Columns(i).DataType)
            Next
            Dim parts As New List(Of String)
            For Each index As Integer In keyindexes
                parts.Add(Convert.ToString(values(index), CultureInfo.InvariantCulture))
            Next
            Dim rowkey As String = String.Join(",", parts)
            Dim rows As Queue(Of DataRow) = Nothing
            Try
                If existing.TryGetValue(rowkey, rows) AndAlso rows.Count > 0 Then
                    Dim row As DataRow = rows.Dequeue()
                    For i As Integer = 0 To table.Columns.Count - 1
                        If Not row(i).Equals(values(i)) Then row(i) = values(i)
                    Next
                Else
                    Dim row As DataRow = table.NewRow()
                    row.ItemArray = values
                    table.Rows.Add(row)
                End If
            Catch e As Exception
                writeloginfo("Refresh of " & tablename & " (" & rowkey & "): " & e.Message, EventLogEntryType.Warning)
            End Try
        End While

        ' rows no longer in the database (or outside the filter) leave the table
        For Each rows As Queue(Of DataRow) In existing.Values
            For Each row As DataRow In rows
                table.Rows.Remove(row)
            Next
        Next
    End Sub

    Private Shared Function getrowkey(ByVal row As DataRow, ByVal keyindexes As List(Of Integer)) As String
        Dim parts As New List(Of String)
        For Each index As Integer In keyindexes
            parts.Add(Convert.ToString(row(index), CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", parts)
    End Function

    Private Shared Function convertcolumnvalue(ByVal value As String, ByVal datatype As Type) As Object
        If value Is Nothing Then Return DBNull.Value
        If datatype Is GetType(String) Then Return value
        Try
            Return Convert.ChangeType(value, datatype, CultureInfo.InvariantCulture)
        Catch e As Exception
            Return DBNull.Value
        End Try
    End Function

    ''' <summary>
    ''' Writes every row of the given data set (tables of MainServerDataSet) to the server database
    ''' (insert, or replace the row with the same key), and the changes into one transaction.
    ''' </summary>
    Private Sub savedataset(ByVal dataset As MainServerDataSet)
        serverdata.EnsureAtomicStart()
        For Each table As DataTable In dataset.Tables
            If table.Rows.Count = 0 Then Continue For
            Dim key As Integer = preparesavequery(table)
            If key < 0 Then Continue For
            For Each row As DataRow In table.Rows
                If row.RowState = DataRowState.Deleted Then Continue For
                Dim params(table.Columns.Count - 1) As Object
                For i As Integer = 0 To table.Columns.Count - 1
                    params(i) = getparametervalue(row(i), table.Columns(i).DataType)
                Next
                If Not serverdata.RunOnce(key, params) Then
                    writeloginfo("Save of a row of " & table.TableName & " failed.", EventLogEntryType.Warning)
                End If
            Next
        Next
        serverdata.EnsureAtomicStop(True)
    End Sub

    Private Function preparesavequery(ByVal table As DataTable) As Integer
        Dim key As Integer
        If preparedsavequeries.TryGetValue(table.TableName, key) Then Return key
        Dim columns As New List(Of String)
        Dim marks As New List(Of String)
        For Each column As DataColumn In table.Columns
            columns.Add("""" & column.ColumnName & """")
            marks.Add("?")
        Next
        key = QUERYSAVEBASE + preparedsavequeries.Count
        If Not serverdata.PrepareQuery(key, "INSERT OR REPLACE INTO " & table.TableName & "(" & String.Join(",", columns) & ") VALUES(" & String.Join(",", marks) & ")") Then
            writeloginfo("Save query of " & table.TableName & " failed.", EventLogEntryType.Warning)
            Return -1
        End If
        preparedsavequeries.Add(table.TableName, key)
        Return key
    End Function

    ' The database layer binds Short, Integer, Long, Double, String and Byte(); an empty value takes
    ' the column's default of the schema (0 or '').
    Private Shared Function getparametervalue(ByVal value As Object, ByVal datatype As Type) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then
            If datatype Is GetType(String) Then Return ""
            Return 0
        End If
        If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
        If TypeOf value Is Byte OrElse TypeOf value Is SByte OrElse TypeOf value Is UShort Then Return CInt(value)
        If TypeOf value Is Single OrElse TypeOf value Is Decimal Then Return CDbl(value)
        If TypeOf value Is Date Then Return CDate(value).ToFileTimeUtc()
        Return value
    End Function

    ''' <summary>
    ''' A SYSTEM2 setting: context 0 from the administrator's data set, any other from this
    ''' server's; "" when it is not set.
    ''' </summary>
    Private Function getsystemvalue(ByVal context As Integer, ByVal variable As String) As String
        Dim table As DataTable
        If context = 0 Then
            table = administratordataset.SYSTEM2
        Else
            table = serverdataset.SYSTEM2
        End If
        For Each row As DataRow In table.Select("variable='" & variable.Replace("'", "''") & "'")
            If row.IsNull("value") Then Return ""
            Return CStr(row("value"))
        Next
        Return ""
    End Function

    Private Sub refreshgpusettings()
        gpuusegpu = Converter.ToInteger(getsystemvalue(1, "USEGPU"), True)
        gpumap = getsystemvalue(1, "GPUMAP")
    End Sub

    ''' <summary>
    ''' The certificates (hash) the cameras must present, by device id, from DEVICECERT.
    ''' </summary>
    Private Sub refreshservercertstore()
        Dim resultset As SQLiteResultSet = serverdata.RunResult("SELECT id,certificate FROM DEVICECERT")
        certstorelock.EnterWriteLock()
        Try
            servercertstore.Clear()
            While resultset.Read()
                Dim id As Integer = Converter.ToInteger(resultset.Item(0), True)
                Dim certificate As String = resultset.Item(1)
                If id > 0 AndAlso Not String.IsNullOrEmpty(certificate) Then servercertstore(id) = certificate
            End While
        Finally
            certstorelock.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' The special dates by date key (yyyymmdd, or mmdd for a date of every year) with the week day
    ''' they count as (treatasday): option bit 1 for recording schedules, bit 2 for event schedules.
    ''' </summary>
    Private Sub refreshspecialdates()
        specialdaterecordstore.Clear()
        specialdateeventstore.Clear()
        For Each row As MainServerDataSet.SPECIALDATESRow In serverdataset.SPECIALDATES.Select("removed=0")
            Dim day As Date = mASQL.LongToDate(row.specialdate)
            Dim key As Integer = If(row.periodic = 1, day.Month * 100 + day.Day, day.Year * 10000 + day.Month * 100 + day.Day)
            Dim options As Integer = If(row.options = 0, 3, row.options)
            If (options And 1) <> 0 Then specialdaterecordstore(key) = row.treatasday
            If (options And 2) <> 0 Then specialdateeventstore(key) = row.treatasday
        Next
    End Sub

    ''' <summary>
    ''' The schedule day (0 to 6) to use on basedate: a special date's day when one is set, else day.
    ''' </summary>
    Private Function gettargetday(ByVal basedate As DateTime, ByVal day As Integer, ByVal store As Dictionary(Of Integer, Integer)) As Integer
        Dim targetday As Integer
        If store.TryGetValue(basedate.Year * 10000 + basedate.Month * 100 + basedate.Day, targetday) Then Return targetday
        If store.TryGetValue(basedate.Month * 100 + basedate.Day, targetday) Then Return targetday
        Return day
    End Function
#End Region

#Region " timers and threads "
    ''' <summary>
    ''' The clock of the service (quarter-hour and alarm events), the one-minute periodic timer and
    ''' the administrator link timers (heartbeat, data-set status, reconnect watchdog).
    ''' </summary>
    Private Sub attachspecialtimers()
        globaltimer = New MainTimer(0)
        AddHandler globaltimer.Quarter, AddressOf timerquarterhandler
        AddHandler globaltimer.Alarm, AddressOf timeralarmhandler
        ' the daily automatic backup, at local midnight
        Dim nowdate As Date = Date.Now
        globaltimer.InstallAlarm(BACKUPALARMOFFSET, nowdate.Date.AddDays(1), 24 * 60, nowdate)

        lastbaseutcoffset = ServerTimeZoneInfo.GetBaseUTCOffset()
        periodictimer = New Timer(AddressOf periodictimerelapsed, Nothing, PERIODICINTERVAL, PERIODICINTERVAL)
        heartbeattimer = New Timer(AddressOf heartbeattimerelapsed, Nothing, Timeout.Infinite, Timeout.Infinite)
        datasettimer = New Timer(AddressOf datasettimerelapsed, Nothing, Timeout.Infinite, Timeout.Infinite)
        If administratorwatchdog Is Nothing Then administratorwatchdog = New Timer(AddressOf administratorwatchdogelapsed, Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' The thread pool size, the stores the device and event code fills, and the metadata path.
    ''' </summary>
    Private Sub attachthreads()
        Dim workers As Integer
        Dim completions As Integer
        ThreadPool.GetMinThreads(workers, completions)
        ThreadPool.SetMinThreads(Math.Max(workers, MINWORKERTHREADS), Math.Max(completions, MINWORKERTHREADS))

        If basedevicedescriptors Is Nothing Then
            ReDim basedevicedescriptors(MAXDEVICES - 1)
            ReDim basemjpegparsers(MAXDEVICES - 1, 1)
            ReDim baseaudioparsers(MAXDEVICES - 1, 1)
            ReDim basertspparsers(MAXDEVICES - 1, 1)
            ReDim baseonvifrtspparsers(MAXDEVICES - 1, 1)
            ReDim basecaptureparsers(MAXDEVICES - 1, 1)
            ReDim basefileparsers(MAXDEVICES - 1, 1)
            ReDim baseioparsers(MAXDEVICES - 1)
            ReDim baseeventparsers(MAXDEVICES - 1)
            ReDim basedataconnectors(MAXDEVICES - 1)
            ReDim baseptzdrivers(MAXDEVICES - 1)
            ReDim baseregulartours(MAXDEVICES - 1)
            ReDim baseeventtours(MAXDEVICES - 1)
            ReDim baseippings(MAXDEVICES - 1)
            ReDim basemotiondetectors(MAXDEVICES - 1)
            ReDim basenativeedgestorage(MAXDEVICES - 1)
            ReDim baseonvifedgestorage(MAXDEVICES - 1)
            ReDim baseonvifobjectparsers(MAXDEVICES - 1)
            ReDim basedynamiceventparsers(MAXDEVICES - 1)
            ReDim baseneuralengines(MAXDEVICES - 1)
            ReDim basepixelengines(MAXDEVICES - 1)
            ReDim baseptzstatepresets(MAXDEVICES - 1)
            ReDim basecustomobjectparsers(MAXDEVICES - 1)
        End If

        If eventsourcetimers Is Nothing Then eventsourcetimers = New Dictionary(Of Integer, EventMainTimer)
        If eventhandletimers Is Nothing Then eventhandletimers = New Dictionary(Of Integer, EventMainTimer)
        If eventdelaytimers Is Nothing Then eventdelaytimers = New Dictionary(Of Integer, EventDelayTimer)
        If eventdictionary Is Nothing Then eventdictionary = New Dictionary(Of String, MainEvent)
        If eventdataliststore Is Nothing Then eventdataliststore = New Dictionary(Of Integer, List(Of String))
        If eventdatatimestore Is Nothing Then eventdatatimestore = New Dictionary(Of Integer, EventDataContext)
        If dynamicsources Is Nothing Then dynamicsources = New Dictionary(Of Integer, Integer)
        If dynamicschedules Is Nothing Then dynamicschedules = New Dictionary(Of Integer, Integer)
        If liveexstates Is Nothing Then liveexstates = New Dictionary(Of Short, String)
        checkhandle = New AutoResetEvent(True)

        attachmetadatapath()
    End Sub

    ''' <summary>
    ''' Every two minutes: a check that the previous round ended (a blocked round is logged), and
    ''' the clean-up of old temporary files.
    ''' </summary>
    Private Sub checktimercallback(ByVal state As Object)
        If Not checkhandle.WaitOne(0) Then
            writeloginfo("Check timer: the previous check is still running.", EventLogEntryType.Warning)
            Return
        End If
        Try
            If Not checksignal Then writeloginfo("Check timer: the previous check did not end.", EventLogEntryType.Warning)
            checksignal = False
            cleartempfolders(TEMPFILEMAXHOURS)
            If centrallock() Then
                Try
                    spacechecker.Clear(DateTime.UtcNow.ToFileTimeUtc())
                Finally
                    centralunlock()
                End Try
            End If
            checksignal = True
        Finally
            checkhandle.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Every minute: due backup tasks, free disk space, the daily split data clean-up, the time zone
    ''' and the log size.
    ''' </summary>
    Private Sub periodictimerelapsed(ByVal state As Object)
        If Not centrallock() Then Return
        Try
            runbackuptasks()
            periodicspacecheckcounter += 1
            If periodicspacecheckcounter >= PERIODICSPACECHECKTICKS Then
                periodicspacecheckcounter = 0
                checkdiskspace(0, datapath)
                checkdiskspace(1, metascenepath)
            End If

            periodicdatacleaningcounter += 1
            If periodicdatacleaningcounter >= PERIODICDATACLEANINGTICKS Then
                periodicdatacleaningcounter = 0
                Dim timestamp As Long = globaltimer.GetAbsoluteTimeStamp()
                For Each split As SQLiteSplitData In New SQLiteSplitData() {facesplitdata, personsplitdata, vehiclesplitdata, transactsplitdata}
                    If split IsNot Nothing Then split.PeriodicFreeContext(timestamp)
                Next
            End If

            periodictimezonecounter += 1
            If periodictimezonecounter >= PERIODICTIMEZONETICKS Then
                periodictimezonecounter = 0
                Global.System.TimeZoneInfo.ClearCachedData()
                Dim offset As Integer = ServerTimeZoneInfo.GetBaseUTCOffset()
                If offset <> lastbaseutcoffset Then
                    writeloginfo("Time zone changed: UTC offset " & Converter.ToString(offset) & ".", EventLogEntryType.Information)
                    lastbaseutcoffset = offset
                End If
            End If

            periodiclogresetcounter += 1
            If periodiclogresetcounter >= PERIODICLOGRESETTICKS Then
                periodiclogresetcounter = 0
                resetlogfile()
            End If
        Catch e As Exception
            writeloginfo(getexceptiontext("PERIODIC", e), EventLogEntryType.Warning)
        Finally
            centralunlock()
        End Try
    End Sub

    ' index 0: the data folder, 1: the metadata folder. A change of state (normal, warning below
    ' 5 % free, error below 1 GB free) is logged once.
    Private Sub checkdiskspace(ByVal index As Integer, ByVal folder As String)
        If folder Is Nothing Then Return
        Dim timestamp As Long = DateTime.UtcNow.ToFileTimeUtc()
        Dim free As Long = spacechecker.GetFreeSpace(folder, timestamp)
        Dim total As Long = spacechecker.GetTotalSpace(folder, timestamp)
        If free < 0 OrElse total <= 0 Then Return
        Dim iserror As Integer = If(free < SPACEERRORLIMIT, 1, 0)
        Dim iswarning As Integer = If(free * 100 < total * SPACEWARNINGPERCENT, 1, 0)
        If iserror <> spaceerrorstate(index) Then
            spaceerrorstate(index) = iserror
            If iserror = 1 Then
                writeloginfo("Disk space low: " & Converter.ToString(free \ MBSIZE) & " MB free at " & folder & ".", EventLogEntryType.Error)
            Else
                writeloginfo("Disk space back above the limit at " & folder & ".", EventLogEntryType.Information)
            End If
        End If
        If iswarning <> spacewarningstate(index) Then
            spacewarningstate(index) = iswarning
            If iswarning = 1 Then writeloginfo("Disk space below " & Converter.ToString(SPACEWARNINGPERCENT) & " % at " & folder & ".", EventLogEntryType.Warning)
        End If
    End Sub

    ' The administrator asked for a heartbeat of this server (heartbeat start).
    Private Sub heartbeattimerelapsed(ByVal state As Object)
        If sharedmutex.TryEnter() Then
            Try
                If administratorcommander IsNot Nothing Then
                    administratorcommander.SendCommand(New String() {"heartbeat", "beat", Converter.ToString(servermainid)}, 0, 0, False, 0, Nothing)
                End If
            Finally
                sharedmutex.Leave()
            End Try
        End If
    End Sub

    ' While the administrator is connected: the state of this server's data set and recorders.
    Private Sub datasettimerelapsed(ByVal state As Object)
        If Not centrallock() Then Return
        Try
            If datasetdueinterval <> -1 AndAlso administratorcommander IsNot Nothing Then
                administratorcommander.SendCommand(New String() {"dataset", "status", Converter.ToString(servermainid),
                                                                 Converter.ToString(serverdataset.DEVICES.Count),
                                                                 Converter.ToString(clientmainstore.Count)}, 0, 0, False, 0, Nothing)
                If datasetdueinterval <> DATASETINTERVAL Then
                    datasetdueinterval = DATASETINTERVAL
                End If
            End If
        Finally
            centralunlock()
        End Try
    End Sub

    ''' <summary>
    ''' At each quarter hour the schedules of every device are evaluated again.
    ''' </summary>
    Private Sub timerquarterhandler(ByVal day As Integer, ByVal quarter As Integer)
        If Not centrallock() Then Return
        Try
            If startupcompleted Then
                Dim devices() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("", "id")
                For Each devicerow As MainServerDataSet.DEVICESRow In devices
                    Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(devicerow.id), "streamid")
                    Dim secondrows() As MainServerDataSet.SECONDSTREAMRow = serverdataset.SECONDSTREAM.Select("deviceid=" & Converter.ToString(devicerow.id))
                    If streamrows.Length = 0 OrElse secondrows.Length = 0 Then Continue For
                    updatedevice(devicerow, streamrows(0), secondrows(0), getdevicetype(devicerow), day, quarter)
                Next
                managerecordstreams(day, quarter)
                sendrecorderstates(-1)
            End If
        Catch e As Exception
            writeloginfo(getexceptiontext("QUARTER", e), EventLogEntryType.Warning)
        Finally
            centralunlock()
        End Try
    End Sub

    ''' <summary>
    ''' The daily alarm (BACKUPALARMOFFSET): the configuration goes to the administrator every
    ''' AUTOBACKUPDAYS days; a failed upload is repeated when the administrator connects again.
    ''' </summary>
    Private Sub timeralarmhandler(ByVal id As Integer)
        If id <> BACKUPALARMOFFSET Then Return
        If Not centrallock() Then Return
        Try
            Dim days As Integer = Converter.ToInteger(getsystemvalue(0, "AUTOBACKUPDAYS"), True)
            If days > 0 Then
                autobackupcounter += 1
                If autobackupcounter >= days Then
                    autobackupcounter = 0
                    If datasetdueinterval <> -1 Then
                        autobackupfail = Not uploadconfiguration()
                    Else
                        autobackupfail = True
                    End If
                End If
            End If
        Finally
            centralunlock()
        End Try
    End Sub

    Private Sub openimageencoder(ByVal mimetype As String)
        For Each codec As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
            If codec.MimeType = mimetype Then
                jpeginfo = codec
                Exit For
            End If
        Next
        jpegqualityparam = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 85L)
        jpegparams = New EncoderParameters(1)
        jpegparams.Param(0) = jpegqualityparam
    End Sub
#End Region

#Region " version, log and time "
    ''' <summary>
    ''' The version of this server (SYSTEM.VERSION); Nothing before the system table is read.
    ''' </summary>
    Private ReadOnly Property systemversion As PlatformVersion
        Get
            Return atssystem.systemversion
        End Get
    End Property

    ''' <summary>
    ''' The service's own log: a line in log\service.log (diag\ before the paths are known, the
    ''' program's folder before that) and on the standard error, which mono-service shows.
    ''' </summary>
    Private Sub writeloginfo(ByVal text As String, ByVal type As EventLogEntryType)
        Dim line As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & " " & type.ToString().ToUpperInvariant() & " " & text
        eventloghandle.WaitOne()
        Try
            Try
                Console.Error.WriteLine(line)
            Catch
            End Try
            Dim target As String = logfilepath
            If target Is Nothing Then target = programfolder() & LOGFILENAME
            ' the log is written also where MONO_IOMAP is not set
            target = target.Replace("\"c, Path.DirectorySeparatorChar)
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.AppendAllText(target, line & Environment.NewLine)
            Catch
            End Try
        Finally
            eventloghandle.Set()
        End Try
    End Sub

    ' The log is kept to LOGMAXSIZE: a larger one moves to service.log.old.
    Private Sub resetlogfile()
        If logfilepath Is Nothing Then Return
        Dim target As String = logfilepath.Replace("\"c, Path.DirectorySeparatorChar)
        eventloghandle.WaitOne()
        Try
            Dim info As New FileInfo(target)
            If info.Exists AndAlso info.Length > LOGMAXSIZE Then
                If File.Exists(target & ".old") Then File.Delete(target & ".old")
                File.Move(target, target & ".old")
            End If
        Catch
        Finally
            eventloghandle.Set()
        End Try
    End Sub

    ''' <summary>
    ''' The daylight saving changes of the local time zone for the years fromyear to toyear:
    ''' "year,start,end,delta" per year (start and end as UTC file times, delta in minutes), joined
    ''' by ";"; a year without daylight saving has 0,0,0.
    ''' </summary>
    Private Function serializedaylightdata(ByVal fromyear As Integer, ByVal toyear As Integer) As String
        Dim parts As New List(Of String)
        For year As Integer = fromyear To toyear
            Dim changes As Globalization.DaylightTime = TimeZone.CurrentTimeZone.GetDaylightChanges(year)
            If changes Is Nothing OrElse changes.Delta.Ticks = 0 Then
                parts.Add(Converter.ToString(year) & ",0,0,0")
            Else
                parts.Add(Converter.ToString(year) & "," & Converter.ToString(changes.Start.ToUniversalTime().ToFileTimeUtc()) & "," &
                          Converter.ToString(changes.End.ToUniversalTime().ToFileTimeUtc()) & "," & Converter.ToString(CInt(changes.Delta.TotalMinutes)))
            End If
        Next
        Return String.Join(";", parts)
    End Function
#End Region

#Region " shutdown "
    ''' <summary>
    ''' Stops the links, devices, recorders and timers, marks a clean stop (SYSTEM.RUNNING 0) and closes the
    ''' databases.
    ''' </summary>
    Private Sub shutdowncore()
        Try
            If checktimer IsNot Nothing Then
                checktimer.Change(Timeout.Infinite, Timeout.Infinite)
                checktimer.Dispose()
            End If
            detachadministratorwatchdog()
            detachspecialtimers()
            closeadministratorcommander()
            If connectionprovider IsNot Nothing Then detachconnectionprovider()
            detachclientcommander()
            detachvirtualserver()
            detachnetmanager()
            For Each searcher As Object In New Object() {searcher1, searcher2, searcher3}
                If searcher IsNot Nothing Then searcher.Detach()
            Next
            If dlnacoreserver IsNot Nothing Then detachdlnaserver()
            If streaminghttpserver IsNot Nothing Then streaminghttpserver.Close()
            detachbasedevices()
            detachcaptureengine()
            detachrecorders()
            If basematrix IsNot Nothing Then basematrix.Close()
            mailsender.Close()
            For Each split As SQLiteSplitData In New SQLiteSplitData() {facesplitdata, personsplitdata, vehiclesplitdata, transactsplitdata}
                If split IsNot Nothing Then split.Close()
            Next
            counterengine.Close()
            detachtimers()
            If serverdata IsNot Nothing Then leaverunningstate()
            detachdbdata()
        Catch e As Exception
            writeloginfo(getexceptiontext("SHUTDOWN", e), EventLogEntryType.Error)
        End Try
    End Sub
#End Region

End Class
