''' <summary>
''' Plain data holder for a recording's time span and audio flag.
''' </summary>
Public Class cEdgeRecording
    Public id As String
    Public starttime As Date
    Public stoptime As Date
    Public starttimestamp As Long
    Public stoptimestamp As Long
    Public allowaudio As Boolean
End Class
