' Holds result rows as string arrays behind a forward cursor, with the same failure marker, Cancel
' flag and capacity growth as SQLiteItemSet. Beyond reading, rows can be changed in place:
' UpdateRecord rewrites a cell of the current row and MergeRecord ORs new values into the last
' row. TextSort and NaturalSort reorder all rows by one column; they store that column in
' sortcolumn, which the comparison functions read during List.Sort. ToString packs every row into
' one string, optionally led by a "-1" entry.
Imports solrenor

Public Class SQLiteResultSet
    Public Property ReadIndex As Integer = -1
    Public ReadOnly Property ColumnCount As Integer
    Friend Cancel As Boolean
    Private corelist As List(Of String())
    Private sortcolumn As Integer
    Private comparer As NaturalComparer
    Public Sub New(columns As Integer)
        ColumnCount = columns
        corelist = New List(Of String())
    End Sub
    Public Shared Function [Error]() As SQLiteResultSet
        Return New SQLiteResultSet(0)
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
        ReadIndex = corelist.Count - 1
        Return ReadIndex > -1
    End Function
    Public Sub AddRecord(record() As String)
        ' Capacity rises from 0 to 5 to 1000 and then by 100000 whenever the list is full, so
        ' small results stay small.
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
    ''' <summary>
    ''' index is a column, not a row: the write goes to the row under ReadIndex, so a Read must come
    ''' first.
    ''' </summary>
    Public Sub UpdateRecord(index As Integer, value As String)
        corelist.Item(ReadIndex)(index) = value
    End Sub
    Public Sub MergeRecord(record() As String, operation As Integer, startindex As Integer) 'caution : this assume record already assigned
        ' Only the last stored row is merged into; with no rows the call does nothing. record must
        ' have at least as many cells as that row.
        If corelist.Count = 0 Then Exit Sub
        Dim recordismerge = corelist.Item(corelist.Count - 1)
        For i = startindex To recordismerge.Length - 1 'here yes, this will eventually include 63 too.
            Select Case operation
                Case 1 '32bit logic. Its basically free.
                    ' Both cells are read as unsigned integers and stored back as text, e.g. "5"
                    ' OR "3" gives "7".
                    recordismerge(i) = Converter.ToString(Converter.ToUInteger(recordismerge(i)) Or Converter.ToUInteger(record(i)))
                Case 2 '16bit logic. DONT KNOW WHY I DID THAT WAY. but alas.
                    Dim currentismv As UInt16
                    Dim currentisnv As UInt16
                    For k = 0 To 14
                        ' Each cell is read as fifteen 4-digit hex groups, the first 60
                        ' characters, and each group is ORed on its own, e.g. "000A" with "0005"
                        ' gives "000F"; Hex output is uppercase and padded back to 4 digits.
                        currentismv = UInt16.Parse(recordismerge(i).Substring(k * 4, 4), Globalization.NumberStyles.AllowHexSpecifier)
                        currentisnv = UInt16.Parse(record(i).Substring(k * 4, 4), Globalization.NumberStyles.AllowHexSpecifier)
                        recordismerge(i) = recordismerge(i).Substring(0, k * 4) & Hex(currentismv Or currentisnv).PadLeft(4, "0"c) & recordismerge(i).Substring((k + 1) * 4)
                    Next
            End Select
        Next
    End Sub
    Public Function Item(column As Integer) As String
        If ReadIndex = -1 Then Throw New InvalidOperationException("NORTEVIO: The index was not initialized.")
        If corelist.Item(ReadIndex) Is Nothing Then Throw New NullReferenceException("NORTEVIO: The item was not initialized.")
        If column > UBound(corelist.Item(ReadIndex)) Then Throw New IndexOutOfRangeException("NORTEVIO: The index is too high. " & Converter.ToString(column) & " " & Converter.ToString(UBound(corelist.Item(ReadIndex))))
        Dim result As String = corelist.Item(ReadIndex)(column)
        ' Null cells are returned as "", so callers never see Nothing.
        If result Is Nothing Then result = ""
        Return result
    End Function
    Public Overloads Function ToString(Optional addtotal As Boolean = True) As String
        ' With addtotal the array has Count + 1 slots and slot 0 is "-1"; without it rows start at
        ' slot 0, and an empty set gives a zero-length array.
        Dim localarr(corelist.Count + If(addtotal, 1, 0) - 1) As String
        Dim index As Integer = 0
        If addtotal Then
            localarr(0) = "-1"
            index = 1
        End If
        For i = 0 To corelist.Count - 1
            Dim rowset = corelist.Item(i)
            localarr(index) = StringHelper.SafeJoin(0, rowset)
            index += 1
        Next
        Return StringHelper.SafeJoin(1, localarr)
    End Function
    Public Sub TextSort(column As Integer)
        ' sortcolumn must be set before Sort because the comparison delegate reads it;
        ' String.Compare here is culture-sensitive, and List.Sort does not keep the order of equal
        ' rows.
        sortcolumn = column
        corelist.Sort(AddressOf comparerecordstext)
    End Sub
    Public Sub NaturalSort(column As Integer)
        sortcolumn = column
        ' The NaturalComparer is made on first use and kept for later sorts.
        If comparer Is Nothing Then
            comparer = New NaturalComparer
        End If
        corelist.Sort(AddressOf comparerecordsnatural)
    End Sub
    Private Function comparerecordstext(x As String(), y As String()) As Integer
        Return String.Compare(x(sortcolumn), y(sortcolumn))
    End Function
    Private Function comparerecordsnatural(x As String(), y As String()) As Integer
        Return comparer.Compare(x(sortcolumn), y(sortcolumn))
    End Function
End Class
