Imports System.IO
Imports pelverex

' Runs against Debian's libsqlite3 (atsasql.dll is mapped to it in stubs/dllmap.config).
Public Class PelverexTests

    ''' <summary>
    ''' Each test gets its own empty folder under the temp path. The GUID in "N" format is 32 hex
    ''' digits with no hyphens, so files from different runs never collide. The caller deletes the
    ''' folder recursively in its Finally block.
    ''' </summary>
    Private Shared Function newfolder() As String
        ' The "-" in the folder name must not confuse the split file name parser.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pelverex-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Splices the table name straight into the SQL, so it must be a plain identifier. The count
    ''' comes back as a string because SQLiteResultSet items are text, which is why callers compare
    ''' against "3" and not 3.
    ''' </summary>
    Private Shared Function count(data As SQLiteData, table As String) As String
        Dim result As SQLiteResultSet = data.RunResult("SELECT count(*) FROM " & table)
        ' Read has to move onto the first row before Item can be used. A failed query yields a set
        ' whose Read returns False, and that fails the test here.
        Assert.True(result.Read())
        Return result.Item(0)
    End Function

    <Fact>
    Public Sub PreparedInsertWithParametersIsReadBackAndKeptAfterClose()
        Dim folder As String = newfolder()
        Try
            Dim file As String = Path.Combine(folder, "scene.db")
            Dim data As New SQLiteData
            ' Open on a path that does not exist yet creates the database file.
            Assert.True(data.Open(file))
            Assert.True(data.RunOnce("CREATE TABLE scene(time INTEGER PRIMARY KEY, name TEXT, data BLOB)"))
            ' Statements are registered under numeric keys (100 and 104). Later RunOnce and
            ' RunResultItem calls pick a statement by its key and bind the remaining arguments to
            ' the ? placeholders in order.
            Assert.True(data.PrepareQuery(100, "INSERT INTO scene(time,name,data) VALUES(?,?,?)"))
            Assert.True(data.PrepareQuery(104, "SELECT time,name,data FROM scene WHERE time>=? AND time<? ORDER BY time"))
            ' The three inserts bind the key as a Long, a Short and an Integer, and each must be
            ' accepted. They go in out of time order (20, 10, 30), so the ORDER BY checks below
            ' really test sorting.
            Assert.True(data.RunOnce(100, 20L, "zwei é", New Byte() {4, 5}))
            Assert.True(data.RunOnce(100, CShort(10), "eins", New Byte() {1, 2, 3}))
            ' An empty byte array is still bound as a blob parameter.
            Assert.True(data.RunOnce(100, 30, "drei", New Byte() {}))

            Dim rows As SQLiteResultSet = data.RunResult("SELECT time,name FROM scene ORDER BY time")
            ' RowCount is known before the first Read, so the whole result is fetched up front.
            Assert.Equal(2, rows.ColumnCount)
            Assert.Equal(3, rows.RowCount)
            Assert.True(rows.Read())
            ' The INTEGER column comes back as the text "10".
            Assert.Equal("10", rows.Item(0))
            Assert.True(rows.Read())
            ' In time order the second row is 20, so this checks that the accented name survives
            ' the round trip.
            Assert.Equal("zwei é", rows.Item(1))

            ' Runs statement 104 with bounds 10 and 30. Because the condition is time>=? AND
            ' time<?, the row with time 30 is left out, which gives 2 rows. The 0 and Nothing
            ' arguments come before the bound values.
            Dim items As SQLiteItemSet = data.RunResultItem(104, 0, Nothing, 10L, 30L)
            Assert.Equal(2, items.RowCount)
            Assert.True(items.Read())
            ' SQLiteItemSet gives typed items: integers read through textdata, blobs through
            ' isblob and rawdata.
            Assert.Equal("10", items.Item(0).textdata)
            Assert.True(items.Item(2).isblob)
            Assert.Equal(New Byte() {1, 2, 3}, items.Item(2).rawdata)
            Assert.True(data.Close())

            ' Close commits the open lazy transaction.
            Dim reopened As New SQLiteData
            ' With only the ReadWrite flag the file has to exist already, so this also proves the
            ' first Open created it.
            Assert.True(reopened.Open(file, SQLiteOpenFlags.ReadWrite))
            Assert.Equal("3", count(reopened, "scene"))
            reopened.Close()
        Finally
            ' Recursive delete runs even when an assertion fails, removing the database files as
            ' well.
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub AtomicGroupIsCommittedOnlyByStopWithCommitAndRollsBackAsOne()
        Dim folder As String = newfolder()
        Try
            Dim file As String = Path.Combine(folder, "server.db")
            Dim writer As New SQLiteData
            ' The writer is the connection that changes data; the reader opened below is a second
            ' connection to the same file.
            Assert.True(writer.Open(file))
            ' The result of CREATE TABLE is not checked here; the counts below would fail if it
            ' had not run.
            writer.RunOnce("CREATE TABLE SYSTEM(variable TEXT, value TEXT)")
            ' An empty group stopped with commit right after CREATE TABLE makes the table visible
            ' to the reader before it opens.
            writer.EnsureAtomicStart()
            writer.EnsureAtomicStop(True)
            Dim reader As New SQLiteData
            ' The reader sees only committed data, which lets the counts below tell committed
            ' writes from pending ones.
            Assert.True(reader.Open(file))

            writer.EnsureAtomicStart()
            writer.RunOnce("INSERT INTO SYSTEM(variable,value) VALUES('RUNNING','1')")
            writer.EnsureAtomicStop(False)
            ' A short group without commit waits in the open transaction.
            Assert.Equal("0", count(reader, "SYSTEM"))

            writer.EnsureAtomicStart()
            writer.RunOnce("UPDATE SYSTEM SET value='0' WHERE variable='RUNNING'")
            ' Stopping with True commits everything still pending, including the earlier insert,
            ' so the reader now counts one row.
            writer.EnsureAtomicStop(True)
            Assert.Equal("1", count(reader, "SYSTEM"))

            ' Every write of a group runs in one transaction, so a rollback takes all of them.
            writer.EnsureAtomicStart()
            writer.RunOnce("INSERT INTO SYSTEM(variable,value) VALUES('FEATURELEVEL','2')")
            writer.RunOnce("UPDATE SYSTEM SET value='1' WHERE variable='RUNNING'")
            ' An explicit ROLLBACK inside the group undoes both the insert and the update. The
            ' test expects the stop with True afterwards to leave the table as it was before the
            ' group.
            Assert.True(writer.RunOnce("ROLLBACK"))
            writer.EnsureAtomicStop(True)
            Dim rows As SQLiteResultSet = reader.RunResult("SELECT variable,value FROM SYSTEM")
            ' One row only: the FEATURELEVEL insert was rolled back.
            Assert.Equal(1, rows.RowCount)
            Assert.True(rows.Read())
            ' The value is still "0" from the committed update; the rolled-back update to "1" left
            ' no trace.
            Assert.Equal("0", rows.Item(1))
            reader.Close()
            writer.Close()
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub QueryErrorsGiveTheErrorSetOrFalse()
        Dim folder As String = newfolder()
        Try
            Dim data As New SQLiteData
            ' Closed: every call fails.
            Assert.Equal(0, data.RunResult("SELECT 1").ColumnCount)
            Assert.False(data.RunOnce("CREATE TABLE t(a)"))
            Assert.True(data.Open(Path.Combine(folder, "c.db"), 1))
            Assert.True(data.RunOnce("CREATE TABLE t(a INTEGER PRIMARY KEY)"))

            ' A query on a missing table also gives an empty set whose Read is False, with no
            ' exception thrown.
            Dim missing As SQLiteResultSet = data.RunResult("SELECT a FROM nosuchtable")
            Assert.Equal(0, missing.ColumnCount)
            Assert.False(missing.Read())
            Assert.False(data.RunOnce("INSERT INTO nosuchtable VALUES(1)"))
            ' A syntax error makes PrepareQuery return False and leaves key 1 empty. The
            ' RunResultItem call on key 1 below therefore returns an empty set.
            Assert.False(data.PrepareQuery(1, "SELEC a FROM t"))
            Assert.Equal(0, data.RunResultItem(1, 0, Nothing).ColumnCount)

            Assert.True(data.PrepareQuery(2, "INSERT INTO t(a) VALUES(?)"))
            ' A second PrepareQuery on a key already in use is refused. Key 2 keeps its INSERT, as
            ' the next RunOnce shows.
            Assert.False(data.PrepareQuery(2, "SELECT a FROM t"))
            Assert.True(data.RunOnce(2, 7))
            ' Primary key taken; an unsupported parameter type is refused.
            Assert.False(data.RunOnce(2, 7))
            Assert.False(data.RunOnce(2, DateTime.Now))
            ' A statement without result columns is no result either, and is not run.
            Assert.Equal(0, data.RunResult("DELETE FROM t").ColumnCount)
            ' The count is still 1, which proves the DELETE given to RunResult was not executed.
            Assert.Equal("1", count(data, "t"))
            data.Close()
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub MergeRecordOrsStatsIntoTheLastRow()
        ' The constructor argument is the column count; rows are added by hand, with no database
        ' involved.
        Dim counts As New SQLiteResultSet(2)
        counts.AddRecord(New String() {"1", "1"})
        counts.AddRecord(New String() {"20260110", "5"})
        ' Column 1 of the merged record is ORed into the last row: 5 Or 3 gives 7 (binary 101 Or
        ' 011 = 111). Column 0 keeps the last row's own value, not the merged record's. Here both
        ' index arguments name that one column.
        counts.MergeRecord(New String() {"20260111", "3"}, 1, 1)
        ' ReadToEnd leaves the set positioned on its last row.
        Assert.True(counts.ReadToEnd())
        Assert.Equal("20260110", counts.Item(0))
        Assert.Equal("7", counts.Item(1))

        Dim masks As New SQLiteResultSet(3)
        masks.AddRecord(New String() {"20260110", "2", "00F0" & New String("0"c, 56)})
        ' Hex strings of 60 digits are ORed digit by digit: 0|0=0, 0|F=F, F|0=F, 0|1=1, giving
        ' "0FF1" followed by zeros.
        masks.MergeRecord(New String() {"20260110", "2", "0F01" & New String("0"c, 56)}, 2, 2)
        Assert.True(masks.Read())
        Assert.Equal("0FF1" & New String("0"c, 56), masks.Item(2))
    End Sub

    <Fact>
    Public Sub SplitDataRunsTheFirstQueryOnTheFirstFileFoundAfterEmptySlices()
        Dim folder As String = newfolder()
        Try
            ' The data path carries a trailing separator, and the template database is found as
            ' path plus name plus ".db".
            Dim datapath As String = folder & Path.DirectorySeparatorChar
            Dim template As New SQLiteData
            Assert.True(template.Open(datapath & "tpl.db"))
            ' The template holds only the schema; each slice file is built from it when first
            ' written.
            template.RunOnce("CREATE TABLE face(id INTEGER, time INTEGER, deviceid INTEGER, data BLOB)")
            template.Close()

            ' Slices 0 and 1 have no file; the only row is in slice 2.
            Dim t1 As Long = New DateTime(2026, 1, 10, 1, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()
            Dim t2 As Long = New DateTime(2026, 1, 10, 13, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()
            ' Arguments are the data folder, the template name "tpl", the table "face" and 4
            ' slices per day.
            Dim split As New SQLiteSplitData(Nothing, datapath, "tpl", "face", 4)
            split.RegisterQuery(101, "INSERT INTO face(id,time,deviceid,data) VALUES(?,?,?,?)")
            ' The first argument is the stamp that picks the day and slice file to write into; the
            ' rest are the statement key and its parameters.
            Assert.True(split.RunOnce(t2, 101, 1L, t2, CShort(3), New Byte() {1}))
            ' The second SQL text can never match because of WHERE 0. Getting one row back
            ' therefore shows the first text ran on the slice-2 file, even though slices 0 and 1
            ' have no file.
            Dim texts As SQLiteResultSet = split.RunResult(1, t1, t2, "SELECT id FROM face", "SELECT id FROM face WHERE 0", 0)
            Assert.Equal(1, texts.RowCount)
            split.Close()
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub OldDataPreparesTheSameKeyAgainAfterCloseAndOpen()
        Dim folder As String = newfolder()
        Try
            Dim file As String = Path.Combine(folder, "old.db")
            Dim data As New cASQLData
            ' The second argument of this older class's Open is False in both calls.
            Assert.True(data.Open(file, False))
            Assert.True(data.RunOnce("CREATE TABLE t(a INTEGER)"))
            Assert.True(data.PrepareQuery(1, "INSERT INTO t(a) VALUES(?)"))
            Assert.True(data.Close())
            Assert.True(data.Open(file, False))
            ' After Close and Open the same key can be prepared again. The test expects Close to
            ' drop the prepared statements, unlike the duplicate-key refusal SQLiteData gives on
            ' an open connection.
            Assert.True(data.PrepareQuery(1, "INSERT INTO t(a) VALUES(?)"))
            Assert.True(data.RunOnce(1, 5))
            Assert.True(data.Close())
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SplitDataWritesDayAndSliceFilesAndSearchesAcrossThem()
        Dim folder As String = newfolder()
        Try
            Dim datapath As String = folder & Path.DirectorySeparatorChar
            Dim template As New SQLiteData
            Assert.True(template.Open(datapath & "tpl.db"))
            template.RunOnce("CREATE TABLE face(id INTEGER, time INTEGER, deviceid INTEGER, data BLOB)")
            template.Close()

            ' ToFileTimeUtc gives 100-nanosecond ticks since 1601 UTC. The three stamps fall at
            ' 01:00 and 13:00 on one day and 07:00 on the next.
            Dim t1 As Long = New DateTime(2026, 1, 10, 1, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()
            Dim t2 As Long = New DateTime(2026, 1, 10, 13, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()
            Dim t3 As Long = New DateTime(2026, 1, 11, 7, 0, 0, DateTimeKind.Utc).ToFileTimeUtc()
            Dim split As New SQLiteSplitData(Nothing, datapath, "tpl", "face", 4)
            split.RegisterQuery(101, "INSERT INTO face(id,time,deviceid,data) VALUES(?,?,?,?)")
            split.RegisterQuery(102, "SELECT id,time,deviceid,data FROM face WHERE time>=? AND time<=? AND deviceid=? ORDER BY time")
            Assert.True(split.RunOnce(t1, 101, 1L, t1, CShort(3), New Byte() {1}))
            Assert.True(split.RunOnce(t2, 101, 2L, t2, CShort(3), New Byte() {2}))
            Assert.True(split.RunOnce(t3, 101, 3L, t3, CShort(3), New Byte() {3}))
            ' This row has device 5, so the deviceid=3 filter below must drop it.
            Assert.True(split.RunOnce(t3, 101, 4L, t3, CShort(5), New Byte() {4}))
            ' 24 \ 4 = 6 hours a slice: 01:00 is slice 0, 13:00 slice 2, 07:00 slice 1.
            Dim facefolder As String = Path.Combine(folder, "face")
            Assert.True(File.Exists(Path.Combine(facefolder, "tpl-20260110-0.db")))
            Assert.True(File.Exists(Path.Combine(facefolder, "tpl-20260110-2.db")))
            Assert.True(File.Exists(Path.Combine(facefolder, "tpl-20260111-1.db")))

            ' Walks forward from t1 to t3 across the day and slice files, running statement 102 in
            ' each. Ids come back 1, 2, 3 in time order, and the device-5 row is filtered out.
            Dim forward As SQLiteItemSet = split.RunResultItem(4, t1, t3, 102, 0, True, t1, t3, CShort(3))
            Dim ids As New List(Of String)
            While forward.Read()
                ids.Add(forward.Item(0).textdata)
            End While
            Assert.Equal(New String() {"1", "2", "3"}, ids.ToArray())

            ' Walking backward from t3 towards t1, the test expects just one row: the newest
            ' matching entry, id 3.
            Dim backward As SQLiteItemSet = split.RunResultItem(4, t3, t1, 102, 1, False, t1, t3, CShort(3))
            Assert.Equal(1, backward.RowCount)
            Assert.True(backward.Read())
            Assert.Equal(New Byte() {3}, backward.Item(3).rawdata)
            ' The face reply: "-1", then one row per entry, blobs in Base64.
            Assert.Equal("-1|3 " & t3.ToString() & " 3 Aw==", backward.ToString())

            ' A callback that cancels ends the walk over the files.
            Dim calls As Integer
            ' The callback receives each row and can set cancel. After the first call the walk
            ' stops, and no rows are kept in the returned set.
            Dim cancelled As SQLiteItemSet = split.RunResultItem(4, t1, t3, 102, 0,
                Sub(row() As SQLiteItem, ByRef cancel As Boolean)
                    calls += 1
                    cancel = True
                End Sub, t1, t3, CShort(3))
            Assert.Equal(1, calls)
            Assert.Equal(0, cancelled.RowCount)

            ' The same SQL text is given for both queries and, with no device filter, all four
            ' rows are collected from the three files.
            Dim texts As SQLiteResultSet = split.RunResult(2, t1, t3, "SELECT id,deviceid FROM face", "SELECT id,deviceid FROM face", 0)
            Assert.Equal(4, texts.RowCount)
            ' GetMaxValue runs the query across the files and returns 4, the highest id, as a
            ' Long.
            Assert.Equal(4L, split.GetMaxValue("SELECT id FROM face ORDER BY id DESC LIMIT 1"))
            split.Close()

            ' Days before the given stamp's day are deleted.
            Dim later As New SQLiteSplitData(Nothing, datapath, "tpl", "face", 4)
            later.PeriodicClearData(t3)
            Assert.False(File.Exists(Path.Combine(facefolder, "tpl-20260110-0.db")))
            Assert.False(File.Exists(Path.Combine(facefolder, "tpl-20260110-2.db")))
            ' Registered queries belong to an instance, so the new one needs statement 102 again.
            later.RegisterQuery(102, "SELECT id,time,deviceid,data FROM face WHERE time>=? AND time<=? AND deviceid=? ORDER BY time")
            ' Only the later day's file is left, holding the single device-3 row in range, id 3.
            Assert.Equal(1, later.RunResultItem(4, t1, t3, 102, 0, True, t1, t3, CShort(3)).RowCount)
            later.Close()
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
