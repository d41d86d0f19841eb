/*
 * Exercises MainTimer against the system clock and its date arithmetic. One test checks that the
 * relative and absolute timestamps advance and agree with UTC. It also checks that a Quarter event
 * arrives within five seconds carrying the timer's current day and quarter indices. The other test
 * checks the monthly launch date after a short month.
 */
using System;
using System.Threading;
using dalbemex;
using Xunit;

public class DalbemexTests
{
    [Fact]
    public void ClockRunsOnTheWinmmReplacementAndRaisesQuarter()
    {
        var timer = new MainTimer(0);
        var quarter = new ManualResetEvent(false);
        int day = -1, index = -1;
        timer.Quarter += (d, q) => { day = d; index = q; quarter.Set(); };
        long relative = timer.GetRelativeTimeStamp();
        long absolute = timer.GetAbsoluteTimeStamp();
        Thread.Sleep(50);
        // In 100 ns ticks, the FILETIME unit the absolute stamp is checked against, 40 * 10000 is
        // 40 ms, leaving slack below the 50 ms slept.
        Assert.True(timer.GetRelativeTimeStamp() - relative >= 40 * 10000L);
        Assert.InRange(absolute, DateTime.UtcNow.AddSeconds(-5).ToFileTimeUtc(), DateTime.UtcNow.AddSeconds(5).ToFileTimeUtc());
        Assert.True(quarter.WaitOne(5000));
        Assert.Equal(timer.GetDayIndex(), day);
        Assert.Equal(timer.GetQuarterIndex(), index);
        timer.Close();
    }

    [Fact]
    public void MonthlyAlarmKeepsItsDayAfterAShortMonth()
    {
        // 10000001 is every month; from 31 January the next launch after 1 March is 31 March.
        DateTime launch = MainTimer.GetLaunchDate(new DateTime(2025, 3, 1, 12, 0, 0), new DateTime(2025, 1, 31, 8, 0, 0), 10000001);
        Assert.Equal(new DateTime(2025, 3, 31, 8, 0, 0), launch);
    }
}
