Imports System.Threading
Imports System.Media
Imports solrenor.Converter
Imports belnotec.CommonShared
Imports System.Text

''' <summary>
''' Parses a raw stream of JPEG frames and passes each one to firesample as a video sample. Each
''' frame is "--ateasboundary", CRLF, "Content-Length:", a decimal size and CRLF, then exactly that
''' many bytes, with the next boundary directly after.
''' </summary>
Public Class cATEASMJPEGParser
    Inherits cMJPEGParser

    ''' <summary>
    ''' Maximum characters of the size field before its CR, counting any leading space that Trim
    ''' later removes.
    ''' </summary>
    Private Const MAXTEXTLENGTH As Integer = 12
    Private newsample As belnotec.MediaSample
    Private headerlines(1) As String
    ''' <summary>
    ''' Byte forms of the two fixed header pieces matched in state 0: index 0 is the boundary plus
    ''' "Content-Length:", and index 1 is the CRLF after the size.
    ''' </summary>
    Private headerbytes(1)() As Byte
    Private headerindex As Integer
    ''' <summary>
    ''' State machine: 0 matches headerbytes(headerindex), 1 collects the size text and 2 copies
    ''' frame bytes. readoffset is the position inside the current piece and is kept across calls,
    ''' so any piece may be split between chunks.
    ''' </summary>
    Private readtype As Integer
    Private readoffset As Integer
    Private extractedtext As String
    Private extractedvalue As Integer

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As belnotec.DeviceCertificateCallback, ByVal timer As dalbemex.MainTimer, ByVal deviceport As Integer, ByVal virtualport As Integer)
        MyBase.New(address, username, password, timeout, usessl, False, deviceid, streamindex, callback, timer, deviceport, virtualport)
        headerlines(0) = "--ateasboundary" & vbCrLf & "Content-Length:"
        headerbytes(0) = System.Text.Encoding.ASCII.GetBytes(headerlines(0))
        headerlines(1) = vbCrLf 'Last header line
        headerbytes(1) = System.Text.Encoding.ASCII.GetBytes(headerlines(1))
    End Sub

    Public Overrides Sub InjectCustomParams(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)

        ' Get parameters string

        Dim vfpsstring As String = ""
        Dim compressionstring As String = ""

        If (parserdeviceport = 1) Then
            If (parservirtualport > 0) Then
            End If
        End If

        If (framerate > 0) Then vfpsstring = "fps=" & solrenor.Converter.ToString(framerate)
        ' Quality is inverted from compression: compression 30 gives quality=71, compression 1
        ' gives 100.
        If (compression > 0) Then compressionstring = "quality=" & solrenor.Converter.ToString(100 - compression + 1)

        ' Build connection string

        parserfirstpage = "/ateasstream?hash="
        ' The password goes in the hash parameter as Base64 of its UTF-8 bytes; an empty password
        ' leaves hash= empty. Example: framerate 10, compression 20 and no password give
        ' "/ateasstream?hash=&fps=10&quality=81".
        If (parserpassword <> "") Then parserfirstpage &= Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(parserpassword))
        If (vfpsstring <> "") Then parserfirstpage &= "&" & vfpsstring
        If (compressionstring <> "") Then parserfirstpage &= "&" & compressionstring

    End Sub

    Protected Overrides Sub mjpegdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
        ' parserstartflag marks a new connection, so any partial header or frame left from the
        ' previous one is dropped.
        If (parserstartflag) Then
            parserstartflag = False
            headerindex = 0
            readtype = 0
            readoffset = 0
            extractedtext = ""
        End If

        Dim i As Integer

        Do
            Select Case (readtype)
                Case 0 ' Read header lines
                    ' Compares only as many bytes as remain in both the header piece and the
                    ' chunk; any mismatch sets parseerrorflag and stops parsing.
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

                    If (readoffset = headerbytes(headerindex).Length) Then
                        If (headerindex = 0) Then
                            readoffset = 0
                            readtype = 1
                        End If
                        If (headerindex = 1) Then
                            readoffset = 0
                            readtype = 2
                        End If
                    End If

                Case 1 ' Work on extracing text towards A=B pair

                    Dim framesize As Integer = datasize - i

                    For j = 0 To framesize - 1
                        Dim c As Char = Chr(data(i))
                        readoffset += 1
                        i += 1

                        ' readoffset counts the CR too, so a 13th character that is not CR means
                        ' the size text is longer than 12 characters.
                        If (readoffset = MAXTEXTLENGTH + 1 AndAlso c <> vbCr) Then
                            parseerrorflag = True
                            Exit Sub
                        End If

                        If (c = vbCr) Then
                            If (Not ParseValue(extractedtext.Trim(), extractedvalue)) Then
                                parseerrorflag = True
                                Exit Sub
                            End If

                            extractedtext = ""

                            ' Sizes outside 1 to 20971520 bytes (20 MiB) are rejected before a
                            ' sample buffer of that size is allocated.
                            If (extractedvalue < 1 OrElse extractedvalue > 20 * 1024 * 1024) Then
                                parseerrorflag = True
                                Exit Sub
                            End If

                            newsample = belnotec.MediaSample.FromParams(belnotec.SAMPLEMEDIATYPE.Video, 1, parserdeviceid, extractedvalue, globaltimer.GetAbsoluteTimeStamp(), globaltimer.GetRelativeTimeStamp())
                            readoffset = 0
                            readtype = 0
                            headerindex = 1

                            ' Step back over the CR so state 0 matches it as the first byte of
                            ' headerbytes(1). If the CR ended the chunk, i drops below datasize
                            ' and the loop runs once more for it.
                            i -= 1
                            Exit For
                        Else
                            extractedtext &= c
                        End If

                    Next

                Case 2 'Read in JPEG data and store it into temporary buffer

                    Dim framesize As Integer = extractedvalue - readoffset

                    If (datasize - i < framesize) Then framesize = datasize - i

                    ' Frame bytes are placed after MediaSample.HEADERSIZE in the sample buffer; a
                    ' frame split across chunks continues at readoffset.
                    System.Buffer.BlockCopy(data, i, newsample.samplebuffer, readoffset + MediaSample.HEADERSIZE, framesize)
                    readoffset += framesize
                    i += framesize

                    If (readoffset = extractedvalue) Then
                        ' After a full frame the parser expects the next boundary straight away,
                        ' with no CRLF in between.
                        firesample(parserdeviceid, parserstreamindex, newsample)
                        readoffset = 0
                        readtype = 0
                        headerindex = 0
                    End If
            End Select
        Loop While i <> datasize
    End Sub
End Class
