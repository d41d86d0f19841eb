/*
 * Wraps a native wagon-number recognition library as an LPR engine. GetReadyState checks the
 * platform, the library file and the activated license, and fills the product id, key, version and
 * thread limit. initdevicelicense then compares a license file against that stored key. Each
 * worker thread gets its own native params and engine handles in onthreadstart and frees them in
 * onthreadstop. processbitmap runs recognition on a grey buffer with those handles and turns the
 * highest-confidence number into a TextItem.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

using System.Diagnostics;

using belnotec;
using dalbemex;

namespace drasario
{
    public class DTKUICEngine : LPREngineBase
    {
        /// <summary>
        /// Install check path, relative to lprbasepath. The DllImport path below is a different,
        /// separate relative path, resolved when the first native call is made.
        /// </summary>
        private const string UICLIBPATH = @"lib\nortevio.uic.dll";
        private const string UICLIBIMPPATH = @"uic\lib\nortevio.uic.dll";
        private const string UICLICENSEPATH = @"license\license.txt";
        private const string UICUPDATEPATH = @"update\update.pkg";
        private const string UICUPDATEEXEPATH = @"update\USBUpdate.exe";

        /// <summary>
        /// Fills the caller's StringBuilders up to the sizes passed; channels and expiration come
        /// back through out parameters.
        /// </summary>
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall)]
        public static extern void WNREngine_GetActivatedLicenseInfo(StringBuilder license, int licensesize, StringBuilder comment, int commentsize, out int channels, out long expiration);
        /// <summary>
        /// Same as the call above, plus the dongle id. GetReadyState uses this variant.
        /// </summary>
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall)]
        public static extern void WNREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize, StringBuilder comment, int commentsize, out int channels, out long expiration, StringBuilder dongleid, int dongleidsize);
        
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern void WNREngine_ReloadUSBDongles();

        /// <summary>
        /// The params handle must come from WNRParams_Create. onthreadstop destroys the engine
        /// before its params.
        /// </summary>
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern IntPtr WNREngine_Create(IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool bvideo, IntPtr numberdetectedcallback);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern void WNREngine_Destroy(IntPtr hengine);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern int WNREngine_IsLicensed(IntPtr hengine);

        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern IntPtr WNRParams_Create();
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern void WNRParams_Destroy(IntPtr hparams);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern void WNRParams_set_WagonNumberType(IntPtr hparams, int wagonnumbertype);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern void WNRParams_set_MinWidth(IntPtr hparams, int minwidth);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern void WNRParams_set_MaxWidth(IntPtr hparams, int maxwidth);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern void WNRParams_set_RotateAngle(IntPtr hparams, int rotateangle);

        /// <summary>
        /// Returns a result handle that must be released with WNRResult_Destroy. Each number taken
        /// from it must also be released, with WagonNumber_Destroy.
        /// </summary>
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern IntPtr WNREngine_ReadFromImageBuffer(IntPtr hengine, Byte[] pbuffer, int width, int height, int stride, int pixelformat);

        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern void WNRResult_Destroy(IntPtr hresult);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern int WNRResult_GetWagonNumbersCount(IntPtr hresult);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern IntPtr WNRResult_GetWagonNumber(IntPtr hresult, int index);

        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern void WagonNumber_Destroy(IntPtr number);
        /// <summary>
        /// Writes the text bytes into the buffer and returns the number of bytes written.
        /// processbitmap decodes them as UTF-8.
        /// </summary>
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern int WagonNumber_GetText(IntPtr number, Byte[] text, int size);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern int WagonNumber_GetConfidence(IntPtr number);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern int WagonNumber_GetX(IntPtr number);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern int WagonNumber_GetY(IntPtr number);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern int WagonNumber_GetWidth(IntPtr number);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern int WagonNumber_GetHeight(IntPtr number);
        [DllImport(DTKUICEngine.UICLIBIMPPATH, CallingConvention = CallingConvention.StdCall)]
        private static extern int WagonNumber_GetSymbolsCount(IntPtr number);

        public DTKUICEngine(MainTimer timer, string basepath, int threads) : base(timer, basepath, threads)
        {
        }

        #region VariousMethods
        public override bool GetReadyState(out bool installed)
        {
            // installed stays false on the early exits. It becomes true only once the library file
            // is found, even if no license turns up later.
            installed = false;

            // A 4-byte IntPtr means a 32-bit process, and this engine is never reported ready
            // there.
            if (IntPtr.Size == 4)
            {
                return false;
            }
            if (!File.Exists(lprbasepath + DTKUICEngine.UICLIBPATH))
            {
                return false;
            }
            installed = true;

            StringBuilder license = new StringBuilder(512);
            StringBuilder comment = new StringBuilder(255);
            StringBuilder dongleid = new StringBuilder(32);
            int channels;
            long expiration;
            // Capacity is passed as each buffer size, so the native side is told exactly how much
            // room each builder has.
            WNREngine_GetActivatedLicenseInfoEx(license, license.Capacity, comment, comment.Capacity, out channels, out expiration, dongleid, dongleid.Capacity);

            // Zero channels is treated as no active license. The thread limit and product fields
            // then keep their old values.
            if (channels == 0)
            {
                //notlicensed
                return false;
            }

            maxenginethreads = channels;

            // Two channels map to product id 1; any other non-zero count maps to 2.
            lprproductid = ((channels == 2) ? (1) : (2));
            lprproductkey = "";
            lprproductversion = "";

            // The product key is derived only when expiration is 0. Otherwise it stays empty, so
            // initdevicelicense can match only an empty segment.
            if (expiration == 0)
            {
                // The dongle id is forced to exactly 8 characters. For example, "A1B2C" becomes
                // "000A1B2C", and a 10-character id keeps its first 8.
                lprproductkey = dongleid.ToString();
                if (lprproductkey.Length > 8)
                {
                    lprproductkey = lprproductkey.Substring(0, 8);
                }
                else if (lprproductkey.Length < 8)
                {
                    lprproductkey = lprproductkey.PadLeft(8, '0');
                }
            }

            // ofs is 3 for "lib\nortevio.uic.dll", so pkdir is lprbasepath followed by "lib\": the
            // folder that holds the library.
            int ofs = DTKUICEngine.UICLIBPATH.IndexOf('\\');
            string pkdir = lprbasepath + DTKUICEngine.UICLIBPATH.Substring(0, ofs + 1);

            string[] files;
            // An unreadable or missing folder just yields no version, not an exception.
            try { files = Directory.GetFiles(pkdir, "version-*.txt"); }
            catch (Exception) { files = new string[0]; }
            if (files.Length != 0)
            {
                // After sorting, the last file name is taken as the version source.
                // lprproductversion stays empty if parsing returns null.
                Array.Sort(files);
                PlatformVersion version = PlatformVersion.FromPath(files[files.Length - 1]);
                if (version != null)
                    lprproductversion = version.ToUserString(true);
            }

            return true;
        }

        public override void ActivateDemo(string activation)
        {
            //do nothing
        }

        public override string ReadAllSystemsData()
        {
            return "";
        }

        public override string ReadUsedSystemsData()
        {
            return "";
        }

        public override bool SaveUsedSystemsData(string systems)
        {
            return true;
        }

        protected override void initdevicelicense()
        {
            // One device is the fallback whenever the license file is missing, empty, invalid or
            // for another key.
            lprdevicecount = 1;

            if (!File.Exists(lprbasepath + DTKUICEngine.UICLICENSEPATH))
            {
                return ;
            }

            // 10 * 1024 is passed as the read limit for the license text.
            string data = CommonShared.ReadTextFile(lprbasepath + DTKUICEngine.UICLICENSEPATH, 10 * 1024);
            if (data == "")
            {
                return;
            }
            int lines = 0;
            string segment = "";
            if (!CommonShared.ValidateLicenseKeyAdd("UIC", data, ref lines, ref segment))
            {
                return;
            }

            // The segment must equal lprproductkey, the value GetReadyState stored last. That
            // method has to run first for a dongle key to be compared.
            if (segment != lprproductkey)
            {
                return;
            }

            // On success, the line count reported by the validator becomes the device count.
            lprdevicecount = lines;
        }

        protected override bool isenginelicensed()
        {
            // Only thread state 0's engine is queried, and a native return of 0 counts as
            // licensed. That engine must already exist, which onthreadstart ensures.
            return (WNREngine_IsLicensed(lprstates[0].lprenginehandle) == 0);
        }

        protected override void onreattach()
        {
            // Only when an update package is present: run the updater, remove the package, then
            // rescan dongles.
            if (File.Exists(lprbasepath + DTKUICEngine.UICUPDATEPATH))
            {
                Process process = new Process();
                // The working directory is the update folder, so the bare "update.pkg" argument
                // resolves there.
                process.StartInfo.WorkingDirectory = lprbasepath + @"update";
                process.StartInfo.FileName = lprbasepath + DTKUICEngine.UICUPDATEEXEPATH;
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.CreateNoWindow = true;
                process.StartInfo.Arguments = "update.pkg";

                // A failed start is swallowed, and the package is still deleted afterwards.
                try
                {
                    process.Start();
                    process.WaitForExit();
                }
                catch (Exception)
                {
                }
                process.Close();
                // A fixed 3000 ms pause between the updater exiting and the package delete and
                // dongle reload.
                Thread.Sleep(3000);
                try
                {
                    File.Delete(lprbasepath + DTKUICEngine.UICUPDATEPATH);
                }
                catch (Exception)
                {
                }
                // Makes the native side see any dongle change before GetReadyState re-reads the
                // license.
                WNREngine_ReloadUSBDongles();
            }

            bool installed;
            // Runs on every reattach, update or not, to refresh the thread limit, product id, key
            // and version. The return value is ignored.
            GetReadyState(out installed);
        }

        #endregion VariousMethods

        #region EngineManagement
        protected override void onthreadstart(LPREngineBase.LPRThreadState state)
        {
            // Tells the runtime that code on this thread depends on the physical OS thread. It is
            // paired with EndThreadAffinity in onthreadstop.
            Thread.BeginThreadAffinity();

            // Params and engine are stored per thread state. processbitmap later changes these
            // params per call without locking, so each thread keeps its own pair.
            state.lprparamshandle = WNRParams_Create();
            WNRParams_set_WagonNumberType(state.lprparamshandle, 2);
            state.lprenginehandle = WNREngine_Create(state.lprparamshandle, false, IntPtr.Zero);

            // The license result is discarded here; isenginelicensed asks again later.
            WNREngine_IsLicensed(state.lprenginehandle);
        }

        protected override void onthreadstop(LPREngineBase.LPRThreadState state)
        {
            // The engine is destroyed before the params it was created with, the reverse of
            // creation order.
            WNREngine_Destroy(state.lprenginehandle);
            WNRParams_Destroy(state.lprparamshandle);

            Thread.EndThreadAffinity();
        }
        #endregion EngineManagement

        #region BitmapProcessing
        protected override TextItem processbitmap(LPRThreadState threadstate, int bitmapheight, int bitmapwidth, int bitmapstride, Byte[] greybitmap, int minwidth, int maxwidth, int angle, int grammar)
        {
            // Negative angles are mapped into the positive range. For example, -90 becomes 270,
            // and 45 stays 45.
            angle = (angle >= 0) ? (angle) : (360 + angle);

            // These settings go onto the thread's params handle before the read, so each call can
            // use its own width range and angle.
            WNRParams_set_MinWidth(threadstate.lprparamshandle, minwidth);
            WNRParams_set_MaxWidth(threadstate.lprparamshandle, maxwidth);
            WNRParams_set_RotateAngle(threadstate.lprparamshandle, angle);

            long start = maintimer.GetRelativeTimeStamp();
            // The height is passed negated, with pixel format 1. The timestamps around the call
            // measure only the native read.
            IntPtr result = WNREngine_ReadFromImageBuffer(threadstate.lprenginehandle, greybitmap, bitmapwidth, (-bitmapheight), bitmapstride, 1);
            long end = maintimer.GetRelativeTimeStamp();

            // Keeps the managed buffer reachable until after the native call has finished with it.
            GC.KeepAlive(greybitmap);

            int count = WNRResult_GetWagonNumbersCount(result);
            // With no numbers, only the result handle needs freeing before returning null.
            if (count == 0)
            {
                WNRResult_Destroy(result);
                return null;
            }

            IntPtr[] numbers = new IntPtr[count];
            int winner = -1;
            int maxconf = 0;
            int size, conf;

            // Every handle is stored so the loop at the end can free all of them. Only a strictly
            // greater confidence wins, so ties keep the earlier number, and if all confidences are
            // 0 or less nothing wins.
            for (int i=0;i<count;i++)
            {
                numbers[i] = WNRResult_GetWagonNumber(result, i);
                conf = WagonNumber_GetConfidence(numbers[i]);
                if (conf > maxconf)
                {
                    maxconf = conf;
                    winner = i;
                }
            }

            TextItem ret = null;
            if (winner > -1)
            {
                IntPtr number = numbers[winner];

                // The thread's textdata buffer is reused. Its length caps how many bytes the
                // native side may write.
                size = WagonNumber_GetText(number, threadstate.textdata, threadstate.textdata.Length);
                string winnertext = Encoding.UTF8.GetString(threadstate.textdata, 0, size);
                // Twelve-character text is regrouped. For example, "123456789012" becomes "12 34
                // 5678 901-2"; other lengths pass through unchanged.
                if (winnertext.Length == 12)
                {
                    winnertext = winnertext.Substring(0, 2) + " " + winnertext.Substring(2, 2) + " " + winnertext.Substring(4, 4) + " " + winnertext.Substring(8, 3) + "-" + winnertext[11].ToString();
                }
                int symbols = WagonNumber_GetSymbolsCount(number);
                int x = WagonNumber_GetX(number);
                int y = WagonNumber_GetY(number);
                int w = WagonNumber_GetWidth(number);
                int h = WagonNumber_GetHeight(number);

                // The timestamp difference is divided by 10000, so a difference of 50000 gives a
                // duration of 5.
                long duration = ((end - start) / 10000);
                // Confidence is scaled by 100. For example, 87 becomes 0.87, which must reach
                // lprquality or null is returned.
                double quality = ((double)maxconf) / 100;
                if (quality >= lprquality)
                {
                    // The box is turned from x, y, width, height into corner coordinates: x=10,
                    // w=50 gives 10 and 60.
                    ret = (TextItem)MetaItem.FromWagonData(1, winnertext, symbols, quality, x, y, x + w, y + h, duration);
                    ret.originalwidth = bitmapwidth;
                    // Math.Abs keeps the stored height non-negative even if a negative bitmap
                    // height was passed in.
                    ret.originalheight = Math.Abs(bitmapheight);
                }
            }

            // Runs on both the accepted and the rejected path, so no native number handle or
            // result outlives the call.
            for (int j = 0; j < count; j++)
            {
                WagonNumber_Destroy(numbers[j]);
            }
            WNRResult_Destroy(result);

            return ret;
        }
        #endregion BitmapProcessing
    }
}
