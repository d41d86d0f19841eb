' Wraps a SQLite native library behind one lock, so that opening, preparing keyed statements,
' writing and reading rows run one at a time across threads. Write calls go through
' checktransactionstart and checktransactionstop, which keep an implicit transaction open and
' commit it in three cases: after a count of writes, on a timer, or when EnsureAtomicStop or Close
' ends it. In WAL mode a commit may also trigger a checkpoint. Read calls bind parameters, step
' the statement, and either copy each row into a cASQLResultSet or hand it to a callback,
' optionally paged by offset and limit. Open must come before any other call, and guarded calls
' return their failure value once Close has run.
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports SOLRENOR

' ------------------------- class item types
Public Class cASQLItem
   '
   ' ------------------------- core data
   Public isblob As Boolean
   ''' <summary>
   ''' Holds one column value copied out of a row; isblob tells whether textdata or bytedata was
   ''' filled, and the other field stays Nothing.
   ''' </summary>
   Public textdata As String
   Public bytedata() As Byte
   ' ------------------------- main interface
   Public Sub New(ByVal blob As Boolean)
      isblob = blob
   End Sub
End Class
' ------------------------- class manager
Public Class cASQLData
   '
   ' NOTE: based on sqlite3 API
   ' ------------------------- consts & types
   Private Const SQLITEOK As Integer = 0
   ''' <summary>
   ''' These are the result codes of sqlite3_step: SQLITEROW means a row is ready and SQLITEDONE
   ''' means the statement has finished; the callers treat any other code as failure.
   ''' </summary>
   Private Const SQLITEROW As Integer = 100
   Private Const SQLITEDONE As Integer = 101
   ''' <summary>
   ''' SQLite's type code for BLOB columns, compared against sqlite3_column_type in the item reader
   ''' to choose between the text and blob accessors.
   ''' </summary>
   Private Const SQLITE_BLOB As Integer = 4
   ' ------------------------- task constants
   Private Const DEFAULTTRANSACTIONLIMIT As Integer = 40000
   ''' <summary>
   ''' Timer period in milliseconds for the background commit; DEFAULTTRANSACTIONLIMIT is the write
   ''' count that forces a commit, and half of it is the threshold used by EnsureAtomicStop.
   ''' </summary>
   Private Const DEFAULTTRANSACTIONTIME As Integer = 25000
   ''' <summary>
   ''' Number of non-forced commits between WAL checkpoints.
   ''' </summary>
   Private Const WALCHECKPOINTLIMIT As Integer = 4
   ' ------------------------- external interface
   Private Declare Function sqlite3_open Lib "atsasql.dll" (ByVal filename As IntPtr,
                                                          ByRef database As IntPtr) As Integer
   Private Declare Function sqlite3_close Lib "atsasql.dll" (ByVal database As IntPtr) As Integer
   ''' <summary>
   ''' The size argument receives the UTF-8 byte count from allocutf8, without the terminator; tail
   ''' is passed as zero, so only the first statement of the text is compiled and the rest is not
   ''' reported.
   ''' </summary>
   Private Declare Function sqlite3_prepare_v2 Lib "atsasql.dll" (ByVal database As IntPtr,
                                                                ByVal query As IntPtr,
                                                                ByVal size As Integer,
                                                                ByRef statement As IntPtr,
                                                                ByVal tail As IntPtr) As Integer
   Private Declare Function sqlite3_finalize Lib "atsasql.dll" (ByVal statement As IntPtr) As Integer
   Private Declare Function sqlite3_reset Lib "atsasql.dll" (ByVal statement As IntPtr) As Integer
   '
   Private Declare Function sqlite3_bind_int Lib "atsasql.dll" (ByVal statement As IntPtr,
                                                              ByVal index As Integer,
                                                              ByVal value As Integer) As Integer
   Private Declare Function sqlite3_bind_int64 Lib "atsasql.dll" (ByVal statement As IntPtr,
                                                                ByVal index As Integer,
                                                                ByVal value As Long) As Integer
   Private Declare Function sqlite3_bind_double Lib "atsasql.dll" (ByVal statement As IntPtr,
                                                                 ByVal index As Integer,
                                                                 ByVal value As Double) As Integer
   ''' <summary>
   ''' The callers pass -1, SQLite's transient marker, as destructor, which makes SQLite copy the
   ''' bytes before returning, so the unmanaged buffer or pinned array can be released right after
   ''' the call.
   ''' </summary>
   Private Declare Function sqlite3_bind_text Lib "atsasql.dll" (ByVal statement As IntPtr,
                                                               ByVal index As Integer,
                                                               ByVal value As IntPtr,
                                                               ByVal size As Integer,
                                                               ByVal destructor As IntPtr) As Integer
   Private Declare Function sqlite3_bind_blob Lib "atsasql.dll" (ByVal statement As IntPtr,
                                                               ByVal index As Integer,
                                                               ByVal value As IntPtr,
                                                               ByVal size As Integer,
                                                               ByVal destructor As IntPtr) As Integer
   '
   Private Declare Function sqlite3_step Lib "atsasql.dll" (ByVal statement As IntPtr) As Integer
   Private Declare Function sqlite3_column_count Lib "atsasql.dll" (ByVal statement As IntPtr) As Integer
   Private Declare Function sqlite3_column_type Lib "atsasql.dll" (ByVal statement As IntPtr,
                                                                 ByVal column As Integer) As Integer
   '
   Private Declare Function sqlite3_column_text Lib "atsasql.dll" (ByVal statement As IntPtr,
                                                                 ByVal column As Integer) As IntPtr
   Private Declare Function sqlite3_column_blob Lib "atsasql.dll" (ByVal statement As IntPtr,
                                                                 ByVal column As Integer) As IntPtr
   Private Declare Function sqlite3_column_bytes Lib "atsasql.dll" (ByVal statement As IntPtr,
                                                                  ByVal column As Integer) As Integer
   '
   Private Declare Function sqlite3_exec Lib "atsasql.dll" (ByVal database As IntPtr,
                                                          ByVal query As IntPtr,
                                                          ByVal callback As IntPtr,
                                                          ByVal argument As IntPtr,
                                                          ByVal errormessage As IntPtr) As Integer
   Private Declare Function sqlite3_last_insert_rowid Lib "atsasql.dll" (ByVal database As IntPtr) As Long
   ''' <summary>
   ''' Passing a zero name pointer checkpoints every attached database.
   ''' </summary>
   Private Declare Function sqlite3_wal_checkpoint Lib "atsasql.dll" (ByVal database As IntPtr,
                                                                    ByVal name As IntPtr) As Integer
   ' ------------------------- data members
   Private database As IntPtr
   ''' <summary>
   ''' Maps caller-chosen keys to prepared statement handles. Key -1 is used internally by the
   ''' string-query readers, and a key unprepared without removal stays in the map with a zero
   ''' handle.
   ''' </summary>
   Private statements As New Dictionary(Of Integer, IntPtr) 'key -> query
   '
   Private internalsafehandle As New AutoResetEvent(True)
   ''' <summary>
   ''' True before Open and after Close; guarded methods then release the lock at once and return
   ''' their failure value.
   ''' </summary>
   Private internalclosed As Boolean
   '
   Private transactionmode As Integer
   ''' <summary>
   ''' Writes run since the last BEGIN; zero means no implicit transaction is open. transactionmode
   ''' 1 lets the automatic commits run, and 0, set by EnsureAtomicStart, holds them back.
   ''' </summary>
   Private transactionexcounter As Integer
   Private transactiontimer As Timer
   Private transactionlimit As Integer
   '
   Private walmode As Boolean
   ''' <summary>
   ''' Counts commits since the last WAL checkpoint; see walcheckpoint.
   ''' </summary>
   Private walcounter As Integer
   ' ------------------------- main interface
   Public Sub New()
      database = IntPtr.Zero
      ' The object starts closed, so guarded methods refuse work until Open runs.
      internalclosed = True
      transactionmode = 1
      transactionlimit = DEFAULTTRANSACTIONLIMIT
   End Sub
   ''' <summary>
   ''' Setting transactionmode to 0 stops both checktransactionstop and the timer from committing.
   ''' Writes made until EnsureAtomicStop, together with any still pending since the last commit,
   ''' therefore stay in one transaction, which the next write begins if none is open.
   ''' </summary>
   Public Sub EnsureAtomicStart()
      '
      ' NOTE: this is to force the write ops to use the safe pattern
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Exit Sub
      End If
      If transactionmode > 0 Then _
         transactionmode = 0
      internalsafehandle.Set()
   End Sub
   ''' <summary>
   ''' Restores automatic commits. It commits now when asked, or when at least half the write limit
   ''' has built up (20000 with the default 40000). Otherwise the open transaction is left for the
   ''' timer or for the next limit check in checktransactionstop.
   ''' </summary>
   Public Sub EnsureAtomicStop(Optional ByVal commit As Boolean = False)
      '
      ' NOTE: end of safe write pattern
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Exit Sub
      End If
      transactionmode = 1
      ' NOTE: this way if the class is used weirdly we avoid high memory usage
      If commit OrElse transactionexcounter >= transactionlimit / 2 Then
         runoncecore("COMMIT")
         If walmode Then walcheckpoint(False)
         transactionexcounter = 0
      End If
      internalsafehandle.Set()
   End Sub
   ''' <summary>
   ''' Pending writes are committed and a WAL checkpoint is forced before the VACUUM runs; the
   ''' returned value reflects only the VACUUM.
   ''' </summary>
   Public Function RunVacuum() As Boolean
      '
      ' NOTE: recovers some disk space (but cannot be used in a transaction)
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return False
      End If
      If transactionexcounter > 0 Then
         runoncecore("COMMIT")
         If walmode Then walcheckpoint(True)
         transactionexcounter = 0
      End If
      RunVacuum = runoncecore("VACUUM")
      internalsafehandle.Set()
   End Function
   '
   Public Function Open(ByVal path As String, ByVal wal As Boolean) As Boolean
      internalsafehandle.WaitOne()
      walmode = wal
      Open = opencore(path)
      ' NOTE: quite slow (use only when open)
      If walmode Then _
         runresultcore("PRAGMA journal_mode=WAL", 0, 0, CType(Nothing, TextDataCallback))
      ' NOTE: this limits the time under each transaction
      transactiontimer = New Timer(AddressOf transactiontimercallback, Nothing, DEFAULTTRANSACTIONTIME, _
                                   DEFAULTTRANSACTIONTIME)
      ' The flag is cleared while the lock is still held, so the timer created above cannot act
      ' until Open returns. The timer fires first after DEFAULTTRANSACTIONTIME ms and then at that
      ' period on a thread-pool thread, which is why its callback takes the same lock.
      internalclosed = False
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' Closing an object that is already closed counts as success. The timer is stopped before
   ''' disposal so that it queues no further callbacks.
   ''' </summary>
   Public Function Close() As Boolean
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Close = True
         Exit Function
      End If
      ' NOTE: disable transaction timer
      transactiontimer.Change(Timeout.Infinite, Timeout.Infinite)
      transactiontimer.Dispose()
      '
      If transactionexcounter > 0 Then
         runoncecore("COMMIT")
         If walmode Then walcheckpoint(True) ' NOTE: for those that don't read manuals
         transactionexcounter = 0
      End If
      ' closecore finalizes every prepared statement before sqlite3_close, because SQLite will not
      ' close a connection that still has unfinalized statements.
      Close = closecore()
      ' A timer callback already waiting on the lock sees this flag when it gets in and leaves
      ' without touching the closed handle.
      internalclosed = True
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' Fails for a key already in the map, including one unprepared without removal; the new
   ''' statement's parameters stay unbound until a Run call binds them.
   ''' </summary>
   Public Function PrepareQuery(ByVal key As Integer,
                                ByVal query As String) As Boolean
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return False
      End If
      PrepareQuery = preparequerycore(key, query)
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' With remove False the key stays in the map holding a zero handle, so PrepareQuery with that
   ''' key keeps failing until the key is removed.
   ''' </summary>
   Public Function UnprepareQuery(ByVal key As Integer,
                                  ByVal remove As Boolean) As Boolean
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return False
      End If
      UnprepareQuery = unpreparequerycore(key, remove)
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' Binding and stepping both happen inside the implicit transaction, and the write is counted
   ''' even if binding fails. The step counts as success only when it reports DONE, so a statement
   ''' that yields rows returns False. params(0) fills ?1, params(1) fills ?2, and so on.
   ''' </summary>
   Public Function RunOnce(ByVal key As Integer,
                           ByVal ParamArray params() As Object) As Boolean
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return False
      End If
      checktransactionstart()
      RunOnce = updatepreparedquerycore(key, params)
      If RunOnce Then _
         RunOnce = runoncecore(key)
      checktransactionstop()
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' The text runs through sqlite3_exec inside the implicit transaction, so it counts toward the
   ''' write limit like a keyed run.
   ''' </summary>
   Public Function RunOnce(ByVal query As String) As Boolean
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
   ''' The row id is read before the lock is released, so no other write through this object can
   ''' change it in between; rowid is left untouched when the run fails.
   ''' </summary>
   Public Function RunOnceWithRow(ByVal query As String,
                                  ByRef rowid As Long) As Boolean
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return False
      End If
      checktransactionstart()
      RunOnceWithRow = runoncecore(query)
      If RunOnceWithRow Then _
         rowid = sqlite3_last_insert_rowid(database)
      checktransactionstop()
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' Keyed form: rowid is set only when both binding and the step succeed.
   ''' </summary>
   Public Function RunOnceWithRow(ByVal key As Integer,
                                  ByRef rowid As Long,
                                  ByVal ParamArray params() As Object) As Boolean
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return False
      End If
      checktransactionstart()
      RunOnceWithRow = updatepreparedquerycore(key, params)
      If RunOnceWithRow Then
         RunOnceWithRow = runoncecore(key)
         If RunOnceWithRow Then _
            rowid = sqlite3_last_insert_rowid(database)
      End If
      checktransactionstop()
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' Reads do not touch the transaction counter, so they neither begin nor commit a transaction;
   ''' they see whatever the open implicit transaction holds. With a callback the rows go to it, and
   ''' the returned set carries only the column count and the total.
   ''' </summary>
   Public Function RunResult(ByVal key As Integer,
                             ByVal customoffset As Long,
                             ByVal customlimit As Long,
                             ByVal callback As TextDataCallback,
                             ByVal ParamArray params() As Object) As cASQLResultSet
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return cASQLResultSet.[Error]()
      End If
      If updatepreparedquerycore(key, params) Then
         RunResult = runresultcore(key, customoffset, customlimit, callback)
      Else
         RunResult = cASQLResultSet.[Error]()
      End If
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' Item rows reach the caller through the callback; the returned set carries the column count
   ''' and the total count.
   ''' </summary>
   Public Function RunResultItem(ByVal key As Integer,
                                 ByVal customoffset As Long,
                                 ByVal customlimit As Long,
                                 ByVal callback As ItemDataCallback,
                                 ByVal ParamArray params() As Object) As cASQLResultSet
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return cASQLResultSet.[Error]()
      End If
      If updatepreparedquerycore(key, params) Then
         RunResultItem = runresultcore(key, customoffset, customlimit, callback)
      Else
         RunResultItem = cASQLResultSet.[Error]()
      End If
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' The string overloads prepare the query under key -1 for this call only, so callers must not
   ''' use -1 as a key of their own, or these reads fail while it is taken.
   ''' </summary>
   Public Function RunResult(ByVal query As String,
                             ByVal customoffset As Long,
                             ByVal customlimit As Long,
                             ByVal callback As TextDataCallback) As cASQLResultSet
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return cASQLResultSet.[Error]()
      End If
      RunResult = runresultcore(query, customoffset, customlimit, callback)
      internalsafehandle.Set()
   End Function
   Public Function RunResultItem(ByVal query As String,
                                 ByVal customoffset As Long,
                                 ByVal customlimit As Long,
                                 ByVal callback As ItemDataCallback) As cASQLResultSet
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Return cASQLResultSet.[Error]()
      End If
      RunResultItem = runresultcore(query, customoffset, customlimit, callback)
      internalsafehandle.Set()
   End Function
   ''' <summary>
   ''' Shorthand for an unpaged read with no callback: every row is stored in the result set, and
   ''' its total count is -1.
   ''' </summary>
   Public Function RunResult(ByVal query As String) As cASQLResultSet
      RunResult = RunResult(query, 0, 0, Nothing)
   End Function
   Public Function RunResult(ByVal key As Integer) As cASQLResultSet
      RunResult = RunResult(key, 0, 0, Nothing)
   End Function
   ' ------------------------- core interface
   ' NOTE: unicode related functions from old msdn
   Private Function allocutf8(ByVal s As String,
                              ByRef bytesize As Integer) As IntPtr
      ' Copies the string's UTF-8 bytes into unmanaged memory and adds a zero terminator; bytesize
      ' excludes the terminator, so "abc" gives 3 and a 4-byte block. The caller owns the block
      ' and frees it with freeutf8.
      Dim b() As Byte = Encoding.UTF8.GetBytes(s)
      Dim count As Integer = b.Length
      ' NOTE: add endlines
      Dim ptr As IntPtr = Marshal.AllocHGlobal(count + 1)
      Marshal.Copy(b, 0, ptr, count)
      Marshal.WriteByte(ptr, count, 0)
      bytesize = count
      allocutf8 = ptr
   End Function
   Private Sub freeutf8(ByVal pointer As IntPtr)
      Marshal.FreeHGlobal(pointer)
   End Sub
   '
   Private Function opencore(ByVal path As String) As Boolean
      ' The path buffer is needed only during the call and is freed at once; when the open
      ' succeeds, database holds the connection handle.
      Dim c As Integer
      Dim i As IntPtr = allocutf8(path, c)
      Dim r As Integer = sqlite3_open(i, database)
      freeutf8(i)
      opencore = r = SQLITEOK
   End Function
   Private Function closecore() As Boolean
      ' NOTE: finalize all pending queries
      If statements.Count > 0 Then
         For Each s As KeyValuePair(Of Integer, IntPtr) In New List(Of KeyValuePair(Of Integer, IntPtr))(statements)
            ' The loop walks a copy, so entries can be removed from the dictionary as it goes.
            unpreparequerycore(s.Key, True)
         Next
      End If
      '
      Dim r As Integer = sqlite3_close(database)
      closecore = r = SQLITEOK
   End Function
   Private Function preparequerycore(ByVal key As Integer,
                                     ByVal query As String) As Boolean
      If database = IntPtr.Zero Then _
         Return False
      If statements.ContainsKey(key) Then _
         Return False
      Dim c, r As Integer
      Dim stt As IntPtr
      Dim i As IntPtr = allocutf8(query, c)
      r = sqlite3_prepare_v2(database, i, c, stt, IntPtr.Zero)
      freeutf8(i)
      ' The handle is stored under the key only when preparation succeeds, so a failed prepare
      ' leaves the key free for another attempt.
      If r <> SQLITEOK Then _
         Return False
      statements.Add(key, stt)
      preparequerycore = True
   End Function
   Private Function unpreparequerycore(ByVal key As Integer,
                                       ByVal remove As Boolean) As Boolean
      If database = IntPtr.Zero Then _
         Return False
      If Not statements.ContainsKey(key) Then _
         Return False
      Dim r As Integer
      Dim stt As IntPtr = statements.Item(key)
      ' The finalize result is returned, but the map entry is updated whatever that result is.
      r = sqlite3_finalize(stt)
      If remove Then statements.Remove(key) Else statements(key) = IntPtr.Zero
      unpreparequerycore = r = SQLITEOK
   End Function
   Private Function updatepreparedquerycore(ByVal key As Integer,
                                            ByVal params() As Object) As Boolean
      If database = IntPtr.Zero Then _
         Return False
      If Not statements.ContainsKey(key) Then _
         Return False
      Dim i, c, r As Integer
      Dim stt As IntPtr = statements.Item(key)
      ' Resetting first lets a statement that has already been stepped run again from the start.
      ' SQLite keeps earlier bindings across a reset, so a slot not rebound here keeps its
      ' previous value.
      r = sqlite3_reset(stt) ' NOTE: avoid rows buring with locks
      ' NOTE: "paste" the parameters (actually sqlite3 binds them)
      For i = 0 To UBound(params)
         ' NOTE: consider different number types as same
         If TypeOf params(i) Is Integer Then
            ' SQLite numbers parameter slots from 1, hence i + 1. An empty params array gives
            ' UBound -1 and binds nothing.
            r = sqlite3_bind_int(stt, i + 1, params(i))
         ElseIf TypeOf params(i) Is UInteger Then
            ' UInteger uses the 64-bit bind because values above Int32.MaxValue, such as
            ' 3000000000, would not fit the 32-bit one.
            r = sqlite3_bind_int64(stt, i + 1, params(i))
         ElseIf TypeOf params(i) Is Short Then
            r = sqlite3_bind_int(stt, i + 1, params(i))
         ElseIf TypeOf params(i) Is Long Then
            r = sqlite3_bind_int64(stt, i + 1, params(i))
         ElseIf TypeOf params(i) Is Double Then
            r = sqlite3_bind_double(stt, i + 1, params(i))
            ' NOTE: check strings
         ElseIf TypeOf params(i) Is String Then
            Dim ptr As IntPtr
            Dim c1 As Integer
            ptr = allocutf8(params(i), c1)
            ' Because of the transient destructor, SQLite copies the text during the bind, so the
            ' buffer can be freed on the next line; c1 excludes the terminator.
            r = sqlite3_bind_text(stt, i + 1, ptr, c1, New IntPtr(-1))
            freeutf8(ptr)
         ElseIf TypeOf params(i) Is Byte() Then
            Dim bytes() As Byte = CType(params(i), Byte())
            ' The array is pinned only for the bind, so the garbage collector cannot move it while
            ' SQLite copies it.
            Dim pinned As GCHandle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
            Dim address As IntPtr = pinned.AddrOfPinnedObject()
            r = sqlite3_bind_blob(stt, i + 1, address, bytes.Length, New IntPtr(-1))
            pinned.Free()
         Else
            ' Any other type, including Nothing, Boolean, Single or Decimal, makes the method
            ' return False at once and leaves earlier slots bound.
            r = -1 ' NOTE: type error
         End If
         If r <> SQLITEOK Then _
            Return False
      Next
      '
      Return True
   End Function
   Private Function runoncecore(ByVal key As Integer) As Boolean
      If database = IntPtr.Zero Then _
         Return False
      If Not statements.ContainsKey(key) Then _
         Return False
      Dim r As Integer
      Dim stt As IntPtr = statements.Item(key)
      ' The statement is not reset here; the next updatepreparedquerycore call resets it before it
      ' runs again.
      r = sqlite3_step(stt)
      runoncecore = r = SQLITEDONE
   End Function
   Private Function runoncecore(ByVal query As String) As Boolean
      If database = IntPtr.Zero Then _
         Return False
      '
      Dim c, r As Integer
      Dim i As IntPtr = allocutf8(query, c)
      ' With no callback, sqlite3_exec runs each semicolon-separated statement in turn and drops
      ' any rows they produce; only the overall result code counts.
      r = sqlite3_exec(database, i, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
      freeutf8(i)
      runoncecore = r = SQLITEOK
   End Function
   Private Function runresultcore(ByVal key As Integer,
                                  ByVal customoffset As Long,
                                  ByVal customlimit As Long,
                                  ByVal callback As TextDataCallback) As cASQLResultSet
      If database = IntPtr.Zero Then _
         Return cASQLResultSet.[Error]()
      ' NOTE: protection against wrong handler and null pointer
      If Not statements.ContainsKey(key) Then _
         Return cASQLResultSet.[Error]()
      ' count and totalcount number every row stepped, while advancecounters numbers only the rows
      ' collected, which is what the limit is checked against.
      Dim advancecounters, count As Long
      Dim cc As Integer
      Dim totalcount As Long
      Dim csize As Integer = 64
      Dim cdata() As Byte = New Byte(63) {}
      '
      Dim i, j, c As Integer
      ' NOTE: row overflow is properly checked
      Dim spointer As IntPtr
      Dim procstatement As Boolean
      '
      Dim stt As IntPtr = statements.Item(key)
      cc = sqlite3_column_count(stt)
      ' A statement with no result columns, such as an INSERT, is rejected here without being
      ' stepped.
      If cc = 0 Then Return cASQLResultSet.[Error]()
      Dim resultset As New cASQLResultSet(cc)
      i = sqlite3_step(stt)
      advancecounters = 0
      While i = SQLITEROW
         ' Paging example: offset 10 and limit 5 over 30 rows collects rows 10 to 14 (0-based),
         ' yet every row is still stepped, so totalcount ends at 30. A limit of 0 ignores the
         ' offset and takes every row.
         If customlimit > 0 Then
            If count >= customoffset AndAlso advancecounters < customlimit Then
               procstatement = True
            Else
               procstatement = False
            End If
         Else
            procstatement = True
         End If
         '
         If procstatement Then
            Dim erow(cc - 1) As String
            For j = 0 To cc - 1
               ' The text pointer is read before the byte count, so the count is the length of
               ' that UTF-8 form. A NULL column gives a zero pointer and stays Nothing in the row.
               spointer = sqlite3_column_text(stt, j)
               c = sqlite3_column_bytes(stt, j)
               If spointer = IntPtr.Zero Then Continue For
               If c = 0 Then
                  erow(j) = ""
               Else
                  ' The scratch buffer only grows, to the longest value seen so far, and is reused
                  ' across columns and rows; GetString decodes only the first c bytes.
                  If c > csize Then
                     csize = c
                     cdata = New Byte(csize - 1) {}
                  End If
                  Marshal.Copy(spointer, cdata, 0, c)
                  erow(j) = Encoding.UTF8.GetString(cdata, 0, c)
               End If
            Next
            If callback Is Nothing Then
               resultset.AddRecord(erow)
            Else
               ' With a callback, the row array is handed over and is not kept in the result set.
               callback.Invoke(erow)
            End If
            advancecounters += 1
         End If
         '
         i = sqlite3_step(stt)
         count += 1
         totalcount += 1
      End While
      ' Without a limit the total is reported as -1; with a limit it is the number of rows the
      ' query produced in all.
      If customlimit = 0 Then totalcount = -1
      resultset.SetTotalCount(totalcount)
      '
      runresultcore = resultset
   End Function
   Private Function runresultcore(ByVal key As Integer,
                                  ByVal customoffset As Long,
                                  ByVal customlimit As Long,
                                  ByVal callback As ItemDataCallback) As cASQLResultSet
      If database = IntPtr.Zero Then _
         Return cASQLResultSet.[Error]()
      ' NOTE: protection against wrong handler and null pointer
      If Not statements.ContainsKey(key) Then _
         Return cASQLResultSet.[Error]()
      Dim advancecounters, count As Long
      Dim cc As Integer
      Dim totalcount As Long
      Dim csize As Integer = 64
      Dim cdata() As Byte = New Byte(63) {}
      '
      Dim i, j, c As Integer
      Dim blob As Boolean
      ' NOTE: row overflow is properly checked
      Dim spointer As IntPtr
      Dim procstatement As Boolean
      '
      Dim stt As IntPtr = statements.Item(key)
      cc = sqlite3_column_count(stt)
      If cc = 0 Then Return cASQLResultSet.[Error]()
      Dim resultset As New cASQLResultSet(cc)
      i = sqlite3_step(stt)
      advancecounters = 0
      While i = SQLITEROW
         If customlimit > 0 Then
            If count >= customoffset AndAlso advancecounters < customlimit Then
               procstatement = True
            Else
               procstatement = False
            End If
         Else
            procstatement = True
         End If
         '
         If procstatement Then
            Dim erow(cc - 1) As cASQLItem
            For j = 0 To cc - 1
               ' NOTE: setup
               If sqlite3_column_type(stt, j) <> SQLITE_BLOB Then
                  blob = False
                  spointer = sqlite3_column_text(stt, j)
               Else
                  blob = True
                  spointer = sqlite3_column_blob(stt, j)
               End If
               c = sqlite3_column_bytes(stt, j)
               If spointer = IntPtr.Zero Then Continue For
               ' A zero-length text becomes an empty-string item, while a zero-length blob leaves
               ' the slot Nothing, like a NULL column.
               If c = 0 Then
                  If Not blob Then
                     erow(j) = New cASQLItem(False)
                     erow(j).textdata = ""
                  End If
               Else
                  If Not blob Then
                     ' NOTE: text
                     erow(j) = New cASQLItem(False)
                     If c > csize Then
                        csize = c
                        cdata = New Byte(csize - 1) {}
                     End If
                     Marshal.Copy(spointer, cdata, 0, c)
                     erow(j).textdata = Encoding.UTF8.GetString(cdata, 0, c)
                  Else
                     ' NOTE: binary
                     erow(j) = New cASQLItem(True)
                     ' Each blob gets its own array of exactly c bytes, so items stay valid after
                     ' the next step; text still goes through the shared scratch buffer.
                     ReDim erow(j).bytedata(c - 1)
                     Marshal.Copy(spointer, erow(j).bytedata, 0, c)
                  End If
               End If
            Next
            If callback Is Nothing Then
            Else
               callback.Invoke(erow)
            End If
            advancecounters += 1
         End If
         '
         i = sqlite3_step(stt)
         count += 1
         totalcount += 1
      End While
      If customlimit = 0 Then totalcount = -1
      resultset.SetTotalCount(totalcount)
      '
      runresultcore = resultset
   End Function
   Private Function runresultcore(ByVal query As String,
                                  ByVal customoffset As Long,
                                  ByVal customlimit As Long,
                                  ByVal callback As TextDataCallback) As cASQLResultSet
      ' If preparation fails, nothing is stored under -1; otherwise the temporary statement is
      ' finalized and removed after the read, whether or not the read succeeded.
      If Not preparequerycore(-1, query) Then Return cASQLResultSet.[Error]()
      runresultcore = runresultcore(-1, customoffset, customlimit, callback)
      unpreparequerycore(-1, True)
   End Function
   Private Function runresultcore(ByVal query As String,
                                  ByVal customoffset As Long,
                                  ByVal customlimit As Long,
                                  ByVal callback As ItemDataCallback) As cASQLResultSet
      If Not preparequerycore(-1, query) Then Return cASQLResultSet.[Error]()
      runresultcore = runresultcore(-1, customoffset, customlimit, callback)
      unpreparequerycore(-1, True)
   End Function
   ' ------------------------- utility interface
   Private Sub checktransactionstart()
      '
      ' NOTE: only one operation per time can start a transaction
      If transactionexcounter = 0 Then _
         runoncecore("BEGIN")
      ' The first write after a commit opens a transaction with BEGIN; later writes only add to
      ' the counter.
      transactionexcounter += 1
   End Sub
   ''' <summary>
   ''' Commits once the counter reaches the limit, 40000 writes by default, unless EnsureAtomicStart
   ''' has set mode 0. The counter then restarts at zero, so the next write opens a new transaction.
   ''' </summary>
   Private Sub checktransactionstop()
      '
      ' NOTE: not safe per se, check that the all code runs in atomic locks
      If transactionmode <> 0 AndAlso transactionexcounter >= transactionlimit Then
         runoncecore("COMMIT")
         If walmode Then walcheckpoint(False)
         transactionexcounter = 0
      End If
   End Sub
   ''' <summary>
   ''' Runs every DEFAULTTRANSACTIONTIME ms. When no atomic section is active and writes are
   ''' pending, it commits them, so a slow trickle of writes is committed within that period instead
   ''' of waiting for the count limit.
   ''' </summary>
   Private Sub transactiontimercallback(ByVal state As Object)
      '
      internalsafehandle.WaitOne()
      If internalclosed Then
         internalsafehandle.Set()
         Exit Sub
      End If
      ' NOTE: this way we ensure that long transactions will not take forever
      If transactionmode = 1 AndAlso transactionexcounter > 0 Then
         runoncecore("COMMIT")
         If walmode Then walcheckpoint(False)
         transactionexcounter = 0
      End If
      internalsafehandle.Set()
   End Sub
   Private Sub walcheckpoint(ByVal force As Boolean)
      '
      ' NOTE: not mandatory, only to avoid memory footpring
      walcounter += 1
      ' A non-forced call checkpoints on every fourth call: calls 1 to 3 only count, and call 4
      ' checkpoints and resets the counter. A forced call checkpoints at once and also resets the
      ' counter. The checkpoint result is not checked.
      If force OrElse walcounter = WALCHECKPOINTLIMIT Then
         Dim r As Integer = sqlite3_wal_checkpoint(database, IntPtr.Zero)
         walcounter = 0
      End If
   End Sub
   ' ------------------------- callbacks
   Public Delegate Sub ItemDataCallback(ByVal row() As cASQLItem)
   ''' <summary>
   ''' Signatures used by the readers: each call receives one row with one entry per result column,
   ''' and NULL columns are left as Nothing.
   ''' </summary>
   Public Delegate Sub TextDataCallback(ByVal row() As String)
End Class
