''' <summary>
''' Base of the typed tables of MainServerDataSet, MainAdministratorDataSet and WebServerDataSet.
''' Select hands back the table's own row type, so callers get TRow() without a cast; For Each
''' walks the rows typed (TypedTableBase).
''' </summary>
<Serializable()>
Public MustInherit Class AutoDataTable(Of TRow As DataRow)
    Inherits TypedTableBase(Of TRow)

    Protected Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal tableName As String)
        MyBase.New()
        Me.TableName = tableName
    End Sub

    Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' All current rows in primary key order (insertion order without a key).
    ''' </summary>
    Public Shadows Function [Select]() As TRow()
        Return torows(MyBase.Select())
    End Function

    ''' <summary>
    ''' The rows that match filterExpression, in primary key order (insertion order without a key).
    ''' </summary>
    Public Shadows Function [Select](ByVal filterExpression As String) As TRow()
        Return torows(MyBase.Select(filterExpression))
    End Function

    Public Shadows Function [Select](ByVal filterExpression As String, ByVal sort As String) As TRow()
        Return torows(MyBase.Select(filterExpression, sort))
    End Function

    ''' <summary>
    ''' Select with no order: the rows that match filterExpression (all rows when it is empty), in
    ''' the order the table holds them, without sorting them on the key first. For callers that
    ''' change or remove every row they get and need no order.
    ''' </summary>
    Public Function SelectNO(Optional ByVal filterExpression As String = "") As TRow()
        Dim view As New DataView(Me, filterExpression, "", DataViewRowState.CurrentRows)
        Dim rows(view.Count - 1) As TRow
        For index As Integer = 0 To view.Count - 1
            rows(index) = CType(view(index).Row, TRow)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Starts watching the table for changes: the rows loaded so far count as unchanged, and
    ''' from here on every added, changed or removed row keeps its RowState (GetChanges).
    ''' </summary>
    Public Sub Watchout()
        Me.AcceptChanges()
    End Sub

    Private Shared Function torows(ByVal rows As DataRow()) As TRow()
        Dim typedrows As TRow() = TryCast(rows, TRow())
        If typedrows Is Nothing Then
            typedrows = New TRow(rows.Length - 1) {}
            Array.Copy(rows, typedrows, rows.Length)
        End If
        Return typedrows
    End Function
End Class
