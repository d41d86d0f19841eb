''' <summary>
''' Parses a continuous text stream of motion data, split by "--iqeyemd" boundaries, into motion
''' items. Each chunk is appended to a cache, and every complete part before a boundary is scanned
''' for lines starting with "window=". The window, level and threshold values from those lines
''' become items that go out in one list to metadatacallback with context -1. Text after the last
''' boundary stays cached for the next chunk.
''' </summary>
Public Class cIQeyeMotionParserCore

    Inherits cMotionParserCore

    ''' <summary>
    ''' Size cap in characters; a cache longer than this before appending is dropped.
    ''' </summary>
    Private Const MAXLIMIT As Integer = 204800

    Private Const CMDGETMOTIONDATA As String = "/now.motiondata"
    Private Const BOUNDARY As String = "--iqeyemd"

    Private motionstreamcache As String = ""
    Private liners() As Char = {Chr(10), Chr(13)}

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)

        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport)

    End Sub

    Public Overrides Sub SetMotionParameters()

        page1 = CMDGETMOTIONDATA

    End Sub

    Protected Overrides Sub motiondatacallback(ByVal data() As Byte, ByVal datasize As Integer)

        Dim s As String
        Dim currentstartindex, currentnextstartindex As Integer
        Dim endindex, linebreakindex, nextlinebreakindex As Integer
        Dim line As String
        Dim windowname, level, thresholdtext As String
        Dim mil As belnotec.MetaItemList
        Dim windowid As Short
        Dim threshold As Short
        Dim thresholdvalue As Short

        s = System.Text.Encoding.ASCII.GetString(data, 0, datasize)
        ' On a new stream, leftover text from the previous one is discarded.
        If startflag Then
            startflag = False
            motionstreamcache = ""
        End If
        ' A cache that grew past the cap without a boundary is thrown away whole, losing that
        ' partial part.
        If motionstreamcache.Length > MAXLIMIT Then
            motionstreamcache = ""
        End If
        motionstreamcache += s

        mil = New belnotec.MetaItemList

        currentstartindex = 0
        endindex = motionstreamcache.IndexOf(BOUNDARY, currentstartindex)
        While endindex >= 0
            ' The text before the first boundary is handled as a part too, since scanning starts
            ' at index 0.
            s = motionstreamcache.Substring(currentstartindex, endindex - currentstartindex)
            If s.Length <> 0 Then
                nextlinebreakindex = 0
                While True
                    linebreakindex = s.IndexOf("window=", nextlinebreakindex)
                    If linebreakindex < 0 Then Exit While
                    ' A line counts only once a CR or LF follows it; scanning resumes from that
                    ' break.
                    currentnextstartindex = s.IndexOfAny(liners, linebreakindex)
                    If currentnextstartindex < 0 Then Exit While
                    line = s.Substring(linebreakindex, currentnextstartindex - linebreakindex)

                    ' Example: "window=2;level=1;threshold=30" followed by CRLF gives "2", "1" and
                    ' "30", so the item has window 2, level 1 and threshold 30.
                    windowname = separatekey(line, "window")
                    level = separatekey(line, "level")
                    thresholdtext = separatekey(line, "threshold")

                    ' A value that fails to parse stops scanning the rest of this part; items
                    ' already added are kept.
                    If Not belnotec.cCommon.ParseValue(windowname, windowid) Then Exit While
                    If Not belnotec.cCommon.ParseValue(level, threshold) Then Exit While
                    If Not belnotec.cCommon.ParseValue(thresholdtext, thresholdvalue) Then Exit While
                    mil.Add(belnotec.MetaItem.FromDeviceMotionData(windowid, threshold, thresholdvalue))

                    nextlinebreakindex = currentnextstartindex
                End While
            End If
            currentstartindex = endindex + BOUNDARY.Length
            endindex = motionstreamcache.IndexOf(BOUNDARY, currentstartindex)
        End While
        ' Keeps only the text after the last boundary found.
        motionstreamcache = motionstreamcache.Substring(currentstartindex)

        If mil.Count > 0 Then
            metadatacallback.Invoke(-1, deviceid, mil, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Returns the text after the first "key=" up to the next ';' or the end of the line, or "" if
    ''' the key is missing or nothing follows it.
    ''' </summary>
    Private Function separatekey(ByVal s As String, ByVal key As String) As String

        Dim index1, index2 As Integer

        index1 = s.IndexOf(key & "=")
        If index1 = -1 Then Return ""
        index1 += key.Length + 1
        If index1 = s.Length Then Return ""

        index2 = s.IndexOf(";"c, index1)
        If index2 = -1 Then index2 = s.Length

        Return s.Substring(index1, index2 - index1)

    End Function

End Class
