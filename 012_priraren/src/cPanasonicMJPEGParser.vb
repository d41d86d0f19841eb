' Parses a camera's multipart MJPEG stream into video samples. InjectCustomParams builds
' parserfirstpage from the requested resolution, frame rate and channel. mjpegdatacallback walks
' each received chunk through a byte-level state machine held in fields: match the fixed boundary
' header, read the length digits, skip to the first 0xFF byte, copy that many bytes into a new
' sample, fire it, then skip line ends before the next boundary. Because all state lives in
' fields, a frame may arrive split across any number of chunks.
Imports System.Threading
Imports System.Text
Imports System.Web

Imports HTTPParser

Imports belnotec

Imports solrenor

Public Class cPanasonicMJPEGParser
    Inherits cMJPEGParser

    ' constants

    Private Const MAXTEXTLENGTH As Integer = 12

    ' members

    Private newsample As MediaSample
    ''' <summary>
    ''' Only one header sequence is used: the boundary, the content type line and 'Content-length:
    ''' '. These are compared as exact ASCII bytes, so case and spacing in the stream must match.
    ''' </summary>
    Private headerlines() As String
    Private headerbytes()() As Byte
    Private headerindex As Integer
    ''' <summary>
    ''' States: 0 matches header bytes, 1 reads length digits, 4 finds 0xFF, 2 copies the image, and
    ''' 3 skips CR/LF.
    ''' </summary>
    Private readtype As Integer
    Private readoffset As Integer
    Private extractedtext As String
    Private extractedvalue As Integer

    ' constructor / destructor

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As DeviceCertificateCallback, ByVal timer As dalbemex.MainTimer, ByVal deviceport As Integer, ByVal virtualport As Integer)

        MyBase.New(address, username, password, timeout, usessl, False, deviceid, streamindex, callback, timer, deviceport, virtualport)

        ReDim Me.headerlines(0)
        ReDim Me.headerbytes(0)
        Me.headerlines(0) = "--myboundary" & vbCrLf & "Content-type: image/jpeg" & vbCrLf & "Content-length: "
        Me.headerbytes(0) = Encoding.ASCII.GetBytes(Me.headerlines(0))

    End Sub

    ' methods

    Public Overrides Sub InjectCustomParams(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)

        Dim resolutionparam As String = ""
        Dim framerateparam As String = ""
        Dim channelparam As String = ""

        ' When nothing is requested and there is no virtual port, the plain stream page is used.
        If resolutionwidth = 0 AndAlso resolutionheight = 0 AndAlso framerate = 0 AndAlso compression = 0 AndAlso rotation = 0 AndAlso Me.parservirtualport = 0 Then
            Me.parserfirstpage = "/cgi-bin/mjpeg"
            Return
        End If
        ' Resolution is sent only when both dimensions are positive; compression and rotation
        ' never reach the URL.
        If resolutionwidth > 0 AndAlso resolutionheight > 0 Then resolutionparam = "resolution=" & Converter.ToString(resolutionwidth) & "x" & Converter.ToString(resolutionheight)
        If framerate > 0 Then framerateparam = "framerate=" & Converter.ToString(framerate)
        If Me.parservirtualport > 0 Then channelparam = "ch=" & Converter.ToString(Me.parservirtualport)
        Me.parserfirstpage = "/cgi-bin/mjpeg"
        ' The first parameter gets '?' and later ones get '&'. For example, 640x480, frame rate 15
        ' and virtual port 2 give '/cgi-bin/mjpeg?resolution=640x480&framerate=15&ch=2', while
        ' frame rate 10 alone gives '/cgi-bin/mjpeg?framerate=10'.
        If resolutionparam <> "" Then Me.parserfirstpage &= "?" & resolutionparam
        If framerateparam <> "" Then
            If resolutionparam <> "" Then
                Me.parserfirstpage &= "&" & framerateparam
            Else
                Me.parserfirstpage &= "?" & framerateparam
            End If
        End If
        If channelparam <> "" Then
            If resolutionparam <> "" OrElse framerateparam <> "" Then
                Me.parserfirstpage &= "&" & channelparam
            Else
                Me.parserfirstpage &= "?" & channelparam
            End If
        End If

    End Sub

    Protected Overrides Sub mjpegdatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

        Dim offset As Integer

        ' A new connection restarts parsing at the boundary header.
        If Me.parserstartflag = True Then

            Me.parserstartflag = False

            Me.headerindex = 0
            Me.readtype = 0
            Me.readoffset = 0
            Me.extractedtext = ""

        End If

        ' parse video stream
        offset = 0

        Do

            Select Case Me.readtype

                Case 0 ' header
                    ' Matches as much of the header as this chunk still holds. A partial match
                    ' resumes at readoffset on the next chunk, and any byte that differs sets
                    ' parseerrorflag.
                    Dim lowbound As Integer = Me.headerbytes(headerindex).Length - readoffset
                    If (datasize - offset) < lowbound Then lowbound = datasize - offset
                    For i As Integer = 0 To lowbound - 1
                        If data(offset + i) <> Me.headerbytes(Me.headerindex)(Me.readoffset + i) Then
                            Me.parseerrorflag = True
                            Return
                        End If
                    Next i
                    offset += lowbound
                    Me.readoffset += lowbound
                    If Me.readoffset = Me.headerbytes(Me.headerindex).Length AndAlso Me.headerindex = 0 Then
                        Me.readoffset = 0
                        Me.readtype = 1
                    End If

                Case 1 ' length
                    Dim lowbound As Integer = datasize - offset
                    For i As Integer = 0 To lowbound - 1
                        Dim testchar As Char = Chr(data(offset))
                        Me.readoffset += 1
                        offset += 1
                        ' The length may have at most 12 characters, so the 13th must be CR.
                        If Me.readoffset = 13 AndAlso testchar <> vbCr Then
                            Me.parseerrorflag = True
                            Return
                        End If
                        If testchar = vbCr Then
                            If CommonShared.ParseValue(Me.extractedtext.Trim(), Me.extractedvalue) = False Then
                                Me.parseerrorflag = True
                                Return
                            End If
                            Me.extractedtext = ""
                            ' Lengths outside 1 to 20971520 (20 × 1048576) bytes are rejected
                            ' before a sample is created.
                            If Me.extractedvalue < 1 OrElse Me.extractedvalue > 20971520 Then
                                Me.parseerrorflag = True
                                Return
                            End If
                            Me.newsample = MediaSample.FromParams(SAMPLEMEDIATYPE.Video, SAMPLEVIDEOSUBTYPE.MJPEG, Me.parserdeviceid, Me.extractedvalue, globaltimer.GetAbsoluteTimeStamp(), globaltimer.GetRelativeTimeStamp())
                            Me.readoffset = 0
                            ' The LF, and anything else before the JPEG data, is skipped by state
                            ' 4.
                            Me.readtype = 4
                            Exit For
                        Else
                            Me.extractedtext &= testchar
                        End If
                    Next i

                Case 2 ' image
                    Dim lowbound As Integer = Me.extractedvalue - Me.readoffset
                    If (datasize - offset) < lowbound Then lowbound = datasize - offset
                    ' Image bytes go after MediaSample.HEADERSIZE in the sample buffer; a frame
                    ' split over chunks continues at readoffset.
                    Buffer.BlockCopy(data, offset, Me.newsample.samplebuffer, Me.readoffset + MediaSample.HEADERSIZE, lowbound)
                    Me.readoffset += lowbound
                    offset += lowbound
                    If Me.readoffset = Me.extractedvalue Then
                        Me.firesample(Me.parserdeviceid, Me.parserstreamindex, Me.newsample)
                        Me.readoffset = 0
                        Me.readtype = 3
                    End If

                Case 3 ' end
                    Dim lowbound As Integer = datasize - offset
                    For i As Integer = 0 To lowbound - 1
                        ' Skips the line ends after the image. The first other byte is not
                        ' consumed, so state 0 compares it with the boundary.
                        Select Case data(offset)
                            Case 10, 13
                                offset += 1
                                Continue For
                            Case Else
                                ' DO NOT INCREMENT OFFSET
                                Me.readoffset = 0
                                Me.readtype = 0
                                Me.headerindex = 0
                                Exit For
                        End Select
                    Next i

                Case 4 ' check for jpeg start
                    Dim lowbound As Integer = datasize - offset
                    For i As Integer = 0 To lowbound - 1
                        ' The 0xFF byte is not consumed, so the copied image starts with it; a
                        ' length of 5000 copies 5000 bytes beginning at the 0xFF.
                        If data(offset) = &HFF Then
                            Me.readoffset = 0
                            Me.readtype = 2
                            Exit For
                        Else
                            offset += 1
                        End If
                    Next i

            End Select

        Loop Until offset = datasize

    End Sub

End Class
