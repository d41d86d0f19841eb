' Buffers result rows as SQLiteItem arrays and exposes them through a forward cursor. ReadIndex
' starts before the first row, Read or ReadToEnd moves it, and Item returns one cell of the
' current row. SQLiteSplitData hands the same instance to each split file's query so rows from
' many files collect in one set. A set with zero columns marks failure, and a true Cancel makes
' SQLiteSplitData stop walking further files.
Imports solrenor

Public Class SQLiteItemSet
    ''' <summary>
    ''' -1 means no current row; Item throws until Read or ReadToEnd has moved the cursor.
    ''' </summary>
    Public Property ReadIndex As Integer = -1
    Public ReadOnly Property ColumnCount As Integer
    Friend Cancel As Boolean
    Private corelist As List(Of SQLiteItem())
    Private sortcolumn As Integer
    Public Sub New(columns As Integer)
        ColumnCount = columns
        corelist = New List(Of SQLiteItem())
    End Sub
    ''' <summary>
    ''' Zero columns is the failure marker; SQLiteSplitData checks ColumnCount = 0 to return this
    ''' instead of partial rows.
    ''' </summary>
    Public Shared Function [Error]() As SQLiteItemSet
        Return New SQLiteItemSet(0)
    End Function
    Public ReadOnly Property RowCount As Integer
        Get
            Return corelist.Count
        End Get
    End Property
    Public Function Read() As Boolean
        ReadIndex += 1
        Return ReadIndex < corelist.Count
    End Function
    Public Function ReadToEnd() As Boolean
        ' Jumps to the last row; on an empty set the index stays -1 and the result is False.
        ReadIndex = corelist.Count - 1
        Return ReadIndex > -1
    End Function
    Public Sub AddRecord(record() As SQLiteItem)
        ' Capacity grows only when full, in steps 0 to 5 to 1000 and then by 100000 each time; the
        ' 1001st row raises capacity from 1000 to 101000.
        If corelist.Capacity = corelist.Count Then
            If corelist.Capacity = 0 Then
                corelist.Capacity = 5
            ElseIf corelist.Capacity = 5 Then
                corelist.Capacity = 1000
            Else
                corelist.Capacity += 100000
            End If
        End If
        corelist.Add(record)
    End Sub
    Public Sub RemoveRecord(index As Integer)
        corelist.RemoveAt(index)
    End Sub
    Public Function Item(column As Integer) As SQLiteItem
        If ReadIndex = -1 Then Throw New InvalidOperationException("NORTEVIO: The index was not initialized.")
        If corelist.Item(ReadIndex) Is Nothing Then Throw New NullReferenceException("NORTEVIO: The item was not initialized.")
        ' The bound is the current row's own length, not ColumnCount, so rows of differing widths
        ' are each checked against themselves.
        If column > UBound(corelist.Item(ReadIndex)) Then Throw New IndexOutOfRangeException("NORTEVIO: The index is too high. " & Converter.ToString(column) & " " & Converter.ToString(UBound(corelist.Item(ReadIndex))))
        Return corelist.Item(ReadIndex)(column)
    End Function
    Public Overrides Function ToString() As String
        ' Count + 1 slots: slot 0 holds "-1" and row i goes to slot i + 1; rows are joined at
        ' level 0, the outer array at level 1.
        Dim localarr(corelist.Count) As String
        localarr(0) = "-1"
        Dim temparr As New List(Of String)
        For i = 0 To corelist.Count - 1
            Dim rowset = corelist.Item(i)
            temparr.Clear()
            For j = 0 To ColumnCount - 1
                ' Blob cells become Base64 text and missing text becomes "", so every cell yields
                ' a string; the loop reads ColumnCount cells from each row.
                If Not rowset(j).isblob Then
                    temparr.Add(If(rowset(j).textdata, ""))
                Else
                    temparr.Add(Convert.ToBase64String(If(rowset(j).rawdata, New Byte() {})))
                End If
            Next
            localarr(i + 1) = StringHelper.SafeJoin(0, temparr.ToArray)
        Next
        Return StringHelper.SafeJoin(1, localarr)
    End Function
End Class
