' Passes only keyframes spaced at least 10000000 / framerate timestamp units apart; a frame rate
' of 0 passes every sample.
Imports belnotec

Public Class cFrameFilter

		Private baseframerate As Integer
		Private baseinterval As Long
		Private timestamp As Long

		Public Sub New(framerate As Integer)
			baseframerate = framerate
			If framerate > 0 Then baseinterval = 10000000 / framerate
		End Sub

		Public Function Filter(sample As cSample) As Boolean
			If baseframerate = 0 Then Return True
			Dim keyframe As Boolean = cCommon.IsKeyFrame(sample.mediasubtype)
			If Not keyframe Then Return False
			If timestamp = 0 Then timestamp = sample.relativetimestamp
			If sample.relativetimestamp >= timestamp Then
				timestamp += baseinterval
				' With interval 400000, a due time of 801000 and a keyframe at 2000000 resync the
				' next due time to 2400000.
				If timestamp < sample.relativetimestamp Then timestamp = sample.relativetimestamp + baseinterval
				Return True
			End If
			Return False
		End Function

	End Class
