Imports pelbera
Imports belnotec
Imports solrenor
Imports System.Threading
Imports System.Text

Public Class AxisPushIOParser
    Inherits BasePushIOParser
    Private Const CMDMONITORINPUT As String = "/axis-cgi/io/port.cgi?monitor="
    Private Const CMDACTIONPORT As String = "/axis-cgi/io/port.cgi?action="
    Private Const CMDIOCONFIG As String = "/axis-cgi/param.cgi?action=list&group=IOPort"
    Private Const BOUNDARY As String = "--ioboundary"
    Private parserlist As New List(Of Integer)
    ''' <summary>
    ''' Slot i holds the 1-based device port of logical input i+1, and 0 means the slot has no port;
    ''' parseroutputmap uses the same layout for outputs.
    ''' </summary>
    Private parserinputmap(7) As Integer
    Private parseroutputmap(7) As Integer
    ''' <summary>
    ''' Holds pushed text across callbacks until a boundary marker closes a segment.
    ''' </summary>
    Private inputresponsestring As String = ""
    Private configtimer As Timer

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback)
        MyBase.New(address, username, password, timeout, usessl, deviceid, callback)
    End Sub

    Public Overrides Sub Attach()
        ' The first configuration request goes out after 2 seconds and is repeated every 40
        ' seconds on a thread-pool thread.
        configtimer = New Timer(AddressOf configtimercallback, Nothing, 2000, 40000)
    End Sub

    Public Overrides Sub Detach()
        MyBase.Detach()
        ' Stopping the timer before disposing it keeps new callbacks from being scheduled during
        ' teardown.
        configtimer?.Change(-1, -1)
        configtimer?.Dispose()
        configtimer = Nothing
    End Sub

    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        ' output is 1-based, so any value outside 1 to 8 raises IndexOutOfRangeException.
        Dim linearoutput As Integer = parseroutputmap(output - 1)

        ' A 0 entry means the device has not reported a port for this output, so no command is
        ' sent.
        If linearoutput <> 0 Then
            ' For output 1 mapped to port 3 this gives "…action=3:/", and with pulse1 = 500 it
            ' becomes "3:/500\", which adds the duration and then the opposite edge.
            Dim tempcommand As String = CMDACTIONPORT & Converter.ToString(linearoutput) & ":/"

            ' The default Integer.MaxValue means no pulse part is added.
            If pulse1 < Integer.MaxValue Then tempcommand &= Converter.ToString(pulse1) & "\"

            executeget(-2, tempcommand, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")
        End If
    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        Dim linearoutput As Integer = parseroutputmap(output - 1)

        If linearoutput <> 0 Then
            ' This mirrors Activate with the edges swapped: "3:\" on its own, or "3:\500/" with a
            ' pulse.
            Dim tempcommand As String = CMDACTIONPORT & Converter.ToString(linearoutput) & ":\"

            If pulse1 < Integer.MaxValue Then tempcommand &= Converter.ToString(pulse1) & "/"

            executeget(-2, tempcommand, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")
        End If
    End Sub

    Protected Overrides Function composeiopage() As Boolean
        ' Requests the port configuration before the URL is built from the current input map.
        configtimercallback(Nothing)
        parserfirstpage = CMDMONITORINPUT
        ' first acts both as the comma-separator flag and as the result, which is True only when
        ' at least one port was added.
        Dim first As Boolean

        ' With an input map of {2,4,0,…} this builds "…monitor=2,4" and returns True.
        For i As Integer = 0 To maininputs.Length - 1
            Dim inputport As Integer = parserinputmap(i)
            If inputport > 0 Then
                If first Then
                    parserfirstpage &= ","
                End If
                parserfirstpage &= Converter.ToString(inputport)
                first = True
            End If
        Next

        Return first
    End Function

    Protected Overrides Sub mapdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        ' Splitting on both CR and LF and dropping empty entries turns CRLF-terminated replies
        ' into clean lines.
        Dim lines() As String = ASCIIEncoding.ASCII.GetString(data, 0, datasize).Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If lines.Length = 0 Then Exit Sub
        Dim dictionary As New SortedList(Of String, String)
        Dim i As Integer

        For i = 0 To lines.Length - 1
            If lines(i).StartsWith("root.IOPort.I") Then
                Dim values() As String = lines(i).Split("="c)
                ' Only lines of the form "root.IOPort.I<n>.Direction=<value>" are kept, and a
                ' repeated key keeps its last value.
                If values.Length = 2 AndAlso values(0).EndsWith("Direction") Then dictionary(values(0)) = values(1)
            End If
        Next

        Dim pos As Integer
        Dim inputs(7) As Integer
        Dim outputs(7) As Integer
        Dim index As Integer = 0
        Dim inputcount As Integer
        Dim outputcount As Integer
        Dim direction As String = ""
        Dim changed As Boolean

        ' Indexes are read from 0 upward, and the scan stops at the first missing index. Device
        ' index n becomes port n+1, so I0=input, I1=output, I2=input gives inputs {1,3,0,…} and
        ' outputs {2,0,…}.
        Do While dictionary.TryGetValue("root.IOPort.I" & Converter.ToString(index) & ".Direction", direction)
            If direction = "input" Then
                ' Ports after the eighth of each direction are ignored.
                If inputcount < 8 Then
                    inputs(inputcount) = index + 1
                    inputcount += 1
                End If
            Else
                If direction = "output" Then
                    If outputcount < 8 Then
                        outputs(outputcount) = index + 1
                        outputcount += 1
                    End If
                End If
            End If
            index += 1
        Loop

        ' The whole array is swapped in on the first differing slot. Only an input change sets
        ' changed, because the monitor page depends only on inputs.
        For pos = 0 To 7
            If parserinputmap(pos) <> inputs(pos) Then
                parserinputmap = inputs
                changed = True
                Exit For
            End If
        Next

        For pos = 0 To 7
            If parseroutputmap(pos) <> outputs(pos) Then
                parseroutputmap = outputs
                Exit For
            End If
        Next

        If changed Then
            ' checkhandle keeps updaterunstatus from overlapping UpdateInputs and Detach in the
            ' base class.
            checkhandle.WaitOne()
            updaterunstatus()
            checkhandle.Set()
        End If
    End Sub

    Protected Overrides Sub inputdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        Dim tempstring As String = ASCIIEncoding.ASCII.GetString(data, 0, datasize)

        If parserstartflag Then
            parserstartflag = False
            inputresponsestring = ""
        End If

        ' Buffered text over MAXDATALIMIT is dropped before appending, which bounds memory when no
        ' boundary arrives.
        If inputresponsestring.Length > MAXDATALIMIT Then inputresponsestring = ""

        inputresponsestring &= tempstring

        Dim metalist As New MetaItemList
        Dim lastcutoffpos As Integer
        Dim newcutoffpos As Integer = inputresponsestring.IndexOf(BOUNDARY, 0)
        Dim newmetaitem As InputItem

        Do While newcutoffpos >= 0
            ' The first segment runs from the start of the buffer to the first marker, and each
            ' later one from the end of the previous marker.
            Dim tstr As String = inputresponsestring.Substring(lastcutoffpos, newcutoffpos - lastcutoffpos)

            If tstr.Length <> 0 Then
                Dim lines() As String = tstr.Split(vbLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                Dim i As Integer
                For i = 0 To lines.Length - 1
                    Dim line As String = lines(i).Trim
                    Dim tpos As Integer = line.IndexOf("I:")
                    Dim port As Integer
                    ' Accepts lines such as "3I:/": a positive integer port before "I:" and at
                    ' least one character after it.
                    If tpos >= 1 AndAlso tpos + 2 <> line.Length AndAlso Integer.TryParse(line.Substring(0, tpos), port) AndAlso port >= 1 Then
                        ' Converts the device port back to a logical input. With map {2,4,…}, port
                        ' 4 is at index 1, so it is reported as input 2.
                        Dim inputport As Integer = Array.IndexOf(Of Integer)(parserinputmap, port)

                        If inputport <> -1 Then
                            Dim value As Char = line(tpos + 2)

                            ' The H and L level reports are ignored; "/" reports 1 and "\" reports
                            ' 0.
                            Select Case value
                                Case "H"c
                                Case "L"c
                                Case "/"c
                                    newmetaitem = MetaItem.FromInputData(inputport + 1, 1)
                                    metalist.Add(newmetaitem)
                                Case "\"c
                                    newmetaitem = MetaItem.FromInputData(inputport + 1, 0)
                                    metalist.Add(newmetaitem)
                            End Select
                        End If
                    End If
                Next
            End If

            lastcutoffpos = newcutoffpos + BOUNDARY.Length
            newcutoffpos = inputresponsestring.IndexOf(BOUNDARY, lastcutoffpos)
        Loop

        ' The text after the last marker is kept, because the next chunk completes it.
        inputresponsestring = inputresponsestring.Substring(lastcutoffpos)

        ' The callback fires only when this chunk produced at least one event.
        If metalist.Count > 0 Then metadatacallback.Invoke(-1, parserdeviceid, metalist)
    End Sub

    ''' <summary>
    ''' Runs both from the timer and directly from composeiopage.
    ''' </summary>
    Private Sub configtimercallback(ByVal state As Object)
        executeget(-2, CMDIOCONFIG, "CMDIOCONFIG", True, Nothing, Nothing, False, "", "")
    End Sub

End Class
