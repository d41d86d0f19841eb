/*
 * Wraps a native wagon-number (UIC) recognition library as an LPR engine. GetReadyState chooses
 * one of two native bindings, depending on which library file exists under the engine path. For
 * the encrypted form it also prepares a runtime module in the server path, then reads the
 * activated license to set thread count, product id and product key. onthreadstart and
 * onthreadstop create and free one native params/engine handle pair per worker thread, and
 * processbitmap uses that pair to read grey images. processbitmap turns the single most confident
 * result into a MetaItemList. onreattach runs a pending key-update package, reloads dongles and
 * then calls GetReadyState again, so the license fields are refreshed.
 */
using System;
using System.IO;
using System.Text;
using System.Diagnostics;
using System.Threading;
using System.Runtime.InteropServices;
using belnotec;
using solrenor;
using dalbemex;

namespace drasario
{
    /// <summary>
    /// The base class owns the shared fields set here (paths, thread states, product id, key and
    /// version, quality threshold). This class fills them in and supplies the native calls behind
    /// the base hooks.
    /// </summary>
    public class DeepUICEngine : BaseLPREngine
    {
        /// <summary>
        /// Relative to lprenginepath. The text before the first backslash ("lib\") is also the
        /// folder that GetReadyState scans for version files.
        /// </summary>
        private const string UICLIBPLAINPATH = @"lib\nortevio.uic.dll";
        /// <summary>
        /// The encrypted library form. When both this file and the plain library exist, it takes
        /// priority; its folder "data\" is the one scanned for version files.
        /// </summary>
        private const string UICLIBCRYPTPATH = @"data\deep-uic.dnn";

        /// <summary>
        /// Relative to lprenginepath. It is read by initdevicelicense and is optional; without it
        /// the device count stays 1.
        /// </summary>
        private const string UICLICENSEPATH  = @"license\license.txt";
        /// <summary>
        /// While this package exists, onreattach runs the key updater on it and then deletes it.
        /// </summary>
        private const string UICUPDATEPATH   = @"update\update.pkg";

        /// <summary>
        /// With CharSet.Ansi and no ExactSpelling, the runtime binds the ANSI entry point, so the
        /// module name is passed as a single-byte string.
        /// </summary>
        [DllImport("kernel32.dll", CharSet=CharSet.Ansi)]
        private static extern IntPtr GetModuleHandle([MarshalAs(UnmanagedType.LPStr)] string lpModuleName);
        /// <summary>
        /// ExactSpelling keeps the name as written, because GetProcAddress only takes an ANSI
        /// procedure name. Together with GetModuleHandle it probes whether the loaded library
        /// exports an optional function.
        /// </summary>
        [DllImport("kernel32.dll", CharSet=CharSet.Ansi, ExactSpelling=true)]
        private static extern IntPtr GetProcAddress(IntPtr hModule, String procName);

        /// <summary>
        /// Null until the first GetReadyState call that finds a library file. After that it is
        /// never replaced, so a later change of library form on disk is not picked up until a new
        /// instance is made.
        /// </summary>
        private NativeImports imports;
        /// <summary>
        /// Set by GetReadyState from the export probe. It guards every call to the two checksum
        /// functions, which older library builds may not export.
        /// </summary>
        private bool iscrcsupported;

        /// <summary>
        /// All paths, the timer and the requested thread count go straight to the base class. No
        /// native work is done until GetReadyState.
        /// </summary>
        public DeepUICEngine(MainTimer timer, string serverpath, string enginepath, int threads) :
            base(timer, serverpath, enginepath, threads)
        {
        }

