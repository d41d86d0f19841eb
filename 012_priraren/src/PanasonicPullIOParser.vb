' Drives a device's digital inputs and outputs over HTTP GET requests in pull mode. Check requests
' all terminal states at once, and inputdatacallback turns the text reply into input items for
' metadatacallback. Activate and Deactivate send the output command and, for a finite pulse,
' schedule the opposite command. Per-output session counters, updated while sessionhandle is held,
' let a scheduled revert run only if no newer call on the same output came after it.
Imports System.Threading
Imports System.Text
Imports System.Web

Imports HTTPParser

Imports belnotec

Imports solrenor

Public Class PanasonicPullIOParser
    Inherits BasePullIOParser

    Private Const CMDCHECKINPUT As String = "/cgi-bin/get_io?command=all"
    Private Const CMDACTIONOUTPUT As String = "/cgi-bin/pioctrl?almtrm="

    ''' <summary>
    ''' Starts signalled and is used as a lock. Every Activate, Deactivate and revert callback waits
    ''' on it and sets it when done, so counter updates and output commands run one at a time.
    ''' </summary>
    Private sessionhandle As AutoResetEvent
    ''' <summary>
    ''' One counter per output 1 to 8 (index output - 1), bumped by each Activate; a pending
    ''' deactivate revert holds the value it had when it was scheduled.
    ''' </summary>
    Private activatesessions() As Long
    Private deactivatesessions() As Long

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal pullinterval As Integer)

        MyBase.New(address, username, password, timeout, usessl, deviceid, callback, pullinterval)

        Me.sessionhandle = New AutoResetEvent(True)
        ReDim Me.activatesessions(7)
        ReDim Me.deactivatesessions(7)

    End Sub

    Public Overrides Sub Check(ByVal inputs() As Integer)

        ' An empty request sends nothing; otherwise one GET fetches all terminals no matter which
        ' inputs were asked for.
        If inputs.Length = 0 Then Return

        Me.executeget(-2, CMDCHECKINPUT, "CMDCHECKINPUT", True, Nothing, Nothing, False, "", "")

    End Sub

    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Me.sessionhandle.WaitOne()

        Me.activateoutputcore(output, pulse1)

        ' output must be 1 to 8, or this array index throws.
        Me.activatesessions(output - 1) += 1

        ' Integer.MaxValue means no pulse, so no revert is scheduled. Example: two Activate(2,
        ' 500) calls within 500 ms leave the counter at 2, so the first revert holds 1, finds 2
        ' and skips; only the second revert deactivates output 2.
        If pulse1 < Integer.MaxValue Then

            Dim bstate As New BaseOutputState()
            bstate.output = output
            bstate.sessionid = Me.activatesessions(output - 1)

            Me.schedulerevert(bstate, pulse1, AddressOf Me.deactivateoutputcallback)

        End If

        Me.sessionhandle.Set()

    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Me.sessionhandle.WaitOne()

        Me.deactivateoutputcore(output)

        ' Mirrors Activate with its own counter, so a pulsed deactivate is reverted only if no
        ' later Deactivate of that output came first.
        Me.deactivatesessions(output - 1) += 1

        If pulse1 < Integer.MaxValue Then

            Dim bstate As New BaseOutputState()
            bstate.output = output
            bstate.sessionid = Me.deactivatesessions(output - 1)

            Me.schedulerevert(bstate, pulse1, AddressOf Me.activateoutputcallback)

        End If

        Me.sessionhandle.Set()

    End Sub

    Protected Overrides Sub mapdatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub

    Protected Overrides Sub inputdatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

        ' Each line is expected as 'terminal N: high|low'. For example, 'Terminal 3: Low' yields
        ' input 3 with value 1, since high maps to 0 and low maps to 1.
        Dim response As String = Encoding.ASCII.GetString(data, 0, datasize)
        Dim responselines() As String = response.Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)

        Dim linefields() As String
        Dim number As Integer
        Dim value As Integer
        Dim newinput As InputItem
        Dim inputmetadata As MetaItemList

        If responselines.Length = 0 Then Return

        inputmetadata = New belnotec.MetaItemList()

        For i As Integer = 0 To responselines.Length - 1

            linefields = responselines(i).Split(":"c)
            ' Lines without exactly one colon are skipped.
            If UBound(linefields) <> 1 Then Continue For

            linefields(0) = linefields(0).Trim()
            If linefields(0).StartsWith("terminal ", StringComparison.OrdinalIgnoreCase) = False Then Continue For
            ' Drops the 9-character 'terminal ' prefix, leaving the number text.
            linefields(0) = linefields(0).Substring(9)
            If CommonShared.ParseValue(linefields(0), number) = False Then Continue For
            ' Terminal numbers above 8 are ignored.
            If number > 8 Then Continue For

            linefields(1) = linefields(1).Trim()
            Select Case linefields(1).ToLowerInvariant()
                Case "high" : value = 0
                Case "low" : value = 1
                Case Else : Continue For
            End Select

            newinput = MetaItem.FromInputData(number, value)
            inputmetadata.Add(newinput)
        Next i

        ' Nothing is reported when no line matched.
        If inputmetadata.Count > 0 Then Me.metadatacallback(-2, Me.parserdeviceid, inputmetadata)

    End Sub

    Private Sub activateoutputcore(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim command As String = CMDACTIONOUTPUT & "nc"

        ' Output 1 is sent without a terminal number; output 3, for example, gives
        ' '/cgi-bin/pioctrl?almtrm=nc&almtrmno=3'. Deactivate sends 'no' in place of 'nc'.
        If output > 1 Then command &= "&almtrmno=" & Converter.ToString(output)

        Me.executeget(-2, command, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")

    End Sub

    Private Sub deactivateoutputcore(ByVal output As Integer)

        Dim command As String = CMDACTIONOUTPUT & "no"

        If output > 1 Then command &= "&almtrmno=" & Converter.ToString(output)

        Me.executeget(-2, command, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")

    End Sub

    Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedout As Boolean)

        Dim bstate As BaseOutputState = CType(state, BaseOutputState)
        Dim o As Integer = bstate.output

        Me.sessionhandle.WaitOne()

        ' Runs only if no Activate of this output happened after the one that scheduled this
        ' revert; otherwise the newer call keeps the output as it set it.
        If bstate.sessionid = Me.activatesessions(o - 1) Then
            Me.deactivateoutputcore(o)
        End If

        Me.sessionhandle.Set()

    End Sub

    Private Sub activateoutputcallback(ByVal state As Object, ByVal timedout As Boolean)

        Dim bstate As BaseOutputState = CType(state, BaseOutputState)
        Dim o As Integer = bstate.output

        Me.sessionhandle.WaitOne()

        ' The same check, made against the deactivate counter.
        If bstate.sessionid = Me.deactivatesessions(o - 1) Then
            Me.activateoutputcore(o)
        End If

        Me.sessionhandle.Set()

    End Sub

End Class
