' Parses an MJPEG stream that must follow one exact byte layout: "--myboundary\r\nContent-Type:
' image/jpeg\r\nContent-Length: ", a decimal length ending in CR, a blank line, the JPEG bytes,
' then CRLF. mjpegdatacallback is a state machine. readtype 0 matches a fixed byte string chosen
' by headerindex, 1 reads the length digits and 2 copies the image. readoffset records progress,
' so a chunk may end anywhere. Any byte that breaks the layout sets parseerrorflag.
' InjectCustomParams chooses the request path.
Imports System.Text
Imports belnotec
Imports dalbemex
Imports solrenor

Public Class cAxisMJPEGParser
    Inherits cMJPEGParser
    ''' <summary>
    ''' The length text may have at most 12 characters before its CR.
    ''' </summary>
    Private Const MAXTEXTLENGTH As Integer = 12
    Private newsample As MediaSample
    Private headerlines() As String
    Private headerbytes()() As Byte
    Private headerindex As Integer
    Private readtype As Integer
    Private readoffset As Integer
    Private extractedtext As String
    Private extractedvalue As Integer

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As DeviceCertificateCallback, ByVal timer As MainTimer, ByVal deviceport As Integer, ByVal virtualport As Integer)
        MyBase.New(address, username, password, timeout, usessl, False, deviceid, streamindex, callback, timer, deviceport, virtualport)
        ReDim headerlines(2)
        ReDim headerbytes(2)
        headerlines(0) = "--myboundary" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: "
        headerbytes(0) = ASCIIEncoding.ASCII.GetBytes(headerlines(0))
        ' This string begins with the CR that ends the length digits, because that CR is fed to
        ' the matcher again.
        headerlines(1) = vbCrLf & vbCrLf
        headerbytes(1) = ASCIIEncoding.ASCII.GetBytes(headerlines(1))
        headerlines(2) = vbCrLf
        headerbytes(2) = ASCIIEncoding.ASCII.GetBytes(headerlines(2))
    End Sub

    Public Overrides Sub InjectCustomParams(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)
        Dim tdeviceport As Integer = parserdeviceport

        ' Device port 1 is replaced by the virtual port when one is set.
        If tdeviceport = 1 AndAlso parservirtualport > 0 Then tdeviceport = parservirtualport

        If resolutionwidth = 0 AndAlso resolutionheight = 0 AndAlso framerate = 0 AndAlso compression = 0 AndAlso rotation = 0 Then
            ' When every parameter is 0 the plain path is used, for example "/mjpg/2/video.mjpg"
            ' for port 2.
            parserfirstpage = "/mjpg/" & Converter.ToString(tdeviceport) & "/video.mjpg"
        Else
            Dim paramstr1 As String = ""
            Dim paramstr2 As String = ""
            Dim paramstr3 As String = ""
            Dim paramstr4 As String = ""

            If resolutionwidth > 0 AndAlso resolutionheight > 0 Then paramstr1 = "resolution=" & Converter.ToString(resolutionwidth) & "x" & Converter.ToString(resolutionheight)
            If framerate > 0 Then paramstr2 = "fps=" & Converter.ToString(framerate)
            If compression > 0 Then paramstr3 = "compression=" & Converter.ToString(compression)
            ' Rotation 1 is sent as "rotation=0" and other positive values are sent unchanged.
            ' Port 1 at 640x480 and 10 fps gives
            ' "/axis-cgi/mjpg/video.cgi?camera=1&resolution=640x480&fps=10".
            If rotation > 0 Then
                If rotation = 1 Then
                    paramstr4 = "rotation=0"
                Else
                    paramstr4 = "rotation=" & Converter.ToString(rotation)
                End If
            End If

            parserfirstpage = "/axis-cgi/mjpg/video.cgi?camera=" & Converter.ToString(tdeviceport)
            If paramstr1 <> "" Then parserfirstpage &= "&" & paramstr1
            If paramstr2 <> "" Then parserfirstpage &= "&" & paramstr2
            If paramstr3 <> "" Then parserfirstpage &= "&" & paramstr3
            If paramstr4 <> "" Then parserfirstpage &= "&" & paramstr4
        End If
    End Sub

    Protected Overrides Sub mjpegdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
        If parserstartflag Then
            parserstartflag = False

            headerindex = 0
            readtype = 0
            readoffset = 0
            extractedtext = ""
        End If

        Dim i As Integer
        Dim j As Integer

        Do
            Select Case readtype
                Case 0
                    Dim tsize As Integer
                    tsize = headerbytes(headerindex).Length - readoffset

                    ' Only the bytes present are compared, and readoffset carries a partial match
                    ' into the next chunk.
                    If datasize - i < tsize Then tsize = datasize - i

                    For j = 0 To tsize - 1
                        If data(i + j) <> headerbytes(headerindex)(readoffset + j) Then
                            parseerrorflag = True
                            Exit Sub
                        End If
                    Next

                    i += tsize

                    readoffset += tsize

                    ' Matching literal 0 leads to the length digits, literal 1 to the image bytes,
                    ' and literal 2 back to literal 0 for the next frame.
                    If readoffset = headerbytes(headerindex).Length Then
                        If headerindex = 0 Then
                            readoffset = 0
                            readtype = 1
                        End If
                        If headerindex = 1 Then
                            readoffset = 0
                            readtype = 2
                        End If
                        If headerindex = 2 Then
                            readoffset = 0
                            readtype = 0
                            headerindex = 0
                        End If
                    End If
                Case 1
                    Dim ch As Char

                    For j = 0 To datasize - i - 1
                        ch = Chr(data(i))
                        readoffset += 1
                        i += 1

                        ' The 13th character has to be the CR, so longer length text is rejected.
                        If readoffset = MAXTEXTLENGTH + 1 AndAlso ch <> vbCr Then
                            parseerrorflag = True
                            Exit Sub
                        End If

                        If ch = vbCr Then
                            If ParseValue(extractedtext.Trim, extractedvalue) = False Then
                                parseerrorflag = True
                                Exit Sub
                            End If
                            extractedtext = ""
                            ' The frame length must be between 1 and 20971520 bytes (20 MiB).
                            If extractedvalue < 1 OrElse extractedvalue > 20971520 Then
                                parseerrorflag = True
                                Exit Sub
                            End If
                            ' The sample is allocated at full size before any image bytes arrive,
                            ' and case 2 fills it in.
                            newsample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, 1, parserdeviceid, extractedvalue, globaltimer.GetAbsoluteTimeStamp, globaltimer.GetRelativeTimeStamp)
                            readoffset = 0
                            readtype = 0
                            headerindex = 1
                            ' Steps back one byte so the CR is matched as the first byte of
                            ' headerbytes(1).
                            i -= 1
                            Exit For
                        End If

                        extractedtext &= ch
                    Next
                Case 2
                    Dim tsize As Integer
                    tsize = extractedvalue - readoffset
                    If datasize - i < tsize Then tsize = datasize - i

                    ' Image bytes go after MediaSample.HEADERSIZE, at the position readoffset has
                    ' reached in the frame.
                    Buffer.BlockCopy(data, i, newsample.samplebuffer, readoffset + MediaSample.HEADERSIZE, tsize)

                    readoffset += tsize
                    i += tsize

                    If readoffset = extractedvalue Then
                        firesample(parserdeviceid, parserstreamindex, newsample)
                        readoffset = 0
                        readtype = 0
                        headerindex = 2
                    End If
            End Select
        Loop Until i = datasize
    End Sub

End Class