        /// <summary>
        /// Returns true only when a library is present, its runtime is prepared and the license
        /// reports at least one channel. installed tells callers whether a library file exists at
        /// all, even when the engine is not ready.
        /// </summary>
        public override bool GetReadyState(out bool installed)
        {
            // Cleared first, so every early return before a library is found reports "not
            // installed".
            installed = false;

            // The encrypted form is checked first, so it wins when both files are present.
            if (File.Exists(lprenginepath + UICLIBCRYPTPATH))
            {
                // Only the first successful call picks the binding; later calls keep it.
                if (imports == null)
                    imports = new CryptedImports();
            }
            else if (File.Exists(lprenginepath + UICLIBPLAINPATH))
            {
                if (imports == null)
                    imports = new PlainImports();
            }
            else return(false);

            // From here on the engine counts as installed, even if a later check fails and false
            // is returned.
            installed = true;

            // Picks the relative path of whichever form is in use, to find the folder that holds
            // the version files.
            string runtimelibpath = imports.IsCrypted() ? UICLIBCRYPTPATH : UICLIBPLAINPATH;
            // Position of the first backslash. For "data\deep-uic.dnn" this is 4, so Substring(0,
            // 5) gives "data\", and runtimelibpath becomes lprenginepath + "data\".
            int idx = runtimelibpath.IndexOf('\\');
            runtimelibpath = lprenginepath + runtimelibpath.Substring(0, idx + 1);

            string[] versionpaths;
            // A missing or unreadable folder is treated as "no version files" rather than an
            // error.
            try { versionpaths = Directory.GetFiles(runtimelibpath, "version-*.txt"); }
            catch { versionpaths = new string[0]; }

            PlatformVersion engineversion = null;
            if (versionpaths.Length > 0)
            { 
                // Default string sort. The last entry is taken as the newest, e.g. of
                // version-1.2.txt and version-1.3.txt the second is used.
                Array.Sort(versionpaths);
                // Stays null when no version file exists. The plain form can still be ready with
                // an unknown version.
                engineversion = PlatformVersion.FromPath(versionpaths[versionpaths.Length - 1]);
            }

            if (imports.IsCrypted()) 
            {
                // The encrypted form needs a version file, because its name is used to mark a
                // prepared runtime.
                if (versionpaths.Length == 0) return(false);

                // StringHelper.FileGetFileName is given the newest version file's path. The name
                // it returns is reused both for the "uic-" marker file and for the source of the
                // copy below.
                string versionname = StringHelper.FileGetFileName(versionpaths[versionpaths.Length - 1], true);
                // The marker file's name in the server path. If it exists, the runtime module for
                // this version was already prepared and the setup is skipped.
                string libpath     = "uic-" + versionname;
            
                if (!File.Exists(lprserverpath + libpath)) 
                {
                    string deeppath = lprenginepath + UICLIBCRYPTPATH;
                    // The runtime module is written to the server path under GetModuleName(), the
                    // same name CryptedImports binds its native calls to.
                    string dllpath  = lprserverpath + imports.GetModuleName();

                    // createruntimefile builds the runtime module from the encrypted file. If it
                    // fails, the engine is not ready.
                    if (createruntimefile(deeppath, dllpath))
                    {
                        // The version file is copied as the marker only after a successful build.
                        // If the copy fails it is ignored, and the next call builds the runtime
                        // again.
                        try { File.Copy(runtimelibpath + versionname, lprserverpath + libpath); }
                        catch {}
                    }
                    else return(false);
                }
            }

            // Output buffers for the native license query. Each capacity is passed as the size
            // limit, so the native side writes no more than the buffer holds.
            StringBuilder license = new StringBuilder(512);
            StringBuilder comment = new StringBuilder(255);
            StringBuilder dongle  = new StringBuilder(32);
            int channels;
            long expiration;
            imports.NativeWNREngine_GetActivatedLicenseInfoEx(license, license.Capacity, comment, comment.Capacity,
                out channels, out expiration, dongle, dongle.Capacity);

            // A zero channel count after the first query leads to one more identical query before
            // the license is judged missing.
            if (channels == 0)
            {
                imports.NativeWNREngine_GetActivatedLicenseInfoEx(license, license.Capacity, comment, comment.Capacity,
                    out channels, out expiration, dongle, dongle.Capacity);
            }

            // Zero channels means no usable license. installed stays true, but the engine is not
            // ready.
            if (channels == 0) return(false);

            // The licensed channel count becomes the upper limit of recognition threads.
            maxenginethreads = channels;
            // The product id is 1 for a two-channel license and 2 for any other count.
            lprproductid = (channels == 2) ? 1 : 2;
            // Reset on every call, so a key from an earlier dongle license does not remain once
            // the license changes.
            lprproductkey = "";
            lprproductversion = engineversion;

            // Only when expiration is 0 does the dongle id become the product key. Otherwise the
            // key stays empty.
            if (expiration == 0L) 
            {
                // Normalised to exactly 8 characters. For example, "1A2B" becomes "00001A2B", and
                // "123456789AB" is cut to "12345678".
                lprproductkey = dongle.ToString();
                if (lprproductkey.Length > 8) 
                    lprproductkey = lprproductkey.Substring(0, 8);
                else if (lprproductkey.Length < 8)
                    lprproductkey = lprproductkey.PadLeft(8, '0');
            }

            // The earlier native license calls have already loaded the module, so GetModuleHandle
            // can find it by name. The probe checks whether it exports the checksum setter.
            IntPtr isCrcSupport = GetProcAddress(GetModuleHandle(imports.GetModuleName()), 
                "WNRParams_set_IgnoreChecksum");
            iscrcsupported = (isCrcSupport != IntPtr.Zero);

            return(true);
        }

