''' <summary>
''' Polls a device's dry-contact inputs one at a time over HTTP and switches its relay outputs,
''' optionally as timed pulses. Check stores a per-context round holding the positive input numbers
''' and a fresh id, then checknextinputnumber sends one GET per input. inputdatacallback parses each
''' reply, adds an item, and either asks for the next input or, after the last one, hands the
''' collected list to metadatacallback and drops the round. Activate and Deactivate bump a
''' per-output counter under sessionhandle. A pulse starts a one-shot thread-pool timer whose
''' callback reverses the output only if no later call on that output has moved the counter.
''' </summary>
Public Class cioImagePullIOParser

    Inherits cPullIOParser

    ''' <summary>
    ''' Progress of one Check round for a client context. The id lets replies be matched to the
    ''' round that sent them, so replies for a round that a newer Check has replaced are ignored.
    ''' </summary>
    Private Class cState

        Public id As Long
        Public context As Short
        Public inputcount As Integer
        ''' <summary>
        ''' Starts at -1 and is advanced by checknextinputnumber before each request, so it points
        ''' at the input whose reply is pending.
        ''' </summary>
        Public inputindex As Integer
        ''' <summary>
        ''' Only the positive input numbers passed to Check, compacted to the front, with inputcount
        ''' entries.
        ''' </summary>
        Public inputs() As Integer
        Public itemlist As New belnotec.MetaItemList

    End Class

    ''' <summary>
    ''' One pending pulse timer, with the wait event and registration it owns.
    ''' </summary>
    Private Class cPulse

        Public os As cOutputState
        Public callback As Threading.WaitOrTimerCallback
        Public waitevent As Threading.ManualResetEvent
        Public waithandle As Threading.RegisteredWaitHandle

    End Class
    
    Private Const CMDCHECKINPUT As String = "/execute.cgi?opname=get_dry_contact_status&pin_id="
    Private Const CMDACTIONOUTPUTBASE As String = "/execute.cgi?opname=set_relay_status&pin_id="
    Private Const CMDACTIONOUTPUTEND1 As String = "&relay_status=TTRelayState_On"
    Private Const CMDACTIONOUTPUTEND2 As String = "&relay_status=TTRelayState_Off"

    ''' <summary>
    ''' Rounds keyed by client context, at most one per context. Every read and write happens
    ''' between statehandle.WaitOne and statehandle.Set; the AutoResetEvent starts signalled and
    ''' acts as a non-reentrant lock.
    ''' </summary>
    Private states As New Generic.Dictionary(Of Short, cState)
    Private statehandle As New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Incremented on every Check and never reset, so each round gets a distinct id.
    ''' </summary>
    Private stateid As Long

    Private sessionhandle As New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Index is output minus one, so outputs 1 to 8. Each Activate (or Deactivate, in the second
    ''' array) increments its slot, and a pulse timer compares its saved copy against the slot to
    ''' see whether a later call has superseded it.
    ''' </summary>
    Private activatesessions(7) As Long
    Private deactivatesessions(7) As Long

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal pullinterval As Integer)

        MyBase.New(address, username, password, timeout, usessl, deviceid, pullinterval)

    End Sub

    Public Overrides Sub Check(ByVal clientcontext As Short, ByVal inputs() As Integer)

        Dim state As New cState

        state.context = clientcontext
        state.inputcount = 0
        state.inputindex = -1
        ' Keeps only positive numbers. For example {0, 3, 0, 5} gives inputs {3, 5} and inputcount
        ' 2; with none positive the array is redimensioned to an empty one.
        ReDim state.inputs(UBound(inputs))
        For i As Integer = 0 To UBound(inputs)
            If inputs(i) > 0 Then
                state.inputs(state.inputcount) = inputs(i)
                state.inputcount += 1
            End If
        Next
        ReDim Preserve state.inputs(state.inputcount - 1)
        ' stateid and the dictionary are changed under statehandle.
        statehandle.WaitOne()
        stateid += 1
        state.id = stateid
        ' A new Check replaces any round still running for this context; replies to the old round
        ' carry the old id and are discarded in inputdatacallback.
        If states.ContainsKey(clientcontext) Then
            states(clientcontext) = state
        Else
            states.Add(clientcontext, state)
        End If
        statehandle.Set()

        ' Called after statehandle is released because checknextinputnumber takes it itself. With
        ' no positive inputs no request is sent, and the round stays stored until the next Check
        ' replaces it.
        checknextinputnumber(clientcontext)

    End Sub

    ''' <summary>
    ''' Sends the relay-on request, then counts the call. A finite pulse1 schedules
    ''' deactivateoutputcallback after pulse1 milliseconds with the current count. For example,
    ''' Activate(2, 500) twice 100 ms apart saves counts 1 and 2; when the first timer fires the
    ''' slot holds 2, so only the second timer turns output 2 off.
    ''' </summary>
    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim os As cOutputState

        ' Holding sessionhandle keeps the request, the count and the timer setup from interleaving
        ' with a pulse callback on the same output.
        sessionhandle.WaitOne()
        activateoutputcore(output, pulse1)
        activatesessions(output - 1) += 1
        If pulse1 < Integer.MaxValue Then
            os = New cOutputState
            os.output = output
            os.sessionid = activatesessions(output - 1)
            registerpulse(os, AddressOf deactivateoutputcallback, pulse1)
        End If
        sessionhandle.Set()

    End Sub

    ''' <summary>
    ''' Mirror of Activate: sends relay-off, counts the call, and with a finite pulse1 schedules
    ''' activateoutputcallback to switch the output back on if no later Deactivate has moved the
    ''' count.
    ''' </summary>
    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim os As cOutputState

        sessionhandle.WaitOne()
        deactivateoutputcore(output)
        deactivatesessions(output - 1) += 1
        If pulse1 < Integer.MaxValue Then
            os = New cOutputState
            os.output = output
            os.sessionid = deactivatesessions(output - 1)
            registerpulse(os, AddressOf activateoutputcallback, pulse1)
        End If
        sessionhandle.Set()

    End Sub

    ''' <summary>
    ''' Handles the reply to one input GET; userdata is the round id that checknextinputnumber sent
    ''' with it. Returns False for a stale reply or while the round still has inputs left, and True
    ''' once the last reply is processed and the round is removed.
    ''' </summary>
    Protected Overrides Function inputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean

        Dim s As String
        Dim id As Integer
        Dim more As Boolean

        s = System.Text.Encoding.ASCII.GetString(data, 0, datasize)

        statehandle.WaitOne()
        If Not states.ContainsKey(clientcontext) Then
            statehandle.Set()
            Return False
        End If
        ' statehandle stays held through this block; every exit path calls Set.
        With states(clientcontext)
            ' The reply belongs to an earlier round that a newer Check replaced.
            If .id <> CLng(userdata) Then
                statehandle.Set()
                Return False
            End If
            ' Guards against an index past the end, which yields id 0 and no item.
            If .inputindex < .inputcount Then
                id = .inputs(.inputindex)
            Else
                id = 0
            End If
            If id > 0 Then
                ' Open maps to value 0 and Close to value 1. A reply matching neither adds
                ' nothing, but the round still moves on to the next input.
                If s.IndexOf("TTDryContactState_Open", StringComparison.OrdinalIgnoreCase) > -1 Then
                    .itemlist.Add(belnotec.MetaItem.FromInputData(id, 0))
                ElseIf s.IndexOf("TTDryContactState_Close", StringComparison.OrdinalIgnoreCase) > -1 Then
                    .itemlist.Add(belnotec.MetaItem.FromInputData(id, 1))
                End If
            End If
            ' Decided while the lock is held, so the next step does not read the round again
            ' unguarded.
            more = (.inputindex + 1 < .inputcount)
        End With

        ' The lock is released before checknextinputnumber, which takes it again and sends the
        ' next GET.
        If more Then
            statehandle.Set()
            checknextinputnumber(clientcontext)
            Return False
        End If

        ' statehandle is still held here, so the metadata callback runs under the lock.
        With states(clientcontext)
            If .itemlist.Count > 0 Then
                metadatacallback.Invoke(clientcontext, deviceid, .itemlist, Nothing)
            End If
        End With

        ' Ends the round; later replies for this context find no state and return False.
        states.Remove(clientcontext)
        statehandle.Set()

        Return True

    End Function

    ''' <summary>
    ''' Advances the round's index under statehandle and reads the input number, then sends the GET
    ''' outside the lock. When the index passes the end, id stays 0 and nothing is sent.
    ''' </summary>
    Private Sub checknextinputnumber(ByVal clientcontext As Short)

        Dim id As Integer
        Dim state As cState
        Dim s As String

        statehandle.WaitOne()
        If Not states.ContainsKey(clientcontext) Then
            statehandle.Set()

            Return
        End If
        state = states(clientcontext)
        state.inputindex += 1
        If state.inputindex < state.inputcount Then
            id = state.inputs(state.inputindex)
        End If
        statehandle.Set()

        If id > 0 Then
            s = CMDCHECKINPUT
            s += solrenor.cConvert.ToString(id)
            ' clientcontext and the round id travel with the request and come back to
            ' inputdatacallback as clientcontext and userdata.
            executeget(clientcontext, s, "CMDCHECKINPUT", True, state.id, Nothing, "", "")
        End If

    End Sub

    ''' <summary>
    ''' Builds the set_relay_status URL for this output number with the relay-on suffix.
    ''' </summary>
    Private Sub activateoutputcore(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim s As String

        s = CMDACTIONOUTPUTBASE
        s += solrenor.cConvert.ToString(output)
        s += CMDACTIONOUTPUTEND1

        executeget(-2, s, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")

    End Sub

    ''' <summary>
    ''' Same URL as activateoutputcore, but with the relay-off suffix.
    ''' </summary>
    Private Sub deactivateoutputcore(ByVal output As Integer)

        Dim s As String

        s = CMDACTIONOUTPUTBASE
        s += solrenor.cConvert.ToString(output)
        s += CMDACTIONOUTPUTEND2

        executeget(-2, s, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")

    End Sub

    ''' <summary>
    ''' End of an Activate pulse. Turns the output off only if the Activate count still equals the
    ''' one saved when the pulse was scheduled.
    ''' </summary>
    Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

        Dim id As Integer
        Dim os As cOutputState = state

        id = os.output
        sessionhandle.WaitOne()
        If os.sessionid = activatesessions(id - 1) Then
            deactivateoutputcore(id)
        End If
        sessionhandle.Set()

    End Sub

    ''' <summary>
    ''' End of a Deactivate pulse. Turns the output back on only if no later Deactivate has moved
    ''' the count.
    ''' </summary>
    Private Sub activateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

        Dim id As Integer
        Dim os As cOutputState = state

        id = os.output
        sessionhandle.WaitOne()
        If os.sessionid = deactivatesessions(id - 1) Then
            activateoutputcore(id, Integer.MaxValue)
        End If
        sessionhandle.Set()

    End Sub

    ''' <summary>
    ''' Keeps the timer's pieces together in a cPulse. The wait is on an event that is never set, so
    ''' it ends only by timeout after pulse1 milliseconds, once. The SyncLock on p is held while
    ''' waithandle is stored, so pulsecallback, which locks p, cannot read waithandle before it is
    ''' assigned even if the timer fires at once.
    ''' </summary>
    Private Sub registerpulse(ByVal os As cOutputState, ByVal callback As Threading.WaitOrTimerCallback, ByVal pulse1 As Integer)

        Dim p As New cPulse

        p.os = os
        p.callback = callback
        p.waitevent = New Threading.ManualResetEvent(False)
        SyncLock p
            p.waithandle = Threading.ThreadPool.RegisterWaitForSingleObject(p.waitevent, AddressOf pulsecallback, p, pulse1, True)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Unregisters the wait and closes the event before invoking the stored callback with the saved
    ''' cOutputState.
    ''' </summary>
    Private Sub pulsecallback(ByVal state As Object, ByVal timedOut As Boolean)

        Dim p As cPulse = state

        SyncLock p
            p.waithandle.Unregister(Nothing)
            p.waitevent.Close()
        End SyncLock
        p.callback.Invoke(p.os, timedOut)

    End Sub


End Class
