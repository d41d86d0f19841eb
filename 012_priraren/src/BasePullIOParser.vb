' Drives a pull-model parser with two one-shot timers that stay disarmed until inputs exist. Data
' callbacks load the I/O map or input state, then re-arm both timers. The check timer polls all
' main inputs through Check. When the reconnect timer expires it re-arms both timers, so polling
' continues only while maininputcount is above zero. Timer work and re-arming are bracketed by
' checkhandle WaitOne/Set, and updaterunstatus starts or stops both timers as inputs appear or
' vanish.
Imports System.Threading
Imports belnotec

Public MustInherit Class BasePullIOParser
    Inherits BaseIOParser

    ''' <summary>
    ''' Fires Check once per arming; its period is always Infinite, so it never repeats by itself.
    ''' </summary>
    Private checktimer As Timer
    Private reconnecttimer As Timer

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal pullinterval As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, callback, pullinterval)

        ' Both timers start with an Infinite due time, so nothing runs until a Change call arms
        ' them.
        checktimer = New Timer(AddressOf timercallback, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        reconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

    End Sub

    Public Overrides Sub Detach()
        MyBase.Detach()

        ' Disposed after the base detach; a callback that is already running is not waited for.
        checktimer.Dispose()
        reconnecttimer.Dispose()
    End Sub

    Public Overrides Function IsPullModel() As Boolean
        Return True
    End Function

    Protected Overrides Sub attachdatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

    End Sub

    Protected Overrides Sub executedatacallback(ByVal state As HTTPParserState, ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        'check per input

        Select Case command
            Case "CMDIOCONFIG"
                mapdatacallback(state, data, datasize, userdata)
            Case "CMDCHECKINPUT"
                inputdatacallback(state, data, datasize, userdata)
        End Select

        ' Re-arming is bracketed by checkhandle, as in both timer callbacks, so it is ordered
        ' against a Check in progress and against a reconnect re-arm.
        checkhandle.WaitOne()

        If MyBase.maininputcount > 0 Then
            'start if we have to
            checktimer.Change(parserpullinterval, System.Threading.Timeout.Infinite)
            reconnecttimer.Change(STANDARDRECONNECTINTERVAL, System.Threading.Timeout.Infinite)

        End If

        checkhandle.Set()

    End Sub

    Protected Overrides Sub updaterunstatus()
        If MyBase.maininputcount > 0 Then
            ' The flag makes repeated calls while running a no-op, so they do not push the pending
            ' timers further out.
            If statusrunning = False Then

                statusrunning = True
                checktimer.Change(parserpullinterval, System.Threading.Timeout.Infinite)
                reconnecttimer.Change(STANDARDRECONNECTINTERVAL, System.Threading.Timeout.Infinite)

            End If
        Else
            If statusrunning = True Then

                checktimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                reconnecttimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

                statusrunning = False
            End If
        End If
    End Sub

    Private Sub timercallback(ByVal state As Object)
        MyBase.checkhandle.WaitOne()

        ' Polls once; the next poll is armed only by the reconnect timer or by a later data
        ' callback.
        Me.Check(MyBase.maininputs)

        MyBase.checkhandle.Set()
    End Sub

    Private Sub reconnectcallback(ByVal state As Object)
        'reset the timer based on time
        checkhandle.WaitOne()
        ' Re-arming here keeps polling alive and restarts the check delay from now; with no
        ' inputs, both timers are simply left to lapse.
        If MyBase.maininputcount > 0 Then
            'start if we have to
            checktimer.Change(parserpullinterval, System.Threading.Timeout.Infinite)
            reconnecttimer.Change(STANDARDRECONNECTINTERVAL, System.Threading.Timeout.Infinite)
        End If
        checkhandle.Set()

    End Sub

    ''' <summary>
    ''' Runs callback once, pulse1 milliseconds from now, then releases its wait registration and
    ''' event. The lock keeps the callback from unregistering before registered is assigned.
    ''' </summary>
    Protected Sub schedulerevert(ByVal state As BaseOutputState, ByVal pulse1 As Integer, ByVal callback As WaitOrTimerCallback)

        ' Nothing sets this event, so the wait always ends by timeout after pulse1 ms, with 0
        ' running the callback at once, and the callback receives timedOut as True.
        Dim waitevent As New ManualResetEvent(False)
        Dim registered As RegisteredWaitHandle = Nothing

        SyncLock waitevent
            registered = ThreadPool.RegisterWaitForSingleObject(waitevent, Sub(s As Object, t As Boolean)
                                                                               callback(s, t)
                                                                               SyncLock waitevent
                                                                                   registered.Unregister(Nothing)
                                                                               End SyncLock
                                                                               waitevent.Close()
                                                                           End Sub, state, pulse1, True)
        End SyncLock

    End Sub

End Class
