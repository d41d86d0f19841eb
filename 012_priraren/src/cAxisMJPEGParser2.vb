' Parses an MJPEG stream by searching a growing byte buffer for "\n--myboundary" instead of
' following a fixed header layout. Each frame is the data between the first blank line (LFLF or
' CRLFCRLF) after the previous boundary and the line breaks before the next boundary.
' mjpegdatacallback appends each chunk and calls parsereadbuffer. parsereadbuffer fires complete
' frames and moves the unread tail to the start of the buffer. The buffer grows in 51200-byte
' steps, and pending data over 1024000 bytes sets parseerrorflag.
Imports belnotec
Imports dalbemex
Imports syranor

Public Class cAxisMJPEGParser2
    Inherits cMJPEGParser
    Private Const BOUNDARY As String = vbLf & "--myboundary"
    Private Const MAXSIZE As Integer = 1024000
    Private Const ALLOCSIZE As Integer = 51200
    Private boundarybytes() As Byte
    Private linebytes1() As Byte
    Private linebytes2() As Byte
    Private readbuffer() As Byte
    Private readsize As Integer
    Private readoffset As Integer
    Private newsample As MediaSample

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As DeviceCertificateCallback, ByVal timer As MainTimer, ByVal deviceport As Integer, ByVal virtualport As Integer)
        MyBase.New(address, username, password, timeout, usessl, False, deviceid, streamindex, callback, timer, deviceport, virtualport)
        ReDim boundarybytes(BOUNDARY.Length - 1)
        ReDim linebytes1(1)
        ReDim linebytes2(3)
        ' Starts empty, so the first chunk makes the growth loop allocate the buffer.
        ReDim readbuffer(-1)

        Dim i As Integer
        For i = 0 To BOUNDARY.Length - 1
            boundarybytes(i) = CByte(Asc(BOUNDARY(i)))
        Next
        linebytes1(0) = 10
        linebytes1(1) = 10
        linebytes2(0) = 13
        linebytes2(1) = 10
        linebytes2(2) = 13
        linebytes2(3) = 10
    End Sub

    Public Overrides Sub InjectCustomParams(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)
        parserfirstpage = "/mjpg/video.mjpg"
    End Sub

    Protected Overrides Sub mjpegdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
        If readoffset + datasize > MAXSIZE Then
            parseerrorflag = True
            Exit Sub
        End If

        ' Grows the buffer until the free space can hold the chunk. With readsize 51200,
        ' readoffset 40000 and datasize 20000 it grows once, to 102400.
        Do While readsize - readoffset < datasize
            readsize += ALLOCSIZE
            ReDim Preserve readbuffer(0 To readsize - 1)
        Loop

        Buffer.BlockCopy(data, 0, readbuffer, readoffset, datasize)
        readoffset += datasize

        parsereadbuffer()
    End Sub

    Private Sub parsereadbuffer()
        Dim lastboundarypos As Integer = -1
        Dim boundarypos As Integer = FastVB.FastByteIndexOf(readbuffer, 0, boundarybytes, 0)
        Dim mainpos As Integer
        Dim newlinelength As Integer

        Do While boundarypos > -1
            ' A boundary in the first 5 bytes yields no frame but still moves lastboundarypos past
            ' itself.
            If boundarypos >= 5 Then
                newlinelength = 0
                Dim i As Integer
                Dim pos As Integer

                ' Steps back over up to four CR/LF bytes before the boundary, so the frame
                ' excludes trailing line breaks; newlinelength counts the bytes skipped.
                For i = 0 To 3
                    pos = readbuffer(boundarypos - 1)
                    If pos <> 13 AndAlso pos <> 10 Then Exit For
                    boundarypos -= 1
                    newlinelength += 1
                Next

                ' For the first boundary in the buffer, the header search starts at offset 0.
                If lastboundarypos = -1 Then lastboundarypos = 0

                Dim pos1 As Integer = FastVB.FastByteIndexOf(readbuffer, lastboundarypos, linebytes1, 500)
                Dim pos2 As Integer = FastVB.FastByteIndexOf(readbuffer, lastboundarypos, linebytes2, 500)
                Dim boundarylen As Integer

                ' The earlier of the two blank-line forms marks the start of the image. With
                ' "\r\n\r\n" found at 60, the data starts at 64.
                If pos1 = -1 Then
                    mainpos = pos2
                    boundarylen = 4
                ElseIf pos2 = -1 Then
                    mainpos = pos1
                    boundarylen = 2
                Else
                    If pos1 <= pos2 Then
                        mainpos = pos1
                        boundarylen = 2
                    Else
                        mainpos = pos2
                        boundarylen = 4
                    End If
                End If

                ' A frame is fired only if at least one byte lies between the blank line and the
                ' boundary.
                If mainpos > -1 AndAlso mainpos + boundarylen < boundarypos Then
                    Dim newlength As Integer = boundarypos - (mainpos + boundarylen)
                    newsample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, 1, parserdeviceid, newlength, globaltimer.GetAbsoluteTimeStamp, globaltimer.GetRelativeTimeStamp)
                    Buffer.BlockCopy(readbuffer, mainpos + boundarylen, newsample.samplebuffer, MediaSample.HEADERSIZE, newlength)
                    firesample(parserdeviceid, parserstreamindex, newsample)
                End If
            End If

            ' The next part starts after the boundary text, and the next search starts just past
            ' the current boundary.
            lastboundarypos = boundarypos + newlinelength + BOUNDARY.Length
            boundarypos = FastVB.FastByteIndexOf(readbuffer, boundarypos + newlinelength + 1, boundarybytes, 0)
        Loop

        ' When a boundary was found, the bytes after it move to the front and the rest of the
        ' buffer is zeroed. Otherwise all data stays for the next call.
        If lastboundarypos > -1 Then
            readoffset = readoffset - lastboundarypos
            Buffer.BlockCopy(readbuffer, lastboundarypos, readbuffer, 0, readoffset)
            FastVB.FastZeroMemory(readbuffer, readoffset, readsize - readoffset)
        End If
    End Sub

End Class
