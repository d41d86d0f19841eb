''' <summary>
''' One guard a connected user holds: a device event source whose events the user watches, with the
''' event kind taken from the guard type map.
''' </summary>
Public Class GuardContext
    Public userinternalid As Long
    Public deviceid As Short
    Public eventsourceid As Integer
    Public guardtype As Integer
End Class

''' <summary>
''' A running event seen by a guard: its source, start time and whether it was confirmed.
''' </summary>
Public Class EventContext
    Public eventsourceid As Integer
    Public deviceid As Short
    Public starttime As Long
    Public confirmed As Boolean
End Class
