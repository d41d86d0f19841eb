/*
 * Drives a native license-plate reader on a pool of dedicated worker threads and turns its reads
 * into metadata callbacks. Attach validates a hashed license file to get the number of devices
 * allowed, then starts lprthreads workers; each worker installs a window-creation-blocking hook,
 * initializes its own native handle and signals the caller. PassBitmap round-robins frames into
 * small per-worker queues. Each worker converts a frame to greyscale with the device mask, reads
 * the plate, filters it by the quality, unknown-character, grammar and optional CZC settings, and
 * fires the callback only after a per-device run of identical reads reaches the device threshold.
 * AutoResetEvents created signaled serve as locks for the parameters, the device table, each queue
 * and the debug counter. The remaining methods read and write the library's configuration and
 * region-selection files.
 */
using System;
using System.Runtime.InteropServices;

using System.Threading;
using System.Collections.Generic;

using System.IO;
using System.Text;
using System.Diagnostics;
using System.Security.Cryptography;

using talrito;
using solrenor;
using belnotec;
using telnotro;

namespace drasario
{
  public class cLPREngine3 : cLPREngineBase
  {
    // Constants:
    //-----------
    private const string LPRLIBPATH      = @"Bin\SmartLPR.dll";
    /// <summary>
    /// P/Invoke resolves this relative path by itself; it is not combined with the base path given
    /// to the constructor, unlike the other paths here.
    /// </summary>
    private const string LPRLIBIMPPATH   = @"lpr\Bin\SmartLPR.dll";
    private const string LPRMIXERPATH    = @"Bin\SLPRMixer.exe";
    private const string LPRGLOBALINIPATH = @"Data\Global.ini";
    private const string LPRSELECTIONPATH = @"Data\Selection.txt";
    private const string LPRLICENSEPATH   = @"Data\License\license.dat";
    private const string LPRREGIONINIPATH = @"Data\Regions";
    /// <summary>
    /// Win32 values: WH_CBT selects the computer-based-training hook, and HCBT_CREATEWND is the
    /// code that hook receives before a window is created.
    /// </summary>
    private const int WH_CBT       = 5;
    private const int HCBT_CREATEWND = 3;
    /// <summary>
    /// Maximum pending frames per worker; PassBitmap tries the next worker once a queue holds this
    /// many, and drops the frame when every queue is full.
    /// </summary>
    private const int QUEUESIZE   = 3;
    /// <summary>
    /// Size of lprstates, so the thread count from the base constructor must not exceed it or
    /// Attach indexes out of range.
    /// </summary>
    private const int MAXTHREADS  = 32;
    /// <summary>
    /// Highest device count tried when matching the license hash; a file licensed for more devices
    /// yields no match and therefore no license.
    /// </summary>
    private const int MAXDEVICES  = 64;

    // Native structures:
    //-------------------
    [StructLayout(LayoutKind.Sequential, Pack=1)]
    private struct sLPRRectangle
    {
      public sLPRPoint topleft;
      public sLPRPoint bottomright;
    }
    [StructLayout(LayoutKind.Sequential, Pack=1)]
    private struct sLPRBoundingBox
    {
      public sLPRPoint upperleft;
      public sLPRPoint upperright;
      public sLPRPoint lowerright;
      public sLPRPoint lowerleft;
    }
    [StructLayout(LayoutKind.Sequential, Pack=1)]
    private struct sLPRImage
    {
      public int    len;
      /// <summary>
      /// Set to IntPtr.Zero before each read; the field is never read back here.
      /// </summary>
      public IntPtr data;
      public int    width;
      public int    height;
      public int    linewidth;
    }
    [StructLayout(LayoutKind.Sequential, Pack=1)]
    private struct sLPRPoint
    {
      public int x;
      public int y;
    }

    /// <summary>
    /// Result record filled by the native read call; Pack=1 and the field order must match the
    /// native layout byte for byte, and size is set to Marshal.SizeOf before the call.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=1)]
    private struct sLicense
    {
      public const int LICENSESIZE = 16;
      public const int COUNTRYSIZE = 16;
      public int    size;
      [MarshalAs(UnmanagedType.ByValArray, SizeConst=LICENSESIZE)]
      public byte[] licensedata;
      public int    numberofchars;
      [MarshalAs(UnmanagedType.ByValTStr, SizeConst=LICENSESIZE)]
      public string chars;
      [MarshalAs(UnmanagedType.ByValArray, SizeConst=LICENSESIZE)]
      public double[] qualities;
      public byte   isgrammarkok;
      public double averagequality;
      public int    numberofunknownchars;
      [MarshalAs(UnmanagedType.ByValTStr, SizeConst=COUNTRYSIZE)]
      public string country;
      public sLPRRectangle roi;
      public sLPRImage  plateimage;
      public sLPRBoundingBox boundingbox;
      [MarshalAs(UnmanagedType.ByValArray, SizeConst=LICENSESIZE)]
      public sLPRRectangle[] charboxes;
      [MarshalAs(UnmanagedType.ByValTStr, SizeConst=LICENSESIZE)]
      public string codepage;
      public int    bestimage;