        /// <summary>
        /// Demo activation is not supported by this engine, so the call does nothing.
        /// </summary>
        public override void ActivateDemo(string activation) 
        {
        }

        /// <summary>
        /// This engine keeps no system list, so it returns an empty string.
        /// </summary>
        public override string ReadAllSystemsData()
        {
            return("");
        }

        public override string ReadUsedSystemsData()
        {
            return("");
        }

        /// <summary>
        /// Nothing is stored. It reports success so callers carry on.
        /// </summary>
        public override bool SaveUsedSystemsData(string systems) 
        {
            return(true);
        }

        /// <summary>
        /// Sets lprdevicecount from an optional license file. It compares against lprproductkey, so
        /// GetReadyState must have run first.
        /// </summary>
        protected override void initdevicelicense()
        {
            // The default of one device stays whenever the file is missing, empty, invalid or for
            // a different key.
            lprdevicecount = 1;
            if (!File.Exists(lprenginepath + UICLICENSEPATH)) return;

            // The second argument caps the read at 10 * 1024.
            string license = CommonShared.ReadTextFile(lprenginepath + UICLICENSEPATH, 10 * 1024);
            if (license == "") return;

            int count = 0; 
            string productkey = "";
            // The text is checked as a "UIC" license. On success the device count and product key
            // come back through the ref arguments.
            if (!CommonShared.ValidateLicenseKeyAdd("UIC", license, ref count, ref productkey)) return;

            // The file only counts when its key matches the one from the license. With no dongle,
            // lprproductkey is "", so only a license with an empty key matches.
            if (productkey != lprproductkey) return;
            lprdevicecount = count;
        }

        /// <summary>
        /// A return of 0 from the native check means licensed. It uses the engine handle of the
        /// first thread state, so that thread must already be started.
        /// </summary>
        protected override bool isenginelicensed()
        {
            return (imports.NativeWNREngine_IsLicensed(lprstates[0].lprenginehandle) == 0);
        }

        /// <summary>
        /// A pending update package is applied first, then readiness and the license fields are
        /// read again.
        /// </summary>
        protected override void onreattach()
        {
            bool installed;

            if (File.Exists(lprenginepath + UICUPDATEPATH))
            {
                // The updater runs from the update folder. Its executable is copied in from
                // keyupdate.dat in the server path, overwriting any older copy.
                string updatelocalpath = lprenginepath + @"update\" + "keyupdate.exe";

                // A failed copy is ignored. If no updater exists, the start below throws and that
                // is swallowed too.
                try { File.Copy(lprserverpath + "keyupdate.dat", updatelocalpath, true); }
                catch {}

                Process updatepkgprocess = new Process();
                updatepkgprocess.StartInfo.WorkingDirectory = lprenginepath + "update";
                updatepkgprocess.StartInfo.FileName = updatelocalpath;
                updatepkgprocess.StartInfo.UseShellExecute = false;
                updatepkgprocess.StartInfo.CreateNoWindow = true;
                // "update.pkg" is relative to the working directory, so it names the same file as
                // UICUPDATEPATH.
                updatepkgprocess.StartInfo.Arguments = "update.pkg";

                try
                { 
                    updatepkgprocess.Start(); 
                    // Blocks until the updater ends, so the package is not deleted while it is
                    // still in use.
                    updatepkgprocess.WaitForExit();
                    int retvalue = updatepkgprocess.ExitCode;
                }
                catch {}
                updatepkgprocess.Close();

                // A fixed 1.8 s pause before the package and updater are removed.
                Thread.Sleep(1800);

                // Removing the package makes the update run only once. If the delete fails, it
                // runs again on the next reattach.
                try { File.Delete(lprenginepath + UICUPDATEPATH); }
                catch {}

                try { File.Delete(updatelocalpath); }
                catch {}

                // Uses imports, so an earlier GetReadyState must have found a library. It makes
                // the native side read dongles again after the update.
                imports.NativeWNREngine_ReloadUSBDongles();

                Thread.Sleep(1800);
            }

            // Recomputes installed state, channel count, product key and checksum support. The
            // result is not used here.
            GetReadyState(out installed);
        }

        protected override void onthreadstart(LPRThreadState state)
        {
            // Marks the managed thread as tied to its OS thread while the native handles live.
            // onthreadstop ends this mark.
            Thread.BeginThreadAffinity();

            // Each worker thread gets its own params and engine handles, kept in its state for
            // processbitmap.
            state.lprparamshandle = imports.NativeWNRParams_Create();
            // The params handle must be configured before the engine is created from it. The value
            // 2 is passed as given.
            imports.NativeWNRParams_set_WagonNumberType(state.lprparamshandle, 2);
            // Created for still images (bvideo false) with no detection callback; results are read
            // from the returned result handle instead.
            state.lprenginehandle = imports.NativeWNREngine_Create(state.lprparamshandle, false, IntPtr.Zero);
            // The result is not used here. isenginelicensed repeats this call on thread 0's
            // engine.
            imports.NativeWNREngine_IsLicensed(state.lprenginehandle);
        }

