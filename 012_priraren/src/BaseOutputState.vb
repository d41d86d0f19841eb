''' <summary>
''' Holds an output number together with its token and session id.
''' </summary>
Public Class BaseOutputState
    Public output As Integer
    Public token As String
    Public sessionid As Long
End Class
