' Holds query rows as string arrays behind a movable read position, filled by cASQLData's text
' reader, together with the query's total row count. Callers move with Read, ReadToEnd or
' ReadIndex and fetch columns with Item. AddRecord, MergeRecord, UpdateRecord and TextSort change
' the stored rows in place, and ToString joins everything with the total count first.
Option Explicit On

Imports System.Globalization
Imports SOLRENOR
Imports SOLRENOR.cConvert

' NOTE: apply only to the data model
Public Class cASQLResultSet
   ' ------------------------- data members
   ' NOTE: we fix the limitations of underlying dataset, note that duplicate indexes by design are not allowed
   Private columncountproperty As Integer
   ''' <summary>
   ''' Each entry is one row array, stored as passed to AddRecord, so UpdateRecord and MergeRecord
   ''' change the caller's own arrays.
   ''' </summary>
   Private corelist As List(Of String())
   ' ------------------------- methods members
   Private coreindex As Integer = -1
   ''' <summary>
   ''' Unpaged reads set this to -1; paged reads set it to the number of rows the query produced.
   ''' </summary>
   Private totalcount As Long
   Private sortcolumn As Integer
   ' ------------------------- main interface
   Public Sub New(ByVal columns As Integer)
      columncountproperty = columns
      corelist = New List(Of String())
   End Sub
   ''' <summary>
   ''' An error is an empty set with zero columns, so callers detect it by ColumnCount = 0 rather
   ''' than by Nothing.
   ''' </summary>
   Public Shared Function [Error]() As cASQLResultSet
      Dim res As New cASQLResultSet(0)
      [Error] = res
   End Function
   '
   Public ReadOnly Property RowCount As Integer
      Get
         RowCount = corelist.Count
      End Get
   End Property
   Public ReadOnly Property ColumnCount As Integer
      Get
         ColumnCount = columncountproperty
      End Get
   End Property
   Public Property ReadIndex As Integer
      Get
         ReadIndex = coreindex
      End Get
      Set(ByVal value As Integer)
         coreindex = value
      End Set
   End Property
   ''' <summary>
   ''' Advances first and checks afterwards, so "While rs.Read()" visits rows 0 to RowCount-1 and
   ''' leaves the index at RowCount.
   ''' </summary>
   Public Function Read() As Boolean
      coreindex += 1
      Read = coreindex < corelist.Count
   End Function
   Public Function ReadToEnd() As Boolean
      coreindex = corelist.Count - 1
      ' On an empty set the index becomes -1 and False is returned.
      ReadToEnd = coreindex > -1
   End Function
   Public Sub AddRecord(ByVal record() As String)
      '
      ' NOTE: this manages the list capacity to improve resize performance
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
   Public Sub RemoveRecord(ByVal index As Integer)
      corelist.RemoveAt(index)
   End Sub
   Public Sub UpdateRecord(ByVal index As Integer,
                           ByVal value As String)
      ' Writes column index of the row at the current read position, not of row index.
      corelist.Item(coreindex)(index) = value
   End Sub
   Public Sub MergeRecord(ByVal record() As String,
                          ByVal operation As Integer,
                          ByVal startindex As Integer)
      ' Merges record into the last stored row, starting at column startindex. Operation 1 ORs the
      ' values as unsigned integers; operation 2 ORs fifteen four-digit hex groups, so "000A" with
      ' "0011" gives "001B"; any other operation leaves the row unchanged.
      If corelist.Count = 0 Then _
         Exit Sub
      Dim target() As String = corelist.Item(corelist.Count - 1)
      Dim i, c As Integer
      Dim v1, v2 As UInteger
      Dim h1, h2 As UInt16
      '
      For i = startindex To UBound(target)
         Select Case operation
            Case 1
               v1 = cConvert.ToUInteger(target(i), True)
               v2 = cConvert.ToUInteger(record(i), True)
               target(i) = cConvert.ToString(v1 Or v2)
            Case 2
               For c = 0 To 14
                  ' For operation 2, each column in both rows must hold at least 60 hex
                  ' characters; the result digits come out in uppercase.
                  h1 = UInt16.Parse(target(i).Substring(c * 4, 4), NumberStyles.AllowHexSpecifier)
                  h2 = UInt16.Parse(record(i).Substring(c * 4, 4), NumberStyles.AllowHexSpecifier)
                  target(i) = target(i).Substring(0, c * 4) & Hex(h1 Or h2).PadLeft(4, "0"c) & target(i).Substring((c + 1) * 4)
               Next
            Case Else
               Continue For
         End Select
      Next
   End Sub
   Public Sub SetTotalCount(ByVal count As Long)
      totalcount = count
   End Sub
   Public Function Item(ByVal column As Integer) As String
      '
      ' NOTE: controlled access to internal representation
      If coreindex = -1 Then
         Throw New InvalidOperationException("NORTEVIO: The index was not initialized.")
      End If
      If corelist.Item(coreindex) Is Nothing Then
         Throw New NullReferenceException("NORTEVIO: The item was not initialized.")
      End If
      If column > UBound(corelist.Item(coreindex)) Then
         Throw New IndexOutOfRangeException("NORTEVIO: The index is too high. " & cConvert.ToString(column) & " " & _
                                            cConvert.ToString(UBound(corelist.Item(coreindex))))
      End If
      '
      Item = corelist.Item(coreindex)(column)
      ' A column stored as Nothing comes back as an empty string.
      If Item Is Nothing Then Item = ""
   End Function
   Public Overrides Function ToString() As String
      ' The array has one slot more than there are rows: slot 0 carries the total count, and slot
      ' i+1 holds row i.
      Dim erows(corelist.Count) As String
      erows(0) = cConvert.ToString(totalcount)
      Dim i As Integer
      Dim erow() As String
      For i = 0 To corelist.Count - 1
         erow = corelist.Item(i)
         erows(i + 1) = StringHelper.SafeJoin(0, erow)
      Next
      ToString = StringHelper.SafeJoin(1, erows)
   End Function
   ' ------------------------- methods interface
   Public Sub TextSort(ByVal column As Integer)
      '
      ' NOTE: lexicografical
      sortcolumn = column
      ' String.Compare uses the current culture, so the order follows culture rules rather than
      ' ordinal order; List.Sort is not stable, so rows with equal keys may change order.
      corelist.Sort(AddressOf comparerecords)
   End Sub
   Private Function comparerecords(ByVal x() As String,
                                   ByVal y() As String) As Integer
      comparerecords = String.Compare(x(sortcolumn), y(sortcolumn))
   End Function
End Class