      /// <summary>
      /// Decodes licensedata with the code page the library reports, falling back to ISO-8859-1.
      /// </summary>
      public string GetLicense()
      {
        int codepageid = (28591); // Default: ISO-8859-1.
        Encoding encoding = null;
        // An empty chars string marks a failed read, and the caller drops the result when this
        // returns an empty string.
        if (this.chars == "") return (""); // Invalid read.

        // Any code page name not listed, including an empty one, keeps the ISO-8859-1 default.
        switch (this.codepage)
        {
          case "Windows-1256":
            {
              // Arabic:
              //--------
              codepageid = (1256); break;
            }

          case "ISO8859-2":
            {
              // Central European:
              //------------------
              codepageid = (28592); break;
            }

          case "864":
            {
              // Arabic:
              //--------
              codepageid = (864); break;
            }
        }

        try
        {
          // GetEncoding throws for a code page the runtime cannot provide, for example 864 where
          // no extra encoding provider is registered; the empty catch then leaves encoding null
          // for the fallback below.
          encoding = Encoding.GetEncoding(codepageid);
        }
        catch (Exception) { }
        if (encoding == null) encoding = Encoding.GetEncoding(28591);

        // The full 16-byte buffer is decoded, so unused trailing zero bytes become NUL characters
        // and are trimmed off.
        string license = encoding.GetString(licensedata);
        return (license.TrimEnd(new char[] { '\0' }));
      }
    }

    // Internal state:
    //----------------
    private delegate IntPtr HookDelegate(int nCode, IntPtr wParam, IntPtr lParam);

    /// <summary>
    /// Per-worker state owned by one worker thread and shared with Attach, Detach and PassBitmap
    /// through the events and the locked queue.
    /// </summary>
    private class cLPRState
    {
      // Constructor:
      //-------------
      public cLPRState() { }

      // General:
      //---------
      public int initresult;
      /// <summary>
      /// Holding the delegate here keeps it reachable while native code holds the function pointer
      /// passed to SetWindowsHookEx.
      /// </summary>
      public HookDelegate hookproc;
      public IntPtr hookhandle;
      public Thread lprthread;
      /// <summary>
      /// Set by the worker after its initialization attempt, whether or not it succeeded, so Attach
      /// can wait on it and then read initresult.
      /// </summary>
      public ManualResetEvent inithandle  = new ManualResetEvent(false);
      /// <summary>
      /// Manual reset, so it stays signaled while the queue still holds items and is reset only by
      /// the worker when the queue becomes empty.
      /// </summary>
      public ManualResetEvent datahandle  = new ManualResetEvent(false);
      /// <summary>
      /// Set by Detach; being first in the worker's wait array, it takes priority over pending
      /// data.
      /// </summary>
      public ManualResetEvent closehandle = new ManualResetEvent(false);

      // Licence processing:
      //--------------------
      public IntPtr lprhandle;
      /// <summary>
      /// Created signaled and used as a mutex around dataqueue: WaitOne acquires, Set releases.
      /// </summary>
      public AutoResetEvent queuehandle = new AutoResetEvent(true);
      public Queue<cDataState> dataqueue = new Queue<cDataState>();

      /// <summary>
      /// CBT hook procedure for the worker thread. Negative codes must be passed on unchanged, per
      /// the Win32 hook rules.
      /// </summary>
      public IntPtr mainhook(int nCode, IntPtr wParam, IntPtr lParam)
      {
        if (nCode < 0)
        {
          return (CallNextHookEx(hookhandle, nCode, wParam, lParam));
        }

        // A non-zero return for HCBT_CREATEWND stops the window from being created, so no window
        // created on this worker thread gets made; every other CBT event is allowed with 0.
        if (nCode == HCBT_CREATEWND)
        {
          return (new IntPtr(1));
        }
        else
        {
          return (new IntPtr(0));
        }
      }
    }
    /// <summary>
    /// One queued work item: the frame buffer, its sample and the device it came from. The worker
    /// clears bitmap.bufferisused once the pixels are converted.
    /// </summary>
    private class cDataState
    {
      public short deviceid;
      public cSample sample;
      public BufferState bitmap;
    }

    // Global variables:
    //------------------
    private AutoResetEvent balancehandle = new AutoResetEvent(true);
    /// <summary>
    /// Guards the three reading parameters so a worker always copies a consistent set.
    /// </summary>
    private AutoResetEvent paramhandle = new AutoResetEvent(true);
    private AutoResetEvent debughandle = new AutoResetEvent(true);
    private AutoResetEvent devicehandle = new AutoResetEvent(true);
    /// <summary>
    /// Devices with plate reading on, keyed by device id; its size is capped by globallicense in
    /// SetDevice.
    /// </summary>
    private Dictionary<short, cDeviceState> devicedictionary = new Dictionary<short, cDeviceState>();

    /// <summary>
    /// Minimum accepted character quality as a fraction, derived from the per-mille value passed to
    /// SetParams.
    /// </summary>
    private double lprquality;
    private int lprunknownchars;
    private int lprgrammarfilter;
    private cLPRState[] lprstates;
    /// <summary>
    /// Suffix for debug dump files, incremented under debughandle after each native exception.
    /// </summary>
    private long excounter;
    /// <summary>
    /// Next worker to try in PassBitmap; only read and advanced while balancehandle is held.
    /// </summary>
    private int balanceindex;
    private long controlcode;
    /// <summary>
    /// Licensed device count from initlicense; 0 means Attach refuses to start.
    /// </summary>
    private int globallicense;
    /// <summary>
    /// Set to 1 to enable the extra first-or-last-character quality check for CZC plates.
    /// </summary>
    private int specialpostprocessczc;

    [DllImport("user32.dll", EntryPoint = "SetWindowsHookExA")]
    private static extern IntPtr SetWindowsHookEx(int idHook, HookDelegate lpfn, IntPtr hMod, uint dwThreadId);

    [DllImport("user32.dll")]
    private static extern int UnhookWindowsHookEx(IntPtr hhk);
    