        protected override void onthreadstop(LPRThreadState state)
        {
            // The engine is destroyed before the params handle it was created from, the reverse of
            // creation order.
            imports.NativeWNREngine_Destroy(state.lprenginehandle);
            imports.NativeWNRParams_Destroy(state.lprparamshandle);

            Thread.EndThreadAffinity();
        }        

        /// <summary>
        /// Recognises wagon numbers in one 8-bit grey image on the calling worker thread. At most
        /// one item is returned: the most confident result, if it meets lprquality.
        /// </summary>
        protected override MetaItemList processbitmap(LPRThreadState threadstate,
            int bitmapheight, int bitmapwidth, int bitmapstride, byte[] greybitmap, 
            int minwidth, int maxwidth, int angle, int validate)
        {
            MetaItemList metalist = new MetaItemList();

            // Negative angles are mapped into 0..359 range. For example, -90 becomes 270, 45 stays
            // 45, and -360 becomes 0.
            angle = (angle >= 0) ? angle : 360 + angle;

            // The per-thread params are reused across calls, so every setting is written again
            // each time to drop values from the last image.
            imports.NativeWNRParams_set_MinWidth(threadstate.lprparamshandle, minwidth);
            imports.NativeWNRParams_set_MaxWidth (threadstate.lprparamshandle, maxwidth);
            imports.NativeWNRParams_set_RotateAngle (threadstate.lprparamshandle, angle);

            // The setter is only called when the probe found it exported. validate == 0 tells the
            // engine to ignore the checksum.
            if (iscrcsupported)
            {
                imports.NativeWNRParams_set_IgnoreChecksum (threadstate.lprparamshandle, (validate == 0));
            }

            // The timer returns ticks, so dividing by TicksPerMillisecond gives milliseconds. For
            // example, 250000 ticks is 25 ms.
            long ticks = maintimer.GetRelativeTimeStamp();
            // Height is passed negated together with the stride. The pixel format is passed as 1.
            IntPtr hresult = imports.NativeWNREngine_ReadFromImageBuffer(threadstate.lprenginehandle, 
                greybitmap, bitmapwidth, -bitmapheight, bitmapstride, 1);
            long milliseconds = (maintimer.GetRelativeTimeStamp() - ticks) / TimeSpan.TicksPerMillisecond;
            // Keeps the managed buffer reachable until the native read has returned.
            GC.KeepAlive(greybitmap);

            int count = imports.NativeWNRResult_GetWagonNumbersCount(hresult);
            // With no numbers, only the result handle needs freeing.
            if (count == 0) 
            {
                imports.NativeWNRResult_Destroy(hresult);
                return(metalist);
            }

            IntPtr[] arrNumbers = new IntPtr[count];
            // A strict "greater than" starting from 0 keeps the first of equal confidences. If
            // every confidence is 0, the index stays -1 and nothing is added.
            int maxconfidence = 0;
            int maxchecksumindex = -1;

            for (int i=0; i<count; i++) 
            {
                // Every handle is stored, including the ones not chosen, so the loop at the end
                // can free all of them.
                arrNumbers[i] = imports.NativeWNRResult_GetWagonNumber(hresult, i);
                int confidence = imports.NativeWagonNumber_GetConfidence(arrNumbers[i]);
                if (confidence > maxconfidence) 
                { 
                    maxconfidence = confidence; maxchecksumindex = i; 
                }
            }

            if (maxchecksumindex > -1)
            {
                IntPtr hnumber = arrNumbers[maxchecksumindex];
                // Writes the text into the thread's reusable buffer. The return value is used as
                // the number of valid bytes.
                int stringsize = imports.NativeWagonNumber_GetText(hnumber, threadstate.textdata, threadstate.textdata.Length);
                string result = Encoding.UTF8.GetString(threadstate.textdata, 0, stringsize);
                // A 12-character number is split into groups. For example, "123456789012" becomes
                // "12 34 5678 901-2". Any other length is kept as returned.
                if (result.Length == 12) 
                {
                    result = result.Substring(0, 2) + " " + result.Substring(2, 2) + " " + 
                        result.Substring(4, 4) + " " + result.Substring(8, 3) + "-" + result[11];
                }

                int symbolsnumber = imports.NativeWagonNumber_GetSymbolsCount(hnumber);
                int cx = imports.NativeWagonNumber_GetX(hnumber);
                int cy = imports.NativeWagonNumber_GetY(hnumber);
                int cw = imports.NativeWagonNumber_GetWidth(hnumber);
                int ch = imports.NativeWagonNumber_GetHeight(hnumber);

                // The checksum is reported as valid unless the engine was told to ignore it. In
                // that case it is read from the result, so callers still see whether it matched.
                bool checksum = true;
                if (iscrcsupported && (validate == 0)) 
                    checksum = imports.NativeWagonNumber_GetChecksumIsValid(hnumber);

                // Confidence is scaled to a fraction, e.g. 87 becomes 0.87, and compared with
                // lprquality. A lower score yields an empty list.
                double dbconfidence = maxconfidence / 100.0;
                if (dbconfidence >= lprquality)
                {
                    // The box is turned from position and size into corners. For example, x 10, y
                    // 20, w 100, h 30 give 10,20 to 110,50.
                    WagonItem item = MetaItem.FromWagonData(MetaTypes.MetaUIC, result,
                        symbolsnumber, dbconfidence, cx, cy, cx + cw, cy + ch, milliseconds, checksum);
                    item.originalwidth = bitmapwidth;
                    // Math.Abs keeps the reported height positive even if a negative height was
                    // passed in.
                    item.originalheight = Math.Abs(bitmapheight);
                    metalist.Add(item);
                }
            }

            // Every number handle is freed, chosen or not, before the result that produced them.
            for (int i=0; i<count; i++) 
            {
                imports.NativeWagonNumber_Destroy(arrNumbers[i]);
            }

            imports.NativeWNRResult_Destroy (hresult);

            return(metalist);
        }

