' Polls a camera's single digital input and drives its relay with HTTP GETs. Check queues a status
' request, and the reply arrives in inputdatacallback, which strips markup and reports input 1 as
' open or closed through metadatacallback. Activate and Deactivate send the relay command. When
' given a pulse length, they schedule the opposite command through schedulerevert, and per-output
' session counters let a later call cancel an earlier pending revert. sessionhandle serialises the
' public calls and the revert callbacks, so counter checks and commands do not interleave.
Imports System.Text
Imports belnotec
Imports solrenor
Imports System.Threading

Public Class IQeyePullIOParser
    Inherits BasePullIOParser

    'commands
    Private Const CMDCHECKINPUT As String = "/get.oid?1.3.15" 'returns the input status
    Private Const CMDACTIONOUTPUT As String = "/set.oid?OidTR1.3.5.1=" 'closes relay

    'session handler
    Private sessionhandle As AutoResetEvent = New AutoResetEvent(True)

    'session tracking
    Private activatesessions() As Int64 = New Int64(7) {}
    ''' <summary>
    ''' Holds one revert counter per output, indexed output - 1, so outputs must be 1 to 8.
    ''' sessionhandle above starts signalled and serves as a lock: WaitOne takes it and Set releases
    ''' it.
    ''' </summary>
    Private deactivatesessions() As Int64 = New Int64(7) {}

    Public Sub New(ByVal address As String, _
                   ByVal username As String, _
                   ByVal password As String, _
                   ByVal timeout As Integer, _
                   ByVal usessl As Integer, _
                   ByVal deviceid As Short, _
                   ByVal callback As DeviceCertificateCallback, _
                   ByVal pullinterval As Integer)

        MyBase.New(address, username, password, timeout, usessl, deviceid, callback, pullinterval)

    End Sub

    ''' <summary>
    ''' The inputs argument is not used. Every call requests the whole input status with client
    ''' context -2.
    ''' </summary>
    Public Overrides Sub Check(ByVal inputs() As Integer)
        'queue the request
        Me.executeget(-2, CMDCHECKINPUT, "CMDCHECKINPUT", True, Nothing, Nothing, False, "", "")
    End Sub

    ''' <summary>
    ''' A pulse1 of Int32.MaxValue, the default, latches the relay with no revert scheduled.
    ''' </summary>
    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Int32.MaxValue)
        'wait to process
        Me.sessionhandle.WaitOne()

        'output
        Me.activateoutputcore(output, pulse1)

        'increment counter
        Me.activatesessions(output - 1) += 1

        'pulse
        If pulse1 < Int32.MaxValue Then
            ' Example: Activate(1, 500) sets activatesessions(0) to 1 and schedules a revert
            ' stamped 1. If a second Activate(1, 500) arrives before that revert fires, the
            ' counter becomes 2. The first revert then sees 1 ≠ 2 and does nothing, so only the
            ' second one opens the relay.
            Dim state As New BaseOutputState
            state.output = output
            state.sessionid = Me.activatesessions(output - 1)

            'register for processing
            Me.schedulerevert(state, pulse1, AddressOf Me.deactivateoutputcallback)
        End If

        'release
        Me.sessionhandle.Set()

    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Int32.MaxValue)
        'wait to process
        Me.sessionhandle.WaitOne()

        'deactivate output
        Me.deactivateoutputcore(output)

        'increment counter
        Me.deactivatesessions(output - 1) += 1

        'pulse
        If pulse1 < Int32.MaxValue Then
            ' Mirrors Activate: the scheduled callback closes the relay again only if no later
            ' Deactivate on this output has moved deactivatesessions on.
            Dim state As New BaseOutputState
            state.output = output
            state.sessionid = Me.deactivatesessions(output - 1)

            'register for processing
            Me.schedulerevert(state, pulse1, AddressOf Me.activateoutputcallback)
        End If

        'release
        Me.sessionhandle.Set()

    End Sub

    Protected Overrides Sub mapdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub

    Protected Overrides Sub inputdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        Dim response As String = Encoding.ASCII.GetString(data, 0, datasize)

        'extract contents
        response = extractcontents(response)

        'proces inputs
        Dim metaitems As New MetaItemList

        ' OPEN is tested first, and CLOSED does not contain OPEN, so the two never both match.
        ' OPEN maps to state 0 and CLOSED to state 1, both on input 1. A reply with neither word
        ' sends nothing.
        If response.IndexOf("OPEN", StringComparison.OrdinalIgnoreCase) > -1 Then
            Dim item As InputItem = MetaItem.FromInputData(1, 0)
            metaitems.Add(item)
        ElseIf response.IndexOf("CLOSED", StringComparison.OrdinalIgnoreCase) > -1 Then
            Dim item As InputItem = MetaItem.FromInputData(1, 1)
            metaitems.Add(item)
        End If

        'Update if we have data.
        If metaitems.Count > 0 Then
            ' Uses -2, the same client context that Check uses for its request.
            Me.metadatacallback.Invoke(-2, Me.parserdeviceid, metaitems)
        End If
    End Sub

    ''' <summary>
    ''' Removes each &lt;...&gt; span from left to right, so "&lt;b&gt;OPEN&lt;/b&gt;" becomes
    ''' "OPEN". It stops at the first '&lt;' with no '&gt;' after it and leaves that text in place.
    ''' </summary>
    Private Function extractcontents(ByVal source As String) As String
        Dim output As String = source

        Do While True
            'find first
            Dim findex As Integer = output.IndexOf("<"c)
            If findex = -1 Then
                Exit Do
            End If

            'find second
            Dim sindex As Integer = output.IndexOf(">"c, findex)
            If sindex = -1 Then
                Exit Do
            End If

            'reset
            output = output.Remove(findex, sindex - findex + 1)

        Loop

        'return
        Return output
    End Function

    ''' <summary>
    ''' The command holds no output number, so any output value drives the same relay OID. "CLOSED"
    ''' closes the relay here, and deactivateoutputcore sends "OPEN".
    ''' </summary>
    Private Sub activateoutputcore(ByVal output As Integer, Optional ByVal pulse1 As Integer = Int32.MaxValue)
        'execute the request
        Dim cmd As String = CMDACTIONOUTPUT & "CLOSED"

        Me.executeget(-2, cmd, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")

    End Sub

    Private Sub deactivateoutputcore(ByVal output As Integer)
        'execute the request
        Dim cmd As String = CMDACTIONOUTPUT & "OPEN"

        Me.executeget(-2, cmd, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")
    End Sub

    ''' <summary>
    ''' Runs when a scheduled revert fires. The lock is taken before comparing, so Activate cannot
    ''' change the counter between the check and the command.
    ''' </summary>
    Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedout As Boolean)
        Dim aos As BaseOutputState = CType(state, BaseOutputState)
        Dim output As Integer = aos.output

        'single thread
        Me.sessionhandle.WaitOne()

        'CHECK FOR VALIDITY
        If aos.sessionid = Me.activatesessions(output - 1) Then
            'deactivate
            Me.deactivateoutputcore(output)
        End If

        'release
        Me.sessionhandle.Set()

    End Sub

    Private Sub activateoutputcallback(ByVal state As Object, ByVal timedout As Boolean)
        Dim aos As BaseOutputState = CType(state, BaseOutputState)
        Dim output As Integer = aos.output

        'single thread
        Me.sessionhandle.WaitOne()

        'CHECK FOR VALIDITY
        If aos.sessionid = Me.deactivatesessions(output - 1) Then
            'activate
            Me.activateoutputcore(output)
        End If

        'release
        Me.sessionhandle.Set()
    End Sub

End Class
