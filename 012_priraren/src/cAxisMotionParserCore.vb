' Parses a streamed motion-detection response into motion items. SetMotionParameters stores a
' query path in the inherited page1 field. motiondatacallback overrides a base hook that receives
' raw response chunks. Each chunk is appended to a buffer that is kept across calls. Complete
' sections between boundary markers are searched for level and threshold values, and any items
' found go to metadatacallback in one list.
Imports belnotec
Imports solrenor

Public Class cAxisMotionParserCore
    Inherits cMotionParserCore

    Private Const CMDGETMOTIONDATA As String = "/axis-cgi/motion/motiondata.cgi"

    Private Const BOUNDARY As String = "--axismdb"
    Private Const LINER As String = vbLf

    ''' <summary>
    ''' Cap on buffered characters. A buffer already past this length is discarded before the next
    ''' chunk is appended, so text without boundaries does not build up across calls.
    ''' </summary>
    Private Const MAXLIMIT As Integer = 204800

    ''' <summary>
    ''' Holds text received but not yet closed by a boundary. The tail is kept between calls, so a
    ''' section split over two chunks is parsed once it is complete.
    ''' </summary>
    Private motionresponsestring As String = ""

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Int16, ByVal deviceport As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport)


    End Sub


    Public Overloads Sub SetMotionParameters(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer, ByVal sensitivity As Integer, ByVal history As Integer, ByVal objectsize As Integer)
        ' ImageSource is deviceport minus one, so port 1 is sent as ImageSource=0. All values are
        ' inserted without range checks.
        Me.page1 = CMDGETMOTIONDATA + "?Name=Temp&ImageSource=" + cConvert.ToString(Me.deviceport - 1) +
         "&WindowType=include&Left=" + cConvert.ToString(left) +
         "&Top=" + cConvert.ToString(top) +
         "&Right=" + cConvert.ToString(right) +
         "&Bottom=" + cConvert.ToString(bottom) +
         "&Sensitivity=" + cConvert.ToString(sensitivity) +
         "&History=" + cConvert.ToString(history) +
         "&ObjectSize=" + cConvert.ToString(objectsize)
    End Sub

    Protected Overrides Sub motiondatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim p As Integer
        Dim q As Integer
        Dim r As Int16
        Dim s As MetaItemList
        Dim t As String
        Dim resp As String = System.Text.Encoding.ASCII.GetString(data, 0, datasize)

        ' startflag marks a new stream, so leftover text from an earlier stream is dropped before
        ' the first chunk is appended.
        If (Me.startflag) Then
            Me.startflag = False
            Me.motionresponsestring = ""
        End If
        If (Me.motionresponsestring.Length > MAXLIMIT) Then
            Me.motionresponsestring = ""
        End If
        Me.motionresponsestring = Me.motionresponsestring + resp

        s = New MetaItemList

        ' j starts at 0, so the first section is the text before the first boundary. Each later
        ' section is the text between two boundaries.
        i = Me.motionresponsestring.IndexOf(BOUNDARY, 0)
        While (i >= 0)
            Dim st As String
            Dim s1 As Int16
            Dim piece As String = Me.motionresponsestring.Substring(j, i - j)
            ' Adjacent boundaries give an empty section, which is skipped.
            If (piece.Length = 0) Then
                GoTo goon
            End If

            Dim heading As String = "group=X"
            k = piece.IndexOf(heading)
            If (k >= 0) Then
                l = piece.IndexOf(LINER, k)
                If (l >= 0) Then
                    Dim value As String = piece.Substring(k, l - k)

                    ' Splitting into at most four fields turns a line such as
                    ' group=X;level=12;threshold=50;rest into pieces(1) level=12 and pieces(2)
                    ' threshold=50, with everything after the third semicolon left in pieces(3).
                    ' Lines with fewer than four fields are ignored.
                    Dim pieces() As String = Split(value, ";", 4)
                    If (UBound(pieces) >= 3) Then
                        p = pieces(1).IndexOf("="c)
                        q = pieces(2).IndexOf("="c)
                        If (p >= 0 AndAlso q >= 0) Then
                            If (pieces(1).Substring(0, p) <> "level") Then
                                GoTo goon
                            End If
                            If (pieces(2).Substring(0, q) <> "threshold") Then
                                GoTo goon
                            End If

                            t = pieces(1).Substring(p + 1)
                            st = pieces(2).Substring(q + 1)

                            ' Both values must parse into Int16 through cCommon.ParseValue,
                            ' otherwise the section is skipped. In the example, r becomes 12 and
                            ' s1 becomes 50.
                            If (Not cCommon.ParseValue(t, r)) Then
                                GoTo goon
                            End If
                            If (Not cCommon.ParseValue(st, s1)) Then
                                GoTo goon
                            End If

                            Dim mi As DeviceMotionItem = MetaItem.FromDeviceMotionData(Me.metadataidproperty, r, s1)
                            s.Add(mi)
                        End If
                    End If
                End If
            End If

goon:
            ' Advancing past the boundary makes the next search start after it.
            j = i + BOUNDARY.Length
            i = Me.motionresponsestring.IndexOf(BOUNDARY, j)
        End While

        ' Text after the last boundary is kept, since it may be an incomplete section that the
        ' next chunk completes.
        Me.motionresponsestring = Me.motionresponsestring.Substring(j)

        If (s.Count > 0) Then
            ' Items are reported only when at least one section parsed, and the client context
            ' passed is -1.
            metadatacallback(-1, deviceid, s, Nothing)
        End If

    End Sub

End Class
