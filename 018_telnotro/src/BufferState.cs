/*
 * One recyclable buffer: its array, capacity, requested size, last hand-out time and an atomically
 * updated reference count.
 */
using System.Threading;

namespace telnotro
{
    public class BufferState
    {
        public int bufferrefcount;
        public int buffermaxsize;
        public int buffersize;
        public long buffertimestamp;
        public byte[] bufferdata;

        public void AddRef() { System.Threading.Interlocked.Increment(ref bufferrefcount); }
        public void RemoveRef() { System.Threading.Interlocked.Decrement(ref bufferrefcount); }
    }
}
