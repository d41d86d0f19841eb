/*
 * Runs a pool of worker threads that read text from video frames. PassBitmap spreads incoming
 * frames round-robin over small per-thread queues. Each worker greyscales its frame with the
 * device's mask, calls the derived class's processbitmap, and reports a reading through the
 * metadata callback only after the same reading repeats a per-device number of times. Per-device
 * settings and direction data live in devicestore, guarded by devicehandle. Attach starts the
 * workers and a timer that purges stale direction entries and reports the isenginelicensed result;
 * Detach stops both, and frames passed while detached are released at once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using belnotec;
using telnotro;
using dalbemex;
using talrito;

namespace drasario
{
    public abstract class LPREngineBase
    {
        #region Fields

        #region Protected

        /// <summary>
        /// Upper bound for worker threads; lprstates is always sized to this, so any clamped thread
        /// index fits.
        /// </summary>
        protected const int MAXTHREADS = 32;
        protected const int MAXDEVICES = 64;
        /// <summary>
        /// MASKBYTESIZE * 8 equals MASKBOOLSIZE (150 * 8 = 1200): getboolmask expands each mask
        /// byte into eight flags.
        /// </summary>
        protected const int MASKBYTESIZE = 150;
        protected const int MASKBOOLSIZE = 1200;
        /// <summary>
        /// Maximum frames waiting per worker; PassBitmap moves on to the next worker once a queue
        /// holds this many.
        /// </summary>
        protected const int QUEUESIZE = 3;

        protected MainTimer maintimer;  // main timer instance
        protected string lprbasepath;   // module folder
        protected int lprinitthreads;   // specified threads
        protected int lprrealthreads;   // real LPR threads
        protected double lprquality;       // quality of LPR
        protected string lprcodelist;   // code list of regions
        protected int lprproductid;     // OCR/LPR product id
        protected string lprproductkey; // OCR/LPR product key
        protected string lprproductversion; // OCR/LPR product version
        protected string lprdemodigest; // demo digest
        protected long lprdemoexpiration;   // demo expiration
        protected int lprdevicecount;       // detected video device count
        protected int maxenginethreads;     // maximum engine threads supported

        protected MetaDataCallback metadatacallback;      // data callback

        protected LPRThreadState[] lprstates;  // threads states

        /// <summary>
        /// Per-worker state: its thread, the events that wake or stop it, and its frame queue,
        /// which queuehandle guards because PassBitmap and the worker both touch it.
        /// </summary>
        protected class LPRThreadState
        {
            [DllImport("user32.dll")]
            private static extern IntPtr CallNextHookEx(IntPtr hhk, int ncode, IntPtr wparam, IntPtr lparam);

            public HookDelegate hookproc;
            public IntPtr hookhandle;
            public int lprindex;
            public Thread lprthread;
            public IntPtr lprenginehandle;
            public IntPtr lprparamshandle;
            /// <summary>
            /// Set by Detach to end the worker loop; it sits before datahandle in the wait array,
            /// so a stop request wins when both are signalled.
            /// </summary>
            public ManualResetEvent closehandle = new ManualResetEvent(false);
            /// <summary>
            /// Stays set while the queue has items; the worker resets it only after draining the
            /// last one.
            /// </summary>
            public ManualResetEvent datahandle = new ManualResetEvent(false);
            /// <summary>
            /// Starts signalled and is used as a lock around dataqueue, released with Set after
            /// each access.
            /// </summary>
            public AutoResetEvent queuehandle = new AutoResetEvent(true);
            public Queue<LPRDataState> dataqueue = new Queue<LPRDataState>();
            public StringBuilder textbuilder = new StringBuilder(10);
            public byte[] textdata = new byte[50];
            public bool isrunning;

            public LPRThreadState(int index)
            {
                lprindex = index;
            }

            /// <summary>
            /// Hook procedure: non-negative codes are answered here, returning 1 for code 3 and 0
            /// for every other such code; negative codes go straight to CallNextHookEx as the hook
            /// chain requires.
            /// </summary>
            public IntPtr HookWindow(int ncode, IntPtr wparam, IntPtr lparam)
            {
                if (ncode >= 0)
                {
                    if (ncode == 3)
                    {
                        return new IntPtr(1);
                    }
                    return new IntPtr(0);
                }
                else
                {
                    return CallNextHookEx(hookhandle, ncode, wparam, lparam);
                }
            }
        }

        protected class LPRDataState
        {
            public short deviceid;
            public long timestamp;
            public MediaSample sample;
            public BufferState bitmap;
        }

        /// <summary>
        /// Settings and reading state for one device. Readings must repeat lphreshold times in a
        /// row before they are sent, and each distinct text gets a DirectionContext.
        /// </summary>
        protected class LPRDeviceState
        {
            /// <summary>
            /// Used as the System.Threading.Timer period in milliseconds, so stale-plate purging
            /// runs every ten seconds.
            /// </summary>
            public const long DIRECTIONCLEARINTERVAL = 10000;
            /// <summary>
            /// Age limit compared with maintimer relative timestamps; entries not seen for longer
            /// are dropped.
            /// </summary>
            public const long DIRECTIONCLEARTIME = 200000000;

            public short deviceid;
            public int lphreshold = 1;
            public int lpminwidth = 100;
            public int lpmaxwidth = 400;
            public int lpangle;
            public int lpgrammar;
            /// <summary>
            /// Below 1000 this is an area ratio in percent; from 1000 upward the excess over 1000
            /// is a pixel distance (see DirectionContext).
            /// </summary>
            public int lpdelta = 150;
            /// <summary>
            /// Consecutive count of the reading held in lplast.
            /// </summary>
            public int lpcounter;
            public string lplast = "";
            public bool[] mask;
            public Dictionary<string, DirectionContext> directionstore = new Dictionary<string, DirectionContext>();

            public LPRDeviceState(short id)
            {
                deviceid = id;
            }

            public void RemovePlate(string plate)
            {
                directionstore.Remove(plate);
            }

            /// <summary>
            /// Collects keys first and removes afterwards, because removing entries from a
            /// Dictionary while enumerating it throws.
            /// </summary>
            public void TryRemovePlates(long timestamp)
            {
                List<string> removelist = new List<string>();
                foreach (var item in directionstore)
                {
                    if ((timestamp - item.Value.lastseen) > DIRECTIONCLEARTIME)
                    {
                        removelist.Add(item.Key);
                    }
                }
                removelist.ForEach((key) => { directionstore.Remove(key); });
            }
        }

        /// <summary>
        /// Movement of one text across frames. Rectangles are keyed by timestamp in a SortedList,
        /// so index 0 is the oldest sighting and the last index is the newest. direction stays -1
        /// until an evaluation runs with at least two rectangles.
        /// </summary>
        protected class DirectionContext
        {
            public int direction = -1;
            public SortedList<long, IntRectangle> directionlist = new SortedList<long, IntRectangle>(4);
            public long lastseen;

            /// <summary>
            /// With under two rectangles nothing changes and direction stays -1. Otherwise it
            /// becomes 0 (no clear movement), 1 or 2.
            /// </summary>
            public void EvaluateLPR(int delta)
            {
                if (directionlist.Count < 2)
                {
                    return;
                }
                direction = 0;
                // Area mode: with delta 150, growth by more than 1.5 times gives 1, and shrinking
                // below 100/150 (about 0.667) gives 2. Example: first area 10000, last 16000,
                // ratio 1.6 > 1.5, so direction 1.
                if (delta < 1000)
                {
                    long firstarea = directionlist.Values[0].Area;
                    long lastarea = directionlist.Values[directionlist.Count - 1].Area;
                    double diff = lastarea / (double)firstarea;
                    if (lastarea >= firstarea)
                    {
                        if (diff > delta / 100.0)
                        {
                            direction = 1;
                            return;
                        }
                    }
                    else
                    {
                        if (diff < 100.0 / delta)
                        {
                            direction = 2;
                            return;
                        }
                    }
                }
                else
                {
                    // Position mode: delta 1020 means a 20 pixel threshold. The top and bottom
                    // edges must both move at least that far, in the same vertical direction.
                    delta -= 1000;
                    IntRectangle firstrect = directionlist.Values[0];
                    IntRectangle lastrect = directionlist.Values[directionlist.Count - 1];
                    int firstdiff = lastrect.top - firstrect.top;
                    int lastdiff = (lastrect.top + lastrect.height) - (firstrect.top + firstrect.height);
                    if ((Math.Abs(firstdiff) >= delta) && (Math.Abs(lastdiff) >= delta) && (Math.Sign(firstdiff) == Math.Sign(lastdiff)))
                    {
                        // Positive difference (edges moved down in image coordinates) gives 1, and
                        // upward movement gives 2. Example: top +30 and bottom +25 with threshold
                        // 20 give 1.
                        direction = Math.Sign(firstdiff) > 0 ? 1 : 2;
                    }
                }
            }

            /// <summary>
            /// Always uses horizontal position. The left and right edges must both shift at least
            /// delta pixels the same way; delta 1000 or more has 1000 subtracted, as in
            /// EvaluateLPR. Leftward gives 3, rightward 4, otherwise 0.
            /// </summary>
            public void EvaluateUIC(int delta)
            {
                if (directionlist.Count < 2)
                {
                    return;
                }
                direction = 0;
                if (delta >= 1000)
                {
                    delta -= 1000;
                }
                IntRectangle firstrect = directionlist.Values[0];
                IntRectangle lastrect = directionlist.Values[directionlist.Count - 1];
                int firstdiff = lastrect.left - firstrect.left;
                int lastdiff = (lastrect.left + lastrect.width) - (firstrect.left + firstrect.width);
                if ((Math.Abs(firstdiff) >= delta) && (Math.Abs(lastdiff) >= delta) && (Math.Sign(firstdiff) == Math.Sign(lastdiff)))
                {
                    direction = Math.Sign(firstdiff) < 0 ? 3 : 4;
                }
            }
        }

        /// <summary>
        /// Initially-set AutoResetEvents used as locks: devicehandle guards devicestore and every
        /// LPRDeviceState, and licensehandle keeps the timer's licence check from overlapping
        /// worker 0's shutdown.
        /// </summary>
        protected AutoResetEvent devicehandle = new AutoResetEvent(true);
        protected AutoResetEvent licensehandle = new AutoResetEvent(true);
        protected Dictionary<short, LPRDeviceState> devicestore = new Dictionary<short, LPRDeviceState>();

        #endregion

        #region Public

        /// <summary>
        /// 0 while detached; PassBitmap, Detach and the timer callback all test it before doing
        /// work.
        /// </summary>
        public int attachstate;     // attach state
        public int attachcounter = 4;
        public int demostate;       // demo state

        #endregion

        #region Private

        /// <summary>
        /// Serializes PassBitmap callers so balanceindex advances consistently.
        /// </summary>
        private AutoResetEvent balancehandle = new AutoResetEvent(true);
        /// <summary>
        /// Worker queue tried first by the next PassBitmap call; it always advances past each queue
        /// tried, keeping the spread round-robin.
        /// </summary>
        private int balanceindex;

        /// <summary>
        /// Only slot 0 is set or read here: it holds the callback that receives the licence result.
        /// </summary>
        private Action<bool>[] statecallbacks = new Action<bool>[10];

        private Timer directiontimer;

        #endregion

        #endregion

        #region Constructor

        /// <summary>
        /// Clamps the requested thread count to MAXTHREADS, so 40 becomes 32. Attach may lower it
        /// further to maxenginethreads.
        /// </summary>
        public LPREngineBase(MainTimer timer, string basepath, int threads)
        {
            maintimer = timer;

            if (threads > MAXTHREADS)
            {
                threads = MAXTHREADS;
            }
            lprbasepath = basepath;
            lprinitthreads = threads;
            lprrealthreads = threads;

            lprstates = new LPRThreadState[MAXTHREADS];
        }

        #endregion

        #region Abstract Methods

        public abstract bool GetReadyState(out bool installed);
        public abstract void ActivateDemo(string activation);
        public abstract string ReadAllSystemsData();
        public abstract string ReadUsedSystemsData();
        public abstract bool SaveUsedSystemsData(string systems);

        protected abstract void initdevicelicense();
        protected abstract bool isenginelicensed();
        protected abstract void onreattach();
        protected abstract void onthreadstart(LPRThreadState state);
        protected abstract void onthreadstop(LPRThreadState state);
        protected abstract TextItem processbitmap(LPRThreadState threadstate, int bitmapheight, int bitmapwidth, int bitmapstride, byte[] greybitmap, int minwidth, int maxwidth, int angle, int grammar);

        #endregion

        #region Public Methods

        public void ProvideMetaData(MetaDataCallback datacallback)
        {
            metadatacallback = datacallback;
        }

        public void ProvideStateCallbacks(Action<bool> licensecallback)
        {
            statecallbacks[0] = licensecallback;
        }

        public void GetProduct(out int productid, out string productkey, out string productversion)
        {
            productid = lprproductid;
            productkey = lprproductkey;
            productversion = lprproductversion;
        }

        public void GetDemo(out string demodigest, out long demoexpiration)
        {
            demodigest = lprdemodigest;
            demoexpiration = lprdemoexpiration;
        }

        public int GetDeviceCount()
        {
            return lprdevicecount;
        }

        /// <summary>
        /// Stores the quality scaled down by 1000, so 750 becomes 0.75.
        /// </summary>
        public void SetParams(int quality)
        {
            lprquality = quality / 1000.0;
        }

        public void SetCodeList(string codelist)
        {
            lprcodelist = codelist;
        }

        /// <summary>
        /// Takes devicehandle so workers never see a half-updated device. Threshold 0 removes the
        /// device; -1 keeps the numeric settings and replaces only the mask; any other value
        /// replaces all settings. A device missing from the store is created with default settings
        /// unless the threshold is 0.
        /// </summary>
        public void SetDevice(short deviceid, int threshold, int minwidth, int maxwidth, int angle, int grammar, int delta, byte[] mask)
        {
            devicehandle.WaitOne();
            bool exist = devicestore.ContainsKey(deviceid);
            // remove on zero threshold (disabled threshold)
            if (threshold == 0)
            {
                if (exist)
                {
                    devicestore.Remove(deviceid);
                }
            }
            else
            {
                LPRDeviceState state;
                if (!exist)
                {
                    state = new LPRDeviceState(deviceid);
                    devicestore.Add(deviceid, state);
                }
                else
                {
                    state = devicestore[deviceid];
                }
                // negative threshold -> only setting mask
                if (threshold != -1)
                {
                    state.lphreshold = threshold;
                    state.lpminwidth = minwidth;
                    state.lpmaxwidth = maxwidth;
                    state.lpangle = angle;
                    state.lpgrammar = grammar;
                    state.lpdelta = delta;
                }
                // The mask is replaced on every non-removing call, so a null mask or an all-0xFF
                // mask clears masking.
                state.mask = getboolmask(mask);
            }
            devicehandle.Set();
        }

        public void Attach()
        {
            // Set to 1 before initdevicelicense runs; workers drop frames while more devices are
            // configured than this count.
            lprdevicecount = 1;
            initdevicelicense();

            // calculate real threads count
            lprrealthreads = lprinitthreads;
            // The running thread count is the smaller of the requested count and maxenginethreads,
            // e.g. 8 requested with 4 supported runs 4.
            if (maxenginethreads < lprrealthreads)
            {
                lprrealthreads = maxenginethreads;
            }

            // run lpr threads
            for (int n = 0; n < lprrealthreads; ++n)
            {
                // Thread states are reused across attaches; closehandle must be reset, or a state
                // stopped by a previous Detach would end its new thread immediately.
                if (lprstates[n] == null)
                {
                    lprstates[n] = new LPRThreadState(n);
                }
                lprstates[n].closehandle.Reset();
                lprstates[n].lprthread = new Thread(lprthreadwork);
                lprstates[n].lprthread.Start(lprstates[n]);
            }
            attachstate = 1;

            attachcounter = 0;
            // Purge and licence timer; Detach stops and disposes it.
            directiontimer = new Timer(directiontimercallback, null, LPRDeviceState.DIRECTIONCLEARINTERVAL, LPRDeviceState.DIRECTIONCLEARINTERVAL);
        }

        /// <summary>
        /// Signals each worker and joins it before clearing attachstate, so no worker is still
        /// running when the timer is disposed.
        /// </summary>
        public void Detach()
        {
            if (attachstate == 0)
            {
                return;
            }

            // stop lpr threads
            for (int n = 0; n < lprrealthreads; ++n)
            {
                lprstates[n].closehandle.Set();
                lprstates[n].lprthread.Join();
            }

            attachstate = 0;
            // Change(-1, -1) disables further timer callbacks before disposal.
            directiontimer.Change(-1, -1);
            directiontimer.Dispose();
        }

        /// <summary>
        /// The order matters: workers are stopped before onreattach and restarted after it, so the
        /// derived engine never changes state under running threads.
        /// </summary>
        public void Reattach()
        {
            Detach();
            onreattach();
            Attach();
        }

        /// <summary>
        /// Caller hands over one bitmap reference: it is either queued for a worker, which releases
        /// it later, or released here when detached or when every queue is full.
        /// </summary>
        public void PassBitmap(short deviceid, long timestamp, MediaSample sample, BufferState bitmap)
        {
            if (attachstate == 0)
            {
                bitmap.RemoveRef();
                return;
            }
            int balancecount = 0;
            balancehandle.WaitOne();
            // Tries each worker once, starting at balanceindex. Example with 3 workers,
            // balanceindex 1, and queue 1 full: the frame goes to queue 2 and balanceindex wraps
            // to 0.
            do
            {
                // Despite its name, this stays true while the frame is still unplaced and turns
                // false once it has been queued.
                bool canstored = true;
                lprstates[balanceindex].queuehandle.WaitOne();
                if (lprstates[balanceindex].dataqueue.Count < QUEUESIZE)
                {
                    // push data
                    LPRDataState data = new LPRDataState() { deviceid = deviceid, timestamp = timestamp, sample = sample, bitmap = bitmap };
                    lprstates[balanceindex].dataqueue.Enqueue(data);
                    // set handle event
                    lprstates[balanceindex].datahandle.Set();
                    canstored = false;
                }
                lprstates[balanceindex].queuehandle.Set();
                // increment state queue
                balanceindex++;
                if (balanceindex == lprrealthreads)
                {
                    balanceindex = 0;
                }
                // store to free queue
                if (!canstored)
                {
                    break;
                }
                ++balancecount;
            } while (balancecount != lprrealthreads);

            // all queues are full (skip frame)
            if (balancecount == lprrealthreads)
            {
                bitmap.RemoveRef();
            }
            balancehandle.Set();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Worker loop: waits for data or close, dequeues one frame, reads device settings under
        /// devicehandle, recognizes text, and applies the repeat-count and direction rules before
        /// calling metadatacallback. The frame reference is released on every path after dequeue.
        /// </summary>
        private void lprthreadwork(object state)
        {
            var threadstate = (LPRThreadState)state;

            onthreadstart(threadstate);

            threadstate.isrunning = true;
            WaitHandle[] handles = new WaitHandle[] { threadstate.closehandle, threadstate.datahandle };
            bool[] mask = null;
            int minwidth = 0;
            int maxwidth = 0;
            int angle = 0;
            int grammar = 0;
            while (true)
            {
                // wait for approptiate handles
                if (WaitHandle.WaitAny(handles) == 0)
                {
                    break;
                }
                LPRDataState data;
                threadstate.queuehandle.WaitOne();
                data = threadstate.dataqueue.Dequeue();
                // Resetting only when empty keeps datahandle set while frames remain, so the next
                // wait returns at once.
                if (threadstate.dataqueue.Count == 0)
                {
                    threadstate.datahandle.Reset();
                }
                threadstate.queuehandle.Set();

                devicehandle.WaitOne();

                // skip when more devices are set than licensed
                if (devicestore.Count > lprdevicecount)
                {
                    data.bitmap.RemoveRef();
                    devicehandle.Set();
                    continue;
                }
                // try to get device params
                if (devicestore.TryGetValue(data.deviceid, out LPRDeviceState devicestate))
                {
                    mask = devicestate.mask;
                    minwidth = devicestate.lpminwidth;
                    maxwidth = devicestate.lpmaxwidth;
                    angle = devicestate.lpangle;
                    grammar = devicestate.lpgrammar;
                }
                devicehandle.Set();

                // no need to process without device
                if (devicestate == null)
                {
                    data.bitmap.RemoveRef();
                    continue;
                }

                // convert bitmap to greyscale
                int bitmapwidth = 0;
                int bitmapheight = 0;
                int stride = 0;
                byte[] greybitmap = VABitmap.GreyScale(data.bitmap.bufferdata, ref bitmapwidth, ref bitmapheight, ref stride, mask);
                if (greybitmap != null)
                {
                    // start recognize
                    TextItem item = processbitmap(threadstate, bitmapheight, bitmapwidth, stride, greybitmap, minwidth, maxwidth, angle, grammar);
                    if ((item != null) && (metadatacallback != null))
                    {
                        // The text plus optional "|system" suffix is the reading whose repeats are
                        // counted; direction contexts are keyed by the bare text.
                        string fullitem = item.textstring + (string.IsNullOrEmpty(item.textsystem) ? "" : "|" + item.textsystem);
                        devicehandle.WaitOne();
                        // first look for direction context by plate code
                        bool exists = devicestate.directionstore.TryGetValue(item.textstring, out DirectionContext context);
                        if (!exists)
                        {
                            context = new DirectionContext();
                            devicestate.directionstore.Add(item.textstring, context);
                            // A new text restarts the repeat count.
                            devicestate.lpcounter = 0;
                        }
                        // we can always add new rect in list
                        if (context.direction == -1)
                        {
                            context.directionlist[data.timestamp] = item.GetAbsoluteRect();
                            // Above 40 entries the one just before the newest is removed, keeping
                            // the oldest and newest rectangles that the evaluations compare.
                            if (context.directionlist.Count > 40)
                            {
                                context.directionlist.RemoveAt(context.directionlist.Count - 2);
                            }
                        }

                        context.lastseen = data.timestamp;

                        // check counter state
                        if (devicestate.lplast == fullitem)
                        {
                            devicestate.lpcounter += 1;
                            // Guards against int overflow; resetting to the threshold makes this
                            // reading send at once.
                            if (devicestate.lpcounter == int.MaxValue)
                            {
                                devicestate.lpcounter = devicestate.lphreshold;
                            }
                        }
                        else
                        {
                            devicestate.lplast = fullitem;
                            devicestate.lpcounter = 1;
                        }

                        // Example with threshold 3: readings A, A, A give counts 1, 2, 3, so the
                        // third is sent and the count returns to 0; a fourth A starts again at 1.
                        bool issend = (devicestate.lpcounter >= devicestate.lphreshold);
                        if (issend)
                        {
                            if (context.direction == -1)
                            {
                                if (item.type == 'L')
                                {
                                    context.EvaluateLPR(devicestate.lpdelta);
                                }
                                else
                                {
                                    context.EvaluateUIC(devicestate.lpdelta);
                                }
                            }
                            // A context still at -1 (fewer than two rectangles) is reported as 0.
                            item.textdirection = Math.Max(context.direction, 0);
                            devicestate.lpcounter = 0;
                        }

                        devicehandle.Set();

                        // The callback runs after devicehandle is released, so it cannot block
                        // other workers or SetDevice.
                        if (issend)
                        {
                            item.sample = data.sample;
                            item.bitmapdata = data.bitmap.bufferdata;
                            item.bitmapsize = data.bitmap.buffersize;
                            item.bitmapwidth = bitmapwidth;
                            item.bitmapheight = bitmapheight;

                            var list = new MetaItemList { item };
                            metadatacallback((short)DataTypes.AnpteData, data.deviceid, list);
                        }
                    }
                }
                data.bitmap.RemoveRef();
            }

            // show result only for most useful thread
            if (threadstate.lprindex == 0)
            {
                licensehandle.WaitOne();
            }

            threadstate.isrunning = false;
            onthreadstop(threadstate);

            // show result only for most useful thread
            if (threadstate.lprindex == 0)
            {
                licensehandle.Set();
            }
        }

        /// <summary>
        /// Expects at least MASKBYTESIZE bytes. A null mask, or one where every byte is 0xFF,
        /// yields null, meaning no masking. Otherwise bits expand most significant first, so byte
        /// 0x80 gives true followed by seven false.
        /// </summary>
        private bool[] getboolmask(byte[] mask)
        {
            if (mask == null)
            {
                return null;
            }

            bool maskactive = false;
            for (int n = 0; n < MASKBYTESIZE; ++n)
            {
                if (mask[n] != byte.MaxValue)
                {
                    maskactive = true;
                    break;
                }
            }
            if (!maskactive)
            {
                return null;
            }

            bool[] boolmask = new bool[MASKBOOLSIZE];
            int boolindex = 0;
            for (int n = 0; n < MASKBYTESIZE; ++n)
            {
                for (int c = 7; c >= 0; --c)
                {
                    boolmask[boolindex] = isbitset(mask[n], c);
                    ++boolindex;
                }
            }
            return boolmask;
        }

        private bool isbitset(int value, int bit)
        {
            return ((value >> bit) & 1) == 1;
        }

        /// <summary>
        /// Runs on a thread-pool thread every DIRECTIONCLEARINTERVAL milliseconds: it drops
        /// direction entries older than DIRECTIONCLEARTIME, then reports licence state.
        /// </summary>
        private void directiontimercallback(object state)
        {
            if (attachstate == 0)
            {
                return;
            }
            long timestamp = maintimer.GetRelativeTimeStamp();
            devicehandle.WaitOne();
            foreach (var device in devicestore)
            {
                device.Value.TryRemovePlates(timestamp);
            }
            devicehandle.Set();

            // While worker 0 is not running, true is reported without asking the engine.
            bool result = true;
            licensehandle.WaitOne();
            if (lprstates[0].isrunning)
            {
                result = isenginelicensed();
            }
            if (statecallbacks[0] != null)
            {
                statecallbacks[0](result);
            }
            licensehandle.Set();
        }

        #endregion
    }
}
