''' <summary>
''' What managerecordstreams last gave the record streams of one device, per recorder context
''' (0 to 4): frame rate (-1 none), high flag, pre-alarm rate and duration, audio. eventactive is
''' the device's record event state at that time.
''' </summary>
Public Class DeviceRecordingStatus
    Public deviceid As Short
    Public framerate() As Integer = {-1, -1, -1, -1, -1}
    Public ishigh(4) As Integer
    Public preframerate() As Integer = {-1, -1, -1, -1, -1}
    Public preduration(4) As Integer
    Public recordaudio(4) As Integer
    Public eventactive As Boolean

    Public Sub New(ByVal id As Short)
        deviceid = id
    End Sub

    ''' <summary>
    ''' True while any context records.
    ''' </summary>
    Public Function IsRecording() As Boolean
        For context As Integer = 0 To 4
            If framerate(context) <> -1 Then Return True
        Next
        Return False
    End Function

    Public Sub Update(ByVal context As Integer, ByVal rate As Integer, ByVal high As Integer, ByVal prerate As Integer, ByVal duration As Integer, ByVal audio As Integer)
        framerate(context) = rate
        ishigh(context) = high
        preframerate(context) = prerate
        preduration(context) = duration
        recordaudio(context) = audio
    End Sub
End Class
