/*
 * Hands out reusable byte buffers sized in whole kilobytes and frees idle ones on a timer.
 * GetBuffer and the timer callback share bufferlist and take turns through an AutoResetEvent used
 * as a lock. A buffer is reused when its refcount is 0 and its capacity fits. It is stamped with
 * the main timer's time when handed out, and the timer drops it once it has been free for longer
 * than RECLAIMINTERVAL milliseconds.
 */
using System.Collections.Generic;
using System.Threading;
using belnotec;
using dalbemex;

namespace telnotro
{
    public class BufferRecycler
    {
        #region FIELDS
        /// <summary>
        /// Serves both as the timer period and as the idle limit in milliseconds, so an unused
        /// buffer is removed between 8 and 16 seconds after it was last handed out.
        /// </summary>
        private const int RECLAIMINTERVAL = 8000;
        
        // Fields
        private List<BufferState> bufferlist = new List<BufferState>();
        /// <summary>
        /// Created signalled so the first WaitOne passes; each WaitOne is paired with a Set so the
        /// event acts as a lock.
        /// </summary>
        private AutoResetEvent bufferhandle = new AutoResetEvent(true);
        private MainTimer globaltimer;
        private bool issynchronous;

        // Thread
        private Timer reclaimtimer;
        #endregion
        #region COMMANDS
        /// <summary>
        /// The reclaim timer starts at once and fires every RECLAIMINTERVAL milliseconds until
        /// Close.
        /// </summary>
        public BufferRecycler(MainTimer timer, bool synchronous)
        {
            globaltimer = timer;
            issynchronous = synchronous;
            reclaimtimer = new System.Threading.Timer(new TimerCallback(reclaimtimerwork), null, RECLAIMINTERVAL, RECLAIMINTERVAL);
        }

        public void Close()
        {
            if (reclaimtimer != null)
                reclaimtimer.Change(Timeout.Infinite, Timeout.Infinite);
            reclaimtimer?.Dispose();
            reclaimtimer = null;
        }
        #endregion

        /// <summary>
        /// Returns the first free buffer whose capacity fits, not the smallest one. bufferrefcount
        /// is not changed here, so a returned buffer stays eligible for reuse until its holder
        /// calls AddRef.
        /// </summary>
        public BufferState GetBuffer(int size)
        {
            BufferState output = null;
            bufferhandle.WaitOne(); // lock
            if (issynchronous)
            {
                // in the offline conversion mode, all buffers can be returned at once
                // this prevents the recycler list from growing indefinitely
                bufferlist.ForEach(delegate (BufferState buffer)
                {
                    // In synchronous mode every call marks all buffers free, so a buffer handed
                    // out earlier can be handed out again; earlier buffers must be finished with
                    // before the next call.
                    buffer.bufferrefcount = 0;
                });
            }
            for (int i = 0; i < bufferlist.Count; i++)
            {
                if (bufferlist[i].bufferrefcount == 0)
                {
                    if (bufferlist[i].buffermaxsize >= size)
                    {
                        output = bufferlist[i];
                        output.buffersize = size;
                        output.buffertimestamp = globaltimer.GetRelativeTimeStamp();
                        break;
                    }
                }
            }
            if (output == null)
            {
                output = new BufferState();
                // Rounds down to whole kilobytes and adds one kilobyte: size 3000 gives 1024 +
                // 2048 = 3072, size 2048 also gives 3072, and size 0 gives 1024.
                output.buffermaxsize = 1024 + (1024 * (size / 1024));
                output.buffersize = size;
                output.buffertimestamp = globaltimer.GetRelativeTimeStamp();
                output.bufferdata = new byte[output.buffermaxsize];
                bufferlist.Add(output);
            }
            bufferhandle.Set(); // unlock
            return output;
        }

        private void reclaimtimerwork(object state)
        {
            long timestamp = globaltimer.GetRelativeTimeStamp();
            bufferhandle.WaitOne(); // lock
            // delete old buffers (after 8 seconds of no usage)
            bufferlist.RemoveAll(delegate (BufferState buffer)
            {
                // Timestamps are differenced and divided by TicksPerMillisecond, so they are
                // treated as ticks; a buffer with a nonzero refcount is kept whatever its age.
                return (buffer.bufferrefcount == 0 && ((timestamp - buffer.buffertimestamp) / System.TimeSpan.TicksPerMillisecond) > RECLAIMINTERVAL);
            });
            bufferhandle.Set(); // unlock
        }
    }
}