    [DllImport("user32.dll")]
    private static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

    [DllImport("kernel32.dll")]
    private static extern uint GetCurrentThreadId();

    // Device processing:
    //-------------------
    [DllImport(LPRLIBIMPPATH, CallingConvention  = CallingConvention.Cdecl)]
    private static extern int SmartLPRInitialize(ref IntPtr handle);

    [DllImport(LPRLIBIMPPATH, CallingConvention  = CallingConvention.Cdecl)]
    private static extern int SmartLPRReadLicense(
      IntPtr   handle,
      int      height,
      int      width,
      int      linewidth,
      byte[]   pdata,
      ref sLicense plicense);

    [DllImport(LPRLIBIMPPATH, CallingConvention  = CallingConvention.Cdecl)]
    private static extern int SmartLPRTerminate(IntPtr handle);

    // Constructor:
    //-------------
    public cLPREngine3(string basepath, int threads, long code, int[] specialconfiguration)
      : base(basepath, threads)
    {
      // Slots are allocated for the maximum, but only the first lprthreads are filled by Attach.
      this.lprstates = new cLPRState[MAXTHREADS];
      this.controlcode = code;
      // specialconfiguration must hold at least one element.
      this.specialpostprocessczc = specialconfiguration[0];
      this.excounter = cCommon.GetInitialValue(1);
    }

    public override void SetParams(int quality, int unknownchars, int grammarfilter)
    {
      this.paramhandle.WaitOne();

      // The quality arrives in thousandths; for example 750 becomes 0.75, compared against each
      // read's computed quality.
      this.lprquality = (double)quality / 1000.0;
      this.lprunknownchars = unknownchars;
      this.lprgrammarfilter = grammarfilter;

      this.paramhandle.Set();
    }

    /// <summary>
    /// Turns reading on or off for one device and sets its threshold and mask. A threshold of 0
    /// removes the device; any other value adds or updates it, with -1 keeping the existing
    /// threshold. A new device is silently ignored once the table holds globallicense entries.
    /// </summary>
    public override void SetDevice(short deviceid, int threshold, byte[] mask)
    {
      // Prepare bool mask:
      bool[] boolmask = this.getboolmask(mask);

      // Safe access:
      this.devicehandle.WaitOne();

      cDeviceState devicestate;
      if (threshold == 0)
      {
        // LPR OFF:
        if (this.devicedictionary.ContainsKey(deviceid))
        {
          this.devicedictionary.Remove(deviceid);
        }
      }
      else
      {
        // LPR ON:
        // Prepare license usage:
        if (!this.devicedictionary.ContainsKey(deviceid))
        {
          // The lock must be released on this early return too, or every later SetDevice call and
          // worker would block.
          if (this.devicedictionary.Count >= this.globallicense)
          {
            this.devicehandle.Set();
            return;
          }
          devicestate = new cDeviceState(deviceid);
          this.devicedictionary.Add(deviceid, devicestate);
        }
        else
        {
          devicestate = this.devicedictionary[deviceid];
        }

        // Parameters:
        if (threshold != -1)
        {
          // Note: -1 keeps the current threshold.
          devicestate.lphreshold = threshold;
        }
        // An all-255 mask converts to null, which the greyscale step treats as no masking.
        devicestate.mask = this.getboolmask(mask);
      }

      this.devicehandle.Set();
    }

    /// <summary>
    /// Rewrites three keys of the library's global INI file in place. Returns false when the file
    /// is missing, cannot be read, MaxBadChars cannot be written, or the rewrite fails.
    /// </summary>
    public override bool SaveConfigurationData(sLPRConfig config)
    {
      string extfile = this.lprbasepath + cLPREngine3.LPRGLOBALINIPATH;
      if (!File.Exists(extfile)) return (false);

      // 1.Read from disk:
      StreamReader reader = null;
      string readdata = "";
      bool error = false;
      try
      {
        reader = new StreamReader(extfile);
        readdata = reader.ReadToEnd();
      }
      catch (Exception) { error = true; }
      // Close is attempted even after a read error, and a failure to close also counts as an
      // error.
      if (reader != null) { try { reader.Close(); } catch (Exception) { error = true; } }
      if (error) return (false);

      // 2.Update the memory copy:
      if (!cCommon.ConfigWrite(ref readdata, "MaxBadChars", cConvert.ToString(config.badchars))) return (false);
      // Unlike MaxBadChars, failures to write these two keys are ignored.
      cCommon.ConfigWrite(ref readdata, "EnableSquarePlates", cConvert.ToString(config.squareplates));
      cCommon.ConfigWrite(ref readdata, "EnableBlackBG", cConvert.ToString(config.blackbackground));

      // 3.Write to disk:
      StreamWriter writer = null;
      try
      {
        writer = new StreamWriter(extfile, false);
        writer.Write(readdata);
      }
      catch (Exception) { error = true; }
      if (writer != null) { try { writer.Close(); } catch (Exception) { error = true; } }

      return (!error);
    }

