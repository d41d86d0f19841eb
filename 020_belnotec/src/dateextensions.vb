''' <summary>
''' Rounds dates and time spans to whole seconds by removing the millisecond part and, when needed,
''' adding one second. The how argument picks the mode: 0 rounds half up at 500 ms, 1 always adds
''' the second, and any other value only truncates.
''' </summary>
Public Module DateExtensions

    Public Function RoundSecond(ByVal input As Date, Optional ByVal how As Int32 = 0) As Date
        ' Example: 12:00:00.700 with how 0 gives 12:00:01, and with how 1 even 12:00:00.000
        ' becomes 12:00:01.
        If (how = 0 AndAlso input.Millisecond >= 500) OrElse how = 1 Then
            Dim result As Date = input.AddMilliseconds(-input.Millisecond)
            result = result.AddSeconds(1)
            Return result
        End If
        Return input.AddMilliseconds(-input.Millisecond)
    End Function

    Public Function RoundSecond(ByVal input As TimeSpan, Optional ByVal how As Int32 = 0) As TimeSpan
        If (how = 0 AndAlso input.Milliseconds >= 500) OrElse how = 1 Then
            Dim result As TimeSpan = input.Subtract(TimeSpan.FromMilliseconds(input.Milliseconds))
            result = result.Add(TimeSpan.FromSeconds(1))
            Return result
        End If
        Return input.Subtract(TimeSpan.FromMilliseconds(input.Milliseconds))
    End Function

    Public Function RoundTicksToSecond(ByVal input As Date) As Date
        ' The remainder covers every tick past the whole second, so sub-millisecond ticks are
        ' cleared as well.
        Dim ticks As Long = input.Ticks Mod TimeSpan.TicksPerSecond
        If input.Millisecond < 500 Then
            Return input.AddTicks(-ticks)
        Else
            Return input.AddTicks(TimeSpan.TicksPerSecond - ticks)
        End If
    End Function

End Module
