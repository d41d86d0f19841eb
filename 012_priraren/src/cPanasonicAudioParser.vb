' Receives an audio stream from a camera over HTTP in two steps and turns it into media samples.
' The first page returns a text reply holding a UID. Once the UID is parsed, the connection
' switches to the audio page with that UID, and while attached a timer requests a keep-alive page
' with the same UID every 90 seconds. The audio page is a multipart stream that audiodatacallback
' parses byte by byte with a state machine kept in fields, so a part may be split across any
' number of data chunks. Each complete part is handed to firesample.
Imports System.Net
Imports System.Threading
Imports System.Text
Imports System.Web

Imports HTTPParser

Imports belnotec

Imports solrenor

Public Class cPanasonicAudioParser
    Inherits cAudioParser

    ' constants

    Private Const MAXUIDLENGTH As Integer = 5120
    ''' <summary>
    ''' Caps on header value text before its CR: 24 characters for the content type and 12 for the
    ''' length.
    ''' </summary>
    Private Const MAXTEXTLENGTH1 As Integer = 24
    Private Const MAXTEXTLENGTH2 As Integer = 12
    Private Const KEEPALIVEPAGE As String = "/cgi-bin/keep_alive?mode=audio&protocol=http&UID="
    Private Const KEEPALIVEINTERVAL As Integer = 90000

    ' members

    Private uidresponse As String
    Private uidvalue As String
    ''' <summary>
    ''' Fixed sequences expected before each header value. Index 0 is the boundary plus
    ''' 'Content-Type: ', and index 1 is CRLF plus 'Content-Length: '. headerbytes holds their ASCII
    ''' bytes, which are compared exactly.
    ''' </summary>
    Private headerlines() As String
    Private headerbytes()() As Byte
    ''' <summary>
    ''' Selects which of the two header sequences is being matched, or whose value is being read.
    ''' </summary>
    Private headerindex As Integer
    ''' <summary>
    ''' Parser state: 0 matches header bytes, 1 reads a header value, 4 skips up to a zero byte, 2
    ''' copies audio bytes, and 3 skips CR/LF after the data.
    ''' </summary>
    Private readtype As Integer
    ''' <summary>
    ''' Bytes consumed so far in the current state; the count carries over between chunks.
    ''' </summary>
    Private readoffset As Integer
    Private audiosample As MediaSample
    Private audiosubtype As SAMPLEAUDIOSUBTYPE
    Private extractedtext As String
    ''' <summary>
    ''' Payload byte count for the current part, taken as Content-Length minus one.
    ''' </summary>
    Private extractedvalue As Integer
    Private keepalivetimer As Timer

    ' constructor / destructor

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As DeviceCertificateCallback, ByVal timer As dalbemex.MainTimer)

        MyBase.New(address, username, password, timeout, usessl, True, deviceid, streamindex, callback, timer)
        Me.parserfirstpage = "/cgi-bin/getuid?FILE=2&vcodec=jpeg&Reply=info"
        Me.parsernextpage = "/cgi-bin/audio?connect=start&protocol=http&mode=in&UID="

        Me.uidresponse = ""
        ReDim Me.headerlines(1)
        ReDim Me.headerbytes(1)
        Me.headerlines(0) = "--myboundary" & vbCrLf & "Content-Type: "
        Me.headerbytes(0) = Encoding.ASCII.GetBytes(Me.headerlines(0))
        Me.headerlines(1) = vbCrLf & "Content-Length: "
        Me.headerbytes(1) = Encoding.ASCII.GetBytes(Me.headerlines(1))

    End Sub

    Public Overrides Sub Attach()

        MyBase.Attach()

        ' The first keep-alive goes out after 90 seconds, then every 90 seconds; each Attach
        ' creates a new timer.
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

        ' Only the UID page's headers reset the accumulated UID text, so every new UID request
        ' starts from empty.
        If Me.parserpagestatus <> 0 Then Return

        Me.uidresponse = ""
        Me.uidvalue = ""

    End Sub

    Protected Overrides Sub audiodatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

        Dim offset As Integer

        If Me.parserpagestatus = 0 Then

            ' read uid for next page
            If Me.uidresponse.Length <= MAXUIDLENGTH Then

                ' Chunks are appended until a full UID line appears. Once the text is longer than
                ' MAXUIDLENGTH characters, nothing more is appended and the page is never
                ' switched.
                Me.uidresponse &= Encoding.ASCII.GetString(data, 0, datasize)

                If Me.parseuidresponse(Me.uidresponse) = True Then

                    ' Switches to parsernextpage with the UID appended; the rest of this chunk is
                    ' not parsed as audio.
                    Me.internalreconnect(state, 1, Me.parsernextpage & Me.uidvalue, Nothing)

                    Return

                End If

            End If

            Return

        End If

        ' A fresh stream starts matching the boundary header from its first byte.
        If Me.parserstartflag = True Then

            Me.parserstartflag = False

            Me.headerindex = 0
            Me.readtype = 0
            Me.readoffset = 0
            Me.extractedtext = ""

        End If

        ' parse audio stream
        offset = 0

        Do

            Select Case Me.readtype

                Case 0 ' header
                    ' Compares at most the rest of the current header sequence against what is
                    ' left in the chunk, so a header split across chunks resumes at readoffset on
                    ' the next call. Any mismatched byte sets parseerrorflag and stops parsing.
                    Dim lowbound As Integer = Me.headerbytes(Me.headerindex).Length - Me.readoffset
                    If (datasize - offset) < lowbound Then lowbound = datasize - offset
                    For i As Integer = 0 To lowbound - 1
                        If data(offset + i) <> Me.headerbytes(Me.headerindex)(Me.readoffset + i) Then
                            Me.parseerrorflag = True
                            Return
                        End If
                    Next i
                    offset += lowbound
                    Me.readoffset += lowbound
                    If Me.readoffset = Me.headerbytes(Me.headerindex).Length Then
                        ' Content-Type: audio/g.726-32K\r\n
                        ' Content-Length: 16000\r\n
                        ' object data, no terminator
                        Me.readoffset = 0
                        Me.readtype = 1
                    End If

                Case 1 ' audio type
                    Dim lowbound As Integer = datasize - offset
                    Dim maxlength As Integer
                    If Me.headerindex = 0 Then
                        ' audio/g.726-32K
                        maxlength = MAXTEXTLENGTH1
                    Else
                        ' 12345
                        maxlength = MAXTEXTLENGTH2
                    End If
                    For i As Integer = 0 To lowbound - 1
                        Dim testchar As Char = Chr(data(offset))
                        Me.readoffset += 1
                        offset += 1
                        ' A value may have at most maxlength characters, and the character after
                        ' that must be CR; for the content type, the 25th character must be CR.
                        If Me.readoffset = maxlength + 1 AndAlso testchar <> vbCr Then
                            Me.parseerrorflag = True
                            Return
                        End If
                        If testchar = vbCr Then
                            If Me.headerindex = 0 Then
                                Dim textline As String = Me.extractedtext.Trim()
                                Me.readoffset = 0
                                Me.readtype = 0
                                Me.headerindex = 1
                                ' Steps back onto the CR so it is matched again as the first byte
                                ' of header 1, which starts with CRLF.
                                offset -= 1
                                Me.extractedtext = ""
                                Select Case textline.ToLowerInvariant()
                                    Case "audio/g.711-64k" : Me.audiosubtype = SAMPLEAUDIOSUBTYPE.G711_64
                                    Case "audio/g.726-32k" : Me.audiosubtype = SAMPLEAUDIOSUBTYPE.G726_32
                                    Case Else
                                        Me.parseerrorflag = True
                                        Return
                                End Select
                            Else
                                If CommonShared.ParseValue(Me.extractedtext.Trim(), Me.extractedvalue) = False Then
                                    Me.parseerrorflag = True
                                    Return
                                End If
                                Me.extractedtext = ""
                                ' The payload is taken as one byte shorter than Content-Length, so
                                ' 16000 makes a 15999-byte sample. After the decrement the value
                                ' must be 1 to 20971520 (20 × 1048576), which means a
                                ' Content-Length of 1 is rejected.
                                Me.extractedvalue -= 1
                                If Me.extractedvalue < 1 OrElse Me.extractedvalue > 20971520 Then
                                    Me.parseerrorflag = True
                                    Return
                                End If
                                ' The sample is created with the payload size; state 2 writes the
                                ' audio into its buffer after MediaSample.HEADERSIZE.
                                Me.audiosample = MediaSample.FromParams(SAMPLEMEDIATYPE.Audio, Me.audiosubtype, Me.parserdeviceid, Me.extractedvalue, globaltimer.GetAbsoluteTimeStamp(), globaltimer.GetRelativeTimeStamp())
                                Me.readoffset = 0
                                ' Before any audio is copied, the rest of the length line and all
                                ' bytes up to and including the first zero byte are skipped.
                                Me.readtype = 4
                            End If
                            Exit For
                        Else
                            Me.extractedtext &= testchar
                        End If
                    Next i

                Case 2 ' audio data
                    ' Copies as much of the remaining payload as this chunk holds. For example,
                    ' with a 15999-byte payload and 4000 bytes left in the chunk, it copies 4000
                    ' bytes and waits for the next chunk for the rest.
                    Dim lowbound As Integer = Me.extractedvalue - Me.readoffset
                    If (datasize - offset) < lowbound Then lowbound = datasize - offset
                    Buffer.BlockCopy(data, offset, Me.audiosample.samplebuffer, Me.readoffset + MediaSample.HEADERSIZE, lowbound)
                    Me.readoffset += lowbound
                    offset += lowbound
                    If Me.readoffset = Me.extractedvalue Then
                        ' A sample is fired only when all of its bytes have arrived.
                        Me.firesample(Me.parserdeviceid, Me.parserstreamindex, Me.audiosample)
                        Me.readoffset = 0
                        Me.readtype = 3
                    End If

                Case 3 ' end
                    Dim lowbound As Integer = datasize - offset
                    ' Skips CR and LF after the payload. The first other byte is left unread so
                    ' that state 0 matches it as the start of the next boundary.
                    For i As Integer = 0 To lowbound - 1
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

                Case 4 ' end of audio data, skip after 0
                    Dim lowbound As Integer = datasize - offset
                    Dim testbyte As Byte
                    ' The zero byte itself is consumed, so copying starts with the byte after it.
                    For i As Integer = 0 To lowbound - 1
                        testbyte = data(offset)
                        offset += 1
                        If testbyte = 0 Then
                            Me.readoffset = 0
                            Me.readtype = 2
                            Exit For
                        End If
                    Next i

            End Select

        Loop Until offset = datasize

    End Sub

    Private Function parseuidresponse(ByVal response As String) As Boolean

        ' Finds 'UID=' and takes the text up to the next CR or LF, so 'UID=AB12\r\n' gives 'AB12'.
        ' With no line end yet it returns False, so more data can be appended first.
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

        ' Read once so the empty check and the request use the same value. An unset UID compares
        ' equal to the empty string in VB, so nothing is sent before the UID page has been parsed.
        Dim uid As String = Me.uidvalue

        If uid = "" Then Return

        Me.executeget(-2, KEEPALIVEPAGE & uid, "", False, Nothing, Nothing, False, "", "")

    End Sub

End Class