    /// <summary>
    /// Reads MaxBadChars from the global INI file. Any failure returns a config whose license is 0,
    /// so callers can test license to tell success from failure.
    /// </summary>
    public override sLPRConfig ReadConfigurationData()
    {
      sLPRConfig config = new sLPRConfig();
      sLPRConfig noconfig = new sLPRConfig();

      config.license = this.globallicense; // Only valid result.
      noconfig.license = 0; // Any error result.

      string extfile = this.lprbasepath + cLPREngine3.LPRGLOBALINIPATH;
      if (!File.Exists(extfile)) return (noconfig);

      StreamReader reader = null;
      string readdata = "";
      bool error = false;
      try
      {
        reader = new StreamReader(extfile);
        readdata = reader.ReadToEnd();
      }
      catch (Exception)
      {
        error = true;
      }
      if (reader != null) { try { reader.Close(); } catch (Exception) { } }
      if (error) return (noconfig);

      Dictionary<string, string> pairs = cCommon.ConfigExtract(readdata);

      string value;
      // MaxBadChars must be present and pass validation with 0 and 2 as its limits, or the whole
      // read fails.
      if (!pairs.TryGetValue("MaxBadChars", out value) || !cCommon.ConfigValidateNumber(value, ref config.badchars, 0, 2))
      { return (noconfig); }
      // Note: Do not check unspecified default values!
      config.selections = int.MinValue;
      // int.MinValue marks the fields that are not read back from the file.
      config.squareplates = int.MinValue;
      config.blackbackground = int.MinValue;

      return (config);
    }

    /// <summary>
    /// Rewrites the selection file with the given comma-separated region file names, keeping only
    /// those present in the regions directory, one per CRLF line. The selection file must already
    /// exist.
    /// </summary>
    public override bool SaveUsedSystemsData(string systems)
    {
      // Just write new selections to disk and skip invalid systemfiles:
      string[] systemsarray = systems.Split(new char[] { ',' });
      string sellist = this.lprbasepath + cLPREngine3.LPRSELECTIONPATH;
      if (!File.Exists(sellist)) return (false);

      // 1.Write to disk:
      StreamWriter fs;
      try
      {
        // Opening with append false truncates the file, so from here the old selection is lost
        // even if a later write fails.
        fs = new StreamWriter(sellist, false);
      }
      catch (Exception) { return (false); }
      bool error = false;
      int disksystems = 0;
      for (int index = 0; index < systemsarray.Length; index++)
      {
        // For example, with "A.ini,B.ini" and only Regions\A.ini present, the file ends up holding
        // just "A.ini".
        if (File.Exists(this.lprbasepath + cLPREngine3.LPRREGIONINIPATH + "\\" + systemsarray[index]))
        {
          try
          {
            fs.Write(systemsarray[index]); fs.Write('\r'); fs.Write('\n');
          }
          catch (Exception) { error = true; }
          // The first failed write closes the file and returns false, leaving a partly written
          // selection.
          if (error) { try { fs.Close(); } catch (Exception) { } return (false); }

          disksystems++;
        }
      }
      // With no valid name, a single default region file name is written so the selection is never
      // left empty.
      if (disksystems == 0)
      {
        // Fall back to country.ini:
        try
        {
          fs.Write(@"CzechRepublic.ini"); fs.Write('\r'); fs.Write('\n');
        }
        catch (Exception) { error = true; }
      }
      try
      {
        fs.Close();
      }
      catch (Exception) { error = true; }

      return (!error);
    }

    /// <summary>
    /// Returns the selected region files as a comma-separated list, or an empty string when the
    /// file is missing or unreadable.
    /// </summary>
    public override string ReadUsedSystemsData()
    {
      string sellist = this.lprbasepath + cLPREngine3.LPRSELECTIONPATH;
      if (!File.Exists(sellist)) return ("");

      StreamReader fs = null;
      string readdata = "";
      bool error = false;
      try
      {
        fs = new StreamReader(sellist);
        readdata = fs.ReadToEnd();
      }
      catch (Exception) { error = true; }
      if (fs != null) { try { fs.Close(); } catch (Exception) { } }
      if (error) return ("");

      // Only CRLF line endings are split, and empty lines are dropped.
      string[] systemsarray = readdata.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);

      string systems = "";
      foreach (string system in systemsarray)
      {
        // Lines not ending in ".ini" are skipped, so the result lists only region file names.
        if (system.EndsWith(".ini"))
        {
          if (systems != "") systems += ","; systems += system;
        }
      }
      return (systems);
    }

    /// <summary>
    /// Lists every region that has both a subdirectory and a same-named .ini file under the regions
    /// directory, comma-separated.
    /// </summary>
    public override string ReadAllSystemsData()
    {
      string[] directories;
      try
      {
        directories = Directory.GetDirectories(this.lprbasepath + cLPREngine3.LPRREGIONINIPATH);
      }
      catch (Exception) { return (""); }

      StringBuilder systems = new StringBuilder();
      int index;
      foreach (string directory in directories)
      {
        index = directory.LastIndexOf('\\');
        // For example, the directory Regions\Foo yields "Foo.ini", which is kept only if
        // Regions\Foo.ini exists.
        string name = directory.Substring(index + 1) + ".ini";
        if (File.Exists(this.lprbasepath + cLPREngine3.LPRREGIONINIPATH + "\\" + name))
        {
          systems.Append(name + ",");
        }
      }
      return (systems.ToString().TrimEnd(new char[] { ',' }));
    }

    /// <summary>
    /// Validates the license, then starts the workers one after another, waiting for each to finish
    /// initializing. Returns -1 without a license, -2 if any worker failed to initialize (after
    /// stopping all of them), and 0 otherwise.
    /// </summary>
    public override int Attach()
    {
      // Init:
      this.globallicense = this.initlicense();
      if (this.globallicense == 0) return (-1);

      // For save access:
      this.lprthreading = true;
      // lprthreading was just set true, so the thread count from the constructor is used
      // unchanged.
      if (!this.lprthreading) this.lprthreads = 1;

      int result = 0;
      for (int index = 0; index < this.lprthreads; index++)
      {
        this.lprstates[index] = new cLPRState();
        this.lprstates[index].lprthread = new Thread(new ParameterizedThreadStart(lprthreadwork));
        this.lprstates[index].lprthread.Start(this.lprstates[index]);
        // Waiting here makes startup sequential: each native handle is initialized before the next
        // thread starts.
        this.lprstates[index].inithandle.WaitOne();
        // Workers that fail still exit on their own; the Detach call after the loop stops the ones
        // that succeeded.
        if (this.lprstates[index].initresult < 0)
          result = (-2);
      }

      // Check success:
      if (result < 0) this.Detach();

      return (result);
    }

