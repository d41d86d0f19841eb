Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

''' <summary>
''' One SQLite database file over the sqlite3 C API (atsasql.dll), the successor of cASQLData.
''' Writes run in a lazy transaction that is committed every 40,000 writes or 25 s, or at the end
''' of an atomic group; the file runs in WAL mode with a checkpoint on every fourth commit.
''' </summary>
Public Class SQLiteData
    ' ------------------------- consts & types
    Private Const SQLITEOK As Integer = 0
    Private Const SQLITEROW As Integer = 100
    Private Const SQLITEDONE As Integer = 101
    Private Const SQLITE_BLOB As Integer = 4
    Private Const SQLITE_NULL As Integer = 5
    Private Const SQLITE_OPEN_READONLY As Integer = 1
    Private Const SQLITE_OPEN_READWRITE As Integer = 2
    Private Const SQLITE_OPEN_CREATE As Integer = 4
    ' ------------------------- task constants
    Private Const DEFAULTTRANSACTIONLIMIT As Integer = 40000
    Private Const DEFAULTTRANSACTIONTIME As Integer = 25000
    Private Const WALCHECKPOINTLIMIT As Integer = 4
    ' ------------------------- external interface
    Private Declare Function sqlite3_open_v2 Lib "atsasql.dll" (filename As IntPtr, ByRef database As IntPtr, flags As Integer, vfs As IntPtr) As Integer
    Private Declare Function sqlite3_close Lib "atsasql.dll" (database As IntPtr) As Integer
    Private Declare Function sqlite3_prepare_v2 Lib "atsasql.dll" (database As IntPtr, query As IntPtr, size As Integer, ByRef statement As IntPtr, tail As IntPtr) As Integer
    Private Declare Function sqlite3_finalize Lib "atsasql.dll" (statement As IntPtr) As Integer
    Private Declare Function sqlite3_reset Lib "atsasql.dll" (statement As IntPtr) As Integer
    Private Declare Function sqlite3_bind_int Lib "atsasql.dll" (statement As IntPtr, index As Integer, value As Integer) As Integer
    Private Declare Function sqlite3_bind_int64 Lib "atsasql.dll" (statement As IntPtr, index As Integer, value As Long) As Integer
    Private Declare Function sqlite3_bind_double Lib "atsasql.dll" (statement As IntPtr, index As Integer, value As Double) As Integer
    Private Declare Function sqlite3_bind_text Lib "atsasql.dll" (statement As IntPtr, index As Integer, value As IntPtr, size As Integer, destructor As IntPtr) As Integer
    Private Declare Function sqlite3_bind_blob Lib "atsasql.dll" (statement As IntPtr, index As Integer, value As IntPtr, size As Integer, destructor As IntPtr) As Integer
    Private Declare Function sqlite3_step Lib "atsasql.dll" (statement As IntPtr) As Integer
    Private Declare Function sqlite3_column_count Lib "atsasql.dll" (statement As IntPtr) As Integer
    Private Declare Function sqlite3_column_type Lib "atsasql.dll" (statement As IntPtr, column As Integer) As Integer
    Private Declare Function sqlite3_column_text Lib "atsasql.dll" (statement As IntPtr, column As Integer) As IntPtr
    Private Declare Function sqlite3_column_blob Lib "atsasql.dll" (statement As IntPtr, column As Integer) As IntPtr
    Private Declare Function sqlite3_column_bytes Lib "atsasql.dll" (statement As IntPtr, column As Integer) As Integer
    Private Declare Function sqlite3_exec Lib "atsasql.dll" (database As IntPtr, query As IntPtr, callback As IntPtr, argument As IntPtr, errormessage As IntPtr) As Integer
    Private Declare Function sqlite3_wal_checkpoint Lib "atsasql.dll" (database As IntPtr, name As IntPtr) As Integer
    ' ------------------------- data members
    Private database As IntPtr
    ''' <summary>
    ''' Key -1 holds the one-off statement of the string overloads of RunResult while it runs.
    ''' </summary>
    Private statements As New Dictionary(Of Integer, IntPtr)
    ''' <summary>
    ''' Non-reentrant lock taken by every public member and the commit timer.
    ''' </summary>
    Private internalsafehandle As New AutoResetEvent(True)
    Private internalclosed As Boolean
    ''' <summary>
    ''' 1 normally, 0 inside an atomic group, where only EnsureAtomicStop commits.
    ''' </summary>
    Private transactionmode As Integer
    ''' <summary>
    ''' Write calls since BEGIN. 0 means no transaction is open.
    ''' </summary>
    Private transactionexcounter As Integer
    Private transactiontimer As Timer
    Private walcounter As Integer
    Private extraoptionfloattohalf As Boolean
    ' ------------------------- main interface
    Public Sub New()
        database = IntPtr.Zero
        internalclosed = True
        transactionmode = 1
    End Sub
    ''' <summary>
    ''' Kept per database as SQLiteSplitData hands it on. No caller binds or reads float data, so
    ''' FLOATTOHALF changes nothing here yet.
    ''' </summary>
    Public Sub SetExtraOption(extraoption As SQLITEEXTRAOPTION, value As Boolean)
        Select Case extraoption
            Case SQLITEEXTRAOPTION.FLOATTOHALF
                extraoptionfloattohalf = value
        End Select
    End Sub
    Public Function Open(path As String, Optional flags As SQLiteOpenFlags = SQLiteOpenFlags.ReadWrite) As Boolean
        internalsafehandle.WaitOne()
        Open = opencore(path, flags)
        If Open Then
            runoncecore("PRAGMA journal_mode=WAL")
            transactiontimer = New Timer(AddressOf transactiontimercallback, Nothing, DEFAULTTRANSACTIONTIME, DEFAULTTRANSACTIONTIME)
            internalclosed = False
        End If
        internalsafehandle.Set()
    End Function
    Public Function Close() As Boolean
        internalsafehandle.WaitOne()
        If internalclosed Then
            internalsafehandle.Set()
            Return True
        End If
        transactiontimer.Change(Timeout.Infinite, Timeout.Infinite)
        transactiontimer.Dispose()
        If transactionexcounter > 0 Then
            runoncecore("COMMIT")
            walcheckpoint(True)
            transactionexcounter = 0
        End If
        Close = closecore()
        internalclosed = True
        internalsafehandle.Set()
    End Function
    ''' <summary>
    ''' The next write opens the transaction or joins the open one; nothing commits it until
    ''' EnsureAtomicStop.
    ''' </summary>
    Public Sub EnsureAtomicStart()
        internalsafehandle.WaitOne()
        If Not internalclosed Then transactionmode = 0
        internalsafehandle.Set()
    End Sub
    ''' <summary>
    ''' Without commit the group stays in the open transaction (unless it has grown past half the
    ''' write limit) and the timer commits it later.
    ''' </summary>
    Public Sub EnsureAtomicStop(Optional commit As Boolean = False)
        internalsafehandle.WaitOne()
        If internalclosed Then
            internalsafehandle.Set()
            Exit Sub
        End If
        transactionmode = 1
        If transactionexcounter > 0 AndAlso (commit OrElse transactionexcounter >= DEFAULTTRANSACTIONLIMIT / 2) Then
            runoncecore("COMMIT")
            walcheckpoint(False)
            transactionexcounter = 0
        End If
        internalsafehandle.Set()
    End Sub
    ''' <summary>
    ''' Returns False if the key is taken or SQLite rejects the SQL.
    ''' </summary>
    Public Function PrepareQuery(key As Integer, query As String) As Boolean
        internalsafehandle.WaitOne()
        If internalclosed Then
            internalsafehandle.Set()
            Return False
        End If
        PrepareQuery = preparequerycore(key, query)
        internalsafehandle.Set()
    End Function
    ''' <summary>
    ''' Runs every statement in query inside the lazy transaction.
    ''' </summary>
    Public Function RunOnce(query As String) As Boolean
        internalsafehandle.WaitOne()
        If internalclosed Then
            internalsafehandle.Set()
            Return False
        End If
        checktransactionstart()
        RunOnce = runoncecore(query)
        checktransactionstop()
        internalsafehandle.Set()
    End Function
    ''' <summary>
    ''' Binds params (Integer, UInteger, Short, Long, Double, String, Byte()) to the prepared query
    ''' and steps it once inside the lazy transaction.
    ''' </summary>
    Public Function RunOnce(key As Integer, ParamArray params() As Object) As Boolean
        internalsafehandle.WaitOne()
        If internalclosed Then
            internalsafehandle.Set()
            Return False
        End If
        checktransactionstart()
        RunOnce = updatepreparedquerycore(key, params)
        If RunOnce Then RunOnce = runoncecore(key)
        checktransactionstop()
        internalsafehandle.Set()
    End Function
    ''' <summary>
    ''' A new set with every row, or the error set (ColumnCount 0).
    ''' </summary>
    Public Function RunResult(query As String) As SQLiteResultSet
        RunResult = RunResult(Nothing, query, Nothing)
    End Function
    ''' <summary>
    ''' Adds the rows to result (a new set when Nothing), or hands them to callback, which may set
    ''' cancel to stop the read and mark result.Cancel. Returns result, or the error set.
    ''' </summary>
    Public Function RunResult(result As SQLiteResultSet, query As String, callback As TextDataCallback) As SQLiteResultSet
        internalsafehandle.WaitOne()
        If internalclosed Then
            internalsafehandle.Set()
            Return SQLiteResultSet.Error()
        End If
        If preparequerycore(-1, query) Then
            RunResult = runresultcore(result, -1, callback)
            unpreparequerycore(-1)
        Else
            RunResult = SQLiteResultSet.Error()
        End If
        internalsafehandle.Set()
    End Function
    Public Function RunResult(result As SQLiteResultSet, key As Integer, callback As TextDataCallback, ParamArray params() As Object) As SQLiteResultSet
        internalsafehandle.WaitOne()
        If internalclosed Then
            internalsafehandle.Set()
            Return SQLiteResultSet.Error()
        End If
        If updatepreparedquerycore(key, params) Then
            RunResult = runresultcore(result, key, callback)
        Else
            RunResult = SQLiteResultSet.Error()
        End If
        internalsafehandle.Set()
    End Function
    ''' <summary>
    ''' Blob columns come back as bytes. blobtype 0, the only one the callers use, keeps them as
    ''' stored.
    ''' </summary>
    Public Function RunResultItem(key As Integer, blobtype As Integer, callback As ItemDataCallback, ParamArray params() As Object) As SQLiteItemSet
        RunResultItem = RunResultItem(Nothing, key, blobtype, callback, params)
    End Function
    Public Function RunResultItem(result As SQLiteItemSet, key As Integer, blobtype As Integer, callback As ItemDataCallback, ParamArray params() As Object) As SQLiteItemSet
        internalsafehandle.WaitOne()
        If internalclosed Then
            internalsafehandle.Set()
            Return SQLiteItemSet.Error()
        End If
        If updatepreparedquerycore(key, params) Then
            RunResultItem = runresultitemcore(result, key, callback)
        Else
            RunResultItem = SQLiteItemSet.Error()
        End If
        internalsafehandle.Set()
    End Function
    ' ------------------------- core interface
    Private Function allocutf8(s As String, ByRef bytesize As Integer) As IntPtr
        Dim b() As Byte = Encoding.UTF8.GetBytes(s)
        Dim ptr As IntPtr = Marshal.AllocHGlobal(b.Length + 1)
        Marshal.Copy(b, 0, ptr, b.Length)
        Marshal.WriteByte(ptr, b.Length, 0)
        bytesize = b.Length
        Return ptr
    End Function
    Private Function opencore(path As String, flags As SQLiteOpenFlags) As Boolean
        Dim c As Integer
        Dim nativeflags As Integer = If((flags And SQLiteOpenFlags.ReadWrite) = SQLiteOpenFlags.ReadWrite, SQLITE_OPEN_READWRITE Or SQLITE_OPEN_CREATE, SQLITE_OPEN_READONLY)
        ' The callers join paths with "\"; SQLite opens the file itself, beyond MONO_IOMAP, so the
        ' separator is set here (no change on Windows).
        Dim i As IntPtr = allocutf8(path.Replace("\"c, IO.Path.DirectorySeparatorChar), c)
        Dim r As Integer = sqlite3_open_v2(i, database, nativeflags, IntPtr.Zero)
        Marshal.FreeHGlobal(i)
        If r = SQLITEOK Then Return True
        ' A failed open still hands back a handle that must be closed.
        sqlite3_close(database)
        database = IntPtr.Zero
        Return False
    End Function
    Private Function closecore() As Boolean
        For Each s As KeyValuePair(Of Integer, IntPtr) In statements
            sqlite3_finalize(s.Value)
        Next
        statements.Clear()
        closecore = sqlite3_close(database) = SQLITEOK
        database = IntPtr.Zero
    End Function
    Private Function preparequerycore(key As Integer, query As String) As Boolean
        If statements.ContainsKey(key) Then Return False
        Dim c, r As Integer
        Dim stt As IntPtr
        Dim i As IntPtr = allocutf8(query, c)
        r = sqlite3_prepare_v2(database, i, c, stt, IntPtr.Zero)
        Marshal.FreeHGlobal(i)
        ' Text holding no statement prepares to a null statement.
        If r <> SQLITEOK OrElse stt = IntPtr.Zero Then Return False
        statements.Add(key, stt)
        Return True
    End Function
    Private Sub unpreparequerycore(key As Integer)
        sqlite3_finalize(statements.Item(key))
        statements.Remove(key)
    End Sub
    Private Function updatepreparedquerycore(key As Integer, params() As Object) As Boolean
        Dim stt As IntPtr
        If Not statements.TryGetValue(key, stt) Then Return False
        Dim r As Integer
        sqlite3_reset(stt)
        For i = 0 To UBound(params)
            If TypeOf params(i) Is Integer OrElse TypeOf params(i) Is Short Then
                r = sqlite3_bind_int(stt, i + 1, params(i))
            ElseIf TypeOf params(i) Is Long OrElse TypeOf params(i) Is UInteger Then
                r = sqlite3_bind_int64(stt, i + 1, params(i))
            ElseIf TypeOf params(i) Is Double Then
                r = sqlite3_bind_double(stt, i + 1, params(i))
            ElseIf TypeOf params(i) Is String Then
                Dim c As Integer
                Dim ptr As IntPtr = allocutf8(params(i), c)
                ' -1 (SQLITE_TRANSIENT) makes SQLite copy the value during the call.
                r = sqlite3_bind_text(stt, i + 1, ptr, c, New IntPtr(-1))
                Marshal.FreeHGlobal(ptr)
            ElseIf TypeOf params(i) Is Byte() Then
                Dim pinned As GCHandle = GCHandle.Alloc(params(i), GCHandleType.Pinned)
                r = sqlite3_bind_blob(stt, i + 1, pinned.AddrOfPinnedObject(), CType(params(i), Byte()).Length, New IntPtr(-1))
                pinned.Free()
            Else
                r = -1 ' any other type is refused
            End If
            If r <> SQLITEOK Then Return False
        Next
        Return True
    End Function
    Private Function runoncecore(key As Integer) As Boolean
        Return sqlite3_step(statements.Item(key)) = SQLITEDONE
    End Function
    Private Function runoncecore(query As String) As Boolean
        Dim c, r As Integer
        Dim i As IntPtr = allocutf8(query, c)
        r = sqlite3_exec(database, i, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        Marshal.FreeHGlobal(i)
        Return r = SQLITEOK
    End Function
    ''' <summary>
    ''' Reads the text of a column; Nothing for SQL NULL.
    ''' </summary>
    Private Function readtext(stt As IntPtr, column As Integer) As String
        Dim spointer As IntPtr = sqlite3_column_text(stt, column)
        If spointer = IntPtr.Zero Then Return Nothing
        Dim c As Integer = sqlite3_column_bytes(stt, column)
        If c = 0 Then Return ""
        Dim cdata(c - 1) As Byte
        Marshal.Copy(spointer, cdata, 0, c)
        Return Encoding.UTF8.GetString(cdata)
    End Function
    Private Function runresultcore(result As SQLiteResultSet, key As Integer, callback As TextDataCallback) As SQLiteResultSet
        Dim stt As IntPtr = statements.Item(key)
        Dim cc As Integer = sqlite3_column_count(stt)
        ' A statement without result columns gives the error set, which callers tell by
        ' ColumnCount 0.
        If cc = 0 Then Return SQLiteResultSet.Error()
        If result Is Nothing Then result = New SQLiteResultSet(cc)
        Dim cancel As Boolean
        While sqlite3_step(stt) = SQLITEROW
            Dim erow(cc - 1) As String
            For j = 0 To cc - 1
                erow(j) = readtext(stt, j)
            Next
            If callback Is Nothing Then
                result.AddRecord(erow)
            Else
                callback.Invoke(erow, cancel)
                If cancel Then
                    result.Cancel = True
                    Exit While
                End If
            End If
        End While
        ' Releases the statement's read lock also when the read stopped early.
        sqlite3_reset(stt)
        Return result
    End Function
    Private Function runresultitemcore(result As SQLiteItemSet, key As Integer, callback As ItemDataCallback) As SQLiteItemSet
        Dim stt As IntPtr = statements.Item(key)
        Dim cc As Integer = sqlite3_column_count(stt)
        If cc = 0 Then Return SQLiteItemSet.Error()
        If result Is Nothing Then result = New SQLiteItemSet(cc)
        Dim cancel As Boolean
        While sqlite3_step(stt) = SQLITEROW
            Dim erow(cc - 1) As SQLiteItem
            For j = 0 To cc - 1
                Dim columntype As Integer = sqlite3_column_type(stt, j)
                If columntype = SQLITE_BLOB Then
                    erow(j) = New SQLiteItem(True)
                    Dim spointer As IntPtr = sqlite3_column_blob(stt, j)
                    Dim c As Integer = sqlite3_column_bytes(stt, j)
                    ' A zero-length blob comes back as a null pointer and leaves rawdata Nothing.
                    If spointer <> IntPtr.Zero AndAlso c > 0 Then
                        ReDim erow(j).rawdata(c - 1)
                        Marshal.Copy(spointer, erow(j).rawdata, 0, c)
                    End If
                Else
                    erow(j) = New SQLiteItem(False)
                    If columntype <> SQLITE_NULL Then erow(j).textdata = readtext(stt, j)
                End If
            Next
            If callback Is Nothing Then
                result.AddRecord(erow)
            Else
                callback.Invoke(erow, cancel)
                If cancel Then
                    result.Cancel = True
                    Exit While
                End If
            End If
        End While
        sqlite3_reset(stt)
        Return result
    End Function
    ' ------------------------- utility interface
    Private Sub checktransactionstart()
        If transactionexcounter = 0 Then runoncecore("BEGIN")
        transactionexcounter += 1
    End Sub
    Private Sub checktransactionstop()
        If transactionmode <> 0 AndAlso transactionexcounter >= DEFAULTTRANSACTIONLIMIT Then
            runoncecore("COMMIT")
            walcheckpoint(False)
            transactionexcounter = 0
        End If
    End Sub
    Private Sub transactiontimercallback(state As Object)
        internalsafehandle.WaitOne()
        If internalclosed Then
            internalsafehandle.Set()
            Exit Sub
        End If
        ' Inside an atomic group the timer leaves the transaction open.
        If transactionmode = 1 AndAlso transactionexcounter > 0 Then
            runoncecore("COMMIT")
            walcheckpoint(False)
            transactionexcounter = 0
        End If
        internalsafehandle.Set()
    End Sub
    Private Sub walcheckpoint(force As Boolean)
        walcounter += 1
        If force OrElse walcounter >= WALCHECKPOINTLIMIT Then
            sqlite3_wal_checkpoint(database, IntPtr.Zero)
            walcounter = 0
        End If
    End Sub
End Class
