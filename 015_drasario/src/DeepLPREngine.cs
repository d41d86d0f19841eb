/*
 * Wraps a native licence-plate reading library behind BaseLPREngine, binding it through one of two
 * interchangeable P/Invoke sets chosen by which library file is present in the engine folder.
 * GetReadyState must run first: it sets the shared imports field, prepares the runtime module, and
 * reads licence data into channel count, demo state and product key, which initdevicelicense later
 * matches against. Each worker thread then creates its own params and engine handles in
 * onthreadstart, uses them in processbitmap, and frees them in onthreadstop. processbitmap turns
 * one greyscale buffer into at most four plate items, widest first, filtered by confidence.
 */
using solrenor;
using belnotec;
using dalbemex;
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace drasario
{
	/// <summary>
	/// Base class hooks are filled in with calls through imports, so every override except the
	/// constructor assumes GetReadyState has already assigned it.
	/// </summary>
	public class DeepLPREngine : BaseLPREngine
	{
		/// <summary>
		/// These relative paths are appended directly to lprenginepath or lprserverpath, so those
		/// base paths must already end with a separator.
		/// </summary>
		private const string LPRLIBPLAINPATH = "lib\\nortevio.lpr.dll";
		private const string LPRLIBCRYPTPATH = "data\\deep-lpr.dnn";
		private const string LPRLICENSEPATH = "license\\license.txt";
		private const string LPRUPDATEPATH = "update\\update.pkg";

		/// <summary>
		/// Stays null until GetReadyState finds a library file; once set it is never replaced, even
		/// if the files on disk change later.
		/// </summary>
		private NativeImports imports = null;

		/// <summary>
		/// Set by GetReadyState from the version check; when false, processbitmap keeps only the
		/// widest plate.
		/// </summary>
		private bool ismultilanesupported;

		public DeepLPREngine(MainTimer timer, string serverpath, string enginepath, int threads)
			: base(timer, serverpath, enginepath, threads)
		{
		}

		/// <summary>
		/// Returns true only when a library file exists, the runtime module is in place, and the
		/// licence query reports channels and validity; installed is true as soon as either library
		/// file exists, even if the method then fails.
		/// </summary>
		public override bool GetReadyState(out bool installed)
		{
			installed = false;

			// The encrypted data file is tested first, so when both files exist the CryptedImports
			// bindings are chosen.
			if (File.Exists(lprenginepath + LPRLIBCRYPTPATH))
			{
				if (imports == null) { imports = new CryptedImports(); }
			}
			else if (File.Exists(lprenginepath + LPRLIBPLAINPATH))
			{
				if (imports == null) { imports = new PlainImports(); }
			}
			else { return false; }

			installed = true;

			// Keeps only the folder part of the chosen path: for "data\\deep-lpr.dnn" IndexOf
			// gives 4, Substring(0, 5) gives "data\\", and key becomes lprenginepath + "data\\".
			string key = imports.IsCrypted() ? LPRLIBCRYPTPATH : LPRLIBPLAINPATH;
			int k = key.IndexOf('\\');
			key = lprenginepath + key.Substring(0, k + 1);
			string[] files;
			// A missing folder makes GetFiles throw; that is treated the same as finding no
			// version files.
			try { files = Directory.GetFiles(key, "version-*.txt"); }
			catch { files = new string[0]; }
			PlatformVersion version = null;
			if (files.Length > 0)
			{
				// The default string sort orders names by characters, not numbers, so
				// "version-9.txt" sorts after "version-10.txt" and is the one picked as last.
				Array.Sort(files);
				version = PlatformVersion.FromPath(files[files.Length - 1]);
			}
			// Default for the plain library; the encrypted branch below replaces it with the
			// generated module path or leaves it empty on failure.
			lprruntimefile = lprenginepath + LPRLIBPLAINPATH;
			if (imports.IsCrypted())
			{
				// Cleared first so that any early return leaves it empty, which makes ActivateDemo
				// do nothing.
				lprruntimefile = "";
				// The encrypted case cannot continue without a version file, because its name keys
				// the marker file below.
				if (files.Length == 0) { return false; }
				string s1 = StringHelper.FileGetFileName(files[files.Length - 1], true);
				string s2 = "lpr-" + s1;
				string inpath = lprenginepath + LPRLIBCRYPTPATH;
				string outpath = lprserverpath + imports.GetModuleName();
				// The "lpr-" marker copy of the version file in the server folder shows the
				// runtime module was already produced for this version; only when it is absent is
				// createruntimefile run again. If the marker copy fails, the module is regenerated
				// on the next call.
				if (!File.Exists(lprserverpath + s2))
				{
					// outpath is named by GetModuleName, the same module name the CryptedImports
					// bindings load, and P/Invoke binds lazily, so this file must exist before the
					// first native call below.
					if (createruntimefile(inpath, outpath))
					{
						try { File.Copy(key + s1, lprserverpath + s2); }
						catch { }
					}
					else { return false; }
				}
				lprruntimefile = outpath;
			}
			// Their capacities are passed as the buffer sizes; buf3 receives the dongle-id field
			// that later becomes the product key.
			StringBuilder buf1 = new StringBuilder(512);
			StringBuilder buf2 = new StringBuilder(255);
			StringBuilder buf3 = new StringBuilder(32);
			int channels;
			long expiration;
			int valid;
			ismultilanesupported = false;
			// A null version (no version file found) makes the null-conditional yield null, which
			// is not true, so the older query path is taken.
			if (version?.Check(26, 1, 1) == true)
			{
				// Only CryptedImports implements this call; PlainImports throws
				// NotSupportedException for it.
				imports.NativeLPREngine_GetLicenseInfo(buf1, buf1.Capacity, buf2, buf2.Capacity, out channels, out expiration, buf3, buf3.Capacity, out valid);
				ismultilanesupported = true;
			}
			else
			{
				// The query is issued a second time when the first reports zero channels, and only
				// the result of that last call decides validity.
				imports.NativeLPREngine_GetActivatedLicenseInfoEx(buf1, buf1.Capacity, buf2, buf2.Capacity, out channels, out expiration, buf3, buf3.Capacity);
				if (channels == 0)
				{
					imports.NativeLPREngine_GetActivatedLicenseInfoEx(buf1, buf1.Capacity, buf2, buf2.Capacity, out channels, out expiration, buf3, buf3.Capacity);
				}
				// This path has no separate validity flag, so any positive channel count counts as
				// valid.
				valid = channels > 0 ? 1 : 0;
			}
			string dongleid = "";
			// Two-call pattern: a null buffer with size 0 returns the needed size, and a returned
			// size of 0 or 1 is treated as no ID.
			int t = imports.NativeLPREngine_GetSystemID(null, 0);
			if (t > 1)
			{
				StringBuilder buf = new StringBuilder(t);
				// The second call's return value is used as the string length, so only the
				// characters it reports are taken.
				t = imports.NativeLPREngine_GetSystemID(buf, buf.Capacity);
				dongleid = buf.ToString(0, t);
			}
			// The threshold is 1000 * 60 * 60 * 24 * 365 = 31,536,000,000; a present system ID
			// with an expiration below that switches to activation demo and records the ID and
			// expiration.
			if (dongleid != "" && expiration < 1000L * 60L * 60L * 24L * 365L)
			{
				lprdemodigest = dongleid;
				lprdemoexpiration = expiration;
				demostate = DemoState.ACTIVATION_DEMO;
			}
			// demostate may also hold a value set before this call; in activation demo any
			// positive expiration forces the licence to count as valid.
			if (demostate == DemoState.ACTIVATION_DEMO && expiration > 0L) { valid = 1; }
			// On failure the fields below keep their earlier values.
			if (channels == 0 || valid == 0) { return false; }
			maxenginethreads = channels;
			// Exactly two channels give product id 1; any other count, for example 4, gives 2.
			lprproductid = channels == 2 ? 1 : 2;
			lprproductkey = "";
			lprproductversion = version;
			// An expiration of zero is the only case that removes the demo activation file and
			// derives a product key; otherwise the key stays empty.
			if (expiration == 0L)
			{
				// Replaces the last three characters of the runtime path with "lic", so
				// "...\\deep-0.dnr" becomes "...\\deep-0.lic"; this is the file ActivateDemo
				// writes.
				string licf = lprruntimefile.Substring(0, lprruntimefile.Length - 3) + "lic";
				if (File.Exists(licf))
				{
					try { File.Delete(licf); }
					catch { }
				}
				// The key is forced to exactly eight characters: "12345" becomes "00012345" and
				// "ABCDEFGHIJ" becomes "ABCDEFGH".
				lprproductkey = buf3.ToString();
				if (lprproductkey.Length > 8) { lprproductkey = lprproductkey.Substring(0, 8); }
				else if (lprproductkey.Length < 8) { lprproductkey = lprproductkey.PadLeft(8, '0'); }
			}
			return true;
		}

		/// <summary>
		/// Writes the activation text to the ".lic" file beside the runtime module, then triggers
		/// offline activation with an empty code, so the text itself is passed only through that
		/// file.
		/// </summary>
		public override void ActivateDemo(string activation)
		{
			// An empty runtime path means GetReadyState has not produced a module, so there is no
			// location for the file.
			if (string.IsNullOrEmpty(lprruntimefile)) { return; }
			string licfile = lprruntimefile.Substring(0, lprruntimefile.Length - 3) + "lic";
			StreamWriter w = null;
			try
			{
				// Overwrites any existing file; write failures are swallowed and activation is
				// still attempted.
				w = new StreamWriter(licfile, false);
				w.Write(activation);
			}
			catch { }
			// Closing sits in its own try so the writer is released even when Write threw.
			try
			{
				if (w != null) { w.Close(); }
			}
			catch { }
			imports.NativeLPREngine_ActivateLicenseOffline("");
		}

		/// <summary>
		/// Returns the first two characters of each supported country entry, comma-joined: a native
		/// list "abc;def;" yields "ab,de".
		/// </summary>
		public override string ReadAllSystemsData()
		{
			// Two-call pattern: the first call with no buffer returns the size used to allocate
			// the second.
			int size = imports.NativeLPREngine_GetSupportedCountries(null, 0);
			StringBuilder sb = new StringBuilder(size);
			imports.NativeLPREngine_GetSupportedCountries(sb, size);
			// Empty entries are dropped, so a trailing ';' adds nothing.
			string[] codes = sb.ToString().Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
			sb = new StringBuilder();
			for (int i = 0; i < codes.Length; i++) { sb.Append(codes[i].Substring(0, 2) + ","); }
			// Removes the trailing comma; this assumes at least one entry was found, and each
			// entry needs two or more characters for Substring.
			sb.Length -= 1;
			return sb.ToString();
		}

		public override string ReadUsedSystemsData()
		{
			// Returns the base list that onthreadstart passes to each thread's params.
			return lprcodelist;
		}

		public override bool SaveUsedSystemsData(string systems)
		{
			// Nothing is stored; the call always reports success.
			return true;
		}

		/// <summary>
		/// Sets lprdevicecount from the licence text file only when it validates and its product
		/// part equals lprproductkey, so GetReadyState must have set that key first; any failure
		/// leaves the count unchanged.
		/// </summary>
		protected override void initdevicelicense()
		{
			if (!File.Exists(lprenginepath + LPRLICENSEPATH)) { return; }
			// Passes 10240 (1024 * 10) as the read limit; an empty result ends the method.
			string s = CommonShared.ReadTextFile(lprenginepath + LPRLICENSEPATH, 1024 * 10);
			if (s == "") { return; }
			int c = 0;
			string p = "";
			if (!CommonShared.ValidateLicenseKeyAdd("LPR", s, ref c, ref p)) { return; }
			if (p != lprproductkey) { return; }
			lprdevicecount = c;
		}

		protected override bool isenginelicensed()
		{
			// Asks the first thread's engine handle, so a worker thread must have run
			// onthreadstart; a native return of 0 is read as licensed.
			return imports.NativeLPREngine_IsLicensed(lprstates[0].lprenginehandle) == 0;
		}

		/// <summary>
		/// When an update package is present, runs the key updater on it, removes both files, and
		/// reloads dongles; in every case it then re-reads the licence state.
		/// </summary>
		protected override void onreattach()
		{
			if (File.Exists(lprenginepath + LPRUPDATEPATH))
			{
				string keyupdpath = lprenginepath + "update\\keyupdate.exe";
				// The updater executable is produced by copying a data file from the server folder
				// over any existing copy; a failed copy still lets the start be tried.
				try { File.Copy(lprserverpath + "keyupdate.dat", keyupdpath, true); }
				catch { }
				Process prc = new Process();
				prc.StartInfo.WorkingDirectory = lprenginepath + "update";
				prc.StartInfo.FileName = keyupdpath;
				prc.StartInfo.UseShellExecute = false;
				prc.StartInfo.CreateNoWindow = true;
				prc.StartInfo.Arguments = "update.pkg";
				int exitcode = -1;
				try
				{
					// WaitForExit blocks the caller until the updater finishes; a start failure is
					// swallowed.
					prc.Start();
					prc.WaitForExit();
					exitcode = prc.ExitCode;
				}
				catch { }
				prc.Close();
				// The pauses of 1800 ms after the updater and after the dongle reload give those
				// steps time to settle before files are touched and the licence is re-read.
				Thread.Sleep(1800);
				// The package is deleted whatever the updater's outcome, so it is processed only
				// once.
				try { File.Delete(lprenginepath + LPRUPDATEPATH); }
				catch (Exception) { }
				try { File.Delete(keyupdpath); }
				catch { }
				imports.NativeLPREngine_ReloadUSBDongles();
				Thread.Sleep(1800);
			}
			// Refreshes licence fields after a possible update; the result and the installed flag
			// are discarded.
			_ = GetReadyState(out bool notused);
		}

		/// <summary>
		/// Creates this thread's params and engine handles; params come first because the engine is
		/// created from them, and both are stored in state for processbitmap and onthreadstop.
		/// </summary>
		protected override void onthreadstart(LPRThreadState state)
		{
			// Marks the thread identity as significant to the host while it owns native handles;
			// onthreadstop ends it.
			Thread.BeginThreadAffinity();
			state.lprparamshandle = imports.NativeLPRParams_Create();
			imports.NativeLPRParams_set_FormatPlateText(state.lprparamshandle, true);
			imports.NativeLPRParams_set_Countries(state.lprparamshandle, lprcodelist);
			// Created with video mode off and no callback, so results are only obtained by polling
			// processbitmap.
			state.lprenginehandle = imports.NativeLPREngine_Create(state.lprparamshandle, false, IntPtr.Zero);
			// The result is not kept; isenginelicensed asks again when needed.
			imports.NativeLPREngine_IsLicensed(state.lprenginehandle);
		}

		/// <summary>
		/// Frees handles in reverse creation order, engine before the params it was made from.
		/// </summary>
		protected override void onthreadstop(LPRThreadState state)
		{
			imports.NativeLPREngine_Destroy(state.lprenginehandle);
			imports.NativeLPRParams_Destroy(state.lprparamshandle);
			Thread.EndThreadAffinity();
		}

		/// <summary>
		/// Runs recognition on one greyscale buffer using this thread's handles and returns plates
		/// at or above lprquality, widest first, at most four, or one when multi-lane is
		/// unsupported.
		/// </summary>
		protected override MetaItemList processbitmap(LPRThreadState threadstate, int bitmapheight, int bitmapwidth, int bitmapstride, byte[] greybitmap,
			int minwidth, int maxwidth, int angle, int validate)
		{
			MetaItemList list = new MetaItemList();
			// Negative angles are wrapped once: -15 becomes 345, while 30 is unchanged.
			angle = angle >= 0 ? angle : 360 + angle;
			// The width limits and angle are written to the thread's params before every read, so
			// each call uses its own values.
			imports.NativeLPRParams_set_MinPlateWidth(threadstate.lprparamshandle, minwidth);
			imports.NativeLPRParams_set_MaxPlateWidth(threadstate.lprparamshandle, maxwidth);
			imports.NativeLPRParams_set_RotateAngle(threadstate.lprparamshandle, angle);

			long stamp1 = maintimer.GetRelativeTimeStamp();
			// The height is passed negated and the last argument is 1.
			IntPtr hres = imports.NativeLPREngine_ReadFromImageBuffer(threadstate.lprenginehandle,
				greybitmap, bitmapwidth, -bitmapheight, bitmapstride, 1);
			// The timestamp difference is treated as ticks: 250,000 ticks divided by
			// TicksPerMillisecond (10,000) gives 25 ms, stored on each item.
			long milliseconds = (maintimer.GetRelativeTimeStamp() - stamp1) / TimeSpan.TicksPerMillisecond;
			// Keeps the buffer reachable until the native read has returned.
			GC.KeepAlive(greybitmap);
			int count = imports.NativeLPRResult_GetPlatesCount(hres);
			// With no plates the result handle is still freed before the empty list is returned.
			if (count == 0) { imports.NativeLPRResult_Destroy(hres); return list; }
			IntPtr[] hplates = new IntPtr[count];
			for (int i = 0; i < count; i++)
			{
				// Every handle is stored before any filtering, so skipped plates are still freed
				// in the loop after this one.
				hplates[i] = imports.NativeLPRResult_GetPlate(hres, i);
				// The thread's reusable builder receives the code, and the return value is used as
				// its length.
				int strsize = imports.NativeLicensePlate_GetCountryCode(hplates[i], threadstate.textbuilder, threadstate.textbuilder.Capacity);
				// With validate set to 1, plates without a two-character country code are skipped.
				if (validate == 1 && strsize != 2) { continue; }
				string country = "";
				if (strsize == 2) { country = threadstate.textbuilder.ToString(0, strsize); ; }
				// Text arrives as raw bytes in the thread's buffer and is decoded as UTF-8 over
				// the returned length.
				strsize = imports.NativeLicensePlate_GetText(hplates[i], threadstate.textdata, threadstate.textdata.Length);
				string plate = Encoding.UTF8.GetString(threadstate.textdata, 0, strsize);
				int symcount = imports.NativeLicensePlate_GetSymbolsCount(hplates[i]);
				int confidence = imports.NativeLicensePlate_GetConfidence(hplates[i]);
				int minx = imports.NativeLicensePlate_GetX(hplates[i]);
				int miny = imports.NativeLicensePlate_GetY(hplates[i]);
				int width = imports.NativeLicensePlate_GetWidth(hplates[i]);
				int height = imports.NativeLicensePlate_GetHeight(hplates[i]);
				// Confidence is scaled to 0..1: 87 becomes 0.87, then compared with lprquality.
				double quality = (double)confidence / 100;

				if (quality >= lprquality)
				{
					// Position and size become corners: x 100, y 50, width 120, height 30 give
					// (100, 50) to (220, 80).
					LicenseItem item = MetaItem.FromLicenseData(1, plate, symcount, quality, country, minx, miny, minx + width, miny + height, milliseconds);
					item.originalwidth = bitmapwidth;
					// Math.Abs keeps the stored height positive whatever sign the caller used.
					item.originalheight = Math.Abs(bitmapheight);
					list.Add(item);
				}
			}
			// Plate handles are freed before the result that produced them.
			for (int i = 0; i < count; i++) { imports.NativeLicensePlate_Destroy(hplates[i]); }
			imports.NativeLPRResult_Destroy(hres);
			if (list.Count > 1)
			{
				// Comparing b's width against a's sorts in descending order, so the widest plate
				// comes first; every item is assumed to be a TextItem.
				list.Sort(delegate (MetaItem a, MetaItem b)
				{
					IntRectangle x = ((TextItem)b).GetAbsoluteRect();
					return x.width.CompareTo(((TextItem)a).GetAbsoluteRect().width);
				});
			}
			// Keeps at most the four widest plates.
			if (list.Count > 4) { list.RemoveRange(4, list.Count - 4); }
			// Without multi-lane support only the single widest plate is returned.
			if (!ismultilanesupported && list.Count > 1) { list.RemoveRange(1, list.Count - 1); }
			return list;
		}

		/// <summary>
		/// One abstract surface over the two binding sets, so the engine code calls the same
		/// members whichever module was chosen.
		/// </summary>
		private abstract class NativeImports
		{
			/// <summary>
			/// Decides in GetReadyState whether a runtime module must be generated.
			/// </summary>
			public abstract bool IsCrypted();
			/// <summary>
			/// Gives the file name the generated runtime module is written under in the server
			/// folder.
			/// </summary>
			public abstract string GetModuleName();
			/// <summary>
			/// Called only when the version check passes; only CryptedImports implements it.
			/// </summary>
			public abstract void NativeLPREngine_GetLicenseInfo(
				StringBuilder license, int licensesize,
				StringBuilder comment, int commentsize,
				out int channels, out long expiration,
				StringBuilder dongleid, int dongleidsize, out int valid);
			public abstract void NativeLPREngine_GetActivatedLicenseInfoEx(
				StringBuilder license, int licensesize,
				StringBuilder comment, int commentsize,
				out int channels, out long expiration,
				StringBuilder dongleid, int dongleidsize);
			public abstract void NativeLPREngine_ReloadUSBDongles();
			/// <summary>
			/// Returns a size when given a null buffer, and the written length otherwise.
			/// </summary>
			public abstract int NativeLPREngine_GetSystemID(StringBuilder systemid, int systemidsize);
			public abstract int NativeLPREngine_ActivateLicenseOffline(string activationcode);
			public abstract IntPtr NativeLPREngine_Create(IntPtr hparams, bool bvideo, IntPtr platedetectedcallback);
			public abstract void NativeLPREngine_Destroy(IntPtr hengine);
			/// <summary>
			/// Callers treat a return of 0 as licensed.
			/// </summary>
			public abstract int NativeLPREngine_IsLicensed(IntPtr hengine);
			public abstract IntPtr NativeLPRParams_Create();
			public abstract void NativeLPRParams_Destroy(IntPtr hparams);
			public abstract void NativeLPRParams_set_MinPlateWidth(IntPtr hparams, int minplatewidth);
			public abstract void NativeLPRParams_set_MaxPlateWidth(IntPtr hparams, int maxplatewidth);
			public abstract void NativeLPRParams_set_RotateAngle(IntPtr hparams, int rotateangle);
			public abstract void NativeLPRParams_set_FormatPlateText(IntPtr hparams, bool val);
			public abstract void NativeLPRParams_set_Countries(IntPtr hparams, string countries);
			public abstract int NativeLPREngine_GetSupportedCountries(StringBuilder buffer, int buffersize);
			public abstract IntPtr NativeLPREngine_ReadFromImageBuffer(IntPtr hengine, byte[] pbuffer, int width, int height, int stride, int pixelformat);
			public abstract void NativeLPRResult_Destroy(IntPtr hresult);
			public abstract int NativeLPRResult_GetPlatesCount(IntPtr hresult);
			public abstract IntPtr NativeLPRResult_GetPlate(IntPtr hresult, int plateindex);
			public abstract void NativeLicensePlate_Destroy(IntPtr hplate);
			public abstract int NativeLicensePlate_GetText(IntPtr hplate, byte[] text, int size);
			public abstract int NativeLicensePlate_GetCountryCode(IntPtr hplate, StringBuilder text, int size);
			public abstract int NativeLicensePlate_GetConfidence(IntPtr hplate);
			public abstract int NativeLicensePlate_GetX(IntPtr hplate);
			public abstract int NativeLicensePlate_GetY(IntPtr hplate);
			public abstract int NativeLicensePlate_GetWidth(IntPtr hplate);
			public abstract int NativeLicensePlate_GetHeight(IntPtr hplate);
			public abstract int NativeLicensePlate_GetSymbolsCount(IntPtr hplate);
		}

		/// <summary>
		/// Binds to the plain library through a relative DllImport path, which the runtime loader
		/// resolves on first call and which differs from the LPRLIBPLAINPATH tested in
		/// GetReadyState.
		/// </summary>
		private class PlainImports : NativeImports
		{
			private const string LPRLIBIMPPATH = "lpr\\lib\\nortevio.lpr.dll";

			/// <summary>
			/// Ansi is stated explicitly here; imports without a CharSet still marshal strings and
			/// StringBuilder as Ansi, the default.
			/// </summary>
			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi, EntryPoint = "LPREngine_GetActivatedLicenseInfoEx")]
			private static extern void LPREngine_GetActivatedLicenseInfoEx(
				StringBuilder license, int licensesize,
				StringBuilder comment, int commentsize,
				out int channels, out long expiration,
				StringBuilder dongleid, int dongleidsize);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_ReloadUSBDongles")]
			private static extern void LPREngine_ReloadUSBDongles();

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_GetSystemID")]
			private static extern int LPREngine_GetSystemID(StringBuilder systemid, int systemidsize);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi, EntryPoint = "LPREngine_ActivateLicenseOffline")]
			private static extern int LPREngine_ActivateLicenseOffline(string activationcode);

			/// <summary>
			/// U1 marshals the bool as one byte instead of the default four-byte BOOL; the same is
			/// done for the FormatPlateText flag.
			/// </summary>
			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_Create")]
			private static extern IntPtr LPREngine_Create(
				IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool bvideo, IntPtr platedetectedcallback);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_Destroy")]
			private static extern void LPREngine_Destroy(IntPtr hengine);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_IsLicensed")]
			private static extern int LPREngine_IsLicensed(IntPtr hengine);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_Create")]
			private static extern IntPtr LPRParams_Create();

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_Destroy")]
			private static extern void LPRParams_Destroy(IntPtr hparams);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_set_MinPlateWidth")]
			private static extern void LPRParams_set_MinPlateWidth(
				IntPtr hparams, int minplatewidth);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_set_MaxPlateWidth")]
			private static extern void LPRParams_set_MaxPlateWidth(
				IntPtr hparams, int maxplatewidth);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_set_RotateAngle")]
			private static extern void LPRParams_set_RotateAngle(
				IntPtr hparams, int rotateangle);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_set_FormatPlateText")]
			private static extern void LPRParams_set_FormatPlateText(
				IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool val);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi, EntryPoint = "LPRParams_set_Countries")]
			private static extern void LPRParams_set_Countries(
				IntPtr hparams, string countries);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi, EntryPoint = "LPREngine_GetSupportedCountries")]
			private static extern int LPREngine_GetSupportedCountries(StringBuilder buffer, int buffersize);

			/// <summary>
			/// The byte array is pinned for the duration of the call and passed as a pointer to its
			/// first element.
			/// </summary>
			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_ReadFromImageBuffer")]
			private static extern IntPtr LPREngine_ReadFromImageBuffer(
				IntPtr hengine, byte[] pbuffer, int width, int height, int stride, int pixelformat);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRResult_Destroy")]
			private static extern void LPRResult_Destroy(IntPtr hresult);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRResult_GetPlatesCount")]
			private static extern int LPRResult_GetPlatesCount(IntPtr hresult);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRResult_GetPlate")]
			private static extern IntPtr LPRResult_GetPlate(
				IntPtr hresult, int plateindex);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_Destroy")]
			private static extern void LicensePlate_Destroy(IntPtr hplate);

			/// <summary>
			/// Fills a byte array instead of a StringBuilder, leaving text decoding to
			/// processbitmap.
			/// </summary>
			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetText")]
			private static extern int LicensePlate_GetText(IntPtr hplate, byte[] text, int size);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetCountryCode")]
			private static extern int LicensePlate_GetCountryCode(IntPtr hplate, StringBuilder text, int size);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetConfidence")]
			private static extern int LicensePlate_GetConfidence(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetX")]
			private static extern int LicensePlate_GetX(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetY")]
			private static extern int LicensePlate_GetY(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetWidth")]
			private static extern int LicensePlate_GetWidth(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetHeight")]
			private static extern int LicensePlate_GetHeight(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetSymbolsCount")]
			private static extern int LicensePlate_GetSymbolsCount(IntPtr hplate);

			/// <summary>
			/// False makes GetReadyState use the library path itself as the runtime file.
			/// </summary>
			public override bool IsCrypted() { return false; }

			public override string GetModuleName()
			{
				return "nortevio.lpr.dll";
			}

			public override void NativeLPREngine_GetLicenseInfo(StringBuilder license, int licensesize, StringBuilder comment, int commentsize, out int channels, out long expiration, StringBuilder dongleid, int dongleidsize, out int valid)
			{
				// GetReadyState reaches this only when the version check passes with plain
				// bindings, and then it throws.
				throw new NotSupportedException();
			}

			/// <summary>
			/// This and each override below forward their arguments unchanged to the matching
			/// extern.
			/// </summary>
			public override void NativeLPREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize, StringBuilder comment, int commentsize, out int channels, out long expiration, StringBuilder dongleid, int dongleidsize)
			{
				LPREngine_GetActivatedLicenseInfoEx(license, licensesize, comment, commentsize, out channels, out expiration, dongleid, dongleidsize);
			}

			public override void NativeLPREngine_ReloadUSBDongles()
			{
				LPREngine_ReloadUSBDongles();
			}

			public override int NativeLPREngine_GetSystemID(StringBuilder systemid, int systemidsize)
			{
				return LPREngine_GetSystemID(systemid, systemidsize);
			}

			public override int NativeLPREngine_ActivateLicenseOffline(string activationcode)
			{
				return LPREngine_ActivateLicenseOffline(activationcode);
			}

			public override IntPtr NativeLPREngine_Create(IntPtr hparams, bool bvideo, IntPtr platedetectedcallback)
			{
				return LPREngine_Create(hparams, bvideo, platedetectedcallback);
			}

			public override void NativeLPREngine_Destroy(IntPtr hengine)
			{
				LPREngine_Destroy(hengine);
			}

			public override int NativeLPREngine_IsLicensed(IntPtr hengine)
			{
				return LPREngine_IsLicensed(hengine);
			}

			public override IntPtr NativeLPRParams_Create()
			{
				return LPRParams_Create();
			}

			public override void NativeLPRParams_Destroy(IntPtr hparams)
			{
				LPRParams_Destroy(hparams);
			}

			public override void NativeLPRParams_set_MinPlateWidth(IntPtr hparams, int minplatewidth)
			{
				LPRParams_set_MinPlateWidth(hparams, minplatewidth);
			}

			public override void NativeLPRParams_set_MaxPlateWidth(IntPtr hparams, int maxplatewidth)
			{
				LPRParams_set_MaxPlateWidth(hparams, maxplatewidth);
			}

			public override void NativeLPRParams_set_RotateAngle(IntPtr hparams, int rotateangle)
			{
				LPRParams_set_RotateAngle(hparams, rotateangle);
			}

			public override void NativeLPRParams_set_FormatPlateText(IntPtr hparams, bool val)
			{
				LPRParams_set_FormatPlateText(hparams, val);
			}

			public override void NativeLPRParams_set_Countries(IntPtr hparams, string countries)
			{
				LPRParams_set_Countries(hparams, countries);
			}

			public override int NativeLPREngine_GetSupportedCountries(StringBuilder buffer, int buffersize)
			{
				return LPREngine_GetSupportedCountries(buffer, buffersize);
			}

			public override IntPtr NativeLPREngine_ReadFromImageBuffer(IntPtr hengine, byte[] pbuffer, int width, int height, int stride, int pixelformat)
			{
				return LPREngine_ReadFromImageBuffer(hengine, pbuffer, width, height, stride, pixelformat);
			}

			public override void NativeLPRResult_Destroy(IntPtr hresult)
			{
				LPRResult_Destroy(hresult);
			}

			public override int NativeLPRResult_GetPlatesCount(IntPtr hresult)
			{
				return LPRResult_GetPlatesCount(hresult);
			}

			public override IntPtr NativeLPRResult_GetPlate(IntPtr hresult, int plateindex)
			{
				return LPRResult_GetPlate(hresult, plateindex);
			}

			public override void NativeLicensePlate_Destroy(IntPtr hplate)
			{
				LicensePlate_Destroy(hplate);
			}

			public override int NativeLicensePlate_GetText(IntPtr hplate, byte[] text, int size)
			{
				return LicensePlate_GetText(hplate, text, size);
			}

			public override int NativeLicensePlate_GetCountryCode(IntPtr hplate, StringBuilder text, int size)
			{
				return LicensePlate_GetCountryCode(hplate, text, size);
			}

			public override int NativeLicensePlate_GetConfidence(IntPtr hplate)
			{
				return LicensePlate_GetConfidence(hplate);
			}

			public override int NativeLicensePlate_GetX(IntPtr hplate)
			{
				return LicensePlate_GetX(hplate);
			}

			public override int NativeLicensePlate_GetY(IntPtr hplate)
			{
				return LicensePlate_GetY(hplate);
			}

			public override int NativeLicensePlate_GetWidth(IntPtr hplate)
			{
				return LicensePlate_GetWidth(hplate);
			}

			public override int NativeLicensePlate_GetHeight(IntPtr hplate)
			{
				return LicensePlate_GetHeight(hplate);
			}

			public override int NativeLicensePlate_GetSymbolsCount(IntPtr hplate)
			{
				return LicensePlate_GetSymbolsCount(hplate);
			}
		}

		/// <summary>
		/// Binds to the generated runtime module; since binding happens on first call,
		/// GetReadyState must have created that module before any of these are used.
		/// </summary>
		private class CryptedImports : NativeImports
		{
			/// <summary>
			/// The same name is returned by GetModuleName, keeping the written file and the binding
			/// in agreement.
			/// </summary>
			private const string LPRLIBIMPPATH = "deep-0.dnr";

			/// <summary>
			/// The only binding that also returns a separate validity flag.
			/// </summary>
			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi, EntryPoint = "LPREngine_GetLicenseInfo")]
			private static extern void LPREngine_GetLicenseInfo(StringBuilder license, int licensesize, StringBuilder comment, int commentsize, out int channels, out long expiration, StringBuilder dongleid, int dongleidsize, out int valid);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi, EntryPoint = "LPREngine_GetActivatedLicenseInfoEx")]
			private static extern void LPREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize, StringBuilder comment, int commentsize, out int channels, out long expiration, StringBuilder dongleid, int dongleidsize);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_ReloadUSBDongles")]
			private static extern void LPREngine_ReloadUSBDongles();

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_GetSystemID")]
			private static extern int LPREngine_GetSystemID(StringBuilder systemid, int systemidsize);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi, EntryPoint = "LPREngine_ActivateLicenseOffline")]
			private static extern int LPREngine_ActivateLicenseOffline(string activationcode);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_Create")]
			private static extern IntPtr LPREngine_Create(IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool bvideo, IntPtr platedetectedcallback);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_Destroy")]
			private static extern void LPREngine_Destroy(IntPtr hengine);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_IsLicensed")]
			private static extern int LPREngine_IsLicensed(IntPtr hengine);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_Create")]
			private static extern IntPtr LPRParams_Create();

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_Destroy")]
			private static extern void LPRParams_Destroy(IntPtr hparams);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_set_MinPlateWidth")]
			private static extern void LPRParams_set_MinPlateWidth(IntPtr hparams, int minplatewidth);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_set_MaxPlateWidth")]
			private static extern void LPRParams_set_MaxPlateWidth(IntPtr hparams, int maxplatewidth);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_set_RotateAngle")]
			private static extern void LPRParams_set_RotateAngle(IntPtr hparams, int rotateangle);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRParams_set_FormatPlateText")]
			private static extern void LPRParams_set_FormatPlateText(IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool val);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi, EntryPoint = "LPRParams_set_Countries")]
			private static extern void LPRParams_set_Countries(IntPtr hparams, string countries);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi, EntryPoint = "LPREngine_GetSupportedCountries")]
			private static extern int LPREngine_GetSupportedCountries(StringBuilder buffer, int buffersize);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPREngine_ReadFromImageBuffer")]
			private static extern IntPtr LPREngine_ReadFromImageBuffer(IntPtr hengine, byte[] pbuffer, int width, int height, int stride, int pixelformat);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRResult_Destroy")]
			private static extern void LPRResult_Destroy(IntPtr hresult);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRResult_GetPlatesCount")]
			private static extern int LPRResult_GetPlatesCount(IntPtr hresult);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LPRResult_GetPlate")]
			private static extern IntPtr LPRResult_GetPlate(IntPtr hresult, int plateindex);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_Destroy")]
			private static extern void LicensePlate_Destroy(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetText")]
			private static extern int LicensePlate_GetText(IntPtr hplate, byte[] text, int size);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetCountryCode")]
			private static extern int LicensePlate_GetCountryCode(IntPtr hplate, StringBuilder text, int size);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetConfidence")]
			private static extern int LicensePlate_GetConfidence(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetX")]
			private static extern int LicensePlate_GetX(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetY")]
			private static extern int LicensePlate_GetY(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetWidth")]
			private static extern int LicensePlate_GetWidth(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetHeight")]
			private static extern int LicensePlate_GetHeight(IntPtr hplate);

			[DllImport(LPRLIBIMPPATH, CallingConvention = CallingConvention.StdCall, EntryPoint = "LicensePlate_GetSymbolsCount")]
			private static extern int LicensePlate_GetSymbolsCount(IntPtr hplate);

			/// <summary>
			/// True makes GetReadyState require a version file and generate the runtime module.
			/// </summary>
			public override bool IsCrypted()
			{
				return true;
			}

			public override string GetModuleName()
			{
				// Returns the DllImport module name so the file GetReadyState writes is the one
				// these bindings load.
				return LPRLIBIMPPATH;
			}
			/// <summary>
			/// This and the overrides that follow forward their arguments unchanged to the matching
			/// extern.
			/// </summary>
			public override void NativeLPREngine_GetLicenseInfo(StringBuilder license, int licensesize, StringBuilder comment, int commentsize, out int channels, out long expiration, StringBuilder dongleid, int dongleidsize, out int valid)
			{
				LPREngine_GetLicenseInfo(license, licensesize, comment, commentsize, out channels, out expiration, dongleid, dongleidsize, out valid);
			}

			public override void NativeLPREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize, StringBuilder comment, int commentsize, out int channels, out long expiration, StringBuilder dongleid, int dongleidsize)
			{
				LPREngine_GetActivatedLicenseInfoEx(license, licensesize, comment, commentsize, out channels, out expiration, dongleid, dongleidsize);
			}

			public override void NativeLPREngine_ReloadUSBDongles()
			{
				LPREngine_ReloadUSBDongles();
			}

			public override int NativeLPREngine_GetSystemID(StringBuilder systemid, int systemidsize)
			{
				return LPREngine_GetSystemID(systemid, systemidsize);
			}

			public override int NativeLPREngine_ActivateLicenseOffline(string activationcode)
			{
				return LPREngine_ActivateLicenseOffline(activationcode);
			}

			public override IntPtr NativeLPREngine_Create(IntPtr hparams, bool bvideo, IntPtr platedetectedcallback)
			{
				return LPREngine_Create(hparams, bvideo, platedetectedcallback);
			}

			public override void NativeLPREngine_Destroy(IntPtr hengine)
			{
				LPREngine_Destroy(hengine);
			}

			public override int NativeLPREngine_IsLicensed(IntPtr hengine)
			{
				return LPREngine_IsLicensed(hengine);
			}

			public override IntPtr NativeLPRParams_Create()
			{
				return LPRParams_Create();
			}

			public override void NativeLPRParams_Destroy(IntPtr hparams)
			{
				LPRParams_Destroy(hparams);
			}

			public override void NativeLPRParams_set_MinPlateWidth(IntPtr hparams, int minplatewidth)
			{
				LPRParams_set_MinPlateWidth(hparams, minplatewidth);
			}

			public override void NativeLPRParams_set_MaxPlateWidth(IntPtr hparams, int maxplatewidth)
			{
				LPRParams_set_MaxPlateWidth(hparams, maxplatewidth);
			}

			public override void NativeLPRParams_set_RotateAngle(IntPtr hparams, int rotateangle)
			{
				LPRParams_set_RotateAngle(hparams, rotateangle);
			}

			public override void NativeLPRParams_set_FormatPlateText(IntPtr hparams, bool val)
			{
				LPRParams_set_FormatPlateText(hparams, val);
			}

			public override void NativeLPRParams_set_Countries(IntPtr hparams, string countries)
			{
				LPRParams_set_Countries(hparams, countries);
			}

			public override int NativeLPREngine_GetSupportedCountries(StringBuilder buffer, int buffersize)
			{
				return LPREngine_GetSupportedCountries(buffer, buffersize);
			}

			public override IntPtr NativeLPREngine_ReadFromImageBuffer(IntPtr hengine, byte[] pbuffer, int width, int height, int stride, int pixelformat)
			{
				return LPREngine_ReadFromImageBuffer(hengine, pbuffer, width, height, stride, pixelformat);
			}

			public override void NativeLPRResult_Destroy(IntPtr hresult)
			{
				LPRResult_Destroy(hresult);
			}

			public override int NativeLPRResult_GetPlatesCount(IntPtr hresult)
			{
				return LPRResult_GetPlatesCount(hresult);
			}

			public override IntPtr NativeLPRResult_GetPlate(IntPtr hresult, int plateindex)
			{
				return LPRResult_GetPlate(hresult, plateindex);
			}

			public override void NativeLicensePlate_Destroy(IntPtr hplate)
			{
				LicensePlate_Destroy(hplate);
			}

			public override int NativeLicensePlate_GetText(IntPtr hplate, byte[] text, int size)
			{
				return LicensePlate_GetText(hplate, text, size);
			}

			public override int NativeLicensePlate_GetCountryCode(IntPtr hplate, StringBuilder text, int size)
			{
				return LicensePlate_GetCountryCode(hplate, text, size);
			}

			public override int NativeLicensePlate_GetConfidence(IntPtr hplate)
			{
				return LicensePlate_GetConfidence(hplate);
			}

			public override int NativeLicensePlate_GetX(IntPtr hplate)
			{
				return LicensePlate_GetX(hplate);
			}

			public override int NativeLicensePlate_GetY(IntPtr hplate)
			{
				return LicensePlate_GetY(hplate);
			}

			public override int NativeLicensePlate_GetWidth(IntPtr hplate)
			{
				return LicensePlate_GetWidth(hplate);
			}

			public override int NativeLicensePlate_GetHeight(IntPtr hplate)
			{
				return LicensePlate_GetHeight(hplate);
			}

			public override int NativeLicensePlate_GetSymbolsCount(IntPtr hplate)
			{
				return LicensePlate_GetSymbolsCount(hplate);
			}
		}
	}
}
