/*
 * Provides millisecond timestamps from the Windows multimedia timer. A once-per-second thread-pool
 * timer raises Quarter whenever the local quarter of an hour changes, and Alarm for each
 * registered alarm whose date has come. The constructor raises the system timer resolution with
 * timeBeginPeriod, takes a first UTC/timeGetTime reference pair and starts the timers; Close
 * disposes them and undoes the resolution change. Three AutoResetEvents, created signaled, act as
 * non-reentrant locks: timerhandle guards the timestamp state, alarmhandle the alarm dictionary
 * and workhandle the work tick.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.VisualBasic;
using System.Collections.Generic;

namespace dalbemex
{
    public class MainTimer
    {
        /// <summary>
        /// Day is 0 for Monday through 6 for Sunday, as GetDayIndex computes it; quarter is 0 to 95
        /// within the local day.
        /// </summary>
        public delegate void QuarterEventHandler(int day, int quarter);

        public event QuarterEventHandler Quarter;

        public delegate void AlarmEventHandler(int id);

        public event AlarmEventHandler Alarm;

        /// <summary>
        /// Mirrors the native TIMECAPS layout of two unsigned 32-bit periods in milliseconds, so
        /// Marshal.SizeOf gives the size timeGetDevCaps expects.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct MediaTimeCaps
        {
            public uint wPeriodMin;

            public uint wPeriodMax;
        }

        [DllImport("winmm.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        private static extern uint timeGetDevCaps(ref MediaTimeCaps ptc, uint cbtc);

        [DllImport("winmm.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        private static extern uint timeBeginPeriod(uint uPeriod);

        [DllImport("winmm.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        private static extern uint timeEndPeriod(uint uPeriod);

        /// <summary>
        /// Returns milliseconds since system start as a 32-bit value that wraps to zero after about
        /// 49.7 days.
        /// </summary>
        [DllImport("winmm.dll", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true), System.Security.SuppressUnmanagedCodeSecurity]
        private static extern uint timeGetTime();

        private const long MAXDWORD = 0xFFFFFFFFL;

        private Timer synchronizationtimer, worktimer;

        /// <summary>
        /// Period passed to timeBeginPeriod, at least 1 ms; Close passes the same value to
        /// timeEndPeriod, which must match.
        /// </summary>
        private uint mediaresolution;

        /// <summary>
        /// State for GetRelativeTimeStamp: the last result in 100 ns units and how many wraps of
        /// timeGetTime have been seen.
        /// </summary>
        private long medialasttime, mediatimeoverflow;

        private DateTime startdate;

        /// <summary>
        /// Reference pair set by synchronize: UTC file time in milliseconds and the timeGetTime
        /// reading taken at that moment.
        /// </summary>
        private long startvalue, starttime;

        /// <summary>
        /// Resynchronization interval in seconds; zero or less leaves the synchronization timer
        /// disabled.
        /// </summary>
        private int synchronization;

        private AutoResetEvent timerhandle, alarmhandle, workhandle;
        /// <summary>
        /// Last quarter reported; -1 makes the first work tick raise Quarter.
        /// </summary>
        private int quarterindex;
        private Dictionary<int, TimerAlarm> alarms;

        /// <summary>
        /// alarmperiod 0 means one-shot, values above 10000000 mean that many months beyond
        /// 10000000, other values mean minutes; alarmday keeps the wanted day of month for monthly
        /// alarms.
        /// </summary>
        private class TimerAlarm
        {
            public int alarmid;

            public DateTime alarmdate;

            public int alarmperiod;

            public int alarmday;

            public TimerAlarm(int id, DateTime date, int period)
            {
                alarmid = id;
                alarmdate = date;
                alarmperiod = period;
                alarmday = date.Day;
            }
        }

        public MainTimer(int sync)
        {
            timerhandle = new AutoResetEvent(true);
            alarmhandle = new AutoResetEvent(true);
            workhandle = new AutoResetEvent(true);
            alarms = new Dictionary<int, TimerAlarm>();

            synchronization = sync;
            quarterindex = -1;
            mediaresolution = 1;

            MediaTimeCaps mdtc = new MediaTimeCaps();

            // Return code is ignored; the 1 ms default is kept unless the reported minimum period
            // is larger.
            timeGetDevCaps(ref mdtc, (uint)Marshal.SizeOf(mdtc));

            if (mdtc.wPeriodMin > mediaresolution)
            {
                mediaresolution = mdtc.wPeriodMin;
            }

            timeBeginPeriod(mediaresolution);

            synchronize();

            if (synchronization > 0)
            {
                // Due time and period are both the interval in milliseconds, so sync 60 reanchors
                // absolute timestamps every 60000 ms.
                synchronizationtimer = new Timer(this.synchronizationtimerelapsed, null, synchronization * 1000, synchronization * 1000);
            }
            else
            {
                // -1 is Timeout.Infinite for both values, so the callback never runs but Close can
                // still dispose the timer.
                synchronizationtimer = new Timer(this.synchronizationtimerelapsed, null, -1, -1);

            }

            worktimer = new Timer(this.worktimerelapsed, null, 1000, 1000);
        }


        private void synchronize()
        {
            DateTime n;
            uint t;

            n = System.DateTime.UtcNow;
            t = timeGetTime();

            startdate = n;
            starttime = t;

            // ToFileTimeUtc counts 100 ns ticks since 1601; dividing by 10000 gives milliseconds.
            startvalue = (long)Math.Round(startdate.ToFileTimeUtc() / 10000.0);
        }

        /// <summary>
        /// Returns UTC time in file-time units (100 ns), built from timeGetTime milliseconds
        /// elapsed since the last synchronize. Example: startvalue S, starttime 5000 and t 5250
        /// give (S + 250) * 10000.
        /// </summary>
        public long GetAbsoluteTimeStamp()
        {
            long result;
            uint t;

            timerhandle.WaitOne();

            t = timeGetTime();

            // A reading below the reference means timeGetTime wrapped, so the elapsed difference
            // would be negative; reanchoring restarts from the current clock.
            if (t < starttime)
            {
                synchronize();

                t = timeGetTime();
            }

            result = 10000L * (startvalue + (long)t - starttime);

            timerhandle.Set();

            return result;
        }

        /// <summary>
        /// Returns a rising count in 100 ns units that extends the 32-bit timeGetTime with an
        /// overflow counter kept across calls, so a wrap is only detected if calls come more often
        /// than once per wrap period.
        /// </summary>
        public long GetRelativeTimeStamp()
        {
            long result;

            timerhandle.WaitOne();

            result = mediatimeoverflow * MAXDWORD + (long)timeGetTime();
            result = result * 10000L;

            // A drop below the previous result means the counter wrapped; 42949672950000 equals
            // MAXDWORD * 10000, the same step later calls add through mediatimeoverflow.
            if (result < medialasttime)
            {
                mediatimeoverflow++;
                result = result + 42949672950000L;
            }

            medialasttime = result;

            timerhandle.Set();

            return result;
        }

        public uint GetTimeGetTime()
        {
            return timeGetTime();
        }

        public int GetDayIndex()
        {
            DateTime n;
            int i;

            n = DateAndTime.Now;

            // DayOfWeek numbers Sunday as 0, so subtracting 1 gives Monday 0 and Sunday -1,
            // remapped to 6.
            i = (int)n.DayOfWeek - 1;

            if (i == -1)
            {
                i = 6;
            }

            return i;
        }

        public int GetQuarterIndex()
        {
            DateTime n;
            int i;
            
            n = DateAndTime.Now;

            // Minutes since local midnight divided by 15, e.g. 13:47 gives 827 / 15 = 55.
            i = ((n.Hour * 60) + n.Minute) / 15;

            return i;
        }

        /// <summary>
        /// Returns false for a year outside 1000 to 3000, or for a one-shot alarm already before
        /// nowdate, which is also removed; a past periodic alarm is moved to its next launch after
        /// nowdate.
        /// </summary>
        public bool InstallAlarm(int id, DateTime alarmdate, int alarmperiod, DateTime nowdate)
        {
            bool result;
            DateTime d;

            d = alarmdate;

            if (alarmdate.Year < 1000 || alarmdate.Year > 3000)
            {
                result = false;
            }
            else
            {
                if (DateTime.Compare(alarmdate, nowdate) < 0)
                {
                    if (alarmperiod == 0)
                    {
                        RemoveAlarm(id);
                        return false;
                    }
                    else
                    {
                        d = GetLaunchDate(nowdate, alarmdate, alarmperiod);
                    }
                }

                alarmhandle.WaitOne();

                if (alarms.ContainsKey(id))
                {
                    alarms[id].alarmdate = d;
                    alarms[id].alarmperiod = alarmperiod;
                }
                else
                {
                    alarms.Add(id, new TimerAlarm(id, d, alarmperiod));
                }

                // Takes the day of the requested date, not of the moved one, so monthly alarms
                // return to that day; this overwrites the day the TimerAlarm constructor set.
                alarms[id].alarmday = alarmdate.Day;

                alarmhandle.Set();

                result = true;
            }

            return result;
        }

        public bool RemoveAlarm(int id)
        {
            bool result;

            alarmhandle.WaitOne();

            if (!alarms.ContainsKey(id))
            {
                result = false;
            }
            else
            {
                alarms.Remove(id);

                result = true;
            }

            alarmhandle.Set();

            return result;
        }

        public void RemoveAllAlarms()
        {
            alarmhandle.WaitOne();

            alarms.Clear();

            alarmhandle.Set();
        }

        /// <summary>
        /// Only calls Thread.Sleep; its precision follows the resolution set by timeBeginPeriod.
        /// </summary>
        public void WaitExact(int ms)
        {
            Thread.Sleep(ms);
        }

        public void Close()
        {
            RemoveAllAlarms();

            worktimer.Dispose();

            synchronizationtimer.Dispose();
            quarterindex = -1;

            // Pairs with the constructor's timeBeginPeriod using the same period.
            timeEndPeriod(mediaresolution);
        }

        /// <summary>
        /// Returns alarmdate unchanged when it is one-shot or still ahead, otherwise the first
        /// repetition strictly after nowdate.
        /// </summary>
        public static DateTime GetLaunchDate(DateTime nowdate, DateTime alarmdate, int alarmperiod)
        {
            DateTime result;
            int l;
            DateTime d;
            int m = default;

            if ((alarmperiod == 0) || DateTime.Compare(alarmdate, nowdate) > 0)
            {
                result = alarmdate;
            }
            else
            {
                // Monthly case estimates whole steps from elapsed days at 31 days per month.
                // Example: period 10000001 (m = 1), alarm Jan 15, now Apr 20 of a non-leap year:
                // 95 / 31 = 3, d = Apr 15, and the loop gives May 15.
                if (alarmperiod > 10000000)
                {
                    m = alarmperiod - 10000000;
                    l = m * 31;
                    l = (int)Conversion.Int(nowdate.Subtract(alarmdate).TotalDays / l);
                    d = alarmdate.AddMonths(l);
                }
                else
                {
                    // Conversion.Int floors, so d is the last whole-period point at or before
                    // nowdate. Example: alarm 08:00, now 08:47, period 15 gives 45, d = 08:45,
                    // then the loop yields 09:00.
                    l = (int)Conversion.Int(nowdate.Subtract(alarmdate).TotalMinutes / alarmperiod) * alarmperiod;
                    d = alarmdate.AddMinutes(l);
                }

                // Runs at least once, so a date landing exactly on nowdate still moves a full
                // period ahead.
                do
                {
                    if (alarmperiod > 10000000)
                    {
                        l += m;
                        d = alarmdate.AddMonths(l);
                    }
                    else
                    {
                        d = d.AddMinutes(alarmperiod);
                    }
                }
                while (DateTime.Compare(d, nowdate) <= 0);

                result = d;
            }

            return result;
        }

        /// <summary>
        /// Taking timerhandle keeps timestamp readers from seeing a half-updated reference pair.
        /// </summary>
        private void synchronizationtimerelapsed(object sender)
        {
            timerhandle.WaitOne();

            synchronize();

            timerhandle.Set();
        }

        private void worktimerelapsed(object sender)
        {
            int i, qtri;
            List<int> alarmlist = null, expiredlist = null;
            DateTime n;
            QuarterEventHandler quarterhandler;
            AlarmEventHandler alarmhandler;
            Dictionary<int, TimerAlarm>.Enumerator alarmenumerator = default;

            // A zero timeout makes this a try-lock: while the previous tick is still running its
            // handlers, this tick is skipped rather than queued.
            if (workhandle.WaitOne(0, false))
            {
                qtri = GetQuarterIndex();
                if (qtri != quarterindex)
                {
                    quarterindex = qtri;

                    // Copying the delegate first avoids calling null if the last handler
                    // unsubscribes between check and call.
                    quarterhandler = Quarter;

                    if (quarterhandler != null)
                    {
                        quarterhandler(GetDayIndex(), quarterindex);
                    }
                }

                alarmhandle.WaitOne();

                n = DateAndTime.Now;

                try
                {
                    // Fields of each TimerAlarm may change in place, but removals wait until after
                    // the loop because altering the dictionary during enumeration throws.
                    alarmenumerator = alarms.GetEnumerator();

                    while (alarmenumerator.MoveNext())
                    {
                        var a = alarmenumerator.Current;
                        if (DateTime.Compare(n, a.Value.alarmdate) >= 0)
                        {
                            if (alarmlist == null)
                            {
                                alarmlist = new List<int>();
                            }

                            alarmlist.Add(a.Key);

                            if (a.Value.alarmperiod == 0)
                            {
                                if (expiredlist == null)
                                {
                                    expiredlist = new List<int>();
                                }
                                expiredlist.Add(a.Key);
                            }
                            else
                            {
                                // A due alarm advances by just one period per tick, so one far
                                // behind fires on each tick until it catches up.
                                if (a.Value.alarmperiod > 10000000)
                                {
                                    i = a.Value.alarmperiod - 10000000;
                                    a.Value.alarmdate = a.Value.alarmdate.AddMonths(i);
                                    // AddMonths clamps to the month's end; this restores the
                                    // wanted day where the month allows. Example: alarmday 31, Feb
                                    // 28 plus one month gives Mar 28, then min(31, 31) - 28 = 3
                                    // days more reaches Mar 31.
                                    a.Value.alarmdate = a.Value.alarmdate.AddDays(Math.Min(a.Value.alarmday, DateTime.DaysInMonth(a.Value.alarmdate.Year, a.Value.alarmdate.Month)) - a.Value.alarmdate.Day);
                                }
                                else
                                {
                                    a.Value.alarmdate = a.Value.alarmdate.AddMinutes(a.Value.alarmperiod);
                                }
                            }
                        }
                    }
                }
                finally
                {
                    alarmenumerator.Dispose();
                }

                if (expiredlist != null)
                {
                    for (i = 0; i <= expiredlist.Count - 1; i++)
                    {
                        alarms.Remove(expiredlist[i]);
                    }
                }

                // Released before raising Alarm, so handlers can call InstallAlarm or RemoveAlarm
                // without blocking on the non-reentrant event.
                alarmhandle.Set();

                if (alarmlist != null)
                {
                    for (i = 0; i <= alarmlist.Count - 1; i++)
                    {
                        alarmhandler = Alarm;

                        if (alarmhandler != null)
                        {
                            alarmhandler(alarmlist[i]);
                        }
                    }
                }

                // Set last, so overlapping ticks stay skipped until all handlers return.
                workhandle.Set();
            }
        }
    }
}
