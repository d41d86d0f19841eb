''' <summary>
''' State of one connection of a BaseCommander: the context number of the connection, its
''' status (1 while the connection is open, 0 once it is closed), the internal id of the
''' logged-in user (0 until a login succeeds) and the commander that holds the connection.
''' </summary>
Public Class BaseCommanderState
    Public context As Short
    Public connectionstatus As Integer
    Public userinternalid As Long
    Public commander As BaseCommander
End Class
