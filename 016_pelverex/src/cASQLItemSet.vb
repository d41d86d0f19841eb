''' <summary>
''' Holds result rows as arrays of cASQLItem and reads them through one shared cursor. AddRecord
''' appends rows, while Read, ReadToEnd or ReadIndex move the cursor. Item returns a column of the
''' row under the cursor, so Read or ReadIndex must position it first.
''' </summary>
Public Class cASQLItemSet
    Private columncountproperty As Integer
    Private corelist As List(Of cASQLItem())
    Private coreindex As Integer = -1
    Private totalcount As Long
    Private sortcolumn As Integer

    Sub New(ByVal columns As Integer)
        columncountproperty = columns
        corelist = New List(Of cASQLItem())
    End Sub

    Public Shared Function [Error]() As cASQLItemSet
        ' Returns an empty set with zero columns and no rows.
        [Error] = New cASQLItemSet(0)
    End Function

    ReadOnly Property RowCount As Integer
        Get
            Return corelist.Count
        End Get
    End Property

    ReadOnly Property ColumnCount As Integer
        Get
            Return columncountproperty
        End Get
    End Property

    Property ReadIndex As Integer
        Get
            Return coreindex
        End Get
        Set(value As Integer)
            coreindex = value
        End Set
    End Property

    Function Read() As Boolean
        ' The cursor advances before the check, so the first call moves it from -1 to row 0. It
        ' returns False once the cursor is past the last row.
        coreindex += 1
        Read = coreindex < corelist.Count
    End Function

    Function ReadToEnd() As Boolean
        ' On an empty set this leaves the cursor at -1, so a following Item call throws.
        coreindex = corelist.Count - 1
        ReadToEnd = coreindex > -1
    End Function

    Sub AddRecord(ByVal record As cASQLItem())
        ' Capacity grows from 0 to 5, then to 1000, then by 100000 each time the list fills. For
        ' example, a full list of 1000 grows to 101000.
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

    Sub RemoveRecord(ByVal index As Integer)
        corelist.RemoveAt(index)
    End Sub

    Sub SetTotalCount(ByVal count As Long)
        totalcount = count
    End Sub

    Function Item(ByVal column As Integer) As cASQLItem
        If coreindex = -1 Then
            Throw New InvalidOperationException("NORTEVIO: The index was not initialized.")
        End If
        If corelist(coreindex) Is Nothing Then
            Throw New NullReferenceException("NORTEVIO: The item was not initialized.")
        End If
        ' Only the upper bound is checked, against the length of the current row.
        If column > UBound(corelist(coreindex)) Then
            Throw New IndexOutOfRangeException("NORTEVIO: The index is too high. " & solrenor.cConvert.ToString(column) & " " & solrenor.cConvert.ToString(UBound(corelist(coreindex))))
        End If
        Return corelist(coreindex)(column)
    End Function

End Class
