' Provides millisecond timestamps and a once-per-second alarm scheduler built on the Windows
' multimedia timer. The constructor raises the system timer resolution, ties timeGetTime to the
' UTC clock, and starts two thread-pool timers. One timer re-anchors the clock every sync seconds.
' The other raises Quarter when the quarter-hour changes and raises Alarm for due entries in a
' dictionary guarded by alarmhandle. Close stops both timers and undoes timeBeginPeriod.
Imports System.Runtime.InteropServices

Namespace dalbemex
Public Class cTimer

    ''' <summary>
    ''' Mirrors the winmm TIMECAPS structure: the minimum and maximum timer periods in milliseconds.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
           Private Structure sTimeCaps
        Public wPeriodMin As UInteger
        Public wPeriodMax As UInteger
    End Structure

    Private Declare Function timeGetDevCaps Lib "winmm.dll" (ByRef ptc As sTimeCaps, ByVal cbtc As UInteger) As UInteger

    Private Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As UInteger) As UInteger

    Private Declare Function timeEndPeriod Lib "winmm.dll" (ByVal uPeriod As UInteger) As UInteger

    <System.Security.SuppressUnmanagedCodeSecurity()> _
    Private Declare Function timeGetTime Lib "winmm.dll" () As UInteger

    ''' <summary>
    ''' alarmperiod encodes the repeat: 0 fires once, 1000 monthly, above 10000 every (alarmperiod -
    ''' 10000) minutes, and any other value every alarmperiod hours. alarmday keeps the intended day
    ''' of month for monthly steps.
    ''' </summary>
    Private Class cAlarm
        Public alarmid As Integer
        Public alarmdate As Date
        Public alarmperiod As Integer
        Public alarmday As Integer

        Public Sub New(ByVal id As Integer, ByVal [date] As Date, ByVal period As Integer)
            Me.alarmid = id
            Me.alarmdate = [date]
            Me.alarmperiod = period
            Me.alarmday = [date].Day
        End Sub

    End Class

    Public Event Quarter(ByVal day As Integer, ByVal quarter As Integer)
    Public Event Alarm(ByVal id As Integer)

    ''' <summary>
    ''' Multiplier for the wrap count in GetRelativeTimeStamp; the constant 42949672950000 used
    ''' there equals this value times 10000.
    ''' </summary>
    Private Const MAXDWORD As Long = 4294967295
    Private synchronizationtimer As Threading.Timer
    Private worktimer As Threading.Timer
    Private mediaresolution As UInteger
    Private medialasttime As Long
    Private mediatimeoverflow As Long
    ''' <summary>
    ''' Anchor set by synchronize: startvalue is UTC milliseconds since 1601, and starttime is the
    ''' timeGetTime reading taken at the same moment.
    ''' </summary>
    Private startdate As Date
    Private startvalue As Long
    Private starttime As Long
    Private synchronization As Integer
    ''' <summary>
    ''' All three start signaled so the first WaitOne passes, and each acts as a non-reentrant lock:
    ''' timerhandle for the clock fields, alarmhandle for alarms, and workhandle against overlapping
    ''' work ticks.
    ''' </summary>
    Private timerhandle As New System.Threading.AutoResetEvent(True)
    Private alarmhandle As New System.Threading.AutoResetEvent(True)
    Private workhandle As New System.Threading.AutoResetEvent(True)
    Private quarterindex As Integer
    Private alarms As New Dictionary(Of Integer, cAlarm)

    Public Sub New(ByVal sync As Integer)
        Dim er As UInteger
        Dim tc As sTimeCaps

        synchronization = sync
        ' -1 matches no real quarter, so the first work tick always raises Quarter.
        quarterindex = -1

        mediaresolution = 1
        er = timeGetDevCaps(tc, Marshal.SizeOf(tc))
        ' Uses the device minimum period but never less than 1 ms; Close passes the same value to
        ' timeEndPeriod.
        If tc.wPeriodMin > mediaresolution Then
            mediaresolution = tc.wPeriodMin
        End If

        timeBeginPeriod(mediaresolution)

        synchronize()

        ' sync is in seconds. With zero or less, the due time of -1 means the timer never fires,
        ' and the anchor taken just above is kept for good.
        If synchronization > 0 Then
            synchronizationtimer = New Threading.Timer(AddressOf synchronizationtimerelapsed, Nothing, synchronization * 1000, synchronization * 1000)
        Else
            synchronizationtimer = New Threading.Timer(AddressOf synchronizationtimerelapsed, Nothing, -1, -1)
        End If

        worktimer = New Threading.Timer(AddressOf worktimerelapsed, Nothing, 1000, 1000)

    End Sub

    ''' <summary>
    ''' Returns UTC time in 100 ns units: anchor milliseconds plus the milliseconds elapsed on
    ''' timeGetTime, times 10000. A reading below starttime means the counter wrapped, so the anchor
    ''' is retaken first.
    ''' </summary>
    Public Function GetAbsoluteTimeStamp() As Long
        timerhandle.WaitOne()
        Dim current As Long
        Dim result As Long

        current = timeGetTime()
        If current < starttime Then
            synchronize()
            current = timeGetTime()
        End If
        result = 10000 * (startvalue + current - starttime)
        timerhandle.Set()

        Return result
    End Function

    ''' <summary>
    ''' Returns a 100 ns count built from timeGetTime plus a wrap count. A result below the previous
    ''' one raises the count, and this result gets the same addition that later calls will include.
    ''' </summary>
    Public Function GetRelativeTimeStamp() As Long
        timerhandle.WaitOne()
        Dim result As Long
        result = (mediatimeoverflow * MAXDWORD) + timeGetTime()

        result = result * 10000

        If result < medialasttime Then
            mediatimeoverflow += 1
            result += 42949672950000
        End If

        medialasttime = result

        timerhandle.Set()
        Return result
    End Function

    ''' <summary>
    ''' Raw counter, with no lock and no wrap handling.
    ''' </summary>
    Public Function GetTimeGetTime() As UInteger
        Return timeGetTime()
    End Function

    ''' <summary>
    ''' Maps DayOfWeek (Sunday 0 to Saturday 6) to a Monday-based index in which Sunday becomes 6.
    ''' </summary>
    Public Function GetDayIndex() As Integer
        Dim result As Integer

        result = Now.DayOfWeek
        result -= 1
        If result = -1 Then
            result = 6
        End If

        Return result
    End Function

    ''' <summary>
    ''' Quarter-hour of the local day, 0 to 95. Example: 13:47 is 827 minutes, and 827 / 15 floors
    ''' to 55.
    ''' </summary>
    Public Function GetQuarterIndex() As Integer
        Dim result As Integer
        Dim idx As Integer
        Dim cur As Date

        cur = Now
        idx = (cur.Hour * 60) + cur.Minute
        result = Int(idx / 15)
        Return result
    End Function

    ''' <summary>
    ''' For a repeating alarm, estimates the whole periods elapsed since alarmdate, then steps until
    ''' the date is strictly after nowdate; the loop runs at least once. Example: 08:00 every 3
    ''' hours, with now at 15:30, gives span 6 and 14:00, and the loop returns 17:00.
    ''' </summary>
    Public Shared Function GetLaunchDate(ByVal nowdate As Date, ByVal alarmdate As Date, ByVal alarmperiod As Integer) As Date
        Dim result As Date
        Dim span As Integer

        If alarmperiod = 0 Then
            Return alarmdate
        End If

        If alarmperiod = 1000 Then
            'Monthly
            span = Int(nowdate.Subtract(alarmdate).TotalDays / 31)
            ' The months are estimated by dividing the days by 31, and the loop then adds months
            ' one at a time.
            result = alarmdate.AddMonths(span)
        Else
            If alarmperiod > 10000 Then
                'MinuteX
                span = Int(nowdate.Subtract(alarmdate).TotalMinutes / (alarmperiod - 10000)) * (alarmperiod - 10000)
                result = alarmdate.AddMinutes(span)
            Else
                'HourX
                span = Int(nowdate.Subtract(alarmdate).TotalHours / alarmperiod) * alarmperiod
                result = alarmdate.AddHours(span)
            End If
        End If

        Do
            Select Case alarmperiod
                Case 1000
                    ' Monthly steps always count from alarmdate, so a start on the 31st clamps in
                    ' short months without drifting later.
                    span += 1
                    result = alarmdate.AddMonths(span)

                Case Is > 10000
                    result = result.AddMinutes(alarmperiod - 10000)

                Case Else
                    result = result.AddHours(alarmperiod)

            End Select

        Loop While result <= nowdate

        Return result
    End Function


    Public Function InstallAlarm(ByVal id As Integer, ByVal alarmdate As Date, ByVal alarmperiod As Integer, ByVal nowdate As Date) As Boolean
        Dim nextalarm As Date

        nextalarm = alarmdate
        'Zeit schon vorüber?
        If alarmdate.Year < 1000 Then
            Return False
        End If
        If alarmdate < nowdate Then
            If alarmperiod = 0 Then
                'vorbei und kein repetitive
                RemoveAlarm(id)
                Return False
            Else
                nextalarm = cTimer.GetLaunchDate(nowdate, alarmdate, alarmperiod)
            End If
        End If

        alarmhandle.WaitOne()
        If alarms.ContainsKey(id) Then
            alarms(id).alarmdate = nextalarm
            alarms(id).alarmperiod = alarmperiod
        Else
            alarms.Add(id, New cAlarm(id, nextalarm, alarmperiod))
        End If
        ' The day is taken from the caller's original alarmdate rather than the computed next
        ' date.
        alarms(id).alarmday = alarmdate.Day
        alarmhandle.Set()

        Return True
    End Function

    Public Function RemoveAlarm(ByVal id As Integer) As Boolean
        alarmhandle.WaitOne()
        If alarms.ContainsKey(id) = False Then
            RemoveAlarm = False
        Else
            alarms.Remove(id)
            RemoveAlarm = True
        End If
        alarmhandle.Set()
    End Function

    Public Sub RemoveAllAlarms()
        alarmhandle.WaitOne()
        alarms.Clear()
        alarmhandle.Set()
    End Sub

    Public Sub WaitExact(ByVal ms As Integer)
        Threading.Thread.Sleep(ms)
    End Sub

    Private Sub synchronize()
        Dim media As Date
        Dim timeget As Long

        media = Date.UtcNow
        timeget = timeGetTime()

        startdate = media
        starttime = timeget
        startvalue = startdate.ToFileTimeUtc / 10000
    End Sub

    Private Sub synchronizationtimerelapsed(ByVal sender As Object)
        timerhandle.WaitOne()
        synchronize()
        timerhandle.Set()
    End Sub

    Private Sub worktimerelapsed(ByVal sender As Object)
        Dim index As Integer
        Dim list As List(Of Integer) = Nothing
        Dim remove As List(Of Integer) = Nothing
        Dim kvp As KeyValuePair(Of Integer, cAlarm)
        Dim nowdate As Date

        ' A zero-timeout wait skips this tick if the previous one, for example a slow event
        ' handler, is still running.
        If workhandle.WaitOne(0, False) = False Then
            Return
        End If

        Dim quarteridx As Integer
        quarteridx = GetQuarterIndex()
        If quarteridx <> Me.quarterindex Then
            quarterindex = quarteridx
            RaiseEvent Quarter(GetDayIndex, quarterindex)
        End If

        alarmhandle.WaitOne()
        nowdate = Now
        ' Repeating alarms advance one period per tick, so one that is several periods behind
        ' fires on successive ticks until its date passes now.
        For Each kvp In alarms
            If nowdate >= kvp.Value.alarmdate Then
                If list Is Nothing Then
                    list = New List(Of Integer)
                End If
                list.Add(kvp.Key)

                If kvp.Value.alarmperiod = 0 Then
                    If remove Is Nothing Then
                        remove = New List(Of Integer)
                    End If
                    remove.Add(kvp.Key)
                Else
                    Select Case kvp.Value.alarmperiod
                        Case 1000
                            kvp.Value.alarmdate = kvp.Value.alarmdate.AddMonths(1)
                            ' AddMonths clamps to the month's last day, and this restores alarmday
                            ' where the month allows it. Example: with alarmday 31, Feb 28 becomes
                            ' Mar 28, then 3 days are added to reach Mar 31.
                            kvp.Value.alarmdate = kvp.Value.alarmdate.AddDays(Math.Min(kvp.Value.alarmday, Date.DaysInMonth(kvp.Value.alarmdate.Year, kvp.Value.alarmdate.Month)) - kvp.Value.alarmdate.Day)

                        Case Is > 10000
                            kvp.Value.alarmdate = kvp.Value.alarmdate.AddMinutes(kvp.Value.alarmperiod - 10000)

                        Case Else
                            kvp.Value.alarmdate = kvp.Value.alarmdate.AddHours(kvp.Value.alarmperiod)

                    End Select

                End If
            End If
        Next

        ' Removal waits until after the For Each because the dictionary cannot change while it is
        ' enumerated.
        If remove Is Nothing = False Then
            For index = 0 To remove.Count - 1
                alarms.Remove(remove(index))
            Next
        End If

        ' Released before raising events, so Alarm handlers can call InstallAlarm or RemoveAlarm
        ' on this thread without blocking.
        alarmhandle.Set()

        If list Is Nothing = False Then
            For index = 0 To list.Count - 1
                RaiseEvent Alarm(list(index))
            Next
        End If

        workhandle.Set()

    End Sub

    Public Sub Close()
        RemoveAllAlarms()
        worktimer.Dispose()
        synchronizationtimer.Dispose()
        quarterindex = -1
        timeEndPeriod(mediaresolution)
    End Sub

End Class
End Namespace
