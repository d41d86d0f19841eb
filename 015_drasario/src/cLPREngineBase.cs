/*
 * Holds the state and mask handling shared by plate-reader engines and declares the operations
 * each engine must provide. The base path and thread count come from the constructor, while the
 * timer and the metadata callback are supplied afterwards through their setters, before Attach and
 * PassBitmap start work. getboolmask expands a 150-byte device mask into 1200 booleans, most
 * significant bit first, and returns null when every byte is 255, which means nothing is masked.
 */
namespace drasario
{
  public abstract class cLPREngineBase
  {
    // Constants:
    //-----------
    protected const int MASKBYTESIZE = 150;
    /// <summary>
    /// Eight booleans per mask byte: 150 × 8 = 1200.
    /// </summary>
    protected const int MASKBOOLSIZE = 1200;

    // Variables:
    //-----------
    protected dalbemex.cTimer timer;
    protected string lprbasepath;
    protected int lprthreads;
    protected bool lprthreading;
    /// <summary>
    /// May stay null; engines must check it before calling and then skip sending results.
    /// </summary>
    protected belnotec.MetaDataCallback metadatacallback;

    public cLPREngineBase(string basepath, int threads)
    {
      this.lprbasepath = basepath;
      this.lprthreads = threads;
    }

    public void ProvideMetaData(belnotec.MetaDataCallback datacallback)
    {
      this.metadatacallback = datacallback;
    }

    public void SetTimerReference(dalbemex.cTimer timer)
    {
      this.timer = timer;
    }

    /// <summary>
    /// A non-null mask must hold at least 150 bytes, since every index up to 149 is read.
    /// </summary>
    protected bool[] getboolmask(byte[] mask)
    {
      // Note: PostProcessor must be using a Mask to get bool coding!
      if (mask == null) return (null);

      // Check if some masking is used:
      bool maskon = false;
      int index;
      // The scan stops at the first byte other than 255; if none is found, null is returned.
      for (index = 0; index < MASKBYTESIZE; index++)
      {
        if (mask[index] != 255) { maskon = true; break; }
      }
      if (!maskon) return (null);

      // Create bool buffer:
      bool[] boolmask = new bool[MASKBOOLSIZE];
      int boolindex = 0;
      // Bit 7 comes first, so a byte 0xF0 yields true, true, true, true, false, false, false,
      // false.
      for (int btindex = 0; btindex < MASKBYTESIZE; btindex++)
      {
        for (int bitindex = 7; bitindex >= 0; bitindex--)
        {
          boolmask[boolindex] = isbitset(mask[btindex], bitindex);
          boolindex++;
        }
      }

      return (boolmask);
    }

    /// <summary>
    /// Shifts the chosen bit to position 0 and tests it, for example value 0x40 with bit 6 gives 1.
    /// </summary>
    private bool isbitset(int value, int bit)
    {
      int res = (value >> bit) & 1;
      return (res == 1);
    }

    public abstract void SetParams(int quality, int unknownchars, int grammarfilter);

    public abstract void SetDevice(short deviceid, int threshold, byte[] mask);

    public abstract bool SaveConfigurationData(sLPRConfig config);

    public abstract sLPRConfig ReadConfigurationData();

    public abstract bool SaveUsedSystemsData(string systems);

    public abstract string ReadUsedSystemsData();

    public abstract string ReadAllSystemsData();

    public abstract int Attach();

    public abstract void Detach();

    public abstract int Reattach();

    public abstract void PassBitmap(short deviceid, belnotec.cSample sample, telnotro.BufferState bitmap);
  }
}
