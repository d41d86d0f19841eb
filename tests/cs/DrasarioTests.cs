using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using belnotec;
using drasario;
using telnotro;
using Xunit;

public class DrasarioTests
{
    // A managed engine behind BaseLPREngine: processbitmap hands back the items a test lines up, so the base's queue,
    // hit threshold, direction and device rules run as they are. It reads no licence file, so the base's
    // one-device allowance is all it gets.
    private class QueuedEngine : BaseLPREngine, IDisposable
    {
        public readonly Queue<MetaItem[]> reads = new Queue<MetaItem[]>();
        public byte[] lastgrey;
        public int lastwidth;
        public QueuedEngine() : base(timer, "", "", 1) { maxenginethreads = 1; }
        public void Dispose() { Detach(); }
        protected override void initdevicelicense() { }
        protected override bool isenginelicensed() { return false; }
        protected override void onreattach() { }
        protected override void onthreadstart(LPRThreadState state) { }
        protected override void onthreadstop(LPRThreadState state) { }
        public override bool GetReadyState(out bool installed) { installed = false; return false; }
        public override void ActivateDemo(string activation) { }
        public override string ReadAllSystemsData() { return ""; }
        public override string ReadUsedSystemsData() { return lprcodelist; }
        public override bool SaveUsedSystemsData(string systems) { return true; }
        protected override MetaItemList processbitmap(LPRThreadState threadstate, int bitmapheight, int bitmapwidth, int bitmapstride,
            byte[] greybitmap, int minwidth, int maxwidth, int angle, int validate)
        {
            lastgrey = greybitmap;
            lastwidth = bitmapwidth;
            var list = new MetaItemList();
            lock (reads) list.AddRange(reads.Dequeue());
            return list;
        }
    }

    // the engines as they are once GetReadyState has found a dongle with product key 12345678
    private class UICLicenseReader : DeepUICEngine
    {
        public UICLicenseReader(string path) : base(null, path, path, 1) { lprproductkey = "12345678"; }
        public void ReadLicense() { initdevicelicense(); }
    }

    private class LPRLicenseReader : DeepLPREngine
    {
        public LPRLicenseReader(string path) : base(null, path, path, 1) { lprproductkey = "12345678"; }
        public void ReadLicense() { initdevicelicense(); }
    }

    private static readonly dalbemex.MainTimer timer = new dalbemex.MainTimer(0);
    private readonly List<Tuple<short, short, MetaItemList>> delivered = new List<Tuple<short, short, MetaItemList>>();

    private QueuedEngine Engine()
    {
        var engine = new QueuedEngine();
        engine.ProvideMetaData((context, deviceid, list) => { lock (delivered) delivered.Add(Tuple.Create(context, deviceid, list)); });
        return engine;
    }

    private static byte[] Frame(int width, int height, byte value)
    {
        // a bottom-up 32 bpp DIB as the decoders hand it over: file header, BITMAPINFOHEADER, pixels
        byte[] dib = new byte[talrito.VABitmap.BITMAPHEADERSIZE + width * height * 4];
        BitConverter.GetBytes(width).CopyTo(dib, 18);
        BitConverter.GetBytes(height).CopyTo(dib, 22);
        BitConverter.GetBytes((short)32).CopyTo(dib, 28);
        for (int i = talrito.VABitmap.BITMAPHEADERSIZE; i < dib.Length; i++) dib[i] = value;
        return dib;
    }

    // passes one frame and waits until the engine has let go of it (after any callback)
    private static void Pass(QueuedEngine engine, short deviceid, long timestamp, params MetaItem[] items)
    {
        lock (engine.reads) engine.reads.Enqueue(items);
        var bitmap = new BufferState { bufferdata = Frame(40, 30, 200), bufferrefcount = 1 };
        bitmap.buffersize = bitmap.bufferdata.Length;
        engine.PassBitmap(deviceid, timestamp, null, bitmap);
        Assert.True(SpinWait.SpinUntil(() => Volatile.Read(ref bitmap.bufferrefcount) == 0, 5000));
    }

