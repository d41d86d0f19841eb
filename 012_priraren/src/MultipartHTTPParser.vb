' Splits a multipart HTTP body into parts, each made of header lines followed by a body whose size
' comes from Content-Length. attachdatacallback is a state machine whose progress is kept in
' fields across calls, so headers and bodies may be split over any number of chunks. readtype 0
' collects header text until a blank line, and readtype 1 copies exactly Content-Length bytes and
' passes them to contentdatacallback. Too much header text, a missing or bad length, or a length
' over the limit sets parseerrorflag and stops parsing.
Imports belnotec
Imports System.Text

Public MustInherit Class MultipartHTTPParser
    Inherits HTTPParser
    ''' <summary>
    ''' A part may have at most 1024 header characters and at most 1 MiB of content.
    ''' </summary>
    Private Const HEADERLIMIT As Integer = 1024
    Private Const CONTENTLIMIT As Integer = 1048576
    Private Const HTTPCACHESIZE As Integer = 40960
    Private readtype As Integer
    Private readoffset As Integer
    Private readheaders As New StringBuilder
    Private readcontent() As Byte
    Private readcontentsize As Integer

    Protected MustOverride Sub contentdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback)
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False, deviceid, callback)
    End Sub

    Protected Overrides Sub attachdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
        ' A new connection resets the state so leftovers from an earlier stream are discarded.
        If parserstartflag Then
            readtype = 0
            readoffset = 0
            readheaders.Length = 0
            readcontentsize = 0
            parserstartflag = False
        End If

        Dim tempposition As Integer

        Do
            Select Case readtype
                Case 0
                    Dim code As Byte

                    Do
                        code = data(tempposition)
                        tempposition += 1
                        ' CR bytes are dropped so CRLF headers turn into LF-only text, and a blank
                        ' line then shows up as two LFs in a row.
                        If code = 13 Then
                            ' A CR at the end of the chunk ends this pass, and parsing continues
                            ' with the next chunk.
                            If tempposition = datasize Then Exit Do
                        Else
                            readheaders.Append(Chr(code))
                            readoffset += 1
                            If readoffset > HEADERLIMIT Then
                                parseerrorflag = True
                                Exit Sub
                            End If
                            ' A blank line ends the headers only once more than 10 header
                            ' characters are stored.
                            If readoffset > 10 AndAlso readheaders(readoffset - 2) = vbLf AndAlso readheaders(readoffset - 1) = vbLf Then
                                readcontentsize = extractcontentlength()
                                ' extractcontentlength returns -1 when the header is missing or
                                ' unreadable, so this also catches that case.
                                If readcontentsize < 0 OrElse readcontentsize > CONTENTLIMIT Then
                                    parseerrorflag = True
                                    Exit Sub
                                End If
                                ' A length of 0 gives an empty array, and the part then finishes
                                ' without a callback.
                                ReDim readcontent(0 To readcontentsize - 1)
                                readtype = 1
                                readoffset = 0
                                Exit Do
                            End If
                            If tempposition = datasize Then Exit Do
                        End If
                    Loop
                Case 1
                    Dim tempsize1 As Integer = readcontentsize - readoffset
                    Dim tempsize2 As Integer = datasize - tempposition
                    ' Copies the smaller of what the part still needs and what the chunk still
                    ' holds. A 1000-byte part with 300 bytes already read takes 700 bytes of a
                    ' 1200-byte remainder and leaves 500 bytes for the next part's headers.
                    Dim tempsize3 As Integer = If(tempsize1 > tempsize2, tempsize2, tempsize1)
                    Buffer.BlockCopy(data, tempposition, readcontent, readoffset, tempsize3)
                    readoffset += tempsize3
                    tempposition += tempsize3

                    If readoffset = readcontentsize Then
                        If readcontentsize > 0 Then contentdatacallback(state, readcontent, readcontentsize)
                        ' Returns to header mode so any bytes left in the chunk start the next
                        ' part.
                        readtype = 0
                        readoffset = 0
                        readheaders.Length = 0
                    End If
            End Select
        Loop While tempposition <> datasize
    End Sub

    Protected Overrides Sub executedatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
    End Sub

    Private Function extractcontentlength() As Integer
        Dim headerstr As String = readheaders.ToString
        ' The match is ordinal and case-sensitive, and 15 is the length of "Content-Length:".
        Dim pos1 As Integer = headerstr.IndexOf("Content-Length:", StringComparison.Ordinal)
        If pos1 = -1 Then Return -1
        ' The value runs to the next LF, so "Content-Length: 5120\n" yields "5120".
        Dim pos2 As Integer = headerstr.IndexOf(vbLf, pos1 + 15, StringComparison.Ordinal)
        If pos2 = -1 Then Return -1
        Dim data As String = headerstr.Substring(pos1 + 15, pos2 - pos1 - 15).Trim
        If data = "" Then Return -1
        Dim number As Integer
        If ParseValue(data, number) = False Then Return -1
        Return number
    End Function

End Class
