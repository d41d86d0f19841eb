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
        Assert.True(timer.GetRelativeTimeStamp() - relative >= 40 * 10000L);
        Assert.InRange(absolute, DateTime.UtcNow.AddSeconds(-5).ToFileTimeUtc(), DateTime.UtcNow.AddSeconds(5).ToFileTimeUtc());
        Assert.True(quarter.WaitOne(5000));
        Assert.Equal(timer.GetDayIndex(), day);
        Assert.Equal(timer.GetQuarterIndex(), index);
        timer.Close();
    }
}
