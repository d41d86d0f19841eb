' Drives a repeating cycle of camera selections. A comma-separated list of "server device delay
' [stream]" items is parsed into ClientAutoAction values. Run starts the cycle, and each Sync call
' counts one tick, moving to the next item once the current item's delay is reached. Each move
' raises AutoChange with the server id minus one. Suspend, resume, reconnect and removal keep the
' current position consistent.
Imports solrenor
Public Structure ClientAutoAction
    Public serverid As Short
    Public deviceid As Short
    Public delay As Integer
    Public streamindex As Integer
    ''' <summary>
    ''' Expects at least three space-separated numbers; the stream index is optional and stays 0
    ''' when absent.
    ''' </summary>
    Public Shared Function FromString(ByVal singleaction As String) As ClientAutoAction
        Dim subitems As String() = singleaction.Split(New Char() {" "})
        Dim action As New ClientAutoAction
        action.serverid = Converter.ToShort(subitems(0))
        action.deviceid = Converter.ToShort(subitems(1))
        action.delay = Converter.ToInteger(subitems(2))
        If subitems.Length >= 4 Then
            action.streamindex = Converter.ToInteger(subitems(3))
        End If
        Return action
    End Function

    ''' <summary>
    ''' Always writes all four fields, so parsing the output with FromString gives back the same
    ''' action.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Converter.ToString(Me.serverid) + " " +
               Converter.ToString(Me.deviceid) + " " +
               Converter.ToString(Me.delay) + " " +
               Converter.ToString(Me.streamindex)
    End Function
End Structure
Public Class ClientAutoMode
    Public Event AutoChange(ByVal index As Integer, ByVal servercontext As Short, ByVal deviceid As Short, ByVal streamindex As Integer)
    Public automodeflag As Boolean
    Private automodeindex As Integer
    Private automodeaction As String
    Private automodeactionlist As New List(Of ClientAutoAction)
    ''' <summary>
    ''' Starts at -1 so that the first runnextaction lands on item 0.
    ''' </summary>
    Private autoactionindex As Integer = -1
    Private autoactiondelay As Integer
    Private autoactionsync As Integer
    Private automodepaused As Boolean
    ''' <summary>
    ''' The parameter index is reused as the loop variable, which is why it is stored in
    ''' automodeindex before the loop.
    ''' </summary>
    Public Sub New(ByVal index As Integer, ByVal action As String, Optional ByVal offset As Integer = 0)
        automodeindex = index
        automodeaction = action
        Dim actions As String() = action.Split(New Char() {","})
        For index = 0 To actions.Length - 1
            automodeactionlist.Add(ClientAutoAction.FromString(actions(index)))
        Next
        ' An offset of k sets the index to k - 1, so the first Run fires item k. An offset of 0,
        ' or one past the end, starts from item 0. Example: with three items, offset 2 fires item
        ' 2 first.
        If offset > 0 AndAlso offset < automodeactionlist.Count Then
            autoactionindex = offset - 1
        End If
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return automodeactionlist.Count
        End Get
    End Property
    Public Overrides Function ToString() As String
        Dim builder As New Text.StringBuilder
        For index As Integer = 0 To automodeactionlist.Count - 1
            builder.Append(automodeactionlist(index).ToString + ",")
        Next
        If builder.Length > 0 Then
            builder.Length -= 1
        End If
        Return builder.ToString
    End Function
    Public Function GetOffset() As Integer
        Return autoactionindex
    End Function

    Public Function GetAction(ByVal index As Integer) As ClientAutoAction
        Return automodeactionlist(index)
    End Function

    Public Sub Run()
        runnextaction()
    End Sub

    ''' <summary>
    ''' Called once per tick. A delay of 0 stops advancing, and pause freezes the counter. With
    ''' delay 5, the fifth call after an action moves to the next item.
    ''' </summary>
    Public Sub Sync()
        If autoactiondelay = 0 Then
            Return
        End If
        If automodepaused Then
            Return
        End If
        autoactionsync += 1
        If autoactionsync < autoactiondelay Then
            Return
        End If
        runnextaction()
    End Sub

    ''' <summary>
    ''' The next Run starts again from item 0; the delay and the tick counter are not reset here.
    ''' </summary>
    Public Sub Close()
        autoactionindex = -1
    End Sub

    Public Sub SuspendMode()
        automodepaused = True
    End Sub

    Public Sub ResumeMode(ByVal reconnect As Boolean)
        automodepaused = False
        If reconnect Then
            ReconnectMode()
        End If
    End Sub

    ''' <summary>
    ''' Re-raises the current item without advancing or resetting the tick counter, so it needs Run
    ''' to have selected an item first.
    ''' </summary>
    Public Sub ReconnectMode()
        If automodeactionlist.Count = 0 Then
            Return
        End If
        Dim serverid As Short = automodeactionlist(autoactionindex).serverid
        Dim deviceid As Short = automodeactionlist(autoactionindex).deviceid
        Dim streamindex As Integer = automodeactionlist(autoactionindex).streamindex
        RaiseEvent AutoChange(automodeindex, serverid - 1, deviceid, streamindex)
    End Sub

    Public Function IsPaused() As Boolean
        Return automodepaused
    End Function

    ''' <summary>
    ''' Example: items A, B, A, C with current index 2 and A removed. Two removals are counted, the
    ''' list becomes B, C and the index becomes 0, so the next action is still C. If the index drops
    ''' below 0 it wraps to the last item, so the next step lands on item 0.
    ''' </summary>
    Public Function RemoveActions(ByVal serverid As Short, ByVal deviceid As Short) As Integer
        ' Count removals at or before the current action so the stored index keeps its place.
        Dim removedupto As Integer = 0
        For index As Integer = 0 To Math.Min(autoactionindex, automodeactionlist.Count - 1)
            If automodeactionlist(index).serverid = serverid AndAlso
               automodeactionlist(index).deviceid = deviceid Then
                removedupto += 1
            End If
        Next
        Dim removed As Integer = automodeactionlist.RemoveAll(Function(action)
                                                Return action.serverid = serverid AndAlso
                                                       action.deviceid = deviceid
                                            End Function)
        If removedupto > 0 Then
            autoactionindex -= removedupto
            If autoactionindex < 0 Then
                autoactionindex = automodeactionlist.Count - 1
            End If
        End If
        Return removed
    End Function
    ''' <summary>
    ''' Does nothing on an empty list. Otherwise it advances cyclically, wrapping to 0 past the end,
    ''' then stores the new item's delay and restarts the tick counter before raising AutoChange.
    ''' </summary>
    Private Sub runnextaction()
        If automodeactionlist.Count = 0 Then
            Return
        End If
        autoactionindex += 1
        If autoactionindex >= automodeactionlist.Count Then
            autoactionindex = 0
        End If
        Dim serverid As Short = automodeactionlist(autoactionindex).serverid
        Dim deviceid As Short = automodeactionlist(autoactionindex).deviceid
        Dim delay As Integer = automodeactionlist(autoactionindex).delay
        Dim streamindex As Integer = automodeactionlist(autoactionindex).streamindex
        autoactiondelay = delay
        autoactionsync = 0
        RaiseEvent AutoChange(automodeindex, serverid - 1, deviceid, streamindex)
    End Sub
End Class
