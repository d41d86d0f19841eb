''' <summary>
''' Plain holder pairing an executable with its command line.
''' </summary>
Public Class MainUpdateState
    Public executable As String
    Public commandline As String
End Class