    private static LicenseItem Plate(string text, string system, int left, int top, int width, int height)
    {
        return MetaItem.FromLicenseData(1, text, text.Length, 0.9, system, left, top, left + width, top + height, 5);
    }

    private static string TempFolder()
    {
        string path = Path.Combine(Path.GetTempPath(), "drasario-" + Guid.NewGuid().ToString("N")) + "/";
        Directory.CreateDirectory(path);
        return path;
    }

    [Fact]
    public void EnginesWithoutEngineFilesAreNotInstalled()
    {
        string path = TempFolder();
        bool installed;
        Assert.False(new DeepLPREngine(null, path, path, 2).GetReadyState(out installed));
        Assert.False(installed);
        Assert.False(new DeepUICEngine(null, path, path, 2).GetReadyState(out installed));
        Assert.False(installed);
    }

    // a license.txt for 4 devices and the dongle's product key, its signature not made with the maker's key
    private static string UnsignedLicense(string addon)
    {
        string path = TempFolder();
        Directory.CreateDirectory(path + "license");
        byte[] key = new byte[144];
        System.Text.Encoding.ASCII.GetBytes(addon.ToLowerInvariant()).CopyTo(key, 0);
        key[3] = 4;
        System.Text.Encoding.ASCII.GetBytes("12345678").CopyTo(key, 8);
        File.WriteAllText(path + "license/license.txt", addon + Convert.ToBase64String(key));
        return path;
    }

    [Fact]
    public void LicenseFileWithoutValidSignatureAddsNoDevices()
    {
        var uic = new UICLicenseReader(UnsignedLicense("UIC"));
        uic.ReadLicense();
        Assert.Equal(1, uic.GetDeviceCount());
        var lpr = new LPRLicenseReader(UnsignedLicense("LPR"));
        lpr.ReadLicense();
        Assert.Equal(0, lpr.GetDeviceCount());
    }

    [Fact]
    public void PlateIsDeliveredOnceItsHitsReachTheThreshold()
    {
        using var engine = Engine();
        engine.SetAllDevice(7, 2, 100, 400, 0, 0, 150, null);
        engine.Attach();
        Pass(engine, 7, 1000, Plate("B123", "DE", 10, 10, 100, 20));
        Assert.Empty(delivered);
        Pass(engine, 7, 2000, Plate("B123", "DE", 10, 10, 100, 20));
        // the same text read in another system is another plate with its own count
        Pass(engine, 7, 3000, Plate("B123", "FR", 10, 10, 100, 20));
        var hit = Assert.Single(delivered);
        Assert.Equal(-1, hit.Item1);
        Assert.Equal(7, hit.Item2);
        var item = (LicenseItem)Assert.Single(hit.Item3);
        Assert.Equal("DE", item.textsystem);
        Assert.Equal(40, item.bitmapwidth);
        Assert.Equal(30, item.bitmapheight);
        Assert.NotNull(item.bitmapdata);
    }

    [Fact]
    public void DirectionFollowsPlateSizeOrMovement()
    {
        using var engine = Engine();
        engine.SetAllDevice(1, 2, 100, 400, 0, 0, 150, null);
        engine.Attach();
        // delta below 1000: the plate area must grow (NEAR, 1) or shrink (FAR, 2) by more than delta percent
        Pass(engine, 1, 1000, Plate("NEAR1", "", 10, 10, 100, 20), Plate("FAR2", "", 10, 10, 150, 30), Plate("SAME", "", 10, 10, 100, 20));
        Pass(engine, 1, 2000, Plate("NEAR1", "", 10, 10, 150, 30), Plate("FAR2", "", 10, 10, 100, 20), Plate("SAME", "", 10, 10, 110, 22));
        // delta from 1000 up: top and bottom edges must move by delta - 1000 pixels the same way (down is NEAR)
        engine.SetAllDevice(1, 2, 100, 400, 0, 0, 1010, null);
        var wagon = MetaItem.FromWagonData(MetaTypes.MetaUIC, "31 80 4721 123-4", 12, 0.9, 300, 50, 500, 80, 5, true);
        Pass(engine, 1, 3000, Plate("DOWN", "", 10, 10, 100, 20), wagon);
        wagon = MetaItem.FromWagonData(MetaTypes.MetaUIC, "31 80 4721 123-4", 12, 0.9, 200, 50, 400, 80, 5, true);
        Pass(engine, 1, 4000, Plate("DOWN", "", 10, 40, 100, 20), wagon);
        var directions = new Dictionary<string, int>();
        foreach (var hit in delivered)
            foreach (TextItem item in hit.Item3)
                directions[item.textstring] = item.textdirection;
        Assert.Equal(1, directions["NEAR1"]);
        Assert.Equal(2, directions["FAR2"]);
        Assert.Equal(0, directions["SAME"]);
        Assert.Equal(1, directions["DOWN"]);
        // wagons move sideways: to the left is 3
        Assert.Equal(3, directions["31 80 4721 123-4"]);
    }

