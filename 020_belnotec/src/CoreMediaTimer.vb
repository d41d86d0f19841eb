' Wraps the Windows multimedia timer functions in winmm.dll so that a delegate is called back
' after a delay, once or repeatedly. Open stores the one-shot or periodic choice, reads the
' smallest supported period and raises the system timer resolution to it. Run schedules the
' callback with a delay no lower than that period, Stop kills the event, and Close ends the raised
' resolution. Open must come before Run and Close, because both use the period it stores.
Imports System
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

<SuppressUnmanagedCodeSecurity()> Public Class CoreMediaTimer

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Private Structure MediaTimeCaps
        Public wPeriodMin As UInt32
        Public wPeriodMax As UInt32
    End Structure

    Private Const TIME_NOERROR As Integer = 0
    Private Const TIME_ONESHOT As Integer = 0
    Private Const TIME_PERIODIC As Integer = 1

    Private Const TIME_CALLBACK_FUNCTION As Integer = &H0
    Private Const TIME_CALLBACK_EVENT_SET As Integer = &H10
    Private Const TIME_KILL_SYNCHRONOUS As Integer = &H100

    <DllImport("winmm.dll", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi, EntryPoint:="timeBeginPeriod")> Private Shared Function timeBeginPeriod(ByVal uPeriod As UInt32) As UInt32
    End Function

    <DllImport("winmm.dll", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi, EntryPoint:="timeEndPeriod")> Private Shared Function timeEndPeriod(ByVal uPeriod As UInt32) As UInt32
    End Function

    <DllImport("winmm.dll", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi, EntryPoint:="timeGetDevCaps")> Private Shared Function timeGetDevCaps(ByRef ptc As MediaTimeCaps, ByVal cbtc As UInt32) As UInt32
    End Function

    <DllImport("winmm.dll", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi, EntryPoint:="timeSetEvent")> _
        Private Shared Function timeSetEvent(ByVal uDelay As UInt32, ByVal uResolution As Integer, ByVal lpTimeProc As TimeProcMethodInvoker, ByVal dwUser As IntPtr, ByVal fuEvent As UInt32) As UInt32
    End Function

    <DllImport("winmm.dll", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi, EntryPoint:="timeKillEvent")> Private Shared Function timeKillEvent(ByVal uTimerID As UInt32) As UInt32
    End Function

    Private timeresolution As UInt32
    Private timeactualresolution As UInt32
    Private timeperiodic As Integer
    Private timeid As UInt32

    Public Sub New()
    End Sub

    Public Sub Open(ByVal periodic As Integer)
        timeperiodic = periodic
        Dim tc As MediaTimeCaps
        ' 8 is the byte size of MediaTimeCaps, which is two UInt32 fields packed with no padding.
        timeGetDevCaps(tc, CType(8, UInt32))
        timeresolution = tc.wPeriodMin
        timeBeginPeriod(timeresolution)
    End Sub

    Public Sub Run(ByVal resolution As Integer, ByVal timerproc As TimeProcMethodInvoker)
        timeactualresolution = CType(resolution, UInt32)
        ' Delays below the device minimum are raised to it. With wPeriodMin 1, Run(0) schedules a
        ' 1 ms delay.
        If timeactualresolution < timeresolution Then
            timeactualresolution = timeresolution
        End If

        Dim id As UInt32
        ' Any periodic value above zero repeats the callback, and zero or a negative value fires
        ' it once. TIME_KILL_SYNCHRONOUS makes timeKillEvent wait for a running callback to
        ' return.
        If timeperiodic > 0 Then
            id = timeSetEvent(timeactualresolution, TIME_NOERROR, timerproc, IntPtr.Zero, CType(TIME_KILL_SYNCHRONOUS Or TIME_PERIODIC, UInt32))
        Else
            id = timeSetEvent(timeactualresolution, TIME_NOERROR, timerproc, IntPtr.Zero, CType(TIME_KILL_SYNCHRONOUS Or TIME_ONESHOT, UInt32))
        End If
        ' timeSetEvent returns 0 on failure, which leaves Stop with nothing to kill. Native code
        ' holds timerproc from here on, so the caller must keep the delegate referenced until
        ' Stop.
        timeid = id
    End Sub

    ''' <summary>
    ''' Kills the timer, periodic or one-shot, so it cannot fire after Stop.
    ''' </summary>
    Public Sub [Stop]()
        If timeid <> 0 Then
            timeKillEvent(timeid)
            ' Clearing the id makes a second Stop a no-op.
            timeid = 0
        End If
    End Sub

    Public Sub Close()
        timeEndPeriod(timeresolution)
    End Sub
End Class