        //
        // Native Interface
        //

        private abstract class NativeImports
        {
            /// <summary>
            /// True only for the encrypted binding. GetReadyState uses it to pick the version
            /// folder and to run the runtime setup.
            /// </summary>
            public abstract bool IsCrypted();
            /// <summary>
            /// The name the loaded module is looked up by, both for the export probe and, for the
            /// encrypted form, as the runtime file name.
            /// </summary>
            public abstract string GetModuleName();

            /// <summary>
            /// Fills the three buffers up to the given sizes and returns channel count and
            /// expiration. Both bindings forward it unchanged.
            /// </summary>
            public abstract void NativeWNREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize, 
                StringBuilder comment, int commentsize, out int channels, out long expiration, 
                StringBuilder dongleid, int dongleidsize);
            public abstract void NativeWNREngine_ReloadUSBDongles();
            public abstract IntPtr NativeWNREngine_Create(IntPtr hparams, bool bvideo, IntPtr numberdetectedcallback);
            public abstract void NativeWNREngine_Destroy(IntPtr hengine);
            public abstract int NativeWNREngine_IsLicensed(IntPtr hengine);
            public abstract IntPtr NativeWNRParams_Create();
            public abstract void NativeWNRParams_Destroy(IntPtr hparams);
            public abstract void NativeWNRParams_set_WagonNumberType(IntPtr hparams, int wagonnumbertype);
            public abstract void NativeWNRParams_set_MinWidth(IntPtr hparams, int minwidth);
            public abstract void NativeWNRParams_set_MaxWidth(IntPtr hparams, int maxwidth);
            public abstract void NativeWNRParams_set_RotateAngle(IntPtr hparams, int rotateangle);
            public abstract IntPtr NativeWNREngine_ReadFromImageBuffer(IntPtr hengine, byte[] pbuffer, 
                int width, int height, int stride, int pixelformat);
            public abstract void NativeWNRResult_Destroy(IntPtr hresult);
            public abstract int NativeWNRResult_GetWagonNumbersCount(IntPtr hresult);
            public abstract IntPtr NativeWNRResult_GetWagonNumber(IntPtr hresult, int index);
            public abstract void NativeWagonNumber_Destroy(IntPtr number);
            public abstract int NativeWagonNumber_GetText(IntPtr number, byte[] text, int size);
            public abstract int NativeWagonNumber_GetConfidence(IntPtr number);
            public abstract int NativeWagonNumber_GetX(IntPtr number);
            public abstract int NativeWagonNumber_GetY(IntPtr number);
            public abstract int NativeWagonNumber_GetWidth(IntPtr number);
            public abstract int NativeWagonNumber_GetHeight(IntPtr number);
            public abstract int NativeWagonNumber_GetSymbolsCount(IntPtr number);
            public abstract void NativeWNRParams_set_IgnoreChecksum(IntPtr hparams, bool val);
            public abstract bool NativeWagonNumber_GetChecksumIsValid(IntPtr number);
        }

