''' <summary>
''' Serializes video actions, each an effect, a level and a rectangle, into bytes, and merges action
''' lists that arrive over time. VideoActionList writes a six-byte header followed by one 18-byte
''' record per action. TimedVideoActionList keeps the lists whose timestamps lie within an interval
''' of the newest one. It joins them into one list, where actions with the same effect and level and
''' strongly overlapping rectangles are combined into their bounding rectangle. An AutoResetEvent
''' lets only one caller at a time add or join the stored lists.
''' </summary>
Public Class VideoAction
    Public Const SIZE As Int32 = 18
    Public effect As Int32
    Public level As Int32
    Public where As System.Drawing.Rectangle

    Public Sub Serialize(ByVal data() As Byte, ByVal offset As Int32)
        ' CByte throws for an effect or level outside 0 to 255. The rectangle follows as four
        ' 4-byte integers in BitConverter's machine byte order.
        data(offset) = CByte(effect)
        data(offset + 1) = CByte(level)
        Buffer.BlockCopy(BitConverter.GetBytes(where.X), 0, data, offset + 2, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(where.Y), 0, data, offset + 6, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(where.Width), 0, data, offset + 10, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(where.Height), 0, data, offset + 14, 4)
    End Sub

End Class

Public Class VideoActionList
    Inherits System.Collections.Generic.List(Of VideoAction)
    Public timestamp As Long

    Public Function Serialize() As Byte()
        Dim listsize As Int32 = Count * VideoAction.SIZE
        ' Bytes 0 and 1 hold 1 and 0, and bytes 2 to 5 hold the payload length. The upper bound 5
        ' + listsize gives 6 + listsize bytes, so two actions make 42 bytes.
        Dim data(5 + listsize) As Byte
        data(0) = 1
        data(1) = 0
        Buffer.BlockCopy(BitConverter.GetBytes(listsize), 0, data, 2, 4)
        Dim offset As Int32 = 6
        For index As Int32 = 0 To Count - 1
            Me.Item(index).Serialize(data, offset)
            offset += VideoAction.SIZE
        Next
        Return data
    End Function

End Class

Public Class TimedVideoActionList
    Public timestamp As Long
    ''' <summary>
    ''' Two actions merge only when their overlap covers more than this share of the smaller
    ''' rectangle's area.
    ''' </summary>
    Private Const MERGETHRESHOLD As Double = 0.8
    Private actioninterval As Long
    Private actionlists As New List(Of VideoActionList)
    ''' <summary>
    ''' The event starts signaled so the first WaitOne passes, and each method sets it again
    ''' afterwards to release the next caller.
    ''' </summary>
    Private timehandle As New System.Threading.AutoResetEvent(True)

    Public Sub New(ByVal interval As Long)
        actioninterval = interval
    End Sub

    Public Sub AddVideoActionList(ByVal actionlist As VideoActionList)
        timestamp = actionlist.timestamp
        '-- Add new action list and removed all templists that are older than the interval
        timehandle.WaitOne()
        ' Lists older than the interval, measured from the new list, are dropped. For example,
        ' with interval 1000 and a new timestamp of 5000, a list at 3900 is dropped and one at
        ' 4000 is kept.
        actionlists.RemoveAll(Function(templist) actionlist.timestamp - templist.timestamp > actioninterval)
        actionlists.Add(actionlist)
        timehandle.Set()
    End Sub

    Public Function GetJoinedVideoActionList() As VideoActionList
        Dim actionlist As New VideoActionList
        timehandle.WaitOne()
        ' Actions are merged in list order and a merged rectangle keeps growing, so later actions
        ' are compared against the union rather than the first rectangle.
        For Each templist As VideoActionList In actionlists
            For Each action As VideoAction In templist
                Dim newitem As Boolean = True
                For index As Int32 = 0 To actionlist.Count - 1
                    If action.effect = actionlist.Item(index).effect AndAlso action.level = actionlist.Item(index).level AndAlso getmergeratio(action.where, actionlist.Item(index).where) > MERGETHRESHOLD Then
                        '-- Attach to existing action
                        actionlist.Item(index).where = unionrectangles(action.where, actionlist.Item(index).where)
                        newitem = False
                        Exit For
                    End If
                Next
                If newitem Then
                    ' A new VideoAction is created so that later unions do not change the actions
                    ' held in the stored lists.
                    actionlist.Add(New VideoAction With {.effect = action.effect, .level = action.level, .where = action.where})
                End If
            Next
        Next
        timehandle.Set()                '-- Done
        Return actionlist
    End Function

    Private Function getmergeratio(ByVal rect1 As System.Drawing.Rectangle, ByVal rect2 As System.Drawing.Rectangle) As Double
        Dim intersect As System.Drawing.Rectangle = System.Drawing.Rectangle.Intersect(rect1, rect2)
        Dim area1 As Int64 = CLng(rect1.Width) * CLng(rect1.Height)
        Dim area2 As Int64 = CLng(rect2.Width) * CLng(rect2.Height)
        If intersect.IsEmpty Then
            Return 0.0
        Else
            ' The intersection area is divided by the smaller area, so a small rectangle fully
            ' inside a large one gives 1.0. A 10x10 and a 20x20 overlapping by 8x10 give 80/100 =
            ' 0.8, which does not exceed the threshold.
            Return CLng(intersect.Width) * CLng(intersect.Height) / ((Math.Min(area1, area2)))
        End If
    End Function

    Private Function unionrectangles(ByVal rect1 As System.Drawing.Rectangle, ByVal rect2 As System.Drawing.Rectangle) As System.Drawing.Rectangle
        Dim left As Int32 = Math.Min(rect1.Left, rect2.Left)
        Dim top As Int32 = Math.Min(rect1.Top, rect2.Top)
        Dim right As Int32 = Math.Max(rect1.Right, rect2.Right)
        Dim bottom As Int32 = Math.Max(rect1.Bottom, rect2.Bottom)
        ' The result is the smallest rectangle that covers both inputs.
        Return New System.Drawing.Rectangle(left, top, right - left, bottom - top)
    End Function

End Class
