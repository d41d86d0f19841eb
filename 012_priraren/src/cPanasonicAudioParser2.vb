Imports System.Text

''' <summary>
''' Reads a multipart audio stream and turns each accepted part into a G726_24 audio sample. Each
''' part is "--myboundary", CRLF, "Content-length: " and the size, CRLF, "Content-type: " and the
''' type, a blank line, then the payload; only audio/g726 is accepted. The request URL ends in UID=
''' and is completed with an externally supplied UID through a delayed reconnect.
''' </summary>
Public Class cPanasonicAudioParser2
    Inherits cAudioParser

    Private Const MAXUIDLENGTH As Integer = 5120
    Private Const MAXTEXTLENGTH1 As Integer = 24
    Private Const MAXTEXTLENGTH2 As Integer = 12
    Private uidvalue As String
    Private headerlines(1) As String
    Private headerbytes(1)() As Byte
    Private headerindex As Integer
    Private readtype As Integer
    Private readoffset As Integer
    Private audiosample As belnotec.MediaSample
    Private audiosubtype As belnotec.SAMPLEAUDIOSUBTYPE
    Private extractedtext As String
    Private extractedvalue As Integer
    Private externaluid As String
    ''' <summary>
    ''' Created disabled in Attach and armed for one shot by SetUID; uidhandle guards it against
    ''' Detach disposing it.
    ''' </summary>
    Private uidtimer As Threading.Timer
    Private ReadOnly uidhandle As New Threading.AutoResetEvent(True)
    Private isattached As Boolean

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As belnotec.DeviceCertificateCallback, ByVal timer As dalbemex.MainTimer)
        MyBase.New(address, username, password, timeout, usessl, True, deviceid, streamindex, callback, timer)
        ' The UID value is appended at reconnect time in uidtimercallback.
        parserfirstpage = "/cgi-bin/audio?connect=start&protocol=http&mode=in&UID="
        headerlines(0) = "--myboundary" & vbCrLf & "Content-length: "
        headerbytes(0) = System.Text.Encoding.ASCII.GetBytes(headerlines(0))
        headerlines(1) = vbCrLf & "Content-type: "
        headerbytes(1) = System.Text.Encoding.ASCII.GetBytes(headerlines(1))
    End Sub

    Public Overrides Sub Attach()
        MyBase.Attach()
        isattached = True
        ' Due time and period are both -1, so nothing fires until SetUID.
        uidtimer = New Threading.Timer(AddressOf uidtimercallback, Nothing, -1, -1)
    End Sub

    Public Overrides Sub Detach()
        MyBase.Detach()
        isattached = False
        ' isattached is cleared first, then the timer is disposed under uidhandle, so neither
        ' SetUID nor the callback can rearm it afterwards; both check for Nothing.
        uidhandle.WaitOne()
        If (uidtimer IsNot Nothing) Then
            uidtimer.Change(-1, -1)
            uidtimer.Dispose()
            uidtimer = Nothing
        End If
        uidhandle.Set()
    End Sub

    ''' <summary>
    ''' Each call restarts the 2 s delay, so several quick calls lead to one reconnect with the
    ''' latest UID.
    ''' </summary>
    Public Sub SetUID(ByVal uid As String)
        externaluid = uid
        uidhandle.WaitOne()
        If (uidtimer IsNot Nothing) Then uidtimer.Change(2000, -1)
        uidhandle.Set()
    End Sub

    Protected Overrides Sub audiodatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
        If (parserstartflag) Then
            parserstartflag = False
            headerindex = 0
            readtype = 0
            readoffset = 0
            extractedtext = ""
        End If
        Dim i As Integer
        Do
            ' States: 0 matches headerbytes(headerindex); 1 reads the size (headerindex 0) or the
            ' type (headerindex 1) up to CR; 4 skips to the end of the blank line; 2 copies the
            ' payload; 3 skips CR/LF after it. readoffset is reused as the counter in each state
            ' and persists across chunks.
            Select Case (readtype)
                Case 0 ' Read header lines

                    Dim framesize As Integer = headerbytes(headerindex).Length - readoffset

                    If (datasize - i < framesize) Then framesize = datasize - i

                    For j = 0 To framesize - 1
                        If (data(i + j) <> headerbytes(headerindex)(readoffset + j)) Then
                            parseerrorflag = True
                            Exit Sub
                        End If
                    Next

                    i += framesize
                    readoffset += framesize

                    ' Unlike the MJPEG parsers, both header pieces lead to state 1; headerindex
                    ' tells which value is being read.
                    If (readoffset = headerbytes(headerindex).Length) Then
                        readoffset = 0
                        readtype = 1
                    End If

                Case 1 ' Work on extracing text towards A=B pair
                    Dim framesize As Integer = datasize - i
                    Dim maxtextlength As Integer

                    For j = 0 To framesize - 1
                        Dim c As Char = Chr(data(i))
                        readoffset += 1
                        i += 1

                        maxtextlength = If(headerindex = 1, MAXTEXTLENGTH1, MAXTEXTLENGTH2)

                        If (readoffset = maxtextlength + 1 AndAlso c <> vbCr) Then
                            parseerrorflag = True
                            Exit Sub
                        End If

                        If (c = vbCr) Then
                            ' The type's CR is consumed here, and state 4 then waits for two LFs,
                            ' so "audio/g726" CR LF CR LF reaches the payload after the second LF.
                            If (headerindex = 1) Then
                                Dim media As String = extractedtext.Trim()
                                readoffset = 0
                                readtype = 4
                                extractedtext = ""
                                If (media = "audio/g726") Then
                                    audiosubtype = belnotec.SAMPLEAUDIOSUBTYPE.G726_24
                                Else
                                    parseerrorflag = True
                                    Exit Sub
                                End If
                                ' The sample size comes from the Content-length value parsed
                                ' earlier into extractedvalue.
                                audiosample = belnotec.MediaSample.FromParams(belnotec.SAMPLEMEDIATYPE.Audio, audiosubtype, parserdeviceid, extractedvalue, globaltimer.GetAbsoluteTimeStamp(), globaltimer.GetRelativeTimeStamp())
                            Else
                                If (Not belnotec.CommonShared.ParseValue(extractedtext.Trim(), extractedvalue)) Then
                                    parseerrorflag = True
                                    Exit Sub
                                End If

                                extractedtext = ""

                                If (extractedvalue < 1 OrElse extractedvalue > 20 * 1024 * 1024) Then
                                    parseerrorflag = True
                                    Exit Sub
                                End If

                                readoffset = 0
                                readtype = 0
                                headerindex = 1
                                ' Back up so the CR becomes the first byte matched against
                                ' headerbytes(1), which starts with CRLF.
                                i -= 1
                            End If
                            Exit For
                        Else
                            extractedtext &= c
                        End If

                    Next

                Case 2 ' Assemble sample buffer
                    Dim framesize As Integer = extractedvalue - readoffset

                    If (datasize - i < framesize) Then framesize = datasize - i

                    Buffer.BlockCopy(data, i, audiosample.samplebuffer, readoffset + MediaSample.HEADERSIZE, framesize)
                    readoffset += framesize
                    i += framesize

                    ' After the sample is fired, state 3 allows any CR/LF bytes between the
                    ' payload and the next boundary.
                    If (readoffset = extractedvalue) Then
                        firesample(parserdeviceid, parserstreamindex, audiosample)
                        readoffset = 0
                        readtype = 3
                    End If

                Case 3, 4 ' skip empty lines; the header ends at the LF of its blank line
                    Dim framesize As Integer = datasize - i

                    For j = 0 To framesize - 1
                        Select Case (data(i))
                            Case 10, 13
                                i += 1
                                ' In state 4 only LFs are counted; CRs are skipped without
                                ' counting.
                                If (readtype = 4 AndAlso data(i - 1) = 10) Then
                                    readoffset += 1
                                    If (readoffset = 2) Then
                                        readoffset = 0
                                        readtype = 2
                                        Exit For
                                    End If
                                End If
                            Case Else
                                ' Any other byte ends the skipping without being consumed: in
                                ' state 4 it becomes the first payload byte, and in state 3 state
                                ' 0 matches it as the start of "--myboundary".
                                If (readtype = 4) Then
                                    readoffset = 0
                                    readtype = 2
                                Else
                                    readoffset = 0
                                    readtype = 0
                                    headerindex = 0
                                End If
                                Exit For
                        End Select
                    Next
            End Select
        Loop While i <> datasize
        Return
    End Sub

    Private Sub uidtimercallback(ByVal state As Object)
        ' When attached, reconnects with the request page plus the latest UID; otherwise it tries
        ' again in 2 s if the timer still exists.
        If (isattached) Then
            internalreconnect(Nothing, 0, parserfirstpage & externaluid, Nothing)
        Else
            uidhandle.WaitOne()
            If (uidtimer IsNot Nothing) Then uidtimer.Change(2000, -1)
            uidhandle.Set()
        End If
    End Sub

End Class
