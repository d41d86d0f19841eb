''' <summary>
''' State of one connection of a BaseCommander: the server context number of the connection, its
''' login status (0 until the client has logged in) and the internal id of the logged-in user.
''' </summary>
Public Class BaseCommanderState
    Public context As Short
    Public connectionstatus As Integer
    Public userinternalid As Long
End Class
