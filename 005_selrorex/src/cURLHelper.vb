' Builds camera-specific RTSP URLs by appending a vendor path, and for some vendors query
' parameters, to a base address; each Shared function covers one vendor family and returns the
' composed string. Integer options mostly use 0 for leaving a parameter out, and the two functions
' ending in 2 return an empty string unless mediatypeid is 99.
Imports solrenor

Public Class cURLHelper


    Public Shared Function ComposeAxis(rtspbase As String, deviceport As Integer, virtualport As Integer, mediatypeid As Integer, resolutionwidth As Integer, resolutionheight As Integer, framerate As Integer, compression As Integer, bitrate As Integer, maxbitrate As Integer, bitratepriority As Integer, rotation As Integer, attachaudio As Integer) As String
        Dim rtspurl As String
        Dim deviceportaux As Integer
        deviceportaux = deviceport
        rtspurl = rtspbase
        ' Port 1 is replaced by virtualport when one is given; other ports are used as passed.
        If deviceportaux = 1 Then
            If virtualport > 0 Then deviceportaux = virtualport
        End If
        ' Type 2 selects the MPEG-4 path, 3 or 4 select H.264 or H.265 with query options, and any
        ' other value returns the base unchanged.
        Select Case mediatypeid
            Case 2
                rtspurl = rtspurl & "/mpeg4/" & cConvert.ToString(deviceportaux) & "/media.amp"
            Case 3, 4
                ' Example: base B, deviceport 1, virtualport 2, type 3, 1280x720, no other options
                ' and attachaudio 1 give
                ' B/axis-media/media.amp?videocodec=h264&camera=2&resolution=1280x720.
                rtspurl = rtspurl & "/axis-media/media.amp?videocodec=" & If(mediatypeid = 3, "h264", "h265") & "&camera=" & cConvert.ToString(deviceportaux)
                ' Resolution is sent only when both sides are positive.
                If resolutionwidth > 0 And resolutionheight > 0 Then
                    rtspurl = rtspurl & "&resolution=" & cConvert.ToString(resolutionwidth) & "x" & cConvert.ToString(resolutionheight)
                End If
                If framerate > 0 Then
                    rtspurl = rtspurl & "&fps=" & cConvert.ToString(framerate)
                End If
                If compression > 0 Then
                    rtspurl = rtspurl & "&compression=" & cConvert.ToString(compression)
                End If
                If bitrate > 0 Then
                    ' Since 0 means the parameter is omitted, a bitrate of 1 is how a zero bitrate
                    ' is requested; rotation below follows the same rule.
                    If bitrate = 1 Then
                        rtspurl = rtspurl & "&videobitrate=0"
                    Else
                        rtspurl = rtspurl & "&videobitrate=" & cConvert.ToString(bitrate)
                    End If
                End If
                If maxbitrate > 0 Then
                    rtspurl = rtspurl & "&videomaxbitrate=" & cConvert.ToString(maxbitrate)
                End If
                If bitratepriority > 0 Then
                    ' Choose is 1-based: 1, 2 and 3 map to none, framerate and quality.
                    rtspurl = rtspurl & "&videobitratepriority=" & CStr(Choose(bitratepriority, "none", "framerate", "quality"))
                End If
                If rotation > 0 Then
                    If rotation = 1 Then
                        rtspurl = rtspurl & "&rotation=0"
                    Else
                        rtspurl = rtspurl & "&rotation=" & cConvert.ToString(rotation)
                    End If
                End If
                ' Audio is switched off only for 0; any other value adds nothing and leaves the
                ' camera's default.
                If attachaudio = 0 Then
                    rtspurl = rtspurl & "&audio=0"
                End If
        End Select
        ComposeAxis = rtspurl
    End Function

    Public Shared Function ComposeAxis(rtspbase As String, recordingid As String, pull As Boolean) As String
        Dim rtspurl As String
        rtspurl = rtspbase
        ' Selects a stream by recording id; pull is rendered by cConvert.ToString.
        rtspurl = rtspurl & "/axis-media/media.amp?recordingid=" & recordingid & "&pull=" & cConvert.ToString(pull)
        ComposeAxis = rtspurl
    End Function

    Public Shared Function ComposeioImage(rtspbase As String, deviceport As Integer, customstream As Integer) As String
        Dim rtspurl As String
        rtspurl = rtspbase
        ' customstream 1 gives the path without the /S segment; any other value adds it, so port 3
        ' yields B/ioImage/S/3.
        rtspurl = rtspurl & "/ioImage" & If(customstream = 1, "", "/S") & "/" & cConvert.ToString(deviceport)
        ComposeioImage = rtspurl
    End Function

    Public Shared Function ComposeIQeye(rtspbase As String, attachaudio As Integer, usehttp As Boolean) As String
        Dim rtspurl As String
        rtspurl = rtspbase
        If Not usehttp Then
            rtspurl = rtspurl & "/now.mp4"
        Else
            rtspurl = rtspurl & "/rtsp/now.mp4"
        End If
        If attachaudio = 0 Then
            'No audio
            rtspurl = rtspurl & "?mm=v"
        End If
        ComposeIQeye = rtspurl
    End Function


    Public Shared Function ComposeSanyo(rtspbase As String, deviceport As Integer, mediatypeid As Integer, customstream As Integer) As String
        Dim rtspurl As String
        rtspurl = rtspbase
        ' Only type 3 uses the fixed H.264 stream 1; every other type falls to JPEG with
        ' customstream as the stream number.
        If mediatypeid = 3 Then
            rtspurl = rtspurl & "/VideoInput/" & cConvert.ToString(deviceport) & "/h264/1"
        Else
            rtspurl = rtspurl & "/VideoInput/" & cConvert.ToString(deviceport) & "/jpeg/" & cConvert.ToString(customstream)
        End If
        ComposeSanyo = rtspurl
    End Function

    Public Shared Function ComposeSanyo2(rtspbase As String, deviceport As Integer, mediatypeid As Integer, customstream As Integer) As String
        Dim rtspurl As String
        ' Only media type 99 is handled here; anything else returns an empty string without using
        ' the base.
        If mediatypeid <> 99 Then ComposeSanyo2 = "" : Exit Function
        rtspurl = rtspbase
        rtspurl = rtspurl & "/VideoInput/" & cConvert.ToString(deviceport) & "/h264/" & cConvert.ToString(customstream)
        ComposeSanyo2 = rtspurl
    End Function

    Public Shared Function ComposePanasonic(rtspbase As String, virtualport As Integer, mediatypeid As Integer, customstream As Integer, usehttp As Boolean) As String
        Dim rtspurl As String
        Dim httpadd As String
        httpadd = ""
        ' When tunnelled over HTTP, every path gains a /Src prefix.
        If usehttp Then httpadd = "/Src"
        rtspurl = rtspbase
        Select Case mediatypeid
            Case 2
                rtspurl = rtspurl & httpadd & "/MediaInput/mpeg4"
            Case 3
                rtspurl = rtspurl & httpadd & "/MediaInput/h264"
            ' For other types customstream 1 chooses the main H.264 path and any other value
            ' stream_2.
            Case Else
                If customstream = 1 Then
                    rtspurl = rtspurl & httpadd & "/MediaInput/h264"
                Else
                    rtspurl = rtspurl & httpadd & "/MediaInput/h264/stream_2"
                End If
        End Select
        ' A positive virtualport appends a channel suffix, so 2 gives /ch_2.
        If virtualport > 0 Then
            rtspurl = rtspurl & "/ch_" & cConvert.ToString(virtualport)
        End If
        ComposePanasonic = rtspurl
    End Function

    Public Shared Function ComposePanasonic2(rtspbase As String, virtualport As Integer, mediatypeid As Integer, customstream As Integer, usehttp As Boolean) As String
        Dim rtspurl As String
        Dim httpadd As String
        If mediatypeid <> 99 Then ComposePanasonic2 = "" : Exit Function
        httpadd = ""
        If usehttp Then httpadd = "/Src"
        rtspurl = rtspbase
        ' Same layout as ComposePanasonic, but the choice is between the two MPEG-4 paths.
        If customstream = 1 Then
            rtspurl = rtspurl & httpadd & "/MediaInput/mpeg4"
        Else
            rtspurl = rtspurl & httpadd & "/MediaInput/mpeg4/stream_2"
        End If
        If virtualport > 0 Then
            rtspurl = rtspurl & "/ch_" & cConvert.ToString(virtualport)
        End If
        ComposePanasonic2 = rtspurl
    End Function

End Class
