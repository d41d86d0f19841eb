' Builds RTSP request URLs for several device families by appending path segments and query
' parameters to a caller-supplied base address. Every function is shared and stateless and
' concatenates strings in statement order, so the parameter order in the output follows the code.
' Numbers are rendered through Converter.ToString. An input combination a function doesn't handle
' returns the base unchanged or only partly extended.
Option Strict On
Option Explicit On

Imports solrenor

Public Class URLHelper
	Public Shared Function ComposeAxis(ByVal rtspbase As String, ByVal deviceport As Integer, ByVal virtualport As Integer, ByVal mediatypeid As Integer, ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal bitrate As Integer, ByVal maxbitrate As Integer, ByVal bitratepriority As Integer, ByVal rotation As Integer, ByVal withaudio As Boolean, ByVal withobjectdata As Boolean) As String
		Dim rtspurl As String
		Dim deviceportuse As Integer
		Dim mediacodec As String

		rtspurl = rtspbase
		deviceportuse = deviceport
		' A deviceport of 1 is replaced by a positive virtualport: deviceport 1 with virtualport 3
		' uses camera 3, while deviceport 2 keeps camera 2 whatever virtualport is.
		If (deviceportuse = 1 AndAlso virtualport > 0) Then
			deviceportuse = virtualport
		End If

		' Only media types 2 to 5 extend the URL, and any other id returns rtspbase as given. Type
		' 2 ignores every quality, audio and analytics argument.
		Select Case (mediatypeid)
			Case 2 '	MPEG4
				rtspurl = rtspurl & "/mpeg4/" & Converter.ToString(deviceportuse) & "/media.amp"
			Case 3, 4, 5 '	H264, H265, AV1
				mediacodec = "h264"
				If (mediatypeid = 4) Then
					mediacodec = "h265"
				ElseIf (mediatypeid = 5) Then
					mediacodec = "av1"
				End If

				rtspurl = rtspurl & "/axis-media/media.amp?videocodec=" & mediacodec & "&camera=" & Converter.ToString(deviceportuse)

				If (resolutionwidth > 0 AndAlso resolutionheight > 0) Then
					rtspurl = rtspurl & "&resolution=" & Converter.ToString(resolutionwidth) & "x" & Converter.ToString(resolutionheight)
				End If
				If (framerate > 0) Then
					rtspurl = rtspurl & "&fps=" & Converter.ToString(framerate)
				End If
				If (compression > 0) Then
					rtspurl = rtspurl & "&compression=" & Converter.ToString(compression)
				End If
				If (bitrate > 0) Then
					' Zero means the parameter is left out, so 1 stands for an explicit zero:
					' bitrate 1 yields videobitrate=0, and larger values pass through
					' Converter.ToString.
					If (bitrate = 1) Then
						rtspurl = rtspurl & "&videobitrate=0"
					Else
						rtspurl = rtspurl & "&videobitrate=" & Converter.ToString(bitrate)
					End If
				End If
				If (maxbitrate > 0) Then
					rtspurl = rtspurl & "&videobitratemode=mbr"
					rtspurl = rtspurl & "&videomaxbitrate=" & Converter.ToString(maxbitrate)
					' The priority indexes Choose from 1, so 1 gives none, 2 framerate and 3
					' quality. Above 3, Choose returns Nothing and CStr turns it into an empty
					' value. The priority is only considered when maxbitrate is positive.
					If (bitratepriority > 0) Then
						rtspurl = rtspurl & "&videobitratepriority=" & CStr(Choose(CDbl(bitratepriority), "none", "framerate", "quality"))
					End If
				End If

				If (rotation > 0) Then
					' Rotation uses the same sentinel as bitrate: 1 sends rotation=0, and 0 leaves
					' the parameter out.
					If (rotation = 1) Then
						rtspurl = rtspurl & "&rotation=0"
					Else
						rtspurl = rtspurl & "&rotation=" & Converter.ToString(rotation)
					End If
				End If

				' Unlike the optional parameters above, audio is always written, as 1 or 0.
				rtspurl = rtspurl & "&audio=" & If(withaudio, "1", "0")

				If (withobjectdata) Then
					rtspurl = rtspurl & "&analytics=polygon"
				End If
		End Select

		Return rtspurl
	End Function

	Public Shared Function ComposeAxis(ByVal rtspbase As String, ByVal recordingid As String, ByVal pull As Boolean) As String
		Dim rtspurl As String
		rtspurl = rtspbase
		rtspurl = rtspurl & "/axis-media/media.amp?recordingid=" & recordingid & "&pull=" & Converter.ToString(pull)
		Return rtspurl
	End Function

	Public Shared Function ComposeioImage(ByVal rtspbase As String, ByVal deviceport As Integer) As String
		Dim rtspurl As String
		rtspurl = rtspbase & "/ioImage/" & Converter.ToString(deviceport)
		Return rtspurl
	End Function

	Public Shared Function ComposeIQeye(ByVal rtspbase As String, ByVal attachaudio As Integer, ByVal usehttp As Boolean) As String
		Dim rtspurl As String
		rtspurl = rtspbase

		' usehttp only changes the path, adding /rtsp before now.mp4.
		If (usehttp = False) Then
			rtspurl = rtspurl & "/now.mp4"
		Else
			rtspurl = rtspurl & "/rtsp/now.mp4"
		End If

		' Only an attachaudio of exactly 0 adds the query; any other value, negatives included,
		' leaves it off.
		If (attachaudio = 0) Then
			rtspurl = rtspurl & "?mm=v"
		End If

		Return rtspurl
	End Function

	Public Shared Function ComposeSanyo(ByVal rtspbase As String, ByVal deviceport As Integer, ByVal mediatypeid As Integer) As String
		Dim rtspurl As String
		rtspurl = rtspbase

		' Ids other than 3 and 99 return the base unchanged, and deviceport is then ignored.
		If (mediatypeid = 3 OrElse mediatypeid = 99) Then
			rtspurl = rtspurl & "/VideoInput/" & Converter.ToString(deviceport) & "/h264/1"
		End If

		Return rtspurl
	End Function

	Public Shared Function ComposePanasonic(ByVal rtspbase As String, ByVal virtualport As Integer, ByVal mediatypeid As Integer, ByVal usehttp As Boolean) As String
		Dim rtspurl As String
		Dim srcpath As String

		rtspurl = rtspbase
		srcpath = ""

		If (usehttp) Then
			srcpath = "/Src"
		End If

		' srcpath is only used inside a matched case. With usehttp, mediatype 3 and virtualport 2,
		' the result is base/Src/MediaInput/h264/ch_ followed by the converted 2. An unmatched
		' mediatype gets just the channel suffix.
		Select Case (mediatypeid)
			Case 2
				rtspurl = rtspurl & srcpath & "/MediaInput/mpeg4"
			Case 3, 99
				rtspurl = rtspurl & srcpath & "/MediaInput/h264"
		End Select

		If (virtualport > 0) Then
			rtspurl = rtspurl & "/ch_" & Converter.ToString(virtualport)
		End If

		Return rtspurl
	End Function

	Public Shared Function ComposeWisenet(ByVal rtspbase As String, ByVal deviceports As Integer, ByVal deviceport As Integer, ByVal deviceid As Short, ByVal streamindex As Integer) As String
		Dim rtspurl As String
		Dim cameraurl As String

		rtspurl = rtspbase
		cameraurl = ""
		' A multi-port device gets a zero-based camera segment, so port 2 of 4 uses deviceport - 1
		' = 1. A single-port device gets no segment.
		If (deviceports > 1) Then
			cameraurl = "/" & Converter.ToString(deviceport - 1)
		End If

		' streamindex 0 selects "C" and any other value "S". deviceid 5 with index 0 gives
		' /NORTEVIO5C/media.smp.
		rtspurl = rtspurl & cameraurl & "/NORTEVIO" & Converter.ToString(deviceid) & If(streamindex = 0, "C", "S") & "/media.smp"
		Return rtspurl
	End Function

	Public Shared Function ComposeWisenetAux(ByVal rtspbase As String) As String
		Dim rtspurl As String
		rtspurl = rtspbase & "/BackChannel"
		Return rtspurl
	End Function

	Public Shared Function ComposeWisenet(ByVal rtspbase As String, ByVal deviceports As Integer, ByVal deviceport As Integer) As String
		Dim rtspurl As String
		Dim cameraurl As String

		rtspurl = rtspbase
		cameraurl = ""
		If (deviceports > 1) Then
			cameraurl = "/" & Converter.ToString(deviceport - 1)
		End If

		' The recording number uses deviceport itself, not deviceport - 1.
		rtspurl = rtspurl & "/ProfileG/Recording-" & Converter.ToString(deviceport) & "/recording/play.smp"
		Return rtspurl
	End Function
End Class
