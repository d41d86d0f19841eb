/*
 * Distributes camera frames across a pool of recognition worker threads. It keeps only recognized
 * texts that each device has seen often enough, and estimates each plate's direction from how its
 * rectangle changes over time. Callers configure devices with SetAllDevice, start the workers and
 * a 10-second timer with Attach, then feed frames through PassBitmap. Each worker greyscales a
 * frame with the device mask, calls the subclass's processbitmap and passes accepted items to the
 * metadata callback. Workers, the timer and the setters share devicestore under devicehandle, and
 * Reattach and AddonLicensePackageSet stop the workers with Detach before calling onreattach and
 * attaching again.
 */
using belnotec;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace drasario
{
    public abstract class BaseLPREngine
    {
        /// <summary>
        /// Tracks one recognized text on one device: how often it was seen, when it was last seen,
        /// and a time-ordered history of its rectangles that is used to settle its direction.
        /// </summary>
        protected class PlateState
        {
            public string platetext;
            public int platecounter;
            public long platelastseen;
            /// <summary>
            /// -1 means no evaluation has run yet. EvaluateLPR and EvaluateUIC then set 0 when
            /// undecided or 1 to 4 for a direction, and the worker records no more rectangles once
            /// it leaves -1.
            /// </summary>
            public int platedirection = -1;
            /// <summary>
            /// Keyed by frame timestamp, so Values[0] is the oldest rectangle and the last value is
            /// the newest.
            /// </summary>
            public SortedList<long, IntRectangle> directionlist = new SortedList<long, IntRectangle>(4);
            public PlateState(string text)
            {
                this.platetext = text;
            }
            /// <summary>
            /// Compares only the oldest and newest rectangles. Below 1000, delta is an area ratio
            /// in percent: with 150, a ratio above 1.5 gives 1 and a ratio below 100/150 ≈ 0.667
            /// gives 2. From 1000 up, delta minus 1000 is a pixel distance that both the top and
            /// bottom edges must move in the same sign: with 1020, both moving +20 or more gives 1
            /// and both moving −20 or less gives 2. Anything else leaves 0.
            /// </summary>
            public void EvaluateLPR(int delta)
            {
                // With fewer than two rectangles nothing can be compared and platedirection stays
                // -1, so the worker evaluates again on a later hit.
                if (this.directionlist.Count < 2)
                    return;
                this.platedirection = 0;
                if (delta < 1000)
                {
                    long firstarea = this.directionlist.Values[0].GetArea();
                    long lastarea = this.directionlist.Values[this.directionlist.Count - 1].GetArea();
                    double difference = (double)lastarea / (double)firstarea;
                    if (lastarea >= firstarea)
                    {
                        if (difference > delta / 100.0)
                            this.platedirection = 1;
                    }
                    else if (difference < 100.0 / delta)
                    {
                        this.platedirection = 2;
                        return;
                    }
                }
                else
                {
                    delta -= 1000;
                    IntRectangle firstrect = this.directionlist.Values[0];
                    IntRectangle lastrect = this.directionlist.Values[this.directionlist.Count - 1];
                    int tdifference = lastrect.top - firstrect.top;
                    int bdifference = lastrect.top + lastrect.height - (firstrect.top + firstrect.height);
                    if (Math.Abs(tdifference) >= delta && Math.Abs(bdifference) >= delta && Math.Sign(tdifference) == Math.Sign(bdifference))
                        this.platedirection = (Math.Sign(tdifference) > 0) ? 1 : 2;
                }
            }
            /// <summary>
            /// Horizontal counterpart of EvaluateLPR, where delta (less 1000 if present) is the
            /// shift in pixels that both the left and right edges must make in the same sign.
            /// Example: with delta 150, left going from 300 to 120 and the right edge also moving
            /// −180 gives 3; the same shift rightward gives 4; otherwise 0.
            /// </summary>
            public void EvaluateUIC(int delta)
            {
                if (this.directionlist.Count < 2)
                    return;
                this.platedirection = 0;
                if (delta >= 1000)
                    delta -= 1000;
                IntRectangle firstrect = this.directionlist.Values[0];
                IntRectangle lastrect = this.directionlist.Values[this.directionlist.Count - 1];
                int ldifference = lastrect.left - firstrect.left;
                int rdifference = lastrect.left + lastrect.width - (firstrect.left + firstrect.width);
                if (Math.Abs(ldifference) >= delta && Math.Abs(rdifference) >= delta && Math.Sign(ldifference) == Math.Sign(rdifference))
                    this.platedirection = (Math.Sign(ldifference) < 0) ? 3 : 4;
            }
        }

        /// <summary>
        /// Per-device recognition settings and the plates seen on that device; workers, the timer
        /// and SetAllDevice access these under devicehandle.
        /// </summary>
        protected class LPRDeviceState
        {
            /// <summary>
            /// Plates not seen for longer than this many timestamp units are dropped by
            /// TryRemovePlates.
            /// </summary>
            private const long DIRECTIONCLEARTIME = 200000000;
            public int stateangle;
            public int statevalidate;
            /// <summary>
            /// Null means no masking; otherwise it holds the 1200 flags built by getboolmask and
            /// handed to GrayScale.
            /// </summary>
            public bool[] mask;
            public short deviceid;
            /// <summary>
            /// Number of hits a text needs before it is reported.
            /// </summary>
            public int statehreshold = 1;
            public int stateminwidth = 100;
            public int statemaxwidth = 400;
            public int statedelta = 150;
            public Dictionary<string, PlateState> platestore = new Dictionary<string, PlateState>();
            public LPRDeviceState(short id)
            {
                this.deviceid = id;
            }
            /// <summary>
            /// Collects the keys first because the dictionary cannot be changed while it is being
            /// enumerated.
            /// </summary>
            public void TryRemovePlates(long timestamp)
            {
                List<string> removelist = new List<string>();
                foreach (var pair in this.platestore)
                    if (timestamp - pair.Value.platelastseen > DIRECTIONCLEARTIME)
                        removelist.Add(pair.Key);
                removelist.ForEach(key => this.platestore.Remove(key));
            }
        }

        /// <summary>
        /// One queued frame; its bitmap holds a reference that the worker releases with RemoveRef
        /// after processing or dropping it.
        /// </summary>
        protected class LPRDataState
        {
            public short deviceid;
            public long timestamp;
            public MediaSample sample;
            public telnotro.BufferState bitmap;
        }

        /// <summary>
        /// Per-worker state. queuehandle starts signaled and serves as the lock around dataqueue,
        /// datahandle stays signaled while the queue has items, and closehandle asks the worker to
        /// stop.
        /// </summary>
        protected class LPRThreadState
        {
            public int lprindex;
            public System.Threading.Thread lprthread;
            public IntPtr lprenginehandle;
            public IntPtr lprparamshandle;
            public bool isrunning;
            public StringBuilder textbuilder = new StringBuilder(10);
            public byte[] textdata = new byte[50];
            public System.Threading.ManualResetEvent closehandle = new System.Threading.ManualResetEvent(false);
            public System.Threading.ManualResetEvent datahandle = new System.Threading.ManualResetEvent(false);
            public System.Threading.AutoResetEvent queuehandle = new System.Threading.AutoResetEvent(true);
            public Queue<LPRDataState> dataqueue = new Queue<LPRDataState>();
            public LPRThreadState(int index)
            {
                this.lprindex = index;
            }
        }

        protected const int MAXTHREADS = 32;
        protected const int MAXDEVICES = 64;
        protected const int MASKBYTESIZE = 150;
        protected const int MASKBOOLSIZE = 1200;
        /// <summary>
        /// Per-worker queue limit; PassBitmap drops a frame when every worker's queue already holds
        /// this many.
        /// </summary>
        protected const int QUEUESIZE = 3;
        /// <summary>
        /// These auto-reset events start signaled and serve as locks: WaitOne acquires and Set
        /// releases.
        /// </summary>
        protected System.Threading.AutoResetEvent devicehandle = new System.Threading.AutoResetEvent(true);
        protected System.Threading.AutoResetEvent licensehandle = new System.Threading.AutoResetEvent(true);
        private System.Threading.AutoResetEvent balancehandle = new System.Threading.AutoResetEvent(true);
        protected dalbemex.MainTimer maintimer;
        protected string lprserverpath;
        protected string lprenginepath;
        protected int lprinitthreads;
        protected int lprrealthreads;
        protected double lprquality;
        protected string lprcodelist;
        protected string lprruntimefile;
        protected int lprproductid;
        protected string lprproductkey;
        protected PlatformVersion lprproductversion;
        protected string lprdemodigest;
        protected long lprdemoexpiration;
        protected int lprdevicecount;
        protected int maxenginethreads;
        protected MetaDataCallback metadatacallback;
        protected Dictionary<short, LPRDeviceState> devicestore = new Dictionary<short, LPRDeviceState>();
        protected LPRThreadState[] lprstates;
        /// <summary>
        /// Next worker that PassBitmap tries; it advances round-robin under balancehandle.
        /// </summary>
        private int balanceindex;
        private System.Threading.Timer platetimer;
        /// <summary>
        /// Only slot 0, the license callback, is set and invoked.
        /// </summary>
        private Action<bool>[] statecallbacks = new Action<bool>[10];
        public int attachstate;
        public int attachcounter = 4;
        public int demostate;
        /// <summary>
        /// The thread count is capped at MAXTHREADS, and lprstates is sized to MAXTHREADS so thread
        /// states can be reused across Detach and Attach.
        /// </summary>
        public BaseLPREngine(dalbemex.MainTimer timer, string serverpath, string enginepath, int threads)
        {
            this.maintimer = timer;
            if (threads > MAXTHREADS)
                threads = MAXTHREADS;
            this.lprserverpath = serverpath;
            this.lprenginepath = enginepath;
            this.lprinitthreads = threads;
            this.lprrealthreads = threads;
            this.lprstates = new LPRThreadState[MAXTHREADS];
        }

        public void ProvideMetaData(MetaDataCallback datacallback)
        {
            this.metadatacallback = datacallback;
        }

        public void ProvideStateCallbacks(Action<bool> licensecallback)
        {
            this.statecallbacks[0] = licensecallback;
        }

        public void GetProduct(out int productid, out string productkey, out string productversion)
        {
            productid = this.lprproductid;
            productkey = this.lprproductkey;
            // Yields an empty string when no version is set.
            productversion = ((object)this.lprproductversion != null) ? this.lprproductversion.ToUserString(true) : "";
        }

        public void GetDemo(out string demodigest, out long demoexpiration)
        {
            demodigest = this.lprdemodigest;
            demoexpiration = this.lprdemoexpiration;
        }

        public int GetDeviceCount()
        {
            return this.lprdevicecount;
        }

        /// <summary>
        /// Stores quality as a fraction, e.g. 850 becomes 0.85.
        /// </summary>
        public void SetParams(int quality)
        {
             this.lprquality = quality / 1000.0;
        }

        public void SetCodeList(string codelist)
        {
            this.lprcodelist = codelist;
        }

        /// <summary>
        /// threshold 0 removes the device. -1 keeps the current settings, or the defaults for a new
        /// device, and replaces only the mask. Any other value replaces all settings. The mask is
        /// rebuilt on every call except a removal.
        /// </summary>
        public void SetAllDevice(short deviceid, int threshold, int minwidth, int maxwidth, int angle, int validate, int delta, byte[] mask)
        {
            this.devicehandle.WaitOne();
            bool devicepresent = this.devicestore.ContainsKey(deviceid);
            if (threshold == 0)
            {
                if (devicepresent)
                    this.devicestore.Remove(deviceid);
            }
            else
            {
                LPRDeviceState state;
                if (!devicepresent)
                {
                    state = new LPRDeviceState(deviceid);
                    this.devicestore.Add(deviceid, state);
                }
                else
                    state = this.devicestore[deviceid];
                if (threshold != -1)
                {
                    state.statehreshold = threshold;
                    state.stateminwidth = minwidth;
                    state.statemaxwidth = maxwidth;
                    state.stateangle = angle;
                    state.statevalidate = validate;
                    state.statedelta = delta;
                }
                state.mask = this.getboolmask(mask);
            }
            this.devicehandle.Set();
        }

        /// <summary>
        /// Starts the workers after the subclass license setup, using the configured count limited
        /// to maxenginethreads. Existing thread states and their queues are reused without
        /// clearing. The plate timer first fires after 10 seconds and then every 10 seconds.
        /// </summary>
        public void Attach()
        {
            // Set to 1 before initdevicelicense runs; workers drop every frame while devicestore
            // holds more devices than lprdevicecount.
            this.lprdevicecount = 1;
            this.initdevicelicense();
            this.lprrealthreads = this.lprinitthreads;
            if (maxenginethreads < this.lprrealthreads)
                this.lprrealthreads = this.maxenginethreads;
            for (int a = 0; a < this.lprrealthreads; a++)
            {
                if (this.lprstates[a] == null)
                    this.lprstates[a] = new LPRThreadState(a);
                this.lprstates[a].closehandle.Reset();
                this.lprstates[a].lprthread = new System.Threading.Thread(this.lprthreadwork);
                this.lprstates[a].lprthread.Start(this.lprstates[a]);
            }
            this.attachstate = 1;
            this.attachcounter = 0;
            this.platetimer = new System.Threading.Timer(this.platetimercallback, null, 10000, 10000);
        }

        /// <summary>
        /// Signals each worker to stop and joins it before stopping the timer, so every worker
        /// thread has exited when this returns.
        /// </summary>
        public void Detach()
        {
            if (this.attachstate == 0)
                return;
            for (int a = 0; a < this.lprrealthreads; a++)
            {
                this.lprstates[a].closehandle.Set();
                this.lprstates[a].lprthread.Join();
            }
            this.attachstate = 0;
            this.platetimer.Change(-1, -1);
            this.platetimer.Dispose();
        }

        public void Reattach()
        {
            this.Detach();
            this.onreattach();
            this.Attach();
        }

        // a license.txt or update.pkg has been written into the engine folder: applies it and attaches again when the engine is ready
        public void AddonLicensePackageSet()
        {
            this.Detach();
            this.onreattach();
            // If GetReadyState reports not ready, the engine stays detached.
            if (this.GetReadyState(out bool installed))
                this.Attach();
        }

        /// <summary>
        /// Hands a frame to one worker. Starting at balanceindex, it tries each worker's queue
        /// once, and the first with fewer than QUEUESIZE items takes the frame. If all
        /// lprrealthreads queues are full, the frame's reference is released and the frame is
        /// dropped; it is also dropped when not attached.
        /// </summary>
        public void PassBitmap(short deviceid, long timestamp, MediaSample sample, telnotro.BufferState bitmap)
        {
            if (this.attachstate == 0)
            {
                bitmap.RemoveRef();
                return;
            }
            int counter = 0;
            this.balancehandle.WaitOne();
            while (true)
            {
                // success stays true while the tried queue is full; false means the frame was
                // queued and the loop ends.
                bool success = true;
                this.lprstates[this.balanceindex].queuehandle.WaitOne();
                if (this.lprstates[this.balanceindex].dataqueue.Count < QUEUESIZE)
                {
                    LPRDataState state = new LPRDataState()
                    {
                        deviceid = deviceid,
                        timestamp = timestamp,
                        sample = sample,
                        bitmap = bitmap
                    };
                    this.lprstates[this.balanceindex].dataqueue.Enqueue(state);
                    this.lprstates[this.balanceindex].datahandle.Set();
                    success = false;
                }
                // Releases the queue lock and moves to the next worker in the same step, wrapping
                // to 0 at lprrealthreads, so the next call starts after the worker just tried.
                this.lprstates[this.balanceindex++].queuehandle.Set();
                if (this.balanceindex >= this.lprrealthreads)
                    this.balanceindex = 0;
                if (!success)
                    break;
                counter++;
                if (counter == this.lprrealthreads)
                {
                    bitmap.RemoveRef();
                    break;
                }
            }
            this.balancehandle.Set();
        }

        protected abstract void initdevicelicense();
        protected abstract bool isenginelicensed();
        protected abstract void onreattach();
        protected abstract void onthreadstart(LPRThreadState state);
        protected abstract void onthreadstop(LPRThreadState state);
        public abstract bool GetReadyState(out bool installed);
        protected abstract MetaItemList processbitmap(LPRThreadState threadstate, int bitmapheight, int bitmapwidth, int bitmapstride, byte[] greybitmap, int minwidth, int maxwidth, int angle, int validate);
        public abstract void ActivateDemo(string activation);
        public abstract string ReadAllSystemsData();
        public abstract string ReadUsedSystemsData();
        public abstract bool SaveUsedSystemsData(string systems);

        /// <summary>
        /// Copies source to destination without its last 2048 bytes, XORing every byte with a
        /// constant and then rotating it left by a count that cycles 1 through 7. Example: with
        /// count 1, a byte equal to 0x81 after the XOR becomes 0x03. Returns false when reading or
        /// writing fails.
        /// </summary>
        protected bool createruntimefile(string source, string destination)
        {
            byte[] bytes;
            try
            {
                bytes = System.IO.File.ReadAllBytes(source);
            }
            catch
            {
                return false;
            }
            System.Array.Resize<byte>(ref bytes, bytes.Length - 2048);
            int bitmod = 1;
            for (int a = 0; a < bytes.Length; a++)
            {
                byte value = bytes[a];
                value ^= 120;
                // The subtraction binds before the shift, so this takes the high bitmod bits that
                // the next shift pushes out of the byte.
                int remainder = value >> 8 - bitmod;
                value <<= bitmod;
                value |= (byte)remainder;
                bytes[a] = value;
                bitmod++;
                if (bitmod == 8)
                    bitmod = 1;
            }
            try
            {
                System.IO.File.WriteAllBytes(destination, bytes);
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Worker loop: waits for a frame or a stop request, takes one frame, copies the device
        /// settings, greyscales and recognizes the frame, updates per-plate counts and directions,
        /// and passes items that reached the threshold to the metadata callback.
        /// </summary>
        private void lprthreadwork(object threadobject)
        {
            LPRThreadState threadstate = (LPRThreadState)threadobject;
            this.onthreadstart(threadstate);
            threadstate.isrunning = true;
            // WaitAny returns the lowest signaled index, so a pending stop wins over pending data.
            System.Threading.WaitHandle[] handles = { threadstate.closehandle, threadstate.datahandle };
            bool[] imagemask = null;
            int minwidth = 0;
            int maxwidth = 0;
            int angle = 0;
            int validate = 0;
            while (true)
            {
                if (System.Threading.WaitHandle.WaitAny(handles) == 0)
                    break;
                threadstate.queuehandle.WaitOne();
                LPRDataState datastate = threadstate.dataqueue.Dequeue();
                // datahandle is manual-reset and cleared only when the queue empties, so WaitAny
                // returns at once while frames remain.
                if (threadstate.dataqueue.Count == 0)
                    threadstate.datahandle.Reset();
                threadstate.queuehandle.Set();
                this.devicehandle.WaitOne();
                if (this.devicestore.Count > this.lprdevicecount)
                {
                    datastate.bitmap.RemoveRef();
                    this.devicehandle.Set();
                    continue;
                }
                LPRDeviceState state;
                if (this.devicestore.TryGetValue(datastate.deviceid, out state))
                {
                    // Settings are copied under the lock so greyscale conversion and recognition
                    // run without holding devicehandle.
                    imagemask = state.mask;
                    minwidth = state.stateminwidth;
                    maxwidth = state.statemaxwidth;
                    angle = state.stateangle;
                    validate = state.statevalidate;
                }
                this.devicehandle.Set();
                // state is null when the device is not configured, and the frame is dropped.
                if (state == null)
                {
                    datastate.bitmap.RemoveRef();
                    continue;
                }
                int width = 0;
                int height = 0;
                int stride = 0;
                byte[] grey = talrito.VABitmap.GrayScale(datastate.bitmap.bufferdata, ref width, ref height, ref stride, imagemask);
                if (grey == null)
                {
                    datastate.bitmap.RemoveRef();
                    continue;
                }
                MetaItemList list = this.processbitmap(threadstate, height, width, stride, grey, minwidth, maxwidth, angle, validate);
                MetaItemList newlist = new MetaItemList();
                foreach (TextItem textitem in list)
                {
                    // Plates are keyed by text plus "|" and the system when one is present, so the
                    // same text from different systems is counted separately.
                    string text = textitem.textstring + (!string.IsNullOrEmpty(textitem.textsystem) ? ("|" + textitem.textsystem) : "");
                    this.devicehandle.WaitOne();
                    PlateState platestate;
                    if (!state.platestore.TryGetValue(text, out platestate))
                    {
                        platestate = new PlateState(text);
                        state.platestore.Add(text, platestate);
                    }
                    platestate.platecounter++;
                    platestate.platelastseen = datastate.timestamp;
                    // Resetting to the threshold rather than to zero avoids overflow while keeping
                    // the plate at the reporting level.
                    if (platestate.platecounter > 1073741823)
                        platestate.platecounter = state.statehreshold;
                    if (platestate.platedirection == -1)
                    {
                        // Rectangles are recorded only until a direction is evaluated. Above 40,
                        // the second-to-last entry is removed, so the oldest and newest rectangles
                        // remain for comparison.
                        platestate.directionlist[datastate.timestamp] = textitem.GetAbsoluteRect();
                        if (platestate.directionlist.Count > 40)
                            platestate.directionlist.RemoveAt(platestate.directionlist.Count - 2);
                    }
                    // Items below the threshold still count toward it but are not reported.
                    bool success = platestate.platecounter >= state.statehreshold;
                    if (success)
                    {
                        if (platestate.platedirection == -1)
                        {
                            if (textitem.type == 'L')
                                platestate.EvaluateLPR(state.statedelta);
                            else
                                platestate.EvaluateUIC(state.statedelta);
                        }
                        // An undecided direction of -1 is reported as 0.
                        textitem.textdirection = Math.Max(platestate.platedirection, 0);
                    }
                    this.devicehandle.Set();
                    if (success)
                    {
                        // Items point at the frame's buffer; the frame reference is released only
                        // after the callback, at the end of the loop.
                        textitem.sample = datastate.sample;
                        textitem.bitmapdata = datastate.bitmap.bufferdata;
                        textitem.bitmapsize = datastate.bitmap.buffersize;
                        textitem.bitmapwidth = width;
                        textitem.bitmapheight = height;
                        newlist.Add(textitem);
                    }
                }
                if (newlist.Count > 0)
                {
                    // Copies the callback to a local so a concurrent ProvideMetaData cannot change
                    // it between the null check and the call.
                    var metadatacb = this.metadatacallback;
                    if (metadatacb != null)
                        metadatacb(-1, datastate.deviceid, newlist);
                }
                datastate.bitmap.RemoveRef();
            }
            // Worker 0 stops under licensehandle so the timer cannot call isenginelicensed while
            // onthreadstop runs.
            if (threadstate.lprindex == 0)
                this.licensehandle.WaitOne();
            threadstate.isrunning = false;
            this.onthreadstop(threadstate);
            if (threadstate.lprindex == 0)
                this.licensehandle.Set();
        }

        /// <summary>
        /// Turns a 150-byte bitmap into 1200 flags, most significant bit first: 0x80 yields true
        /// followed by seven false. A null mask, or one whose bytes are all 0xff, yields null,
        /// meaning no mask. A non-null mask must hold at least 150 bytes.
        /// </summary>
        private bool[] getboolmask(byte[] mask)
        {
            if (mask == null)
                return null;
            bool hasmask = false;
            for (int a = 0; a < MASKBYTESIZE; a++)
            {
                if (mask[a] != 0xff)
                {
                    hasmask = true;
                    break;
                }
            }
            if (!hasmask)
                return null;
            bool[] boolmask = new bool[MASKBOOLSIZE];
            int bitposition = 0;
            for (int a = 0; a < MASKBYTESIZE; a++)
            {
                for (int b = 7; b >= 0; b--)
                {
                    boolmask[bitposition] = isbitset(mask[a], b);
                    bitposition++;
                }
            }
            return boolmask;
        }

        private bool isbitset(int value, int bit)
        {
            return ((value >> bit & 1) == 1);
        }

        /// <summary>
        /// While attached, prunes stale plates on every device, then reports license state.
        /// isenginelicensed is asked only when worker 0 is running; otherwise true is reported.
        /// </summary>
        private void platetimercallback(object state)
        {
            if (this.attachstate == 0)
                return;
            long timestamp = this.maintimer.GetRelativeTimeStamp();
            this.devicehandle.WaitOne();
            foreach (KeyValuePair<short, LPRDeviceState> p in this.devicestore)
                p.Value.TryRemovePlates(timestamp);
            this.devicehandle.Set();
            bool success = true;
            this.licensehandle.WaitOne();
            if (this.lprstates[0].isrunning)
                success = this.isenginelicensed();
            var statecb = this.statecallbacks[0];
            if (statecb != null)
                statecb(success);
            this.licensehandle.Set();
        }
    }
}
