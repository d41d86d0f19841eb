''' <summary>
''' Parses a multipart JPEG push stream whose headers carry a motion trigger, using a byte-level
''' state machine that carries over between chunks. readtype picks the step: 0 matches a fixed
''' header fragment byte for byte, 1 reads text up to CR, 4 skips to the first 0xFF byte, 2 skips
''' the image bytes, and 3 skips CR and LF before the next part. The trigger text "none" or "motion
''' 1" becomes a single motion item for window 1 sent to metadatacallback. Any mismatch sets
''' parseerrorflag and returns.
''' </summary>
Public Class cIQeyeMotionParserCore4

    Inherits cMotionParserCore

    Private Const MAXTEXTLENGTH As Integer = 12

    Private Class cBytes

        Public bytes() As Byte

    End Class

    ''' <summary>
    ''' The two fixed header fragments: the first runs up to "Content-Length: ", and the second runs
    ''' from the CRLF after the length up to "trigger=". headerbytes holds their ASCII bytes for
    ''' comparison.
    ''' </summary>
    Private headerlines(1) As String
    Private headerbytes(1) As cBytes
    ''' <summary>
    ''' headerindex says which fragment is being matched or which value the text step is reading.
    ''' </summary>
    Private headerindex As Integer
    Private readtype As Integer
    ''' <summary>
    ''' Bytes consumed so far in the current step; it survives between chunks.
    ''' </summary>
    Private readoffset As Integer
    Private extractedtext As String
    ''' <summary>
    ''' Image length read from Content-Length, used by step 2.
    ''' </summary>
    Private extractedvalue As Integer

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)

        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport)

        headerlines(0) = "--ImageSeparator" & vbCrLf & _
            "Content-Type: image/jpeg" & vbCrLf & _
            "Content-Length: "
        headerbytes(0) = New cBytes
        headerbytes(0).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(0))
        headerlines(1) = vbCrLf & _
            "Pragma: trigger="
        headerbytes(1) = New cBytes
        headerbytes(1).bytes = System.Text.Encoding.ASCII.GetBytes(headerlines(1))

    End Sub

    Public Overrides Sub SetMotionParameters()

        page1 = "/now.jpg?snap=spush1&pragma=motion"

    End Sub

    Protected Overrides Sub motiondatacallback(ByVal data() As Byte, ByVal datasize As Integer)

        Dim i, j As Integer
        Dim length As Integer
        Dim c As String
        Dim mil As belnotec.MetaItemList
        Dim mim As belnotec.DeviceMotionItem

        ' A new stream restarts parsing at the first fragment.
        If startflag Then
            startflag = False
            headerindex = 0
            readtype = 0
            readoffset = 0
            extractedtext = ""
        End If

        i = 0
        Do

            Select Case readtype

                Case 0 'check headers

                    ' Compares only the rest of the fragment that fits in this chunk; the
                    ' remainder is matched on the next call, with readoffset kept.
                    length = headerbytes(headerindex).bytes.Length - readoffset
                    If datasize - i < length Then
                        length = datasize - i
                    End If

                    For j = 0 To length - 1
                        If data(i + j) <> headerbytes(headerindex).bytes(readoffset + j) Then
                            parseerrorflag = True
                            Return
                        End If
                    Next

                    i += length
                    readoffset += length

                    ' Both fragments lead to the text step; headerindex tells it whether the text
                    ' is a length or a trigger.
                    If readoffset = headerbytes(headerindex).bytes.Length Then
                        If headerindex = 0 Then
                            readoffset = 0
                            readtype = 1
                        End If
                        If headerindex = 1 Then
                            readoffset = 0
                            readtype = 1
                        End If
                    End If

                ' Text arrives one byte at a time until CR. Step 1 has no header match of its own
                ' because the fixed fragments end right where the value starts.
                Case 1 'read possible image length string
                    length = datasize - i
                    For j = 0 To length - 1
                        c = Chr(data(i))
                        readoffset += 1
                        i += 1
                        ' At most 12 text bytes may come before CR: the 13th byte read must be the
                        ' CR.
                        If readoffset = 13 AndAlso c <> vbCr Then
                            parseerrorflag = True
                            Return
                        End If

                        If c = vbCr Then

                            If headerindex = 0 Then
                                If Not belnotec.cCommon.ParseValue(extractedtext.Trim, extractedvalue) Then
                                    parseerrorflag = True
                                    Return
                                End If
                                extractedtext = ""
                                ' Accepts lengths from 1 to 20971520 bytes (20 × 1024 × 1024).
                                If extractedvalue < 1 OrElse extractedvalue > 20971520 Then
                                    parseerrorflag = True
                                    Return
                                End If
                                readoffset = 0
                                readtype = 0
                                headerindex = 1
                                ' Steps back so the CR is matched again as the first byte of the
                                ' second fragment, which starts with CRLF.
                                i -= 1
                                Exit For
                            ElseIf headerindex = 1 Then
                                mil = New belnotec.MetaItemList
                                ' "none" gives item (1, 0, 1) and "motion 1" gives (1, 1, 1); the
                                ' text is compared untrimmed, and anything else is an error.
                                If extractedtext = "none" Then
                                    mim = belnotec.MetaItem.FromDeviceMotionData(1, 0, 1)
                                    mil.Add(mim)
                                    metadatacallback.Invoke(-1, deviceid, mil, Nothing)
                                ElseIf extractedtext = "motion 1" Then
                                    mim = belnotec.MetaItem.FromDeviceMotionData(1, 1, 1)
                                    mil.Add(mim)
                                    metadatacallback.Invoke(-1, deviceid, mil, Nothing)
                                Else
                                    parseerrorflag = True
                                    Return
                                End If

                                extractedtext = ""
                                readoffset = 0
                                ' After the trigger, any further header bytes are skipped until
                                ' the first 0xFF byte.
                                readtype = 4

                                Exit For
                            End If

                        Else
                            extractedtext += c
                        End If

                    Next

                Case 2 'read image

                    ' Skips image bytes without reading them, across as many chunks as needed.
                    length = extractedvalue - readoffset
                    If datasize - i < length Then
                        length = datasize - i
                    End If

                    readoffset += length
                    i += length

                    If readoffset = extractedvalue Then
                        readoffset = 0
                        readtype = 3
                    End If

                Case 3 'read empty line

                    length = datasize - i
                    For j = 0 To length - 1
                        ' CR and LF are skipped. The first other byte ends the step without being
                        ' consumed, so step 0 matches it as the start of "--ImageSeparator".
                        Select Case data(i)
                            Case 10
                            Case 13
                            Case Else
                                readoffset = 0
                                readtype = 0
                                headerindex = 0
                                Exit For
                        End Select
                        i += 1
                    Next

                Case 4 'read encoder data

                    length = datasize - i
                    For j = 0 To length - 1
                        Select Case data(i)
                            Case &HFF
                                ' The 0xFF byte is not consumed, so it counts as the first of the
                                ' extractedvalue image bytes in step 2.
                                readoffset = 0
                                readtype = 2
                                Exit For
                            Case Else
                        End Select
                        i += 1
                    Next

            End Select
        Loop While i <> datasize

    End Sub

End Class
