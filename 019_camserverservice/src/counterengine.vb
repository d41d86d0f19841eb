''' <summary>
''' Stores counter values over time in one SQLite file per device, with one table per event source
''' named C plus the id and keyed by time. Every public call does nothing until Attach sets the
''' folder. A device's context is made lazily on its first save or read. Mode 1 means the file is
''' not open yet, and mode 2 means it is open with its existing C tables listed in tableset. Saving
''' opens the file even when it did not exist, while reading opens only an existing one.
''' </summary>
Public Class CounterEngine
	Private counterpath As String
	Private counterpathattached As Boolean
	Private counterstore As New Dictionary(Of Short, CounterContext)
	Private Class CounterContext
		Public deviceid As Short
		Public mode As Integer
		Public file As String
		Public data As pelverex.SQLiteData
		Public tableset As New HashSet(Of Integer)
	End Class
	Public Sub New()
	End Sub
	Public Sub Attach(ByVal path As String)
		counterpath = path
		counterpathattached = True
	End Sub
	Public Sub Close()
		For Each context In counterstore
			If context.Value.mode = 2 Then
				context.Value.data.Close()
			End If
		Next
	End Sub
	''' <summary>
	''' Deletes rows older than timestamp from each known table of every opened device; unopened
	''' devices are skipped.
	''' </summary>
	Public Sub ClearData(ByVal timestamp As Long)
		If counterpathattached = False Then Return
		For Each context In counterstore
			If context.Value.mode < 2 Then Continue For
			For Each eventsourceid In context.Value.tableset
				Dim tablename = "C" & solrenor.Converter.ToString(eventsourceid)
				Dim sqlstatement = "DELETE FROM " & tablename & " WHERE time<" & solrenor.Converter.ToString(timestamp)
				context.Value.data.RunOnce(sqlstatement)
			Next
		Next
	End Sub
	Public Sub SaveCounter(ByVal deviceid As Short, ByVal eventsourceid As Integer, ByVal timestamp As Long, ByVal value As Long)
		If counterpathattached = False Then Return
		Dim ctx As CounterContext = Nothing
		If counterstore.TryGetValue(deviceid, ctx) = False Then
			ctx = initializecontext(deviceid)
			counterstore.Add(deviceid, ctx)
		End If
		If ctx.mode < 2 Then makecontextwritable(ctx)
		Dim tablename = "C" & solrenor.Converter.ToString(eventsourceid)
		' tableset mirrors the file's tables, so CREATE TABLE runs once per event source.
		If ctx.tableset.Contains(eventsourceid) = False Then
			Dim sqlstatement1 = "CREATE TABLE " & tablename & "(time INTEGER PRIMARY KEY, value INTEGER DEFAULT 0)"
			ctx.data.RunOnce(sqlstatement1)
			ctx.tableset.Add(eventsourceid)
		End If
		' time is the primary key, so a second value for the same source and timestamp conflicts.
		Dim sqlstatement2 = "INSERT INTO " & tablename & " VALUES(" & solrenor.Converter.ToString(timestamp) & "," & solrenor.Converter.ToString(value) & ")"
		ctx.data.RunOnce(sqlstatement2)
	End Sub
	''' <summary>
	''' Returns the newest value at or before timestamp. Example: rows at 100 and 200, asked for
	''' 150, return the value at 100. It returns Nothing when no folder is attached, the file does
	''' not exist, the table is absent or no earlier row exists.
	''' </summary>
	Public Function ReadCounter(ByVal deviceid As Short, ByVal eventsourceid As Integer, ByVal timestamp As Long) As Long?
		If counterpathattached = False Then Return Nothing
		Dim ctx As CounterContext = Nothing
		If counterstore.TryGetValue(deviceid, ctx) = False Then
			ctx = initializecontext(deviceid)
			counterstore.Add(deviceid, ctx)
		End If
		If ctx.mode < 2 Then Return Nothing
		If ctx.tableset.Contains(eventsourceid) = False Then Return Nothing
		Dim tablename = "C" & solrenor.Converter.ToString(eventsourceid)
		Dim sqlstatement = "SELECT value FROM " & tablename & " WHERE time<=" & solrenor.Converter.ToString(timestamp) & " ORDER BY time DESC LIMIT 1"
		Dim response = ctx.data.RunResult(sqlstatement)
		If response.Read() = False Then Return Nothing
		Return solrenor.Converter.ToLong(response.Item(0), True)
	End Function
	Private Function initializecontext(ByVal deviceid As Short) As CounterContext
		Dim ctx As New CounterContext()
		ctx.deviceid = deviceid
		ctx.mode = 1
		' The path is joined directly with "data\", so the attached path must end with a
		' separator; device 5 gives "<path>data\5-c.db".
		ctx.file = counterpath & "data\" & solrenor.Converter.ToString(deviceid) & "-c.db"
		If System.IO.File.Exists(ctx.file) = False Then Return ctx
		makecontextwritable(ctx)
		Return ctx
	End Function
	Private Sub makecontextwritable(ByVal context As CounterContext)
		context.data = New pelverex.SQLiteData()
		context.data.Open(context.file, 1)
		context.mode = 2
		Dim sql = "SELECT name FROM sqlite_master WHERE type='table'"
		Dim response = context.data.RunResult(sql)
		Do While response.Read() = True
			Dim tablename = response.Item(0)
			' Only names like C12 count, giving 12; other tables are skipped.
			If tablename.Length < 2 OrElse tablename(0) <> "C"c Then Continue Do
			Dim eventsourceid As Integer
			If Integer.TryParse(tablename.Substring(1), eventsourceid) = False Then Continue Do
			context.tableset.Add(eventsourceid)
		Loop
	End Sub
End Class
