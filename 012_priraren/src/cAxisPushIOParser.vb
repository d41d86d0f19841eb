Imports System.Text

Imports solrenor
Imports belnotec

Public Class cAxisPushIOParser
    Inherits cPushIOParser

    ''' <summary>
    ''' Query paths appended to the device address: composeiopage builds the monitor request from
    ''' the first, and Activate and Deactivate build output commands from the second.
    ''' </summary>
    Private Const CMDMONITORINPUT As String = "/axis-cgi/io/port.cgi?monitor="
    Private Const CMDACTIONOUTPUT As String = "/axis-cgi/io/output.cgi?action="

    ''' <summary>
    ''' Marker that separates frames in the pushed input stream, so the text before each marker is
    ''' parsed as one frame.
    ''' </summary>
    Private Const BOUNDARY As String = "--ioboundary"
    Private Const LINER As String = vbLf

    ''' <summary>
    ''' Buffer cap in characters, checked before each chunk is appended, so the buffer can exceed it
    ''' by one chunk before it is reset.
    ''' </summary>
    Private Const MAXLIMIT As Integer = 20480

    Private inputresponsestring As String = ""

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Int16)
        MyBase.New(address, username, password, timeout, usessl, deviceid)

    End Sub

    ''' <summary>
    ''' Sends "/" after the output number; with a pulse it adds the pulse and then "\", so output 2
    ''' with pulse 500 yields "...action=2:/500\". Leaving pulse1 at its default of MaxValue skips
    ''' that part.
    ''' </summary>
    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        Dim cmd As String
        cmd = CMDACTIONOUTPUT + cConvert.ToString(output) + ":/"
        If (pulse1 < Integer.MaxValue) Then
            cmd = cmd + cConvert.ToString(pulse1) + "\"
        End If

        Me.executeget(-2, cmd, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    ''' <summary>
    ''' Works like Activate with the state characters swapped, so output 2 with pulse 500 yields
    ''' "...action=2:\500/".
    ''' </summary>
    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        Dim cmd As String
        cmd = CMDACTIONOUTPUT + cConvert.ToString(output) + ":\"
        If (pulse1 < Integer.MaxValue) Then
            cmd = cmd + cConvert.ToString(pulse1) + "/"
        End If

        Me.executeget(-2, cmd, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    ''' <summary>
    ''' Rebuilds page1 from maininputs, so {3, 0, 1} gives "...monitor=3,1", and with no positive
    ''' entries it stays "...monitor=".
    ''' </summary>
    Protected Overrides Sub composeiopage()
        Me.page1 = CMDMONITORINPUT
        Dim i As Integer
        Dim first As Boolean

        ' Only positive entries of maininputs are listed, comma-separated after "monitor=".
        For i = 0 To UBound(Me.maininputs)
            If (Me.maininputs(i) > 0) Then
                ' first starts False and turns True after the first listed input, so commas go
                ' only between entries.
                If (first) Then
                    Me.page1 = Me.page1 + ","
                End If
                Me.page1 = Me.page1 + cConvert.ToString(Me.maininputs(i))
                first = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Buffers each pushed chunk as ASCII, parses every frame that ends in a marker, and passes the
    ''' input states found in that chunk on as one list.
    ''' </summary>
    Protected Overrides Function inputdatacallback(ByVal clientcontext As Int16, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean
        Dim resp As String = System.Text.Encoding.ASCII.GetString(data, 0, datasize)
        Dim i As Integer
        Dim j As Integer
        Dim io As Char
        Dim state As Char

        ' When startflag is set, the buffer is cleared and the flag is reset, so text from before
        ' that point is not parsed.
        If (Me.startflag) Then
            Me.startflag = False
            Me.inputresponsestring = ""
        End If
        ' Same overflow rule as the motion parser, with a cap of 20480 characters.
        If (Me.inputresponsestring.Length > MAXLIMIT) Then
            Me.inputresponsestring = ""
        End If
        Me.inputresponsestring = Me.inputresponsestring + resp

        Dim metaList As MetaItemList = New MetaItemList

        ' j starts at 0, so the first piece is everything before the first marker.
        i = Me.inputresponsestring.IndexOf(BOUNDARY, 0)
        While (i >= 0)
            Dim piece As String = Me.inputresponsestring.Substring(j, i - j)
            ' Two adjacent markers, or a marker at the very start, give an empty piece that is
            ' skipped.
            If (piece.Length = 0) Then
                GoTo goon
            End If

            ' Splitting on line feed alone leaves any carriage returns, and Trim removes them.
            Dim lines() As String = piece.Split(New Char() {LINER(0)}, StringSplitOptions.RemoveEmptyEntries)

            Dim k As Integer
            Dim line As String
            For k = 0 To UBound(lines)
                line = lines(k).Trim()
                ' A line needs a digit, "I:", and a state character. For example, "1I:/" gives
                ' input 1, state 1, and "1I:\" gives state 0.
                If (line.Length < 4) Then
                    Continue For
                End If

                ' The input number is a single character, so a line such as "10I:/" fails this
                ' check and is skipped.
                If (line.Substring(1, 2) <> "I:") Then
                    Continue For
                End If

                io = line(0)

                If (Not Char.IsDigit(io)) Then
                    Continue For
                End If

                state = line(3)

                Select Case (state)
                    Case "/"c
                        Dim input As InputItem = MetaItem.FromInputData(cConvert.ToInteger(io), 1)
                        metaList.Add(input)
                    Case "\"c
                        Dim input As InputItem = MetaItem.FromInputData(cConvert.ToInteger(io), 0)
                        metaList.Add(input)

                    ' H and L are matched but produce no item, so only the "/" and "\" transitions
                    ' are reported.
                    Case "H"c

                    Case "L"c

                End Select
            Next

goon:
            ' Moves past the marker so the next piece starts after it, and after the loop j marks
            ' the end of the last complete frame.
            j = i + BOUNDARY.Length
            i = Me.inputresponsestring.IndexOf(BOUNDARY, j)
        End While

        ' Keeps the unfinished frame for the next chunk.
        Me.inputresponsestring = Me.inputresponsestring.Substring(j)

        If (metaList.Count > 0) Then
            ' Events are reported with context -1, not the clientcontext passed in.
            metadatacallback(-1, Me.deviceid, metaList, Nothing)
        End If

        ' Returns False on every call, whether or not events were found.
        Return False
    End Function

End Class
