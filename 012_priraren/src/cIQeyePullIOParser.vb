''' <summary>
''' Polls one input on a device and switches its output over HTTP. Check sends one fixed GET
''' whatever inputs are asked for. The reply is stripped of tags and reported as input 1, with open
''' as 0 and closed as 1. Activate and Deactivate use the same counter-and-timer scheme as the other
''' pull parser: a per-output count kept under sessionhandle and a one-shot thread-pool timer that
''' reverses the output only if the count has not moved.
''' </summary>
Public Class cIQeyePullIOParser

    Inherits cPullIOParser

    Private Const CMDCHECKINPUT As String = "/get.oid?1.3.15"
    Private Const CMDACTIONOUTPUT As String = "/set.oid?OidTR1.3.5.1="

    ''' <summary>
    ''' Starts signalled and is used as a lock around the counters and the output requests.
    ''' </summary>
    Private sessionhandle As New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Index is output minus one, so outputs 1 to 8; a pulse timer compares its saved copy with the
    ''' slot.
    ''' </summary>
    Private activatesessions(7) As Long
    Private deactivatesessions(7) As Long

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal pullinterval As Integer)

        MyBase.New(address, username, password, timeout, usessl, deviceid, pullinterval)

    End Sub

    ''' <summary>
    ''' The inputs argument is not read; clientcontext goes with the request and is handed back to
    ''' inputdatacallback.
    ''' </summary>
    Public Overrides Sub Check(ByVal clientcontext As Short, ByVal inputs() As Integer)

        Dim s As String

        s = CMDCHECKINPUT
        executeget(clientcontext, s, "CMDCHECKINPUT", True, Nothing, Nothing, "", "")

    End Sub

    ''' <summary>
    ''' Sends the activate request, then counts the call. A finite pulse1 schedules
    ''' deactivateoutputcallback after pulse1 milliseconds with the count saved in os.
    ''' </summary>
    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim os As cOutputState

        sessionhandle.WaitOne()
        activateoutputcore(output, pulse1)
        activatesessions(output - 1) += 1
        If pulse1 < Integer.MaxValue Then
            os = New cOutputState
            os.output = output
            os.sessionid = activatesessions(output - 1)
            scheduleoutputcallback(AddressOf deactivateoutputcallback, os, pulse1)
        End If
        sessionhandle.Set()

    End Sub

    ''' <summary>
    ''' Mirror of Activate: sends the deactivate request, counts the call, and with a finite pulse1
    ''' schedules the switch back on.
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
            scheduleoutputcallback(AddressOf activateoutputcallback, os, pulse1)
        End If
        sessionhandle.Set()

    End Sub

    ''' <summary>
    ''' Every reply returns True. For example, "&lt;b&gt;CLOSED&lt;/b&gt;" becomes "CLOSED" and
    ''' gives item (1, 1). OPEN is tested first, and text with neither word sends no callback.
    ''' </summary>
    Protected Overrides Function inputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean

        Dim s As String
        Dim mil As belnotec.MetaItemList

        s = System.Text.Encoding.ASCII.GetString(data, 0, datasize)
        s = extractcontents(s)

        mil = New belnotec.MetaItemList
        If s.IndexOf("OPEN", StringComparison.OrdinalIgnoreCase) > -1 Then
            mil.Add(belnotec.MetaItem.FromInputData(1, 0))
        ElseIf s.IndexOf("CLOSED", StringComparison.OrdinalIgnoreCase) > -1 Then
            mil.Add(belnotec.MetaItem.FromInputData(1, 1))
        End If

        If mil.Count > 0 Then
            metadatacallback.Invoke(clientcontext, deviceid, mil, Nothing)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Removes each "&lt;...&gt;" span, leftmost first, until no '&lt;' remains or no '&gt;'
    ''' follows it. For example, "a&lt;x&gt;b&lt;y" becomes "ab&lt;y".
    ''' </summary>
    Private Function extractcontents(ByVal source As String) As String

        Dim i, j As Integer
        Dim s As String

        s = source
        While True
            i = s.IndexOf("<"c)
            If i = -1 Then Exit While
            j = s.IndexOf(">"c, i)
            If j = -1 Then Exit While
            s = s.Remove(i, j - i + 1)
        End While

        Return s

    End Function

    ''' <summary>
    ''' Activate writes CLOSED and deactivate writes OPEN to the same fixed OID; the URL is the same
    ''' for every output number.
    ''' </summary>
    Private Sub activateoutputcore(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim s As String

        s = CMDACTIONOUTPUT
        s += "CLOSED"

        executeget(-2, s, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")

    End Sub

    Private Sub deactivateoutputcore(ByVal output As Integer)

        Dim s As String

        s = CMDACTIONOUTPUT
        s += "OPEN"

        executeget(-2, s, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")

    End Sub

    ''' <summary>
    ''' Runs callback once, after pulse1 milliseconds, on a wait for an event that is never set. The
    ''' lambda runs the callback first, then unregisters the wait and closes the event. Holding gate
    ''' while rwh is assigned makes the lambda's SyncLock wait until rwh is stored, even if the
    ''' timer fires at once.
    ''' </summary>
    Private Sub scheduleoutputcallback(ByVal callback As Threading.WaitOrTimerCallback, ByVal os As cOutputState, ByVal pulse1 As Integer)

        Dim ev As New Threading.ManualResetEvent(False)
        Dim rwh As Threading.RegisteredWaitHandle = Nothing
        Dim gate As New Object

        SyncLock gate
            rwh = Threading.ThreadPool.RegisterWaitForSingleObject(ev, Sub(st As Object, t As Boolean)
                                                                           callback(st, t)
                                                                           SyncLock gate
                                                                               rwh.Unregister(Nothing)
                                                                           End SyncLock
                                                                           ev.Close()
                                                                       End Sub, os, pulse1, True)
        End SyncLock

    End Sub

    ''' <summary>
    ''' End of an Activate pulse. Turns the output off only if the Activate count still equals the
    ''' saved one.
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

End Class