    [Fact]
    public void DirectionAtAThresholdOfOneIsTakenFromTheSecondSighting()
    {
        using var engine = Engine();
        engine.SetAllDevice(1, 1, 100, 400, 0, 0, 150, null);
        engine.Attach();
        var wagon = MetaItem.FromWagonData(MetaTypes.MetaUIC, "31 80 4721 123-4", 12, 0.9, 300, 50, 500, 80, 5, true);
        Pass(engine, 1, 1000, Plate("NEAR1", "", 10, 10, 100, 20), wagon);
        Pass(engine, 1, 2000, Plate("NEAR1", "", 10, 10, 150, 30), wagon);
        var directions = new List<string>();
        foreach (var hit in delivered)
            foreach (TextItem item in hit.Item3)
                directions.Add(item.textstring + " " + item.textdirection);
        // a wagon that stands still keeps 0 at a delta below 1000
        Assert.Equal(new[] { "NEAR1 0", "31 80 4721 123-4 0", "NEAR1 1", "31 80 4721 123-4 0" }, directions);
    }

    [Fact]
    public void FramesAreRefusedBeyondTheLicensedDevicesUnknownDevicesOrWhenDetached()
    {
        using var engine = Engine();
        engine.SetAllDevice(1, 1, 100, 400, 0, 0, 150, null);
        engine.SetAllDevice(2, 1, 100, 400, 0, 0, 150, null);
        engine.Attach();
        Assert.Equal(1, engine.GetDeviceCount());
        Assert.Equal((int)LPRAttachState.Attached, engine.attachstate);
        Pass(engine, 1, 1000, Plate("A1", "", 10, 10, 100, 20));
        Assert.Single(engine.reads);
        engine.reads.Clear();
        // a threshold of 0 removes the device; one device is within the allowance
        engine.SetAllDevice(2, 0, 0, 0, 0, 0, 0, null);
        Pass(engine, 3, 2000, Plate("A3", "", 10, 10, 100, 20));
        Assert.Single(engine.reads);
        engine.reads.Clear();
        Pass(engine, 1, 3000, Plate("A1", "", 10, 10, 100, 20));
        engine.Detach();
        Pass(engine, 1, 4000, Plate("A1", "", 10, 10, 100, 20));
        Assert.Single(engine.reads);
        var hit = Assert.Single(delivered);
        Assert.Equal(1, hit.Item2);
    }

    [Fact]
    public void DeviceMaskBlanksTheMaskedGridCells()
    {
        using var engine = Engine();
        byte[] mask = new byte[150];
        for (int i = 0; i < mask.Length; i++) mask[i] = 0xff;
        mask[0] = 0x7f;
        engine.SetAllDevice(1, 1, 100, 400, 0, 0, 150, mask);
        engine.Attach();
        Pass(engine, 1, 1000);
        // the first bit is the top left cell of a 40 x 30 grid; in a bottom-up frame that is the last row
        int stride = engine.lastgrey.Length / 30;
        Assert.NotEqual(0, engine.lastgrey[0]);
        Assert.Equal(0, engine.lastgrey[29 * stride]);
        Assert.Equal(engine.lastgrey[0], engine.lastgrey[29 * stride + 1]);
    }
}
