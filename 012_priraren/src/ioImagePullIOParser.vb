' Polls a device's dry-contact inputs and switches its relays by sending HTTP GET commands built
' from fixed execute.cgi paths. Check stores per-context state and reads the inputs one at a time:
' each response arrives in inputdatacallback, becomes an input item, and triggers the next read.
' After the last read, the collected items go to metadatacallback. Activate and Deactivate send a
' relay command and, for a finite pulse length, schedule the opposite command on a thread-pool
' timer. Two AutoResetEvents, both created signalled, act as locks: one for the state dictionary
' and id counter, one for the per-output session counters.
Imports belnotec
Imports System.Threading
Imports System.Collections.Generic
Imports solrenor
Imports System.Text

Public Class ioImagePullIOParser
    Inherits BasePullIOParser
    '/execute.cgi?opname=get_dry_contact_status&pin_id=0
    Const CMDCHECKINPUT As String = "/execute.cgi?opname=get_dry_contact_status&pin_id="
    '/execute.cgi?opname=set_relay_status&pin_id=0&relay_status=TTRelayState_On
    Const CMDACTIONOUTPUTBASE As String = "/execute.cgi?opname=set_relay_status&pin_id="
    Const CMDACTIONOUTPUTEND1 As String = "&relay_status=TTRelayState_On"
    Const CMDACTIONOUTPUTEND2 As String = "&relay_status=TTRelayState_Off"

    ''' <summary>
    ''' Progress of one Check run for a client context; inputindex starts at -1 because
    ''' checknextinputnumber increments it before each read.
    ''' </summary>
    Private Class IOState
        Public id As Long
        Public context As Short
        Public inputcount As Integer
        Public inputindex As Integer
        Public inputs() As Integer
        Public itemlist As New MetaItemList
    End Class

    ''' <summary>
    ''' Ties a pulse's output state and follow-up callback to the thread-pool registration that must
    ''' be unregistered when the timer fires.
    ''' </summary>
    Private Class PulseWait
        Public os As BaseOutputState
        Public callback As WaitOrTimerCallback
        Public waitevent As New ManualResetEvent(False)
        Public registration As RegisteredWaitHandle
    End Class

    Private states As New Dictionary(Of Short, IOState)
    Private statehandle As New AutoResetEvent(True)
    Private stateid As Long
    Private sessionhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Per-output counters indexed by output minus one, so outputs 1 to 8 fit; a pulse callback
    ''' acts only if its captured count is still current.
    ''' </summary>
    Private activatesessions(7) As Long
    Private deactivatesessions(7) As Long

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal pullinterval As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, callback, pullinterval)
    End Sub

    Public Overrides Sub Check(ByVal clientcontext As Short, ByVal inputs() As Integer)
        Dim state As New IOState
        state.context = clientcontext
        state.inputcount = 0
        state.inputindex = -1
        ' Keeps only positive input numbers, packed to the front; for example {2, 0, 5} becomes
        ' inputs {2, 5} with inputcount 2. With none positive the array ends up empty and no read
        ' is issued.
        ReDim state.inputs(inputs.Length - 1)
        For i As Integer = 0 To inputs.Length - 1
            If inputs(i) > 0 Then
                state.inputs(state.inputcount) = inputs(i)
                state.inputcount += 1
            End If
        Next
        ReDim Preserve state.inputs(state.inputcount - 1)

        statehandle.WaitOne()
        stateid += 1
        state.id = stateid
        ' A new Check for the same context replaces the old state with a new id, so late responses
        ' to the old run fail the id test in inputdatacallback.
        If states.ContainsKey(clientcontext) = True Then
            states(clientcontext) = state
        Else
            states.Add(clientcontext, state)
        End If
        statehandle.Set()

        checknextinputnumber(clientcontext)

    End Sub

    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        sessionhandle.WaitOne()
        activateoutputcore(output, pulse1)

        ' Example: Activate(3, 500) sets the count to 1, and Activate(3, 1000) 200 ms later sets
        ' it to 2. The 500 ms timer sees 1, not 2, and leaves the relay on; the later timer turns
        ' it off.
        activatesessions(output - 1) += 1
        If pulse1 < Integer.MaxValue Then
            Dim os As BaseOutputState = New BaseOutputState()
            os.output = output
            os.sessionid = activatesessions(output - 1)
            registerpulse(os, New WaitOrTimerCallback(AddressOf deactivateoutputcallback), pulse1)

        End If

        sessionhandle.Set()
    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        sessionhandle.WaitOne()
        deactivateoutputcore(output)

        deactivatesessions(output - 1) += 1
        If pulse1 < Integer.MaxValue Then
            Dim os As BaseOutputState = New BaseOutputState()
            os.output = output
            os.sessionid = deactivatesessions(output - 1)
            registerpulse(os, New WaitOrTimerCallback(AddressOf activateoutputcallback), pulse1)

        End If
        sessionhandle.Set()
    End Sub

    ''' <summary>
    ''' Returns True only for the response to the final input of the current run, after the state is
    ''' removed; intermediate and stale responses return False.
    ''' </summary>
    Protected Overrides Function inputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean

        Dim response As String = System.Text.Encoding.ASCII.GetString(data, 0, datasize)

        statehandle.WaitOne()
        If states.ContainsKey(clientcontext) = False Then
            statehandle.Set()
            Return False
        End If

        Dim state As IOState = states(clientcontext)

        ' userdata carries the state id passed to executeget, so a response belonging to a
        ' replaced run is ignored.
        If state.id <> CLng(userdata) Then
            statehandle.Set()
            Return False
        End If

        Dim input As Integer
        If state.inputindex < state.inputcount Then
            input = state.inputs(state.inputindex)
        End If

        If input > 0 Then
            ' Open is recorded as value 0 and Close as value 1; a response containing neither adds
            ' no item but still advances to the next input.
            If response.IndexOf("TTDryContactState_Open", StringComparison.OrdinalIgnoreCase) > -1 Then
                Dim item As InputItem = MetaItem.FromInputData(input, 0)
                state.itemlist.Add(item)
            ElseIf response.IndexOf("TTDryContactState_Close", StringComparison.OrdinalIgnoreCase) > -1 Then
                Dim item As InputItem = MetaItem.FromInputData(input, 1)
                state.itemlist.Add(item)
            End If
        End If

        If state.inputindex + 1 < state.inputcount Then
            ' The lock is released first because checknextinputnumber waits on the same
            ' AutoResetEvent, which would otherwise never be signalled.
            statehandle.Set()
            checknextinputnumber(clientcontext)
            Return False
        End If

        If state.itemlist.Count > 0 Then
            metadatacallback(clientcontext, parserdeviceid, state.itemlist)
        End If

        states.Remove(clientcontext)
        statehandle.Set()

        Return True
    End Function

    Private Sub checknextinputnumber(ByVal clientcontext As Short)
        Dim input As Integer

        statehandle.WaitOne()
        If states.ContainsKey(clientcontext) = False Then
            statehandle.Set()
            Return
        End If

        Dim state As IOState = states(clientcontext)

        state.inputindex += 1
        If state.inputindex < state.inputcount Then
            input = state.inputs(state.inputindex)
        End If
        statehandle.Set()

        ' State is read under the lock, but the request is sent after releasing it, so the
        ' response callback can take the lock.
        If input > 0 Then
            Dim command As String = CMDCHECKINPUT & Converter.ToString(input)
            executeget(clientcontext, command, "CMDCHECKINPUT", True, state.id, Nothing, False, "", "")
        End If
    End Sub

    Private Sub activateoutputcore(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        ' For output 3 this builds set_relay_status with pin_id 3 and relay_status
        ' TTRelayState_On.
        Dim command As String = CMDACTIONOUTPUTBASE
        command = command & Converter.ToString(output)
        command = command & CMDACTIONOUTPUTEND1

        executeget(CShort(-2), command, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")

    End Sub

    Private Sub deactivateoutputcore(ByVal output As Integer)
        Dim command As String = CMDACTIONOUTPUTBASE
        command = command & Converter.ToString(output)
        command = command & CMDACTIONOUTPUTEND2

        executeget(CShort(-2), command, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")


    End Sub

    Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedout As Boolean)
        Dim os As BaseOutputState = CType(state, BaseOutputState)
        Dim outputnumber As Integer = os.output
        sessionhandle.WaitOne()
        ' Skips the timed deactivation if Activate ran again for this output after the pulse was
        ' scheduled. Calls to Deactivate do not change this counter.
        If os.sessionid = activatesessions(outputnumber - 1) Then
            deactivateoutputcore(outputnumber)
        End If
        sessionhandle.Set()
    End Sub

    Private Sub activateoutputcallback(ByVal state As Object, ByVal timedout As Boolean)
        Dim os As BaseOutputState = CType(state, BaseOutputState)
        Dim outputnumber As Integer = os.output
        sessionhandle.WaitOne()
        If os.sessionid = deactivatesessions(outputnumber - 1) Then
            activateoutputcore(outputnumber, Integer.MaxValue)
        End If
        sessionhandle.Set()
    End Sub

    Private Sub registerpulse(ByVal os As BaseOutputState, ByVal callback As WaitOrTimerCallback, ByVal pulse1 As Integer)
        Dim pw As New PulseWait
        pw.os = os
        pw.callback = callback
        ' Holding the lock while registering makes pulsecallback wait until registration is
        ' assigned, even if the timeout elapses at once.
        SyncLock pw
            ' waitevent is never set, so the callback runs once, when pulse1 milliseconds time
            ' out.
            pw.registration = System.Threading.ThreadPool.RegisterWaitForSingleObject(pw.waitevent, New WaitOrTimerCallback(AddressOf pulsecallback), pw, pulse1, True)
        End SyncLock
    End Sub

    Private Sub pulsecallback(ByVal state As Object, ByVal timedout As Boolean)
        Dim pw As PulseWait = CType(state, PulseWait)
        SyncLock pw
            ' Unregistering and closing inside the lock releases the one-shot wait before the
            ' follow-up callback runs outside the lock.
            pw.registration.Unregister(Nothing)
            pw.waitevent.Close()
        End SyncLock
        pw.callback(pw.os, timedout)
    End Sub

End Class
