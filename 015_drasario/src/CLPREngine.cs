/*
 * Runs a native text-recognition library on greyscale bitmaps across one to four worker threads,
 * each bound to its own copy of the library, and reports accepted results through the inherited
 * metadata callback. Attach derives a device limit by matching MD5 hashes against the license
 * file, then starts workers that initialize the library and handshake back one at a time; Detach
 * signals and joins them, and Reattach runs the mixer executable between the two. PassBitmap hands
 * each bitmap round-robin to a worker's two-slot queue. The worker converts the bitmap to
 * greyscale with the device's mask, then filters the result by unknown-character count, average
 * quality, grammar flag and a per-device repeat threshold before firing the callback. Parameters,
 * the device dictionary and debug dumps are shared across threads under separate AutoResetEvent
 * locks, and other methods read and rewrite the global settings and selection text files.
 */
using belnotec;
using solrenor;
using telnotro;
using dalbemex;
using talrito;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace drasario
{
    /// <summary>
    /// Attach must succeed before PassBitmap is called, because PassBitmap indexes lprstates and
    /// dereferences its entries, which stay null until Attach creates the workers.
    /// </summary>
    public class cLPREngine : cLPREngineBase
    { // uses ini files in Data\Regions\Base directory
        /// <summary>
        /// Every path below is appended directly to lprbasepath with no separator added, so
        /// lprbasepath has to end in a directory separator for the paths to resolve.
        /// </summary>
        private const string LPRLIBPATH = @"Bin\SmartLPR.dll";
        private const string LPRLIBIMPPATH = @"lpr\Bin\SmartLPR.dll";
        private const string LPRMIXERPATH = @"Bin\SLPRMixer.exe";
        private const string LPRGLOBALINIPATH = @"Data\Global.ini";
        private const string LPRSELECTIONPATH = @"Data\Selection.txt";
        private const string LPRLICENSEPATH = @"Data\License\license.dat";
        private const string LPRVERSIONPATH = @"Data\License\version.dat";
        private const string LPRREGIONINIPATH = @"Data\Regions\Base";
        /// <summary>
        /// The four numbered copies are the per-worker libraries; Attach enables threading only if
        /// all four exist under the base path.
        /// </summary>
        private const string LPRLIBPATH1 = @"Bin\SmartLPR1.dll";
        private const string LPRLIBPATH2 = @"Bin\SmartLPR2.dll";
        private const string LPRLIBPATH3 = @"Bin\SmartLPR3.dll";
        private const string LPRLIBPATH4 = @"Bin\SmartLPR4.dll";
        private const string LPRLIBIMPPATH1 = @"lpr\Bin\SmartLPR1.dll";
        private const string LPRLIBIMPPATH2 = @"lpr\Bin\SmartLPR2.dll";
        private const string LPRLIBIMPPATH3 = @"lpr\Bin\SmartLPR3.dll";
        private const string LPRLIBIMPPATH4 = @"lpr\Bin\SmartLPR4.dll";
        /// <summary>
        /// Win32 values: the computer-based-training hook id and the hook code sent just before a
        /// window is created, both used by cLPRState.mainhook.
        /// </summary>
        private const int WH_CBT = 5;
        private const int HCBT_CREATEWND = 3;
        /// <summary>
        /// Maximum pending bitmaps per worker; once a worker holds this many, PassBitmap moves on
        /// to the next worker.
        /// </summary>
        private const int QUEUESIZE = 2;
        private const int MAXTHREADS = 4;
        /// <summary>
        /// Highest device count initlicense tries when matching the license file, so the device
        /// limit ranges from 1 to 64.
        /// </summary>
        private const int MAXDEVICES = 64;
        /// <summary>
        /// Entry t names the library copy used by the worker whose lprthreadcontext is t + 1.
        /// </summary>
        private string[] LPRLIBPATHS = new string[MAXTHREADS]
        { LPRLIBPATH1, LPRLIBPATH2, LPRLIBPATH3, LPRLIBPATH4 };
        private string[] LPRLIBIMPPATHS = new string[MAXTHREADS]
        { LPRLIBIMPPATH1, LPRLIBIMPPATH2, LPRLIBIMPPATH3, LPRLIBIMPPATH4 };
        /// <summary>
        /// Each array is indexed by lprthreadcontext: slot 0 calls the unnumbered library used when
        /// threading is off, and slots 1 to 4 call the numbered copies. This lets one worker body
        /// call into its own library.
        /// </summary>
        private SlprInitializeRegionDelegate[] slprinitializeregioninvoker = new SlprInitializeRegionDelegate[] // dll handles, func pointers
        { new SlprInitializeRegionDelegate(SlprInitializeRegion0), new SlprInitializeRegionDelegate(SlprInitializeRegion1), 
        new SlprInitializeRegionDelegate(SlprInitializeRegion2), new SlprInitializeRegionDelegate(SlprInitializeRegion3),
         new SlprInitializeRegionDelegate(SlprInitializeRegion4) };
        private SlprReadLicenseDelegate[] slprreadlicenseinvoker = new SlprReadLicenseDelegate[]
        { new SlprReadLicenseDelegate(SlprReadLicense0), new SlprReadLicenseDelegate(SlprReadLicense1), 
        new SlprReadLicenseDelegate(SlprReadLicense2), new SlprReadLicenseDelegate(SlprReadLicense3), 
        new SlprReadLicenseDelegate(SlprReadLicense4) };
        private SlprTerminateRegionDelegate[] slprterminateregioninvoker = new SlprTerminateRegionDelegate[]
        { new SlprTerminateRegionDelegate(SlprTerminateRegion0), new SlprTerminateRegionDelegate(SlprTerminateRegion1),
         new SlprTerminateRegionDelegate(SlprTerminateRegion2), new SlprTerminateRegionDelegate(SlprTerminateRegion3),
         new SlprTerminateRegionDelegate(SlprTerminateRegion4) };
        private cLPRState[] lprstates; // thread info
        /// <summary>
        /// Minimum average character quality, stored as a fraction by SetParams.
        /// </summary>
        private double lprquality;
        private int lprunknownchars;
        private int lprgrammarfilter;
        /// <summary>
        /// Initially signaled and used as a lock, so PassBitmap calls from different threads run
        /// one at a time and balanceindex is updated consistently.
        /// </summary>
        private AutoResetEvent balancehandle = new AutoResetEvent(true);
        private AutoResetEvent paramhandle = new AutoResetEvent(true); // protect above 3 fields
        /// <summary>
        /// Numeric suffix for debug dump file names; it is read and incremented only while
        /// debughandle is held.
        /// </summary>
        private long excounter;
        private AutoResetEvent debughandle = new AutoResetEvent(true);
        /// <summary>
        /// Index of the next worker PassBitmap will try; it always stays below lprthreads.
        /// </summary>
        private int balanceindex;
        /// <summary>
        /// Guards devicedictionary and the cDeviceState objects in it, including the repeat
        /// counters that workers update.
        /// </summary>
        private AutoResetEvent devicehandle = new AutoResetEvent(true);
        private Dictionary<short, cDeviceState> devicedictionary = new Dictionary<short, cDeviceState>();
        /// <summary>
        /// Device count matched by initlicense; 0 means no match. SetDevice refuses new devices
        /// once the dictionary holds this many.
        /// </summary>
        private int globallicense;
        public cLPREngine(string basepath, int threads)
            : base(basepath, threads)
        { // threads is just a hint. Will revert to no threading if any one of 4 library copies does not exist
            // and number or threads will be effectively 1 for allocation purposes
            lprstates = new cLPRState[MAXTHREADS]; // this is the maximum we will ever need
            // Debug dumps are numbered from this starting value onward.
            excounter = cCommon.GetInitialValue(1);
        }
        /// <summary>
        /// Quality is given in thousandths, so 750 becomes 0.75. Workers copy all three values
        /// under the same lock, so each bitmap is judged against a consistent set.
        /// </summary>
        public override void SetParams(int quality, int unknownchars, int grammarfilter)
        {
            paramhandle.WaitOne();
            lprquality = (double)quality / 1000.0;
            lprunknownchars = unknownchars;
            lprgrammarfilter = grammarfilter;
            paramhandle.Set();
        }
        /// <summary>
        /// A threshold of 0 removes the device, -1 keeps the current threshold, and any other value
        /// sets it. Every call that does not remove the device also replaces the device's mask.
        /// </summary>
        public override void SetDevice(short deviceid, int threshold, byte[] mask)
        {
            bool[] validmask = getboolmask(mask);
            devicehandle.WaitOne();
            cDeviceState devicestate;
            bool hasdevice = devicedictionary.ContainsKey(deviceid);
            if (threshold == 0)
            { // remove device
                if (hasdevice)
                {
                    devicedictionary.Remove(deviceid);
                }
            }
            else
            {
                if (!hasdevice)
                { // new device, add it
                    // With globallicense at 4 and four devices registered, a fifth device id is
                    // ignored silently, while the four existing ones can still be updated.
                    if (devicedictionary.Count >= globallicense)
                    { // too many devices
                        // The lock is released before this early return; otherwise every later
                        // SetDevice call and every worker waiting on devicehandle would block
                        // forever.
                        devicehandle.Set();
                        return;
                    }
                    devicestate = new cDeviceState(deviceid);
                    devicedictionary.Add(deviceid, devicestate);
                }
                else
                { // existing device
                    devicestate = devicedictionary[deviceid];
                }
                // A newly added device given -1 keeps the cDeviceState default threshold of 1.
                if (threshold != -1)
                { // -1 for no change
                    devicestate.lphreshold = threshold;
                }
                devicestate.mask = getboolmask(mask);
            }
            devicehandle.Set();
        }
        /// <summary>
        /// Reads the whole settings file, rewrites four keys in the text and writes the whole file
        /// back. If any key edit fails, the method returns false before writing, so the file is
        /// left unchanged.
        /// </summary>
        public override bool SaveConfigurationData(sLPRConfig config)
        {
            string globalpath = lprbasepath + LPRGLOBALINIPATH;
            if (!File.Exists(globalpath)) return false;
            StreamReader globalreader = null;
            string globaldata = "";
            bool globalerror = false;
            try
            {
                globalreader = new StreamReader(globalpath);
                globaldata = globalreader.ReadToEnd();
            }
            catch (Exception)
            {
                globalerror = true;
            }
            if (globalreader != null)
            {
                try
                {
                    globalreader.Close();
                }
                catch (Exception)
                {
                    globalerror = true;
                }
            }
            if (globalerror) return false;
            // ConfigWrite edits globaldata in place through the ref parameter, so the four edits
            // accumulate in one string.
            if (!cCommon.ConfigWrite(ref globaldata, "MaxBadChars", cConvert.ToString(config.badchars)))
            {
                return false;
            }
            if (!cCommon.ConfigWrite(ref globaldata, "MaxSegAlg", cConvert.ToString(config.selections)))
            {
                return false;
            }
            if (!cCommon.ConfigWrite(ref globaldata, "EnableSquarePlates", cConvert.ToString(config.squareplates)))
            {
                return false;
            }
            if (!cCommon.ConfigWrite(ref globaldata, "EnableBlackBG", cConvert.ToString(config.blackbackground)))
            {
                return false;
            }
            StreamWriter globalwriter = null;
            try
            {
                // Append is false, so the edited text replaces the entire file.
                globalwriter = new StreamWriter(globalpath, false);
                globalwriter.Write(globaldata);
            }
            catch (Exception)
            {
                globalerror = true;
            }
            if (globalwriter != null)
            {
                try
                {
                    globalwriter.Close();
                }
                catch (Exception)
                {
                    globalerror = true;
                }
            }
            return !globalerror;
        }
        /// <summary>
        /// All-or-nothing: any missing file, read error, missing key or out-of-range value returns
        /// a zeroed config rather than a partial one.
        /// </summary>
        public override sLPRConfig ReadConfigurationData()
        { // returns default if failure
            sLPRConfig result = new sLPRConfig();
            sLPRConfig defaultresult = new sLPRConfig();
            // Only the successful result carries the matched device count; a failure reports
            // license 0 even when Attach found a license.
            result.license = globallicense;
            defaultresult.license = 0;
            string globalpath = lprbasepath + LPRGLOBALINIPATH;
            if (!File.Exists(globalpath)) return defaultresult;
            StreamReader globalreader = null;
            string globaldata = "";
            bool globalerror = false;
            try
            {
                globalreader = new StreamReader(globalpath);
                globaldata = globalreader.ReadToEnd();
            }
            catch (Exception)
            {
                globalerror = true;
            }
            if (globalreader != null)
            {
                try
                {
                    globalreader.Close();
                }
                catch (Exception)
                {
                }
            }
            if (globalerror) return defaultresult;
            Dictionary<string, string> geparams = cCommon.ConfigExtract(globaldata);
            string value;
            // Each key must be present and pass ConfigValidateNumber with the bounds shown, for
            // example 0 and 2 for MaxBadChars; MaxBadChars=3 makes the whole read return defaults.
            if (!geparams.TryGetValue("MaxBadChars", out value) || !cCommon.ConfigValidateNumber(value, ref result.badchars, 0, 2))
            {
                return defaultresult;
            }
            if (!geparams.TryGetValue("MaxSegAlg", out value) || !cCommon.ConfigValidateNumber(value, ref result.selections, 1, 2))
            {
                return defaultresult;
            }
            if (!geparams.TryGetValue("EnableSquarePlates", out value) || !cCommon.ConfigValidateNumber(value, ref result.squareplates, 0, 1))
            {
                return defaultresult;
            }
            if (!geparams.TryGetValue("EnableBlackBG", out value) || !cCommon.ConfigValidateNumber(value, ref result.blackbackground, 0, 1))
            {
                return defaultresult;
            }
            return result;
        }
        /// <summary>
        /// Writes one region file name per CRLF-terminated line into the selection file, keeping
        /// only names that exist in the region directory. If none qualify, it writes a single
        /// fallback entry so the selection is never empty.
        /// </summary>
        public override bool SaveUsedSystemsData(string systems)
        { // formatted as csv type string
            string[] systemarray = systems.Split(new Char[] { ',' });
            string selectionpath = lprbasepath + LPRSELECTIONPATH;
            // The selection file must already exist; this method only overwrites it and never
            // creates it.
            if (!File.Exists(selectionpath)) return false;
            StreamWriter selectionwriter;
            try
            {
                selectionwriter = new StreamWriter(selectionpath, false);
            }
            catch (Exception)
            {
                return false;
            }
            bool selectionerror = false;
            int countitems = 0;
            foreach (string item in systemarray)
            { // empty ones are filtered below
                // An empty item makes this path name the region directory itself, and File.Exists
                // returns false for directories, so empty entries and unknown names are skipped.
                if (File.Exists(lprbasepath + LPRREGIONINIPATH + @"\" + item))
                {
                    try
                    {
                        selectionwriter.Write(item);
                        selectionwriter.Write((char)0x0d);
                        selectionwriter.Write((char)0x0a);
                    }
                    catch (Exception)
                    {
                        selectionerror = true;
                    }
                    // On a write failure the writer is closed and false is returned, leaving
                    // whatever lines were already written in the file.
                    if (selectionerror)
                    {
                        try
                        {
                            selectionwriter.Close();
                        }
                        catch (Exception)
                        {
                        }
                        return false;
                    }
                    countitems++;
                }
            }
            if (countitems == 0)
            {
                try
                {
                    selectionwriter.Write("CzechRepublic.ini"); // fall back to previous default, otherwise selection would be empty
                    selectionwriter.Write((char)0x0d);
                    selectionwriter.Write((char)0x0a);
                }
                catch (Exception)
                {
                    selectionerror = true;
                }
            }
            try
            {
                selectionwriter.Close();
            }
            catch (Exception)
            {
                selectionerror = true;
            }
            return !selectionerror;
        }
        /// <summary>
        /// Reverses SaveUsedSystemsData by turning CRLF lines into a comma list of .ini names; for
        /// example, "A.ini", "B.txt" and "C.ini" lines give "A.ini,C.ini".
        /// </summary>
        public override string ReadUsedSystemsData()
        { // returns "" if failure
            string ctypesfullpath = lprbasepath + LPRSELECTIONPATH;
            if (!File.Exists(ctypesfullpath)) return "";
            StreamReader ctypesreader = null;
            string ctypesdata = "";
            bool ctypeserror = false;
            try
            {
                ctypesreader = new StreamReader(ctypesfullpath);
                ctypesdata = ctypesreader.ReadToEnd();
            }
            catch (Exception)
            {
                ctypeserror = true;
            }
            if (ctypesreader != null)
            {
                try
                {
                    ctypesreader.Close();
                }
                catch (Exception)
                {
                }
            }
            if (ctypeserror) return "";
            // RemoveEmptyEntries drops blank lines, including the empty piece after the final
            // CRLF.
            string[] ctypesarray = ctypesdata.Split(new string[1] { ((char)0x0d).ToString() + ((char)0x0a).ToString() }, StringSplitOptions.RemoveEmptyEntries);
            string result = "";
            foreach (string s in ctypesarray)
            { // content is formatted with each line of sname.ini format
                if (s.EndsWith(".ini"))
                { // ignore other files, may not exist anyway
                    if (result != "") result += @",";
                    result += s;
                }
            }
            return result;
        }
        /// <summary>
        /// Always reports no available systems.
        /// </summary>
        public override string ReadAllSystemsData()
        {
            return "";
        }
        /// <summary>
        /// Returns 0 on success, -1 when no license count matches, and -2 when any worker fails to
        /// initialize its library; in the -2 case every started worker is stopped again.
        /// </summary>
        public override int Attach()
        {
            globallicense = initlicense();
            if (globallicense == 0) return -1; // key failure
            lprthreading = true;
            // Threading needs all four copies; if any one is missing, a single worker using the
            // unnumbered library is started instead.
            for (int t = 0; t < MAXTHREADS; t++)
            { // check for existence of library copies to determine feasible threading
                if (!File.Exists(lprbasepath + LPRLIBPATHS[t]))
                {
                    lprthreading = false;
                    break;
                }
            }
            if (!lprthreading)
            {
                lprthreads = 1; // revert to this
            }
            int finalresult = 0;
            for (int t = 0; t < lprthreads; t++)
            {
                lprstates[t] = new cLPRState();
                // Without threading, the single worker gets context 0; with threading and four
                // threads, the workers get contexts 1 to 4, matching the numbered library copies.
                if ((t == 0) && (!lprthreading))
                {
                    lprstates[t].lprthreadcontext = 0;
                }
                else
                {
                    lprstates[t].lprthreadcontext = (t + 1);
                }

                  lprstates[t].lprthread = new Thread(new ParameterizedThreadStart(lprthreadwork));
                lprstates[t].lprthread.Start(lprstates[t]); // pass the state object to the thread
                // Waiting here makes initresult valid before it is read, and it also makes workers
                // initialize one after another rather than concurrently.
                lprstates[t].inithandle.WaitOne(); // handshake with routine used to initialize thread
                if (lprstates[t].initresult < 0)
                {
                    finalresult = -2; // library attachment issues
                }
            }
            if (finalresult < 0)
            { // dont bother continuing with one of the thread constructs failing
                Detach();
            }
            return finalresult;
        }
        /// <summary>
        /// Setting closehandle makes the worker leave its loop, terminate its library region and
        /// remove its hook; Join waits until that cleanup has finished.
        /// </summary>
        public override void Detach()
        {
            for (int t = 0; t < lprthreads; t++)
            {
                if (lprstates[t] == null) continue; // no worker was created for this slot
                lprstates[t].closehandle.Set();
                lprstates[t].lprthread.Join();
            }
        }
        /// <summary>
        /// Stops all workers, runs the mixer executable from the Bin directory without a window,
        /// waits for it to exit, and then attaches again from scratch, including a new license
        /// check.
        /// </summary>
        public override int Reattach()
        {
            Detach();
            if (File.Exists(lprbasepath + LPRMIXERPATH))
            { // call it if it exists. Otherwise, assume the library is fixed
                Process process = new Process();
                process.StartInfo.WorkingDirectory = lprbasepath + @"Bin";
                process.StartInfo.FileName = lprbasepath + LPRMIXERPATH;
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.CreateNoWindow = true;
                try
                {
                    // A failure to start the mixer is ignored, and Attach still runs against
                    // whatever library files are present.
                    process.Start();
                    process.WaitForExit();
                }
                catch (Exception)
                {
                }
                process.Close();
            }
            return Attach();
        }
        /// <summary>
        /// Example with four workers and balanceindex 3: if worker 3's queue is full, workers 0, 1
        /// and 2 are tried next. After four full queues the bitmap is dropped and its buffer is
        /// released.
        /// </summary>
        public override void PassBitmap(short deviceid, cSample sample, BufferState bitmap)
        { // control load balancing here
            int failures = 0;
            balancehandle.WaitOne(); // this routine can be passed bitmaps from different threads. Ensure synchronous operation
            while (true)
            {
                // Each worker's queuehandle acts as a lock on its two queues, which must be
                // changed together so their entries stay paired.
                lprstates[balanceindex].queuehandle.WaitOne();
                bool failure;
                if (lprstates[balanceindex].devicequeue.Count == QUEUESIZE)
                {
                    failure = true; // limited queue length
                }
                else
                {
                    lprstates[balanceindex].devicequeue.Enqueue(deviceid);
                    lprstates[balanceindex].bitmapqueue.Enqueue(bitmap);
                    // datahandle is a manual-reset event; one Set wakes the worker, which keeps it
                    // signaled until it empties the queue.
                    lprstates[balanceindex].datahandle.Set(); // next set on success
                    failure = false;
                }
                lprstates[balanceindex].queuehandle.Set();
                // The index advances after both success and failure, so consecutive calls start at
                // different workers and the load spreads.
                balanceindex++;
                if (balanceindex == lprthreads)
                {
                    balanceindex = 0; // wrap around
                }
                if (!failure)
                {
                    break; // loop out if success
                }
                if ((++failures) == lprthreads) 
                { // check for all threads failing
                  // assume what caller did with bitmap doesnt depend on our setting isused = false;
                    bitmap.bufferisused = false;
                    break;
                }
            }
            balancehandle.Set();
        }
        /// <summary>
        /// Calls the library for the given context and returns 0 with readtime filled only when the
        /// library returns 0. Any other return, or an exception, gives -1; an exception also dumps
        /// the bitmap to a debug file.
        /// </summary>
        private int readlicensecore(int context, int height, int width, int linewidth, byte[] pdata, ref sLicense license, ref long readtime)
        {
            int result;
            bool issues = false;
            Int64 before = timer.GetRelativeTimeStamp(); 
            try
            {
                result = slprreadlicenseinvoker[context](height, width, linewidth, pdata, ref license);
            }
            catch (Exception)
            {
                result = -1; // exception in the route itself
                issues = true;
            }
            if (issues)
            { // if we crash, save a record of bitmap for analysis
                debughandle.WaitOne();
                writedebugdata(height, width, linewidth, pdata, excounter);
                excounter++;
                debughandle.Set();
            }
            // Keeps pdata reachable until after the native call and the dump have finished.
            GC.KeepAlive(pdata);
            Int64 after = timer.GetRelativeTimeStamp();
            if (result == 0)
            { // -1 means no license data
                // For example, a stamp difference of 250000 gives 25.
                readtime = (after - before) / 10000; // milliseconds
                return 0; // valid result
            }
            else
            {
                return -1; // failure
            }
        }
        /// <summary>
        /// Dump layout: height, width and line width as 4-byte integers in BitConverter's native
        /// byte order, followed by the raw pixel bytes. Any failure silently abandons the dump.
        /// </summary>
        private void writedebugdata(int height, int width, int linewidth, byte[] pdata, Int64 counter)
        {
            FileStream debugfile;
            // FileMode.Create overwrites an existing dump that has the same counter.
            string path = lprbasepath + @"debug" + counter.ToString() + @".dat";
            try
            {
                debugfile = new FileStream(path, FileMode.Create, FileAccess.ReadWrite, FileShare.None);
            }
            catch (Exception)
            {
                return; // cant do anything about this situation with non-existence path, full, etc.
            }
            try
            {
                debugfile.Write(BitConverter.GetBytes(height), 0, 4);
                debugfile.Write(BitConverter.GetBytes(width), 0, 4);
                debugfile.Write(BitConverter.GetBytes(linewidth), 0, 4);
                debugfile.Write(pdata, 0, pdata.Length);
            }
            catch (Exception)
            {
            }
            try
            {
                debugfile.Close();
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Worker body: installs the window hook, initializes its own library, signals the result
        /// to Attach, then processes queued bitmaps until closehandle is set, and finally
        /// terminates the library and removes the hook.
        /// </summary>
        private void lprthreadwork(object state)
        { // ---------------------------------------------
            cLPRState lprstate = (cLPRState)state;
            // each thread is assinged its own library dll/so since there appears to be
            // providential interactions in dll internals leading to corruption/failure
            Thread.BeginThreadAffinity(); // perhaps reinforce error related operations run on same processor and/or core
            // The native hook keeps only a function pointer to the delegate, so the delegate is
            // stored in the state object to keep it from being collected while the hook is active.
            lprstate.hookproc = new HookDelegate(lprstate.mainhook); // allow these  closures to persist throughout lifetime of thread otherwise aggressive garb coll
            // The hook is scoped to this thread's id and installed before initialization, so
            // windows the library tries to create during init or reads are suppressed as well.
            lprstate.hookhandle = SetWindowsHookEx(WH_CBT, lprstate.hookproc, IntPtr.Zero, GetCurrentThreadId());
            lprstate.initresult = -1;
            MetaItemList metapackage;
            int result = 0;
            bool issues = false;
            try
            {
                result = slprinitializeregioninvoker[lprstate.lprthreadcontext]("Selection");
            }
            catch (Exception)
            { // exception in the route itself
                issues = true;
            }
            // When initialization throws, terminate is not called. When it returns nonzero
            // (below), terminate is called. Both paths leave initresult at -1 and release Attach.
            if (issues)
            {
                unhook(lprstate);
                Thread.EndThreadAffinity();
                lprstate.inithandle.Set();
                return;
            }
            if (result != 0)
            {
                issues = true;
            }
            if (issues)
            {
                slprterminateregioninvoker[lprstate.lprthreadcontext]();
                unhook(lprstate);
                Thread.EndThreadAffinity();
                lprstate.inithandle.Set();
                return;
            }
            lprstate.initresult = 0;
            lprstate.inithandle.Set(); // handshake with attach (caller)
            // Order matters: WaitAny returns the lowest index when several handles are signaled,
            // so a close request wins over pending data.
            ManualResetEvent[] lprhandles = new ManualResetEvent[] { lprstate.closehandle, lprstate.datahandle };
            while (true)
            {
                int waitresult = WaitHandle.WaitAny(lprhandles);
                if (waitresult == 0)
                {
                    break;
                }
                // i decided not to hold a device queue op and bitmap op togehter
                lprstate.queuehandle.WaitOne();
                short deviceid = lprstate.devicequeue.Dequeue();
                BufferState bitmap = lprstate.bitmapqueue.Dequeue();
                // The event is reset only when the queue is empty and while the queue lock is
                // held, so a bitmap enqueued at that moment still leaves the event set.
                if (lprstate.devicequeue.Count == 0)
                {
                    lprstate.datahandle.Reset(); // reset manual event
                }
                lprstate.queuehandle.Set();
                paramhandle.WaitOne();
                double qualitythreshold = lprquality;
                int unknownthreshold = lprunknownchars;
                int selectedgrammarfilter = lprgrammarfilter;
                paramhandle.Set();
                bool[] mask = null; // no mask initially
                // If the device was removed or never registered, mask stays null and the bitmap is
                // converted without a mask.
                devicehandle.WaitOne();
                cDeviceState devicestate;
                if (devicedictionary.TryGetValue(deviceid, out devicestate))
                {
                    mask = devicestate.mask;
                }
                devicehandle.Set();
                int width = 0;
                int height = 0;
                int toplinewidth = 0;
                byte[] greydata = VABitmap.GreyScale(bitmap.bufferdata, ref width, ref height, ref toplinewidth, mask);
                // The buffer is released as soon as conversion returns, whether or not it
                // succeeded, so the producer can reuse it while recognition runs on the copy.
                bitmap.bufferisused = false;
                if (greydata != null)
                {
                    
                    sLicense licensedata = new sLicense();
                    // The managed array must match the SizeConst of 16 on the marshaled field, and
                    // size tells the library the marshaled structure size.
                    licensedata.qualities = new double[16]; // allocate managed array to contain marshalled native array
                    licensedata.size = Marshal.SizeOf(licensedata);
                    long readtime = 0;
                    result = readlicensecore(lprstate.lprthreadcontext, -height, width, toplinewidth, greydata, ref licensedata, ref readtime);
                    if (result == 0)
                    {
                        if (licensedata.license != "")
                        {
                            // A result is reported only if every check passes in order: library
                            // success, non-empty text, unknown count within the limit, average
                            // quality at or above the threshold, grammar flag when filter 1 is
                            // selected, and a registered callback and device.
                            if (licensedata.numberofunknownchars <= unknownthreshold)
                            {
                                double sum;
                                int unkcount = 0;
                                double avg;
                                if (licensedata.numberofunknownchars == 0)
                                { // use existing api info
                                    avg = licensedata.averagequality;
                                }
                                else
                                { // compute avg over real chars
                                    // Only characters other than '?' are averaged. For example,
                                    // "AB?12" with qualities 0.9, 0.8, x, 0.7 and 0.6 gives a sum
                                    // of 3.0 over 4 characters, so 0.75, which passes a threshold
                                    // of 0.75.
                                    unkcount = 0;
                                    sum = 0;
                                    for (int i = 0; i < licensedata.chars.Length; i++)
                                    { // this would be a native size char array, not a unicode string
                                        if (licensedata.chars[i]!='?')
                                        {
                                            unkcount++;
                                            sum += licensedata.qualities[i];
                                        }
                                    }
                                    avg = sum / unkcount;                                   
                                }
                                if (avg >= qualitythreshold)
                                {
                                    if (selectedgrammarfilter == 1)
                                    {
                                        if (!licensedata.isgrammarkok)
                                        {
                                            // continue returns to the wait loop, so a grammar
                                            // failure silently drops this bitmap's result.
                                            continue;
                                        }
                                    }
                                    if (metadatacallback != null)
                                    { 
                                        // The reported quality is the same average that passed the
                                        // filter, not the library's own value.
                                        licensedata.averagequality = avg;
                                        metapackage = new MetaItemList();
                                        LicenseItem item = MetaItem.FromLicenseData(
                                            (int)MetaChoice.LicensePlateNumber,
                                            touserform(licensedata.license),
                                            licensedata.numberofchars,
                                            licensedata.averagequality,
                                            licensedata.numberofunknownchars,
                                            licensedata.country,
                                            licensedata.roi.left,
                                            licensedata.roi.top,
                                            licensedata.roi.right,
                                            licensedata.roi.bottom,
                                            readtime
                                            );
                                        metapackage.Add(item);
                                        if (metapackage.Count > 0)
                                        {
                                            devicehandle.WaitOne();
                                            bool succeed;
                                            if (devicedictionary.ContainsKey(deviceid))
                                            {
                                                devicestate = devicedictionary[deviceid];
                                                // Counts consecutive identical reads per device.
                                                // With a threshold of 3, reads A, A, A give counts
                                                // 1, 2 and 3, so the callback fires on the third A
                                                // and on each A after it; a B resets the count to 1.
                                                if (devicestate.lplast == licensedata.license)
                                                {
                                                    devicestate.lpcounter += 1;
                                                    // The count saturates back to the threshold instead
                                                    // of overflowing, so a long run of the same text
                                                    // keeps firing.
                                                    if (devicestate.lpcounter == Int32.MaxValue)
                                                    {
                                                        devicestate.lpcounter = devicestate.lphreshold;
                                                    }
                                                }
                                                else
                                                {
                                                    devicestate.lplast = licensedata.license;
                                                    devicestate.lpcounter = 1;
                                                }
                                                succeed = devicestate.lpcounter >= devicestate.lphreshold;
                                            }
                                            else
                                            {
                                                succeed = false;
                                            }
                                            devicehandle.Set();
                                            // The callback runs after devicehandle is released, so
                                            // a callback that calls SetDevice does not wait on a
                                            // lock held by this thread.
                                            if (succeed)
                                            {
                                                metadatacallback((short)ServerChoices.LPR,
                                                              deviceid, metapackage, null);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Reached only through closehandle; cleanup happens on the same thread that
            // initialized the library and installed the hook.
            slprterminateregioninvoker[lprstate.lprthreadcontext]();
            unhook(lprstate);
            Thread.EndThreadAffinity();
        }
        /// <summary>
        /// Turns ':' and '*' into spaces; for example, "AB:12*3" becomes "AB 12 3". Only the
        /// reported text is converted, and repeat matching uses the raw string.
        /// </summary>
        private string touserform(string license)
        {
            return license.Replace(':', ' ').Replace('*', ' ');
        }
        /// <summary>
        /// Zeroing the handle makes repeated calls harmless.
        /// </summary>
        private void unhook(cLPRState lprstate)
        {
            if (lprstate.hookhandle != IntPtr.Zero)
            {
                UnhookWindowsHookEx(lprstate.hookhandle);
                lprstate.hookhandle = IntPtr.Zero;
            }
        }
        /// <summary>
        /// Tries counts 1 to 64 with the version-and-prefix hash first, then with the prefix-only
        /// hash, and returns the first count whose hash equals the license file byte for byte. It
        /// returns 0 if either file is unreadable or nothing matches.
        /// </summary>
        private int initlicense()
        {
            byte[] versiondata = readfiledata(lprbasepath + LPRVERSIONPATH);
            byte[] licensedata = readfiledata(lprbasepath + LPRLICENSEPATH);
            if ((versiondata == null) || (licensedata == null)) return 0;
            bool useoldstyle = false;
            while (true)
            {
                for (int license = 1; license <= MAXDEVICES; license++)
                {
                    byte[] computeddata = computelicensedata(versiondata, license, useoldstyle);
                    if ((computeddata.Length == licensedata.Length)
                        && (cCommon.CompareBuffers(computeddata, 0, licensedata, 0, computeddata.Length)))
                    {
                        return license;
                    }
                }
                if (useoldstyle) break; // finished with second round
                useoldstyle = true; // toggle
            }
            return 0; // not found licenses from 1 to DEVICEMAX
        }
        /// <summary>
        /// Hashes with MD5 the ASCII bytes of the fixed prefix followed by the decimal count,
        /// placing the version file bytes in front unless useoldstyle is set. The 16-byte result is
        /// compared with the license file.
        /// </summary>
        private byte[] computelicensedata(byte[] versiondata, int license, bool useoldstyle)
        {
            byte[] datatocompute, datatohash, datahashed;
            MD5CryptoServiceProvider hasher = new MD5CryptoServiceProvider();
            string licensestring = "nortevio" + cConvert.ToString(license);
            datatocompute = ASCIIEncoding.ASCII.GetBytes(licensestring);
            if (useoldstyle)
            { // hash of the license string only
                datahashed = hasher.ComputeHash(datatocompute);
            }
            else
            {
                datatohash = new byte[versiondata.Length + datatocompute.Length];
                System.Buffer.BlockCopy(versiondata, 0, datatohash, 0, versiondata.Length);
                System.Buffer.BlockCopy(datatocompute, 0, datatohash, versiondata.Length, datatocompute.Length);
                datahashed = hasher.ComputeHash(datatohash);
            }
            // Clear releases the provider's resources; the returned hash array is unaffected.
            hasher.Clear();
            return datahashed;
        }
        /// <summary>
        /// Returns the whole file, or null if it is missing, cannot be opened exclusively, is empty
        /// or larger than 1048576 bytes (1 MiB), or is not read completely by a single Read call.
        /// </summary>
        private byte[] readfiledata(string fullpath)
        {
            if (!File.Exists(fullpath)) return null;
            FileStream stream;
            try
            {
                stream = new FileStream(fullpath, FileMode.Open, FileAccess.ReadWrite, FileShare.None);
            }
            catch (Exception)
            {
                return null;
            }
            int filesize;
            try
            {
                filesize = (int)stream.Length;
            }
            catch (Exception)
            {
                filesize = 0;
            }
            if ((filesize == 0) || (filesize > 1048576))
            {
                safefileclose(stream);
                return null;
            }
            int actualsize;
            byte[] result = new byte[filesize];
            try
            {
                actualsize = stream.Read(result, 0, filesize);
            }
            catch (Exception)
            {
                actualsize = 0;
            }
            safefileclose(stream);
            if (actualsize < filesize) return null; // read failure
            return result;
        }
        /// <summary>
        /// Close errors are swallowed because callers have already decided their result.
        /// </summary>
        private void safefileclose(FileStream stream)
        {
            try
            {
                stream.Close();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Matches the Win32 hook procedure signature expected by SetWindowsHookEx.
        /// </summary>
        private delegate IntPtr HookDelegate(int nCode, IntPtr wParam, IntPtr lParam);
        /// <summary>
        /// Each worker owns one instance, which holds its library context, hook, thread and the
        /// paired device and bitmap queues fed by PassBitmap.
        /// </summary>
        private class cLPRState
        { // this state defines areas of compute access for each worker thread
            public int initresult;
            public HookDelegate hookproc; // try to prevent aggressive garb coll of 'this
            public IntPtr hookhandle;
            public Thread lprthread;
            public int lprthreadcontext;
            /// <summary>
            /// Negative codes must be passed to the next hook unprocessed; window-creation attempts
            /// return nonzero, which blocks them; other CBT events return 0, which lets them
            /// proceed.
            /// </summary>
            public IntPtr mainhook(int nCode, IntPtr wParam, IntPtr lParam)
            {
                if (nCode < 0) return CallNextHookEx(hookhandle, nCode, wParam, lParam);
                if (nCode == HCBT_CREATEWND)
                {// suppress windows such as message boxes
                    return new IntPtr(1); // nonzero prevents creation
                }
                return new IntPtr(0); // doesnt matter what we return
            }
            /// <summary>
            /// inithandle carries the startup handshake, datahandle signals queued work,
            /// closehandle requests shutdown, and queuehandle is initially signaled and used as a
            /// lock on the two queues.
            /// </summary>
            public ManualResetEvent inithandle = new ManualResetEvent(false);
            public ManualResetEvent datahandle = new ManualResetEvent(false);
            public ManualResetEvent closehandle = new ManualResetEvent(false);
            public AutoResetEvent queuehandle = new AutoResetEvent(true);
            public Queue<short> devicequeue = new Queue<short>();
            public Queue<BufferState> bitmapqueue = new Queue<BufferState>();
        }
        /// <summary>
        /// Field order mirrors the native rectangle; the four bounds are passed on as the result's
        /// region.
        /// </summary>
        private struct sLPRRectangle
        {
            public int left;
            public int top;
            public int right;
            public int bottom;
        }

        /// <summary>
        /// Marshaled sequentially, so the field order, the 16-element fixed strings and array, and
        /// the one-byte bool must match the native structure exactly; changing any of them shifts
        /// every later field.
        /// </summary>
        private struct sLicense
        {
            public const int LICENSESIZE = 16;
            public const int COUNTRYSIZE = 16;
            public int size;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public string license;
            public int numberofchars;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public string chars;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public double[] qualities;
            [MarshalAs(UnmanagedType.I1)]
            public bool isgrammarkok;
            public double averagequality;
            public int numberofunknownchars;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public string country;
            public sLPRRectangle roi;
        }

        /// <summary>
        /// With a null module and the current thread id, the hook applies only to the calling
        /// worker thread.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "SetWindowsHookExA")]
        private static extern IntPtr SetWindowsHookEx(int idHook, HookDelegate lpfn, IntPtr hMod, uint dwThreadId);
        [DllImport("user32.dll", EntryPoint = "UnhookWindowsHookEx")]
        private static extern int UnhookWindowsHookEx(IntPtr hhk);
        [DllImport("user32.dll", EntryPoint = "CallNextHookEx")]
        private static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);
        [DllImport("kernel32.dll", EntryPoint = "GetCurrentThreadId")]
        private static extern UInt32 GetCurrentThreadId();
        /// <summary>
        /// Five sets of the same three entry points, each bound to a different file; since each
        /// file is loaded as a separate module, each worker's library keeps its own native state.
        /// </summary>
        [DllImport(LPRLIBIMPPATH, EntryPoint = "SlprInitializeRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprInitializeRegion0([MarshalAs(UnmanagedType.LPStr)] string file);
        [DllImport(LPRLIBIMPPATH, EntryPoint = "SlprReadLicense", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprReadLicense0(int height, int width, int linewidth, byte[] pdata, ref sLicense plicense);
        [DllImport(LPRLIBIMPPATH, EntryPoint = "SlprTerminateRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprTerminateRegion0();
        [DllImport(LPRLIBIMPPATH1, EntryPoint = "SlprInitializeRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprInitializeRegion1([MarshalAs(UnmanagedType.LPStr)] string file);
        [DllImport(LPRLIBIMPPATH1, EntryPoint = "SlprReadLicense", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprReadLicense1(int height, int width, int linewidth, byte[] pdata, ref sLicense plicense);
        [DllImport(LPRLIBIMPPATH1, EntryPoint = "SlprTerminateRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprTerminateRegion1();
        [DllImport(LPRLIBIMPPATH2, EntryPoint = "SlprInitializeRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprInitializeRegion2([MarshalAs(UnmanagedType.LPStr)] string file);
        [DllImport(LPRLIBIMPPATH2, EntryPoint = "SlprReadLicense", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprReadLicense2(int height, int width, int linewidth, byte[] pdata, ref sLicense plicense);
        [DllImport(LPRLIBIMPPATH2, EntryPoint = "SlprTerminateRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprTerminateRegion2();
        [DllImport(LPRLIBIMPPATH3, EntryPoint = "SlprInitializeRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprInitializeRegion3([MarshalAs(UnmanagedType.LPStr)] string file);
        [DllImport(LPRLIBIMPPATH3, EntryPoint = "SlprReadLicense", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprReadLicense3(int height, int width, int linewidth, byte[] pdata, ref sLicense plicense);
        [DllImport(LPRLIBIMPPATH3, EntryPoint = "SlprTerminateRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprTerminateRegion3();
        [DllImport(LPRLIBIMPPATH4, EntryPoint = "SlprInitializeRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprInitializeRegion4([MarshalAs(UnmanagedType.LPStr)] string file);
        [DllImport(LPRLIBIMPPATH4, EntryPoint = "SlprReadLicense", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprReadLicense4(int height, int width, int linewidth, byte[] pdata, ref sLicense plicense);
        [DllImport(LPRLIBIMPPATH4, EntryPoint = "SlprTerminateRegion", CallingConvention = CallingConvention.Cdecl)]
        private static extern int SlprTerminateRegion4();
        /// <summary>
        /// These delegates mirror the extern signatures, so the externs can be stored in the
        /// context-indexed arrays.
        /// </summary>
        private delegate int SlprInitializeRegionDelegate([MarshalAs(UnmanagedType.LPStr)] string file);
        private delegate int SlprReadLicenseDelegate(int height, int width, int linewidth, byte[] pdata, ref sLicense plicense);
        private delegate int SlprTerminateRegionDelegate();
    }
    /// <summary>
    /// Per-device settings and the repeat-detection state used by the workers; all access goes
    /// through devicehandle.
    /// </summary>
    internal class cDeviceState
    {
        public short deviceid;
        /// <summary>
        /// The default of 1 makes every accepted read fire the callback.
        /// </summary>
        public int lphreshold = 1;
        public int lpcounter;
        public string lplast = "";
        public bool[] mask;
        public cDeviceState(short id)
        {
            deviceid = id;
        }
    }
    /// <summary>
    /// Values mirror the settings file keys; SaveConfigurationData writes every field except
    /// license, which ReadConfigurationData fills from the matched device count.
    /// </summary>
    public struct sLPRConfig
    {
        public int license;
        public int badchars;
        public int selections;
        public int squareplates;
        public int blackbackground;
    }
}