        /// <summary>
        /// Binds the native calls to the plain library. Each import is resolved on its first call,
        /// so a library that is never used is never loaded.
        /// </summary>
        private class PlainImports : NativeImports
        { 
            /// <summary>
            /// The relative DLL path for every import in this class. GetModuleName gives only the
            /// base name, which is what GetModuleHandle matches against.
            /// </summary>
            private const string UICLIBIMPPATH = @"uic\lib\nortevio.uic.dll";

            /// <summary>
            /// CharSet.Ansi marshals the StringBuilder buffers as single-byte strings.
            /// </summary>
            [DllImport(UICLIBIMPPATH, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize, StringBuilder comment, int commentsize,
                out int channels, out long expiration, StringBuilder dongleid, int dongleidsize);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNREngine_ReloadUSBDongles ();
            /// <summary>
            /// UnmanagedType.U1 passes bool as one byte rather than the 4-byte default for P/Invoke
            /// booleans.
            /// </summary>
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern IntPtr WNREngine_Create (IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool bvideo, IntPtr numberdetectedcallback);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNREngine_Destroy (IntPtr hengine);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WNREngine_IsLicensed (IntPtr hengine);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern IntPtr WNRParams_Create ();
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_Destroy (IntPtr hparams);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_WagonNumberType (IntPtr hparams, int wagonnumbertype);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_MinWidth (IntPtr hparams, int minwidth);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_MaxWidth (IntPtr hparams, int maxwidth);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_RotateAngle (IntPtr hparams, int rotateangle);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern IntPtr WNREngine_ReadFromImageBuffer (IntPtr hengine, byte[] pbuffer, 
                int width, int height, int stride, int pixelformat);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRResult_Destroy (IntPtr hresult);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WNRResult_GetWagonNumbersCount (IntPtr hresult);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern IntPtr WNRResult_GetWagonNumber (IntPtr hresult, int index);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WagonNumber_Destroy (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetText (IntPtr number, byte[] text, int size);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetConfidence (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetX (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetY (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetWidth (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetHeight (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetSymbolsCount (IntPtr number);
            /// <summary>
            /// Optional export. It is only reached when GetReadyState's probe found it, otherwise
            /// the call would fail to bind.
            /// </summary>
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_IgnoreChecksum(IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool val);
            /// <summary>
            /// The one-byte return marshaling matches the one-byte bool arguments used elsewhere.
            /// </summary>
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            [return: MarshalAs(UnmanagedType.U1)]
            private static extern bool WagonNumber_GetChecksumIsValid(IntPtr number);

            public override bool IsCrypted()
            {
                return(false);
            }

            /// <summary>
            /// Must match the loaded module's file name, or the checksum probe in GetReadyState
            /// reports "not supported".
            /// </summary>
            public override string GetModuleName()
            {
                return("nortevio.uic.dll");
            }

            /// <summary>
            /// This method and the wrappers below forward to the static imports one to one, so the
            /// engine code can use either binding through NativeImports.
            /// </summary>
            public override void NativeWNREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize, 
                StringBuilder comment, int commentsize, out int channels, out long expiration, 
                StringBuilder dongleid, int dongleidsize)
            {
                WNREngine_GetActivatedLicenseInfoEx(license, licensesize, comment, commentsize, 
                    out channels, out expiration, dongleid, dongleidsize);
            }

            public override void NativeWNREngine_ReloadUSBDongles()
            {
                WNREngine_ReloadUSBDongles ();
            }

            public override IntPtr NativeWNREngine_Create(IntPtr hparams, bool bvideo, IntPtr numberdetectedcallback)
            {
                return(WNREngine_Create(hparams, bvideo, numberdetectedcallback));
            }

            public override void NativeWNREngine_Destroy(IntPtr hengine)
            {
                WNREngine_Destroy(hengine);
            }

            public override int NativeWNREngine_IsLicensed(IntPtr hengine)
            {
                return(WNREngine_IsLicensed(hengine));
            }

            public override IntPtr NativeWNRParams_Create()
            {
                return(WNRParams_Create());
            }

            public override void NativeWNRParams_Destroy(IntPtr hparams)
            {
                WNRParams_Destroy(hparams);
            }

            public override void NativeWNRParams_set_WagonNumberType(IntPtr hparams, int wagonnumbertype)
            {
                WNRParams_set_WagonNumberType(hparams, wagonnumbertype);
            }

            public override void NativeWNRParams_set_MinWidth(IntPtr hparams, int minwidth)
            {
                WNRParams_set_MinWidth(hparams, minwidth);
            }

            public override void NativeWNRParams_set_MaxWidth(IntPtr hparams, int maxwidth)
            {
                WNRParams_set_MaxWidth(hparams, maxwidth);
            }

            public override void NativeWNRParams_set_RotateAngle(IntPtr hparams, int rotateangle)
            {
                WNRParams_set_RotateAngle(hparams, rotateangle);
            }

            public override IntPtr NativeWNREngine_ReadFromImageBuffer(IntPtr hengine, byte[] pbuffer, 
                int width, int height, int stride, int pixelformat)
            {
                return(WNREngine_ReadFromImageBuffer(hengine, pbuffer, width, height, stride, pixelformat));
            }

            public override void NativeWNRResult_Destroy(IntPtr hresult)
            {
                WNRResult_Destroy(hresult);
            }

            public override int NativeWNRResult_GetWagonNumbersCount(IntPtr hresult)
            {
                return(WNRResult_GetWagonNumbersCount(hresult));
            }

            public override IntPtr NativeWNRResult_GetWagonNumber(IntPtr hresult, int index)
            {
                return(WNRResult_GetWagonNumber(hresult, index));
            }

            public override void NativeWagonNumber_Destroy(IntPtr number)
            {
                WagonNumber_Destroy(number);
            }

            public override int NativeWagonNumber_GetText(IntPtr number, byte[] text, int size)
            {
                return(WagonNumber_GetText(number, text, size));
            }

            public override int NativeWagonNumber_GetConfidence(IntPtr number)
            {
                return(WagonNumber_GetConfidence(number));
            }

            public override int NativeWagonNumber_GetX(IntPtr number)
            {
                return(WagonNumber_GetX(number));
            }

            public override int NativeWagonNumber_GetY(IntPtr number)
            {
                return(WagonNumber_GetY(number));
            }

            public override int NativeWagonNumber_GetWidth(IntPtr number)
            {
                return(WagonNumber_GetWidth(number));
            }

            public override int NativeWagonNumber_GetHeight(IntPtr number)
            {
                return(WagonNumber_GetHeight(number));
            }

            public override int NativeWagonNumber_GetSymbolsCount(IntPtr number)
            {
                return(WagonNumber_GetSymbolsCount(number));
            }

            /// <summary>
            /// Reached only when iscrcsupported is true.
            /// </summary>
            public override void NativeWNRParams_set_IgnoreChecksum(IntPtr hparams, bool val) 
            {
                WNRParams_set_IgnoreChecksum(hparams, val);
            }

            public override bool NativeWagonNumber_GetChecksumIsValid(IntPtr number)
            {
                return(WagonNumber_GetChecksumIsValid(number));
            }
        }

        /// <summary>
        /// Binds the same functions as PlainImports, but to the runtime module that GetReadyState
        /// creates in the server path.
        /// </summary>
        private class CryptedImports : NativeImports
        { 
            /// <summary>
            /// The DLL name used by every import here. It is also returned by GetModuleName, so the
            /// created runtime file, the binding and the export probe all refer to one name.
            /// </summary>
            private const string UICLIBIMPPATH = @"deep-1.dnr";

            [DllImport(UICLIBIMPPATH, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize, StringBuilder comment, int commentsize,
                out int channels, out long expiration, StringBuilder dongleid, int dongleidsize);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNREngine_ReloadUSBDongles ();
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern IntPtr WNREngine_Create (IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool bvideo, IntPtr numberdetectedcallback);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNREngine_Destroy (IntPtr hengine);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WNREngine_IsLicensed (IntPtr hengine);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern IntPtr WNRParams_Create ();
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_Destroy (IntPtr hparams);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_WagonNumberType (IntPtr hparams, int wagonnumbertype);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_MinWidth (IntPtr hparams, int minwidth);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_MaxWidth (IntPtr hparams, int maxwidth);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_RotateAngle (IntPtr hparams, int rotateangle);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern IntPtr WNREngine_ReadFromImageBuffer (IntPtr hengine, byte[] pbuffer, 
                int width, int height, int stride, int pixelformat);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRResult_Destroy (IntPtr hresult);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WNRResult_GetWagonNumbersCount (IntPtr hresult);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern IntPtr WNRResult_GetWagonNumber (IntPtr hresult, int index);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WagonNumber_Destroy (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetText (IntPtr number, byte[] text, int size);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetConfidence (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetX (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetY (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetWidth (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetHeight (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern int WagonNumber_GetSymbolsCount (IntPtr number);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            private static extern void WNRParams_set_IgnoreChecksum(IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool val);
            [DllImport(UICLIBIMPPATH, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
            [return: MarshalAs(UnmanagedType.U1)]
            private static extern bool WagonNumber_GetChecksumIsValid(IntPtr number);

            /// <summary>
            /// Makes GetReadyState scan the "data\" folder and prepare the runtime module before
            /// any native call.
            /// </summary>
            public override bool IsCrypted()
            {
                return(true);
            }

            /// <summary>
            /// It returns the import name itself, so createruntimefile writes the module under the
            /// name the imports load.
            /// </summary>
            public override string GetModuleName()
            {
                return(UICLIBIMPPATH);
            }

            /// <summary>
            /// The first native call made through this binding, so it is where the runtime module
            /// is loaded.
            /// </summary>
            public override void NativeWNREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize, 
                StringBuilder comment, int commentsize, out int channels, out long expiration, 
                StringBuilder dongleid, int dongleidsize)
            {
                WNREngine_GetActivatedLicenseInfoEx(license, licensesize, comment, commentsize, 
                    out channels, out expiration, dongleid, dongleidsize);
            }

            public override void NativeWNREngine_ReloadUSBDongles()
            {
                WNREngine_ReloadUSBDongles ();
            }

            public override IntPtr NativeWNREngine_Create(IntPtr hparams, bool bvideo, IntPtr numberdetectedcallback)
            {
                return(WNREngine_Create(hparams, bvideo, numberdetectedcallback));
            }

            public override void NativeWNREngine_Destroy(IntPtr hengine)
            {
                WNREngine_Destroy(hengine);
            }

            public override int NativeWNREngine_IsLicensed(IntPtr hengine)
            {
                return(WNREngine_IsLicensed(hengine));
            }

            public override IntPtr NativeWNRParams_Create()
            {
                return(WNRParams_Create());
            }

            public override void NativeWNRParams_Destroy(IntPtr hparams)
            {
                WNRParams_Destroy(hparams);
            }

            public override void NativeWNRParams_set_WagonNumberType(IntPtr hparams, int wagonnumbertype)
            {
                WNRParams_set_WagonNumberType(hparams, wagonnumbertype);
            }

            public override void NativeWNRParams_set_MinWidth(IntPtr hparams, int minwidth)
            {
                WNRParams_set_MinWidth(hparams, minwidth);
            }

            public override void NativeWNRParams_set_MaxWidth(IntPtr hparams, int maxwidth)
            {
                WNRParams_set_MaxWidth(hparams, maxwidth);
            }

            public override void NativeWNRParams_set_RotateAngle(IntPtr hparams, int rotateangle)
            {
                WNRParams_set_RotateAngle(hparams, rotateangle);
            }

            public override IntPtr NativeWNREngine_ReadFromImageBuffer(IntPtr hengine, byte[] pbuffer, 
                int width, int height, int stride, int pixelformat)
            {
                return(WNREngine_ReadFromImageBuffer(hengine, pbuffer, width, height, stride, pixelformat));
            }

            public override void NativeWNRResult_Destroy(IntPtr hresult)
            {
                WNRResult_Destroy(hresult);
            }

            public override int NativeWNRResult_GetWagonNumbersCount(IntPtr hresult)
            {
                return(WNRResult_GetWagonNumbersCount(hresult));
            }

            public override IntPtr NativeWNRResult_GetWagonNumber(IntPtr hresult, int index)
            {
                return(WNRResult_GetWagonNumber(hresult, index));
            }

            public override void NativeWagonNumber_Destroy(IntPtr number)
            {
                WagonNumber_Destroy(number);
            }

            public override int NativeWagonNumber_GetText(IntPtr number, byte[] text, int size)
            {
                return(WagonNumber_GetText(number, text, size));
            }

            public override int NativeWagonNumber_GetConfidence(IntPtr number)
            {
                return(WagonNumber_GetConfidence(number));
            }

            public override int NativeWagonNumber_GetX(IntPtr number)
            {
                return(WagonNumber_GetX(number));
            }

            public override int NativeWagonNumber_GetY(IntPtr number)
            {
                return(WagonNumber_GetY(number));
            }

            public override int NativeWagonNumber_GetWidth(IntPtr number)
            {
                return(WagonNumber_GetWidth(number));
            }

            public override int NativeWagonNumber_GetHeight(IntPtr number)
            {
                return(WagonNumber_GetHeight(number));
            }

            public override int NativeWagonNumber_GetSymbolsCount(IntPtr number)
            {
                return(WagonNumber_GetSymbolsCount(number));
            }

            /// <summary>
            /// Reached only when iscrcsupported is true.
            /// </summary>
            public override void NativeWNRParams_set_IgnoreChecksum(IntPtr hparams, bool val) 
            {
                WNRParams_set_IgnoreChecksum(hparams, val);
            }

            /// <summary>
            /// Called only when checksum support was found and the caller asked for the checksum to
            /// be ignored.
            /// </summary>
            public override bool NativeWagonNumber_GetChecksumIsValid(IntPtr number)
            {
                return(WagonNumber_GetChecksumIsValid(number));
            }
        }
    }
}
