' Keeps the service linked to an administrator. A failed connect or a disconnect arms a one-shot
' watchdog timer, and when that timer fires the commander is rebuilt and reconnected. A successful
' connect makes the server identify itself. The handlers coordinate through the central lock or
' the shared mutex with the heartbeat and dataset timers, and a disconnect stops both of those
' timers.
Imports System.Threading
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports belnotec
Imports solrenor
Imports talrito
Imports jalderex
Imports selrorex
Imports pelbera
Imports drasario
Imports privaza
Imports pelverex
Imports dalbemex
Imports atsonvif

Partial Public Class sServer
    Inherits ServiceBase

#Region "Variables - Administrator"

    ' Shared mutex between the administrator, the timer that sends the dataset status regularly and the heartbeat timer
    ' The "datasetdueinterval" variable is set to -1 when the administrator disconnects,
    ' in order to preserve the server's bandwidth.


#End Region

#Region "Timer - Heartbeat"
#End Region
#Region "Administrator"
    Private Sub administratorconnectedhandler(sender As BaseCommander, result As Integer, address As String, servercontext As Short)



        If centrallock() Then
            ' Created disarmed (infinite due time and period) on first use. Later calls reuse it,
            ' and each Change call arms it for a single firing.
            If administratorwatchdog Is Nothing Then administratorwatchdog = New Timer(AddressOf administratorwatchdogelapsed, Nothing, Timeout.Infinite, Timeout.Infinite)

            If result < 0 Then
                ' A negative result means the connect failed, so retry once after
                ' RECONNECTINTERVAL and release the lock before returning.
                administratorwatchdog.Change(RECONNECTINTERVAL, Timeout.Infinite)
                centralunlock()
                Return
            End If

            administratorcommander.SendCommand(New String() {"system", "identification", atssystem.version, administratorcommander.LocalAddress2, Converter.ToString(keyforcedserverid), Converter.ToString(keywankey)}, 0, 0, False, 0, Nothing)
            centralunlock()
        End If
    End Sub
    Private Sub administratordisconnectedhandler(sender As BaseCommander, state As BaseCommanderState, servercontext As Short)
        ' TryEnter does not wait, so if the mutex is held elsewhere this disconnect is ignored and
        ' no reconnect is scheduled.
        If sharedmutex.TryEnter Then
            administratorwatchdog.Change(RECONNECTINTERVAL, Timeout.Infinite)
            heartbeattimer.Change(Timeout.Infinite, Timeout.Infinite)
            datasettimer.Change(Timeout.Infinite, Timeout.Infinite)
            datasetdueinterval = -1
            ThreadPool.QueueUserWorkItem(Sub()
                                             ' Runs on a pool thread, so cleanup is not covered by
                                             ' the mutex released below.
                                             administratordisconnectedcleanup()

                                         End Sub)
            sharedmutex.Leave()
        End If
    End Sub
    Private Sub administratorwatchdogelapsed(sender As Object)
        If sharedmutex.TryEnter Then
            closeadministratorcommander()
            ' Closing and reopening gives a fresh commander, which needs its connection parameters
            ' before Connect.
            openadministratorcommander()
            administratorcommander.SetConnectionParams(21, connectionaeskey, connectionaesiv)
            administratorcommander.Connect(keyadmin, atssystem.administratorport, keylocalip)
            sharedmutex.Leave()
        End If
    End Sub

#End Region

End Class
