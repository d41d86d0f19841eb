/*
 * Wraps a native plate-recognition library behind the LPREngineBase hooks. GetReadyState checks
 * for the library file, reads the activated license and system id, and fills base-class fields for
 * the channel count, product id, key and version. Each worker thread creates a params handle and
 * then an engine handle in onthreadstart, and onthreadstop destroys them in reverse order; thread
 * affinity is held in between. processbitmap passes a grey bitmap to the engine, picks the most
 * confident plate, turns it into a TextItem and frees every native handle it fetched. onreattach
 * runs any pending update package before checking readiness again.
 */
using System;
using System.Text;
using System.IO;
using System.Runtime.InteropServices;
using System.Diagnostics;
using belnotec;
using dalbemex;
using drasario;

namespace drasario
{
public class DTKEngine : LPREngineBase
{
  /// <summary>
  /// Path relative to lprbasepath. It is used to check that the library exists, to derive the .lic
  /// activation file name and to find the folder scanned for version files.
  /// </summary>
  private const string LPRLIBPATH = @"lib\nortevio.lpr.dll";
  private const string LPRLIBIMPPATH = @"lpr\lib\nortevio.lpr.dll";
  private const string LPRLICENSEPATH = @"license\license.txt";
  /// <summary>
  /// A pending update package and its updater executable. onreattach runs the updater when the
  /// package exists.
  /// </summary>
  private const string LPRUPDATEPATH = @"update\update.pkg";
  private const string LPRUPDATEEXEPATH = @"update\USBUpdate.exe";