    /// <summary>
    /// Signals each started worker to close and waits for it to end, which also terminates its
    /// native handle and removes its hook.
    /// </summary>
    public override void Detach()
    {
      // Free thread:
      for (int index = 0; index < this.lprthreads; index++)
      {
        // Empty slots are skipped, covering a Detach before the first Attach.
        if (this.lprstates[index] == null) continue;
        this.lprstates[index].closehandle.Set();
        // Joining guarantees the native handle is terminated before Reattach runs the mixer or
        // starts new workers.
        this.lprstates[index].lprthread.Join();
      }
    }

    /// <summary>
    /// Stops the workers, runs the mixer program from the Bin directory if it exists and waits for
    /// it to exit, then calls Attach again, which also rereads the license.
    /// </summary>
    public override int Reattach()
    {
      // Detach:
      this.Detach();

      // Run the Mixer:
      if (File.Exists(this.lprbasepath + cLPREngine3.LPRMIXERPATH))
      {
        Process mixer = new Process();
        mixer.StartInfo.WorkingDirectory = this.lprbasepath + @"Bin";
        mixer.StartInfo.FileName = this.lprbasepath + cLPREngine3.LPRMIXERPATH;
        mixer.StartInfo.UseShellExecute = false;
        mixer.StartInfo.CreateNoWindow = true;
        try
        {
          mixer.Start();
          // Start or wait failures are swallowed, and Attach still runs afterwards.
          mixer.WaitForExit();
        }
        catch (Exception) { }
        mixer.Close();
      }

      // Attach:
      return (this.Attach());
    }

    /// <summary>
    /// Hands a frame to the next worker in round-robin order. A full queue moves on to the
    /// following worker; after one full round with all queues full the frame is dropped and its
    /// buffer released. For example, with 3 workers and balanceindex 1, tries run 1, 2, 0.
    /// </summary>
    public override void PassBitmap(short deviceid, cSample sample, BufferState bitmap)
    {
      int balancecounter = 0;
      // Serializes callers so balanceindex is advanced by only one thread at a time.
      this.balancehandle.WaitOne();

      do
      {
        // Process:
        this.lprstates[this.balanceindex].queuehandle.WaitOne();
        bool queueisfull;
        // The count is checked under queuehandle, so the worker cannot dequeue between the check
        // and the enqueue.
        if (this.lprstates[this.balanceindex].dataqueue.Count < cLPREngine3.QUEUESIZE)
        {
          // Enqueue the deviceid, sample and bitmap:
          cDataState data = new cDataState();
          data.deviceid = deviceid;
          data.sample = sample;
          data.bitmap = bitmap;

          // Enqueue and release:
          this.lprstates[this.balanceindex].dataqueue.Enqueue(data);
          // Setting datahandle after the enqueue wakes the worker; it stays set until the worker
          // empties the queue.
          this.lprstates[this.balanceindex].datahandle.Set();
          queueisfull = false;
        }
        else
        {
          // Overflow:
          queueisfull = true;
        }
        // The index advances after every attempt, successful or not, so the next frame starts at
        // the following worker.
        this.lprstates[this.balanceindex].queuehandle.Set();

        // Loop over all LPR engines:
        this.balanceindex++;
        if (this.balanceindex == this.lprthreads) this.balanceindex = 0;

        if (!queueisfull) break;

        balancecounter++;
        // Clearing bufferisused here lets the buffer be reused; an accepted frame has it cleared
        // by the worker instead.
        if (balancecounter == this.lprthreads)
        {
          // All queues are full: Drop this image and release the bitmap.
          bitmap.bufferisused = false;
        }
      }
      while (balancecounter != this.lprthreads);

      this.balancehandle.Set();
    }

    /// <summary>
    /// Calls the native reader and returns 0 on success with the duration in readtime, or -1 on
    /// failure. A managed exception from the call is caught and the input frame is dumped to a
    /// debug file.
    /// </summary>
    private int readlicensecore(IntPtr handle, int height, int width, int linewidth, byte[] pdata, ref sLicense license, ref long readtime)
    {
      int result;
      bool exflag = false;
      long time1 = this.timer.GetRelativeTimeStamp();
      try
      {
        result = SmartLPRReadLicense(handle, height, width, linewidth, pdata, ref license);
      }
      catch (Exception)
      {
        result = (-1);
        exflag = true;
      }
      // The shared counter is taken under debughandle so concurrent failures from different
      // workers get distinct file names.
      if (exflag)
      {
        // Write debugdata:
        debughandle.WaitOne();
        writedebugdata(height, width, linewidth, pdata, excounter);
        excounter++;
        debughandle.Set();
      }
      // Keeps the pixel array reachable until after the native call has returned.
      GC.KeepAlive(pdata);
      long time2 = this.timer.GetRelativeTimeStamp();

      if (result == 0)
      {
        // readtime is the timer difference divided by 10000, for example 250000 becomes 25; it is
        // left unchanged on failure.
        readtime = (time2 - time1) / (long)10000;
        return (0);
      }
      else
      {
        return (-1);
      }
    }

