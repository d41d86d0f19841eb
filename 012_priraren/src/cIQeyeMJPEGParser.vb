' Turns the camera's multipart MJPEG stream into video samples using a state machine in readtype
' that persists across chunks. Each part is read in five steps. State 0 matches a fixed
' boundary-and-headers prefix, state 1 reads the Content-Length digits up to CR, state 4 skips
' bytes up to the first 0xFF, state 2 copies exactly that many image bytes into a MediaSample, and
' state 3 skips CR and LF before the next part. A mismatch or a bad length sets parseerrorflag and
' stops processing the current chunk. InjectCustomParams sets the requested page.
Imports belnotec
Imports solrenor

Public Class cIQeyeMJPEGParser
    Inherits cMJPEGParser

    Private Const MAXTEXTLENGTH As Integer = 12

    'sample processing
    Private newsample As MediaSample

    'multipart processing
    Private headerlines() As String
    ''' <summary>
    ''' Expected prefix of each part as ASCII bytes, with headerlines holding its text. Only index 0
    ''' is used, and it ends just before the length digits.
    ''' </summary>
    Private headerbytes()() As Byte
    Private headerindex As Integer
    Private readtype As Integer
    ''' <summary>
    ''' Progress within the current state: header bytes matched, length characters read, or image
    ''' bytes copied.
    ''' </summary>
    Private readoffset As Integer
    Private extractedtext As String
    ''' <summary>
    ''' Image byte count parsed from Content-Length.
    ''' </summary>
    Private extractedvalue As Integer

    Public Sub New(ByVal address As String, _
                   ByVal username As String, _
                   ByVal password As String, _
                   ByVal timeout As Integer, _
                   ByVal usessl As Integer, _
                   ByVal deviceid As Short, _
                   ByVal streamindex As Integer, _
                   ByVal callback As DeviceCertificateCallback, _
                   ByVal timer As dalbemex.MainTimer, _
                   ByVal deviceport As Integer, _
                   ByVal virtualport As Integer)

        MyBase.New(address, username, password, timeout, usessl, False, deviceid, streamindex, callback, timer, deviceport, virtualport)

        'setup the headers
        ReDim headerlines(0)
        ReDim headerbytes(0)

        headerlines(0) = "--ImageSeparator" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: "

        'setup the readbytes
        headerbytes(0) = System.Text.Encoding.ASCII.GetBytes(headerlines(0))
    End Sub

    ''' <summary>
    ''' All-zero arguments select the plain push page. Otherwise only framerate and resolutionwidth
    ''' change the page, while compression and rotation take part only in the all-zero test.
    ''' </summary>
    Public Overrides Sub InjectCustomParams(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)
        'are the defaults overridden
        If resolutionwidth = 0 AndAlso resolutionheight = 0 AndAlso framerate = 0 AndAlso compression = 0 AndAlso rotation = 0 Then
            'execute
            Me.parserfirstpage = "/now.jpg?snap=spush"

            'exit
            Exit Sub
        End If

        'init
        Dim resolutioncode As String = ""
        Dim framecode As String = ""

        'setup vga resolution
        If resolutionwidth > 0 AndAlso resolutionheight > 0 Then
            ' Only the width goes into the page, and the height just has to be above zero. For
            ' example, 640x480 adds "&Ds=640".
            resolutioncode = "Ds=" & Converter.ToString(resolutionwidth)
        End If

        'setup frame
        If framerate > 0 Then
            ' The frame interval in seconds is appended directly after "snap=spush". Framerate 5
            ' gives 1/5 = 0.2, so the page becomes "/now.jpg?snap=spush0.2" before any resolution
            ' code.
            framecode = "snap=spush" & Converter.ToString(Math.Round(1 / framerate, 2))
        Else
            framecode = "snap=spush"
        End If

        'setup page
        Me.parserfirstpage = "/now.jpg?" & framecode

        If resolutioncode <> "" Then
            Me.parserfirstpage &= "&" & resolutioncode
        End If
    End Sub

    Protected Overrides Sub mjpegdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
        'process the data
        If parserstartflag = True Then
            'reset
            parserstartflag = False

            ' A new connection restarts at the part header, dropping any half-read part.
            headerindex = 0
            readoffset = 0
            readtype = 0

            extractedtext = ""
        End If

        Dim dataoffset As Integer
        Dim tempchar As Char
        Dim readamount As Integer

        Do
            Select Case readtype
                Case 0
                    'process the header
                    readamount = headerbytes(headerindex).Length - readoffset
                    ' The header may split across chunks. readoffset keeps how much already
                    ' matched, so the comparison resumes in the next call.
                    If datasize - dataoffset < readamount Then
                        readamount = datasize - dataoffset
                    End If

                    For i As Integer = 0 To readamount - 1
                        'compare
                        If data(dataoffset + i) <> headerbytes(headerindex)(readoffset + i) Then
                            parseerrorflag = True

                            Exit Sub
                        End If
                    Next

                    'increment
                    dataoffset += readamount
                    readoffset += readamount

                    ' Once the whole prefix matches, the parser switches to reading the length
                    ' digits.
                    If readoffset = headerbytes(headerindex).Length AndAlso headerindex = 0 Then
                        'prepare to read to the first end of line
                        readoffset = 0
                        readtype = 1
                    End If

                Case 1
                    readamount = datasize - dataoffset

                    For i As Integer = 0 To readamount - 1
                        'get char
                        tempchar = Chr(data(dataoffset))

                        'increment the writing offset
                        readoffset += 1
                        dataoffset += 1

                        'validate the length of the value
                        If readoffset = 13 AndAlso tempchar <> vbCr Then
                            ' Reached when the 13th character is not CR, so the length text,
                            ' spaces included, can be at most 12 characters.
                            parseerrorflag = True

                            Exit Sub
                        End If

                        'validate the end of line
                        If tempchar = vbCr Then
                            'parse value
                            If CommonShared.ParseValue(extractedtext.Trim, extractedvalue) = False Then
                                ' Reached when the trimmed text is not a number. Trimming allows
                                ' spaces around the digits, and the CR itself was never appended.
                                parseerrorflag = True

                                Exit Sub
                            End If

                            extractedtext = ""

                            ' The length must be from 1 to 20971520 bytes (20 × 1024 × 1024). For
                            ' example, "Content-Length: 4096" gives 4096 and passes.
                            If extractedvalue < 1 OrElse extractedvalue > 20971520 Then
                                parseerrorflag = True

                                Exit Sub
                            End If

                            'build sample
                            newsample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, 1, Me.parserdeviceid, extractedvalue, Me.globaltimer.GetAbsoluteTimeStamp, Me.globaltimer.GetRelativeTimeStamp)

                            'prepare for reading
                            readoffset = 0
                            ' Goes to state 4, not 2, so the LF and blank line after the header
                            ' are skipped until JPEG data begins. The sample was sized and
                            ' timestamped just above, when the header was read, not when the image
                            ' completes.
                            readtype = 4

                            Exit For
                        End If

                        'add
                        extractedtext &= tempchar
                    Next

                Case 2
                    'image processing
                    readamount = extractedvalue - readoffset
                    If datasize - dataoffset < readamount Then
                        readamount = datasize - dataoffset
                    End If

                    ' Image bytes are written after MediaSample.HEADERSIZE, at readoffset within
                    ' the image area, so chunk boundaries do not affect the result.
                    Buffer.BlockCopy(data, dataoffset, newsample.samplebuffer, readoffset + MediaSample.HEADERSIZE, readamount)

                    'increment
                    readoffset += readamount
                    dataoffset += readamount

                    If readoffset = extractedvalue Then
                        'send sample to core
                        Me.firesample(Me.parserdeviceid, Me.parserstreamindex, newsample)

                        'prepare for reset
                        readoffset = 0
                        ' After a full image, the trailing CR/LF bytes must be skipped before the
                        ' next boundary.
                        readtype = 3
                    End If

                Case 3
                    'clean out the spaces
                    readamount = datasize - dataoffset

                    For i As Integer = 0 To readamount - 1
                        ' The first byte that is neither CR (13) nor LF (10) is left unconsumed
                        ' and becomes the first byte compared in state 0.
                        Select Case data(dataoffset)
                            Case 13, 10
                                dataoffset += 1

                                Continue For
                            Case Else
                                'reset
                                headerindex = 0
                                readoffset = 0
                                readtype = 0
                                Exit For

                        End Select
                    Next

                Case 4
                    readamount = datasize - dataoffset

                    For i As Integer = 0 To readamount - 1
                        ' 255 is 0xFF, the first byte of the JPEG start-of-image marker. It is not
                        ' consumed here and becomes image byte 0.
                        If data(dataoffset) = 255 Then
                            'prepare to start reading image
                            readoffset = 0
                            readtype = 2
                            Exit For
                        End If

                        'increment
                        dataoffset += 1
                    Next
            End Select
        Loop While Not dataoffset = datasize

    End Sub

End Class