  // engine - licensing
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall, CharSet=CharSet.Ansi)]
  public static extern void LPREngine_GetActivatedLicenseInfo(StringBuilder license, int licensesize,
      StringBuilder comment, int commentsize, out int channels, out long expiration);
  /// <summary>
  /// Same as the call above, but also fills the dongle id. GetReadyState uses it for the product
  /// key.
  /// </summary>
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall, CharSet=CharSet.Ansi)]
  public static extern void LPREngine_GetActivatedLicenseInfoEx(StringBuilder license, int licensesize,
      StringBuilder comment, int commentsize, out int channels, out long expiration,
      StringBuilder dongleid, int dongleidsize);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern void LPREngine_ReloadUSBDongles();

  /// <summary>
  /// Called first with a null buffer and size 0 to learn the length needed, then again with a
  /// buffer of that size.
  /// </summary>
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LPREngine_GetSystemID(StringBuilder systemid, int systemidsize);
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall, CharSet=CharSet.Ansi)]
  private static extern int LPREngine_ActivateLicenseOffline(string activationcode);

  // engine - common
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern IntPtr LPREngine_Create(IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool bvideo,
      IntPtr platedetectedcallback);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern void LPREngine_Destroy(IntPtr hengine);

  /// <summary>
  /// isenginelicensed treats a return of 0 as licensed.
  /// </summary>
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LPREngine_IsLicensed(IntPtr hengine);

  // engine - params
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern IntPtr LPRParams_Create();

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern void LPRParams_Destroy(IntPtr hparams);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern void LPRParams_set_MinPlateWidth(IntPtr hparams, int minplatewidth);
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern void LPRParams_set_MaxPlateWidth(IntPtr hparams, int maxplatewidth);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern void LPRParams_set_RotateAngle(IntPtr hparams, int rotateangle);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern void LPRParams_set_FormatPlateText(IntPtr hparams, [MarshalAs(UnmanagedType.U1)] bool val);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall, CharSet=CharSet.Ansi)]
  private static extern void LPRParams_set_Countries(IntPtr hparams, string countries);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall, CharSet=CharSet.Ansi)]
  private static extern int LPREngine_GetSupportedCountries(StringBuilder buffer, int buffersize);

  // engine - processing
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern IntPtr LPREngine_ReadFromImageBuffer(IntPtr hengine, byte[] pbuffer, int width,
      int height, int stride, int pixelformat);

  // result
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern void LPRResult_Destroy(IntPtr hresult);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LPRResult_GetPlatesCount(IntPtr hresult);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern IntPtr LPRResult_GetPlate(IntPtr hresult, int plateindex);

  // plate
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern void LicensePlate_Destroy(IntPtr hplate);

  /// <summary>
  /// processbitmap treats the return value as the number of UTF-8 bytes written into the caller's
  /// buffer.
  /// </summary>
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LicensePlate_GetText(IntPtr hplate, byte[] text, int size);

  /// <summary>
  /// processbitmap calls this with a null buffer to get only the length, which tells it whether a
  /// plate has a country code.
  /// </summary>
  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LicensePlate_GetCountryCode(IntPtr hplate, StringBuilder text, int size);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LicensePlate_GetConfidence(IntPtr hplate);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LicensePlate_GetX(IntPtr hplate);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LicensePlate_GetY(IntPtr hplate);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LicensePlate_GetWidth(IntPtr hplate);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LicensePlate_GetHeight(IntPtr hplate);

  [DllImport(LPRLIBIMPPATH, CallingConvention=CallingConvention.StdCall)]
  private static extern int LicensePlate_GetSymbolsCount(IntPtr hplate);

  public DTKEngine(MainTimer timer, string basepath, int threads) : base(timer, basepath, threads)
  {
  }

  /// <summary>
  /// installed becomes true as soon as the library file exists. The method returns true only when
  /// the license reports channels, so an installed engine can still report not ready.
  /// </summary>
  public override bool GetReadyState(out bool installed)
  {
    installed = false;
    // In a 32-bit process the engine reports neither installed nor ready.
    if (IntPtr.Size == 4) return false;
    if (!File.Exists(lprbasepath + LPRLIBPATH)) return false;
    installed = true;
    var license = new StringBuilder(512);
    var comment = new StringBuilder(255);
    var dongleid = new StringBuilder(32);
    int channels;
    long expiration;
    LPREngine_GetActivatedLicenseInfoEx(license, license.Capacity, comment, comment.Capacity, out channels,
        out expiration, dongleid, dongleid.Capacity);
    var systemid = "";
    // A probed length of 0 or 1 leaves systemid empty. Otherwise ToString(0, iresult) keeps only
    // the returned length.
    var iresult = LPREngine_GetSystemID(null, 0);
    if (iresult > 1)
    {
      var systemsig = new StringBuilder(iresult);
      iresult = LPREngine_GetSystemID(systemsig, systemsig.Capacity);
      systemid = systemsig.ToString(0, iresult);
    }
    // Records demo state for the base class when a system id exists and expiration is below this
    // fixed threshold. This happens before the channel check, so it is set even when the method
    // later returns false.
    if ((systemid != "") && (expiration < 31536000000L))
    {
      lprdemodigest = systemid;
      lprdemoexpiration = expiration;
      demostate = 1;
    }
    if (channels == 0) return false;
    maxenginethreads = channels;
    // Two channels map to product id 1 and any other nonzero count maps to 2.
    lprproductid = (channels == 2) ? 1 : 2;
    lprproductkey = "";
    lprproductversion = "";
    // A zero expiration removes any leftover activation file and uses the dongle id as the product
    // key.
    if (expiration == 0)
    {
      // Trimming trailing 'd' and 'l' characters from lib\nortevio.lpr.dll leaves
      // lib\nortevio.lpr., so this is lib\nortevio.lpr.lic, the same file ActivateDemo writes.
      var deactpath = lprbasepath + LPRLIBPATH.TrimEnd('d', 'l') + @"lic";
      if (File.Exists(deactpath))
      {
        try { File.Delete(deactpath); } catch {}
      }
      // The key is forced to exactly 8 characters: "12AB" becomes "000012AB", and a 10-character
      // id keeps its first 8. initdevicelicense compares device ids against this value.
      lprproductkey = dongleid.ToString();
      if (lprproductkey.Length > 8)
        lprproductkey = lprproductkey.Substring(0, 8);
      else if (lprproductkey.Length < 8)
        lprproductkey = lprproductkey.PadLeft(8, '0');
    }
    // The text up to and including the first backslash gives the library folder, lib\, under
    // lprbasepath.
    var libpath = LPRLIBPATH;
    var p = libpath.IndexOf('\\');
    var updatepath = lprbasepath + libpath.Substring(0, p + 1);
    string[] upgradefiles;
    // A missing or unreadable folder yields no files, so the version stays empty.
    try { upgradefiles = Directory.GetFiles(updatepath, @"version-*.txt"); } catch { upgradefiles = new string[0]; }
    if (upgradefiles.Length > 0)
    {
      // After sorting, the last file name is the one parsed for the version string.
      Array.Sort(upgradefiles);
      var version = PlatformVersion.FromPath(upgradefiles[upgradefiles.Length - 1]);
      if (version != null)
        lprproductversion = version.ToUserString(true);
    }
    return true;
  }

  /// <summary>
  /// Overwrites the .lic file with the activation text and then asks the library to activate
  /// offline with an empty code. Open or write failures are ignored, and the close runs in its own
  /// try so a failed write still closes the writer.
  /// </summary>
  public override void ActivateDemo(string activation)
  {
    var activationpath = lprbasepath + LPRLIBPATH.TrimEnd('d', 'l') + @"lic";
    StreamWriter s = null;
    try { s = new StreamWriter(activationpath, false); s.Write(activation); } catch {}
    try { if (s != null) s.Close(); } catch {}
    LPREngine_ActivateLicenseOffline("");
  }

  /// <summary>
  /// Gets the buffer length first, then the ';'-separated country list. It keeps the first two
  /// characters of each entry, so "ABx;CDy" becomes "AB,CD".
  /// </summary>
  public override string ReadAllSystemsData()
  {
    var countrieslength = LPREngine_GetSupportedCountries(null, 0);
    var countriesstr = new StringBuilder(countrieslength);
    LPREngine_GetSupportedCountries(countriesstr, countrieslength);
    var countries = countriesstr.ToString().Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
    var names = new StringBuilder();
    for (var i = 0; i < countries.Length; i ++)
      names.Append(countries[i].Substring(0, 2) + ",");
    // Removes the trailing comma added after the last code.
    names.Length -= 1;
    return names.ToString();
  }

  public override string ReadUsedSystemsData()
  {
    // This is the same list onthreadstart passes to each engine's params.
    return lprcodelist;
  }

  public override bool SaveUsedSystemsData(string systems)
  {
    // Reports success without storing anything.
    return true;
  }

  /// <summary>
  /// Reads the license file, at most 10240 characters. lprdevicecount is set only when the file
  /// validates under the "LPR" tag and its device id equals the 8-character product key. Any
  /// failure leaves the count unchanged.
  /// </summary>
  protected override void initdevicelicense()
  {
    if (!File.Exists(lprbasepath + LPRLICENSEPATH)) return;
    var systemdata = CommonShared.ReadTextFile(lprbasepath + LPRLICENSEPATH, 10240);
    if (systemdata == "") return;
    var channels = 0;
    var deviceid = "";
    if (!CommonShared.ValidateLicenseKeyAdd("LPR", systemdata, ref channels, ref deviceid)) return;
    if (deviceid != lprproductkey) return;
    lprdevicecount = channels;
  }

  protected override bool isenginelicensed()
  {
    // Only the first thread state's engine is checked.
    return LPREngine_IsLicensed(lprstates[0].lprenginehandle) == 0;
  }

  /// <summary>
  /// When an update package is present, runs the updater hidden in the update folder and waits for
  /// it to exit, ignoring start errors. After three seconds it deletes the package so the next
  /// reattach will not run it again, then reloads USB dongles. GetReadyState always runs last to
  /// refresh the license fields.
  /// </summary>
  protected override void onreattach()
  {
    bool installed;
    if (File.Exists(lprbasepath + LPRUPDATEPATH))
    {
      var process = new Process();
      process.StartInfo.WorkingDirectory = lprbasepath + "update";
      process.StartInfo.FileName = lprbasepath + LPRUPDATEEXEPATH;
      process.StartInfo.UseShellExecute = false;
      process.StartInfo.CreateNoWindow = true;
      process.StartInfo.Arguments = @"update.pkg";
      try
      {
        process.Start();
        process.WaitForExit();
        var status = process.ExitCode;
      }
      catch (Exception) { }
      process.Close();
      System.Threading.Thread.Sleep(3000);
      try { File.Delete(lprbasepath + LPRUPDATEPATH); } catch (Exception) { }
      LPREngine_ReloadUSBDongles();
    }
    GetReadyState(out installed);
  }

  protected override void onthreadstart(LPRThreadState state)
  {
    // Paired with EndThreadAffinity in onthreadstop, so the native handles created here stay on
    // one OS thread for their whole life.
    System.Threading.Thread.BeginThreadAffinity();
    state.lprparamshandle = LPRParams_Create();
    LPRParams_set_FormatPlateText(state.lprparamshandle, true);
    LPRParams_set_Countries(state.lprparamshandle, lprcodelist);
    // The engine is built from this thread's params, with the video flag off and no callback. The
    // license check result below is discarded.
    state.lprenginehandle = LPREngine_Create(state.lprparamshandle, false, IntPtr.Zero);
    LPREngine_IsLicensed(state.lprenginehandle);
  }

  protected override void onthreadstop(LPRThreadState state)
  {
    // The engine is destroyed before the params handle it was created from.
    LPREngine_Destroy(state.lprenginehandle);
    LPRParams_Destroy(state.lprparamshandle);
    System.Threading.Thread.EndThreadAffinity();
  }

  protected override TextItem processbitmap(LPRThreadState threadstate, int bitmapheight, int bitmapwidth,
      int bitmapstride, byte[] greybitmap, int minwidth, int maxwidth, int angle, int grammar)
  {
    // Negative angles wrap into the positive range, so -10 becomes 350.
    angle = (angle >= 0) ? angle : (360 + angle);
    // Plate width limits and angle are written to this thread's own params handle before every
    // read.
    LPRParams_set_MinPlateWidth(threadstate.lprparamshandle, minwidth);
    LPRParams_set_MaxPlateWidth(threadstate.lprparamshandle, maxwidth);
    LPRParams_set_RotateAngle(threadstate.lprparamshandle, angle);
    var start = maintimer.GetRelativeTimeStamp();
    // The height is passed negated. originalheight below applies Math.Abs so the reported height
    // is positive.
    var hresult = LPREngine_ReadFromImageBuffer(threadstate.lprenginehandle, greybitmap, bitmapwidth,
        -bitmapheight, bitmapstride, 1);
    var finish = maintimer.GetRelativeTimeStamp();
    // Keeps the managed buffer reachable until the native read has returned.
    GC.KeepAlive(greybitmap);
    var dcounts = LPRResult_GetPlatesCount(hresult);
    // With no plates, only the result handle needs freeing.
    if (dcounts == 0)
    {
      LPRResult_Destroy(hresult);
      return null;
    }
    var handles = new IntPtr[dcounts];
    var maxconfidence = 0;
    var maxindex = -1;
    // With grammar 1, plates without a country code are skipped. Selection needs a strictly higher
    // confidence, so a plate with confidence 0 is never chosen and ties keep the earlier plate:
    // confidences 80, 95, 95 choose index 1. Every plate handle is still stored for release.
    for (var i = 0; i < dcounts; i++)
    {
      handles[i] = LPRResult_GetPlate(hresult, i);
      var countrylength = LicensePlate_GetCountryCode(handles[i], null, 0);
      if ((grammar == 1) && (countrylength <= 1)) continue;
      var newconfidence = LicensePlate_GetConfidence(handles[i]);
      if (newconfidence > maxconfidence)
      {
        maxconfidence = newconfidence;
        maxindex = i;
      }
    }
    TextItem lpr = null;
    if (maxindex > -1)
    {
      var hmax = handles[maxindex];
      // Text and country code go into this thread's reusable buffers, so the decoded strings are
      // copied out before the next call.
      var strlength = LicensePlate_GetText(hmax, threadstate.textdata, threadstate.textdata.Length);
      var strplate = Encoding.UTF8.GetString(threadstate.textdata, 0, strlength);
      var dsymbolscount = LicensePlate_GetSymbolsCount(hmax);
      var x1 = LicensePlate_GetX(hmax);
      var y1 = LicensePlate_GetY(hmax);
      var dwidth = LicensePlate_GetWidth(hmax);
      var dheight = LicensePlate_GetHeight(hmax);
      // Elapsed time from the timestamps around the native read, divided by 10000. A difference of
      // 250000 gives 25.
      var xtime = (finish - start) / 10000;
      strlength = LicensePlate_GetCountryCode(hmax, threadstate.textbuilder, threadstate.textbuilder.Capacity);
      var countrycode = "";
      if (strlength > 0)
        countrycode = threadstate.textbuilder.ToString(0, strlength);
      // Confidence is divided by 100 before comparison with lprquality, so 87 becomes 0.87.
      var dconfidence = maxconfidence / 100.0;
      // Grammar 0 accepts plates without a country code. The box is passed as corners, so x 100, y
      // 50, width 120, height 30 gives 100,50,220,80.
      if ((grammar == 0) || (countrycode != ""))
      {
        if (dconfidence >= lprquality)
        {
          lpr = MetaItem.FromLicenseData(1, strplate, dsymbolscount, dconfidence, countrycode, x1, y1, x1 + dwidth, y1 + dheight, xtime);
          lpr.originalwidth = bitmapwidth;
          lpr.originalheight = Math.Abs(bitmapheight);
        }
      }
    }
    // All fetched plate handles, including unselected ones, are freed before the result handle.
    for (var i = 0; i < dcounts; i++)
      LicensePlate_Destroy(handles[i]);
    LPRResult_Destroy(hresult);
    return lpr;
  }
}
}