    /// <summary>
    /// Dumps a frame as height, width and line width as 4-byte values, followed by the raw pixels,
    /// to debug&lt;counter&gt;.dat in the base directory; any I/O error is ignored.
    /// </summary>
    private void writedebugdata(int height, int width, int linewidth, byte[] pdata, long counter)
    {
      FileStream fs;
      string fsfilename = this.lprbasepath + "debug" + counter.ToString() + ".dat";
      try
      {
        fs = new FileStream(fsfilename, FileMode.Create, FileAccess.ReadWrite, FileShare.None);
      }
      catch (Exception) { return; }
      try
      {
        fs.Write(BitConverter.GetBytes(height), 0, 4);
        fs.Write(BitConverter.GetBytes(width), 0, 4);
        fs.Write(BitConverter.GetBytes(linewidth), 0, 4);
        fs.Write(pdata, 0, pdata.Length);
      }
      catch (Exception) { }
      try
      {
        fs.Close();
      }
      catch (Exception) { }
    }

    /// <summary>
    /// Body of one worker thread: install the hook, initialize a native handle, report through
    /// inithandle, then serve queued frames until closehandle is set, and finally terminate the
    /// handle and remove the hook.
    /// </summary>
    private void lprthreadwork(object state)
    {
      // Init hooking thread:
      //---------------------
      cLPRState lprstate = (cLPRState)state;
      // Thread affinity keeps this managed thread on one OS thread, which the thread-specific hook
      // and native handle rely on.
      Thread.BeginThreadAffinity();
      lprstate.hookproc = new HookDelegate(lprstate.mainhook);
      // The hook is limited to this thread's id, so only windows created on this thread are
      // blocked.
      lprstate.hookhandle = SetWindowsHookEx(WH_CBT, lprstate.hookproc, IntPtr.Zero, GetCurrentThreadId());

      // Init LPR:
      //----------
      lprstate.initresult = (-1);
      MetaItemList mil;
      int result = 0;
      bool exflag = false;
      try
      {
        result = SmartLPRInitialize(ref lprstate.lprhandle);
      }
      catch (Exception)
      {
        exflag = true;
      }
      // After an exception no handle exists, so only the hook is removed before initresult -1 is
      // reported.
      if (exflag)
      {
        this.unhook(lprstate);
        Thread.EndThreadAffinity();
        lprstate.inithandle.Set();
        return;
      }
      if (result != 0) exflag = true;
      if (exflag)
      {
        // A non-zero init result still terminates the handle before reporting failure.
        SmartLPRTerminate(lprstate.lprhandle);
        this.unhook(lprstate);
        Thread.EndThreadAffinity();
        lprstate.inithandle.Set();
        return;
      }
      // initresult must be written before inithandle is set, because Attach reads it right after
      // its wait returns.
      lprstate.initresult = 0;
      lprstate.inithandle.Set();

      // Wait for any of two events:
      //----------------------------
      cDataState data;
      cDeviceState devicestate;
      double quality;
      int unknownchars;
      int grammarfilter;
      ManualResetEvent[] handles = new ManualResetEvent[2];
      handles[0] = lprstate.closehandle;
      handles[1] = lprstate.datahandle;
      while (true)
      {
        // In closing priority to work item:
        int index = ManualResetEvent.WaitAny(handles);
        // WaitAny returns the lowest signaled index, so a pending close wins over queued work and
        // any remaining frames are not processed.
        if (index == 0) break;

        // Dequeue:
        //---------
        lprstate.queuehandle.WaitOne();
        data = lprstate.dataqueue.Dequeue();
        // datahandle is reset under the same lock as the dequeue, so an enqueue cannot slip in
        // between and leave a pending item unsignaled.
        if (lprstate.dataqueue.Count == 0)
        {
          lprstate.datahandle.Reset();
        }
        lprstate.queuehandle.Set();

        // Access the current parameters:
        //--------------------------------
        this.paramhandle.WaitOne();
        quality = this.lprquality;
        unknownchars = this.lprunknownchars;
        grammarfilter = this.lprgrammarfilter;
        this.paramhandle.Set();

        // Get the masked:
        bool[] boolmask = null;
        // A device missing from the table gives a null mask; its frame is still read, but no
        // callback follows because the hysteresis step requires the device.
        this.devicehandle.WaitOne();
        if (this.devicedictionary.TryGetValue(data.deviceid, out devicestate))
        {
          boolmask = devicestate.mask;
        }
        this.devicehandle.Set();

        // Do the work item:
        //------------------
        int width = 0;
        int height = 0;
        int linewidth = 0;
        byte[] greybits = null;
        greybits = VABitmap.GreyScale(data.bitmap.bufferdata, ref width, ref height, ref linewidth, boolmask);
        // The source buffer is released right after conversion, since the greyscale copy is all
        // the reader needs.
        data.bitmap.bufferisused = false;
        if (greybits != null)
        {
          // The arrays must match the struct's SizeConst values of 16 for marshaling, and size
          // must be set last so Marshal.SizeOf sees the complete struct.
          sLicense license = new sLicense();
          license.licensedata = new byte[16];
          license.qualities = new double[16];
          license.charboxes = new sLPRRectangle[16];
          license.plateimage.data = IntPtr.Zero;
          license.size = Marshal.SizeOf(license);

          long readtime = 0;
          // The height is passed negated to the native call.
          result = this.readlicensecore(
            lprstate.lprhandle,
            -height,
            width,
            linewidth,
            greybits,
            ref license,
            ref readtime);
          if (result == 0)
          {
            string license1 = license.GetLicense();

            // Post processing:
            //-----------------
            if (license1 == "") continue;

            // Reads with more unknown characters than the configured limit are dropped.
            if (license.numberofunknownchars > unknownchars) continue;
            int disknownchars = license.chars.Length;
            int diskmatched = 0;
            double computedquality;
            // With no unknown characters the library's own average is used; otherwise only
            // recognized characters count. For example "AB?D" with qualities 0.9, 0.8, any, 0.7
            // gives 2.4 / 3 = 0.8.
            if (license.numberofunknownchars == 0)
            {
              computedquality = license.averagequality;
            }
            else
            {
              double computedationsum = 0.0;
              for (int index2 = 0; index2 < disknownchars; index2++)
              {
                if (license.chars[index2] != '?')
                {
                  diskmatched++;
                  computedationsum += license.qualities[index2];
                }
              }
              computedquality = computedationsum / (double)diskmatched;
            }
            if (!(computedquality >= quality)) continue; // Also rejects NaN when no char was matched.
            bool pp_czc = false; // Default;
            if (this.specialpostprocessczc == 1) // Only special mode.
            {
              // Evaluate code: Known countries with CZ-grammar (grammars 1..3): CZ,CZC,CZM
              if (license.numberofunknownchars == 0 && license.country == "CZC")
              {
                // All chars are matched: Evaluate the ambigious differences in the first and the last char.

                // Locate left or right char index for getting evaluated (lower quality char):
                int lpch = license.qualities[0] <= license.qualities[disknownchars - 1] ? 0 : disknownchars - 1;

                // Evaluate the average quality of the other chars:
                double restav = 0.0;
                // The lower-quality end character is compared with the average of the others: with
                // lpch 0 indices 1 to n-1 are averaged, otherwise 0 to n-2. For example, 0.80
                // against 0.90 is a drop of 0.10, above 0.075, so the plate is dropped.
                if (lpch == 0) restav = this.getaverage(license.qualities, 1, disknownchars - 1);
                else restav = this.getaverage(license.qualities, 0, disknownchars - 1);

                // Evaluate the quality drop and reject the LP if the drop is too big:
                if ((restav - license.qualities[lpch]) > 0.075) pp_czc = true;
              }
            }
            if (pp_czc) continue;
            // With grammarfilter 1, only reads the library marks as grammar-valid pass.
            if (grammarfilter == 1)
            {
              if (license.isgrammarkok == 0) continue;
            }

            // Send result:
            //-------------
            if (this.metadatacallback != null)
            {
              // Note: For debugging misreadings you can show the averagequality here as it is:
              license.averagequality = computedquality;

              // Create MetaItem:
              mil = new MetaItemList();
              // Separators in the plate text are replaced by blanks, and the quality passed is the
              // computed one, not the library's original average.
              var li = MetaItem.FromLicenseData(
                (int)eVideoAnalytics.VA_LICENSEPLATE,
                touserform(license1),
                license.numberofchars,
                license.averagequality,
                license.numberofunknownchars,
                license.country,
                license.roi.topleft.x,
                license.roi.topleft.y,
                license.roi.bottomright.x,
                license.roi.bottomright.y,
                readtime);
              mil.Add(li);

              if (mil.Count > 0)
              {
                // MetaData:
                //----------
                this.devicehandle.WaitOne();
                bool hysteresis;
                if (this.devicedictionary.ContainsKey(data.deviceid))
                {
                  devicestate = this.devicedictionary[data.deviceid];
                  // The counter counts consecutive identical reads per device. With threshold 3,
                  // reads A, A, A fire on the third A and every following A; a read of B restarts
                  // the count at 1.
                  if (devicestate.lplast == license1)
                  {
                    devicestate.lpcounter++;
                    // Resetting to the threshold rather than wrapping keeps the result at or above
                    // the threshold, so a long-repeated plate keeps firing.
                    if (devicestate.lpcounter == int.MaxValue) // Saturation semantics.
                    {
                      devicestate.lpcounter = devicestate.lphreshold;
                    }
                  }
                  else
                  {
                    devicestate.lplast = license1;
                    devicestate.lpcounter = 1;
                  }
                  // The comparison is made under devicehandle, but the callback below runs after
                  // the lock is released.
                  hysteresis = (devicestate.lpcounter >= devicestate.lphreshold);
                }
                else
                {
                  hysteresis = false;
                }
                this.devicehandle.Set();

                if (hysteresis)
                {
                  this.metadatacallback(-1, data.deviceid, mil, data.sample);
                }
              }
            }
          }
        }
      }

      // Clean up LPR:
      //--------------
      SmartLPRTerminate(lprstate.lprhandle);

      // Clean up thread:
      //-----------------
      this.unhook(lprstate);
      // Cleanup runs on the same thread that installed the hook, as UnhookWindowsHookEx in this
      // setup requires.
      Thread.EndThreadAffinity();
    }

