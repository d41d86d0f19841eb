' Splits a byte stream that arrives in chunks through attachdatacallback into parts. Each part is
' a header block ended by a blank line, followed by a body whose length comes from its
' Content-Length header, and each complete non-empty body goes to the subclass through
' contentdatacallback. The fields readtype, readoffset, readheaders and readcontent persist
' between calls, so a header or body may span any number of chunks. The inherited startflag
' triggers a reset, and any failure sets parseerrorflag and abandons the current chunk.
Imports belnotec

Public MustInherit Class cMultipartHTTPParser

    Inherits cHTTPParser

    Protected MustOverride Sub contentdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

    ''' <summary>
    ''' Caps the header block at 1024 stored characters (CRs excluded) and a body at 1048576 bytes;
    ''' exceeding either sets parseerrorflag.
    ''' </summary>
    Private Const HEADERLIMIT As Integer = 1024
    Private Const CONTENTLIMIT As Integer = 1048576

    Private Const HTTPCACHESIZE As Integer = 40960

    ''' <summary>
    ''' 0 while collecting header characters, 1 while copying body bytes; readoffset counts
    ''' characters or bytes within the current phase.
    ''' </summary>
    Private readtype As Integer
    Private readoffset As Integer
    Private readheaders As System.Text.StringBuilder
    Private readcontent() As Byte
    Private readcontentsize As Integer

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer)
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False)
        readheaders = New System.Text.StringBuilder
    End Sub

    Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

        'SEE THE RFC'S

        If Me.startflag Then
            ' Discards any part left over from earlier data so parsing begins in header mode.
            Me.readtype = 0
            Me.readoffset = 0
            Me.readheaders.Length = 0
            Me.readcontentsize = 0
            Me.startflag = False
        End If

        Dim i As Integer
        Dim code As Integer
        ' One chunk can finish a header block, then a body, then start the next part's headers, so
        ' phases alternate until every byte of data is consumed.
        Do

            Select Case Me.readtype

                Case 0 'looking for header

                    Do

                        code = data(i)
                        i += 1 'point to next byte
                        ' Dropping CRs reduces CRLF line endings to LF, so the end of headers
                        ' shows up as two adjacent LFs.
                        If Not code = 13 Then
                            Me.readheaders.Append(Chr(code))
                            Me.readoffset += 1
                            If Me.readoffset > HEADERLIMIT Then
                                Me.parseerrorflag = True
                                Exit Sub
                            ElseIf Me.readoffset > 10 AndAlso Me.readheaders(Me.readoffset - 2) = vbLf AndAlso Me.readheaders(Me.readoffset - 1) = vbLf Then 'got double CRLF
                                Me.readcontentsize = Me.extractcontentlength()
                                If Me.readcontentsize < 0 OrElse Me.readcontentsize > CONTENTLIMIT Then
                                    Me.parseerrorflag = True
                                    Exit Sub
                                End If
                                ' A Content-Length of 0 gives an empty array; the content phase
                                ' then copies nothing and resets without calling
                                ' contentdatacallback.
                                ReDim Me.readcontent(Me.readcontentsize - 1)
                                Me.readtype = 1
                                Me.readoffset = 0
                                Exit Do 'switch to get content
                            End If 'can continue looking for headers
                        End If 'ignore CR's
                        ' Characters collected so far stay in readheaders and the next call
                        ' resumes the header phase.
                        If i = datasize Then Exit Do 'wait for more data

                    Loop

                Case 1 'reading the content

                    Dim bytes2go As Integer = Me.readcontentsize - Me.readoffset 'what we need to get to finish the content
                    Dim bytesleft As Integer = datasize - i 'what we have left
                    ' Example: Content-Length 5 with 3 bytes left in this chunk gives bytes2go 5,
                    ' bytesleft 3, inccount 3; the next call starts in this phase with bytes2go 2
                    ' and completes the body.
                    Dim inccount As Integer = If(bytes2go > bytesleft, bytesleft, bytes2go) 'what we will add

                    Buffer.BlockCopy(data, i, Me.readcontent, Me.readoffset, inccount)
                    Me.readoffset += inccount
                    i += inccount

                    If Me.readoffset = Me.readcontentsize Then
                        If Me.readcontentsize > 0 Then
                            Me.contentdatacallback(Me.readcontent, Me.readcontentsize)
                        End If
                        ' Returns to header mode for the next part, which may begin later in this
                        ' same chunk.
                        Me.readtype = 0
                        Me.readoffset = 0
                        Me.readheaders.Length = 0
                    End If

            End Select

            If i = datasize Then Exit Do

        Loop

    End Sub

    ''' <summary>
    ''' Has no body, so data delivered through this callback is ignored.
    ''' </summary>
    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
    End Sub

    ''' <summary>
    ''' Takes the text after the first case-sensitive "Content-Length:" up to the next LF, trims it
    ''' and parses it with cCommon.ParseValue; returns -1 if the header, its line end or a parsable
    ''' value is missing, and the caller treats -1 as a parse error.
    ''' </summary>
    Private Function extractcontentlength() As Integer

        Dim str As String = Me.readheaders.ToString
        Dim index As Integer = str.IndexOf("Content-Length:", StringComparison.Ordinal)
        If index = -1 Then Return -1
        Dim index2 As Integer = str.IndexOf(vbLf, index + Len("Content-Length:"), StringComparison.Ordinal)
        If index2 = -1 Then Return -1
        Dim substr As String = str.Substring(index + Len("Content-Length:"), index2 - index - Len("Content-Length:")).Trim
        Dim value As Integer
        If substr = "" OrElse Not cCommon.ParseValue(substr, value) Then
            Return -1
        Else
            Return value
        End If

    End Function

End Class
