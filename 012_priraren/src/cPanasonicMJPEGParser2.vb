' Receives a camera's MJPEG stream in two steps and turns it into video samples. The first page
' returns text holding a UID. Once the UID is parsed, the parser reconnects to the JPEG stream
' page with that UID and hands the UID to a linked audio parser if one was set; while attached, a
' timer sends a keep-alive with the UID every 90 seconds. InjectCustomParams sets both page paths.
' The stream is parsed byte by byte by a state machine kept in fields, so parts can span chunks:
' length header, type header, 0xFF search, image copy, then a line-end skip.
Imports System.Net
Imports System.Threading
Imports System.Text
Imports System.Web

Imports HTTPParser

Imports belnotec

Imports solrenor

Public Class cPanasonicMJPEGParser2
    Inherits cMJPEGParser

    ' constants

    Private Const MAXUIDLENGTH As Integer = 5120
    Private Const MAXTEXTLENGTH As Integer = 12
    Private Const KEEPALIVEPAGE As String = "/cgi-bin/keep_alive?mode=jpeg&protocol=http&UID="
    Private Const KEEPALIVEINTERVAL As Integer = 90000

    ' members

    Private newsample As MediaSample
    ''' <summary>
    ''' Two exact header sequences with the length value between them. Index 0 is the boundary plus
    ''' 'Content-length: ', and index 1 is CRLF, 'Content-type:image/jpeg' and CRLF.
    ''' </summary>
    Private headerlines() As String
    Private headerbytes()() As Byte
    Private headerindex As Integer
    Private readtype As Integer
    Private readoffset As Integer
    Private extractedtext As String
    Private extractedvalue As Integer
    Private uidresponse As String
    Private uidvalue As String
    Private keepalivetimer As Timer
    ''' <summary>
    ''' Optional; when set, it receives each newly parsed UID.
    ''' </summary>
    Private audioparser As cPanasonicAudioParser2

    ' constructor / destructor

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As DeviceCertificateCallback, ByVal timer As dalbemex.MainTimer, ByVal deviceport As Integer, ByVal virtualport As Integer)

        MyBase.New(address, username, password, timeout, usessl, False, deviceid, streamindex, callback, timer, deviceport, virtualport)

        ReDim Me.headerlines(1)
        ReDim Me.headerbytes(1)
        Me.headerlines(0) = "--myboundary" & vbCrLf & "Content-length: "
        Me.headerbytes(0) = Encoding.ASCII.GetBytes(Me.headerlines(0))
        Me.headerlines(1) = vbCrLf & "Content-type:image/jpeg" & vbCrLf
        Me.headerbytes(1) = Encoding.ASCII.GetBytes(Me.headerlines(1))

    End Sub

    ' methods

    Public Sub SetAudioParser(parser As cPanasonicAudioParser2)

        Me.audioparser = parser

    End Sub

    Public Overrides Sub InjectCustomParams(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)

        Dim resolutionparam As String = ""
        Dim framerateparam As String = ""

        ' Only the width goes into the resolution value. For example, 640 by 480 at 10 fps gives a
        ' next page of '/cgi-bin/jpeg?connect=start&resolution=640&framerate=10&UID=', and the UID
        ' is added later.
        If resolutionwidth > 0 AndAlso resolutionheight > 0 Then resolutionparam = "resolution=" & Converter.ToString(resolutionwidth)
        If framerate > 0 Then framerateparam = "framerate=" & Converter.ToString(framerate)

        Me.parserfirstpage = "/cgi-bin/getuid?FILE=2&vcodec=jpeg&Reply=info"
        Me.parsernextpage = "/cgi-bin/jpeg?connect=start"
        If resolutionparam <> "" Then Me.parsernextpage &= "&" & resolutionparam
        If framerateparam <> "" Then Me.parsernextpage &= "&" & framerateparam
        ' Ends with 'UID=' so the parsed UID can be appended directly.
        Me.parsernextpage &= "&UID="

    End Sub

    Public Overrides Sub Attach()

        MyBase.Attach()

        ' The first keep-alive goes out after 90 seconds, then every 90 seconds.
        Me.keepalivetimer = New Timer(AddressOf Me.keepalivetimercallback, Nothing, KEEPALIVEINTERVAL, KEEPALIVEINTERVAL)

    End Sub

    Public Overrides Sub Detach()

        If Me.keepalivetimer IsNot Nothing Then

            ' The timer is stopped and disposed before the base detach runs.
            Me.keepalivetimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            Me.keepalivetimer.Dispose()
            Me.keepalivetimer = Nothing

        End If

        MyBase.Detach()

    End Sub

    Protected Overrides Sub onresponseheaders(ByVal response As HttpWebResponse)

        ' Reset only for the UID page, so each UID request starts with empty text.
        If Me.parserpagestatus <> 0 Then Return

        Me.uidresponse = ""
        Me.uidvalue = ""

    End Sub

    Protected Overrides Sub mjpegdatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

        Dim offset As Integer

        If Me.parserpagestatus = 0 Then

            ' read uid for next page
            If Me.uidresponse.Length <= MAXUIDLENGTH Then

                ' Chunks accumulate until a UID line is complete. Once the text is past
                ' MAXUIDLENGTH characters, no more is added and the page is not switched.
                Me.uidresponse &= Encoding.ASCII.GetString(data, 0, datasize)

                If Me.parseuidresponse(Me.uidresponse) = True Then

                    ' The rest of this chunk is not parsed as video.
                    Me.internalreconnect(state, 1, Me.parsernextpage & Me.uidvalue, Nothing)

                    ' pass uid to audio parser if available
                    If Me.audioparser IsNot Nothing Then Me.audioparser.SetUID(Me.uidvalue)

                    Return

                End If

            End If

            Return

        End If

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
                    ' Matches as much of the current header as the chunk holds. Partial matches
                    ' resume at readoffset, and a differing byte sets parseerrorflag.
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
                    ' Header 0 is followed by the length value. Header 1 ends with the CRLF that
                    ' closes the part headers, so the image search begins after it.
                    If Me.readoffset = Me.headerbytes(Me.headerindex).Length Then
                        If Me.headerindex = 0 Then
                            Me.readoffset = 0
                            Me.readtype = 1
                        ElseIf Me.headerindex = 1 Then
                            ' detect ffd8 at start of jpeg data
                            Me.readoffset = 0
                            Me.readtype = 4
                        End If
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
                            ' Accepted lengths are 1 to 20971520 (20 × 1048576), and the full
                            ' value is used as the image size.
                            If Me.extractedvalue < 1 OrElse Me.extractedvalue > 20971520 Then
                                Me.parseerrorflag = True
                                Return
                            End If
                            Me.newsample = MediaSample.FromParams(SAMPLEMEDIATYPE.Video, SAMPLEVIDEOSUBTYPE.MJPEG, Me.parserdeviceid, Me.extractedvalue, globaltimer.GetAbsoluteTimeStamp(), globaltimer.GetRelativeTimeStamp())
                            Me.readoffset = 0
                            Me.readtype = 0
                            Me.headerindex = 1
                            ' Steps back so the CR is matched again as the first byte of header 1.
                            offset -= 1
                            Exit For
                        Else
                            Me.extractedtext &= testchar
                        End If
                    Next i

                Case 2 ' image
                    Dim lowbound As Integer = Me.extractedvalue - Me.readoffset
                    If (datasize - offset) < lowbound Then lowbound = datasize - offset
                    ' Copies whatever part of the remaining image this chunk holds, placing it
                    ' after MediaSample.HEADERSIZE. For example, a 30000-byte frame with 12000
                    ' bytes left in the chunk copies 12000 and continues at readoffset 12000 next
                    ' time.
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
                        ' Line ends after the image are skipped; the next byte stays unread so
                        ' state 0 checks it against the boundary.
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
                        ' The 0xFF byte is left unread, so the image copy starts with it.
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

    Private Function parseuidresponse(ByVal response As String) As Boolean

        ' Takes the text between 'UID=' and the next CR or LF, so 'UID=AB12\r\n' gives 'AB12'.
        ' With no line end yet it returns False and waits for more data.
        Dim keypos As Integer = response.IndexOf("UID=", StringComparison.InvariantCulture)

        If keypos > -1 Then

            Dim crpos As Integer = response.IndexOfAny(New Char() {vbLf, vbCr}, keypos)

            If crpos > -1 Then

                Me.uidvalue = response.Substring(keypos + 4, crpos - keypos - 4)

                Return True

            End If

        End If

        Return False

    End Function

    Private Sub keepalivetimercallback(ByVal state As Object)

        ' Read once so the check and the request use the same value. An unset UID compares equal
        ' to the empty string, so no request goes out before the UID is known.
        Dim uid As String = Me.uidvalue

        If uid = "" Then Return

        Me.executeget(-2, KEEPALIVEPAGE & uid, "", False, Nothing, Nothing, False, "", "")

    End Sub

End Class