    /// <summary>
    /// Removes the hook at most once; the handle is cleared so a repeated call does nothing.
    /// </summary>
    private void unhook(cLPRState lprstate)
    {
      if (lprstate.hookhandle != IntPtr.Zero)
      {
        UnhookWindowsHookEx(lprstate.hookhandle);
        lprstate.hookhandle = IntPtr.Zero;
      }
    }

    private string touserform(string license)
    {
      // Replace the separators ':' and '*' by blanks:
      return (license.Replace(':', ' ').Replace('*', ' '));
    }

    /// <summary>Returns the number of licensed devices, 0 on failure.</summary>
    private int initlicense()
    {
      // Format of license.dat (28 bytes):
      //   bytes 0..7:  controlcode
      //   bytes 8..27: SHA1 of Concat(devicecount, controlcode padded to 19 digits, devicecount, password)

      // A single-byte file is replaced once by a default license for 1 device:
      bool created = false;

      // The loop runs at most twice: once to read, and once more after a default file replaces a
      // one-byte file.
      byte[] license;
      while (true)
      {
        license = this.readfiledata(this.lprbasepath + cLPREngine3.LPRLICENSEPATH);

        // No file: No license -> Caller disables this engine!
        if (license == null) return (0);

        // Any file other than a single byte, or a second pass, leaves the loop for validation.
        if (!(license.Length == 1 && !created)) break;

        // Create the default license file:
        license = new byte[28];
        // The default file holds the control code followed by the hash for one device, so it
        // validates as a one-device license.
        System.Buffer.BlockCopy(BitConverter.GetBytes(this.controlcode), 0, license, 0, 8);
        byte[] hash1 = this.computehash(1, this.controlcode, "LICENSE_SECRET_PLACEHOLDER");
        System.Buffer.BlockCopy(hash1, 0, license, 8, 20);
        this.writefiledata(this.lprbasepath + cLPREngine3.LPRLICENSEPATH, license);

        created = true;
      }

      // Only the 28-byte layout is accepted; any other size yields no license.
      if (license.Length != 28) return (0);

      // The controlcode must match:
      long filecontrolcode = BitConverter.ToInt64(license, 0);
      // The code is read in the platform's byte order, matching how BitConverter wrote it above.
      if (filecontrolcode != this.controlcode) return (0);

      // Find the licensed device count:
      int devices = 0;
      byte[] hash;
      // The stored hash is compared with the hash for each count from 1 to 64; the first match is
      // the licensed count, and no match returns 0.
      for (int dev = 1; dev <= cLPREngine3.MAXDEVICES; dev++)
      {
        hash = this.computehash(dev, this.controlcode, "LICENSE_SECRET_PLACEHOLDER");
        if (cCommon.CompareBuffers(license, 8, hash, 0, 20)) { devices = dev; break; }
      }

      // Done or fail (no match -> failure):
      return (devices);
    }
    /// <summary>
    /// Builds the text to hash from the device count, the control code padded to 19 digits, the
    /// count again and the password, then returns its 20-byte SHA-1 digest. For example, count 2
    /// and code 42 give "2" + "0000000000000000042" + "2" + password.
    /// </summary>
    private byte[] computehash(int devices, long code, string password)
    {
      SHA1CryptoServiceProvider sha1prov = new SHA1CryptoServiceProvider();
      // The datastring contains device count, control code padded to 19 digits, device count again and a password:
      string cdphtemp = (cConvert.ToString(devices)) + (cConvert.ToString(code).PadLeft(19, '0')) + (cConvert.ToString(devices)) + password;
      // The text is ASCII-encoded, so the digest depends only on the ASCII characters of the
      // concatenation.
      byte[] cdphutf8buffer = Encoding.ASCII.GetBytes(cdphtemp);
      // Compute the buffers SHA1:
      byte[] result = sha1prov.ComputeHash(cdphutf8buffer);
      // Release the provider:
      sha1prov.Clear();
      return (result);
    }
    /// <summary>
    /// Reads the whole file, returning null when it is missing, cannot be opened exclusively, is
    /// empty, exceeds 1 MiB or is read short.
    /// </summary>
    private byte[] readfiledata(string fullpath)
    {
      if (!File.Exists(fullpath)) return (null);
      FileStream fs;
      try
      {
        fs = new FileStream(fullpath, FileMode.Open, FileAccess.ReadWrite, FileShare.None);
      }
      catch (Exception) { return (null); }
      int filesize;
      try
      {
        filesize = (int)fs.Length;
      }
      catch (Exception) { filesize = 0; }
      // A length that cannot be read counts as 0 and returns null.
      if ((filesize == 0) | (filesize > 1024 * 1024))
      {
        this.safefileclose(fs);
        return (null);
      }
      int readsize;
      byte[] result = new byte[filesize];
      try
      {
        readsize = fs.Read(result, 0, filesize);
      }
      catch (Exception) { readsize = 0; }
      // A single Read may return fewer bytes than requested; that case is treated as a failure
      // rather than retried.
      this.safefileclose(fs); if (readsize < filesize) return (null);
      return (result);
    }
    /// <summary>
    /// Creates or truncates the file and writes the data; open or write failures are ignored, so
    /// the caller cannot tell whether the file was written.
    /// </summary>
    private void writefiledata(string fullpath, byte[] data)
    {
      FileStream fs;
      try
      {
        fs = new FileStream(fullpath, FileMode.Create, FileAccess.ReadWrite, FileShare.None);
      }
      catch (Exception) { return; }
      try
      {
        fs.Write(data, 0, data.Length);
      }
      catch (Exception) { }
      this.safefileclose(fs);
    }
    /// <summary>
    /// Closes a stream and swallows any exception from the close.
    /// </summary>
    private void safefileclose(FileStream stream)
    {
      try
      {
        stream.Close();
      }
      catch (Exception) { }
    }

    /// <summary>
    /// Averages count values starting at offset; count must be positive or the result is NaN.
    /// </summary>
    private double getaverage(double[] values, int offset, int count)
    {
      double sum = 0;
      for (int index = offset; index < (offset + count); index++)
      {
        sum += values[index];
      }
      return (sum / count);
    }
  }
}
