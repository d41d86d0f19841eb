/*
 * Detects motion in a stream of 32-bit bitmap frames. Each frame is turned into grayscale and
 * averaged into 8×8 blocks. Each block is compared against an adaptive per-block background that
 * drifts toward the input in 8.8 fixed point. Blocks whose shaped difference passes a cutoff
 * inside the 40×30 mask are counted into a 0–100 motion value and an alarm flag. When metadata is
 * enabled, active blocks are also recorded top-down in a state buffer, and ExtractBlobs
 * flood-fills them into normalized rectangles. Setup, frame processing, blob extraction and bitmap
 * rendering all take the same AutoResetEvent, so they never overlap; results refer to the most
 * recent ProcessFrame call.
 */
using System;
using System.IO;
using System.Drawing;
using System.Threading;
using System.Collections.Generic;

namespace talrito
{
  public class MotionDetector
  {
    /// <summary>
    /// Scale of normalized blob coordinates: Normalize maps block positions onto 0..100000 of the
    /// frame width and height.
    /// </summary>
    private const int MAXREL = 100000;
    /// <summary>
    /// Blobs whose bounding box is narrower or shorter than this many blocks are dropped by Verify.
    /// </summary>
    private const int MINBLOBSIZE = 2;
    /// <summary>
    /// Side length in pixels of the square region averaged into one block value.
    /// </summary>
    private const int BLOCKSIZE = 8;
    /// <summary>
    /// Used as a bit mask in padcount so rows are padded to multiples of 4 bytes, as in DIB rows.
    /// </summary>
    private const int DIBALIGN = 3;
    /// <summary>
    /// 150 bytes = 1200 bits = a 40 × 30 grid, one bit per cell, read most significant bit first by
    /// isblockpixelmasked.
    /// </summary>
    private const int MASKSIZE = 150;

    /// <summary>
    /// Created signaled and used as a non-reentrant lock: each WaitOne must be followed by exactly
    /// one Set, and a nested WaitOne on the same thread would block forever.
    /// </summary>
    private AutoResetEvent updatehandle = new AutoResetEvent(true);
    
    // [SETUP]
    private int motionsensitivity;
    /// <summary>
    /// Copied into resultthreshold after each frame; the alarm fires when the motion value reaches
    /// it.
    /// </summary>
    private int motionthreshold;
    /// <summary>
    /// Divides the elapsed time in ProcessFrame (adaptation × 400), so it must be nonzero.
    /// </summary>
    private int motionadaptation;
    private bool motiongeneratemetadata;
    /// <summary>
    /// A set bit includes the matching cell in detection; a cleared bit excludes it.
    /// </summary>
    private byte[] motionmask;
    
    // [CALCULATED AFTER SETUP]
    private int motionpixelsensitivity;
    /// <summary>
    /// Per-frame background step in 1/256 intensity units, derived from the time since the previous
    /// frame.
    /// </summary>
    private long motionpixeladaptation;
    
    
    // [VIDEO DATA]
    private int actualvideowidth;
    private int actualvideoheight;
    
    // [BLOCK DATA]
    private int actualblockwidth;
    private int actualblockheight;
    /// <summary>
    /// Pixel width of the last block column when the width is not a multiple of 8; zero means that
    /// column is full.
    /// </summary>
    private int actualblockxmodulus;
    private int actualblockymodulus;
    
    /// <summary>
    /// 1 for a bottom-up bitmap (positive header height), -1 for top-down; a change forces
    /// resetdetector.
    /// </summary>
    private int actualorientation;
    
    private int videobuffersize;
    /// <summary>
    /// One byte per pixel, rows padded to 4 bytes.
    /// </summary>
    private byte[] videograyscalebuffer;
    
    /// <summary>
    /// Padded block count, shared by the gray, background and fraction buffers.
    /// </summary>
    private int blockbuffersize;
    /// <summary>
    /// Unpadded block count, the size of the state buffer.
    /// </summary>
    private int blockdatasize;
    private byte[] blockgrayscalebuffer;
    /// <summary>
    /// The integer part of each block's background; blockfractionbuffer holds the low byte, so
    /// together they form an 8.8 fixed-point value.
    /// </summary>
    private byte[] blockbackgroundbuffer;
    private byte[] blockfractionbuffer;
    
    /// <summary>
    /// One unpadded, top-down byte per block: 255 active, 0 inactive, 254 visited by blob
    /// extraction.
    /// </summary>
    private byte[] blockstatebuffer;
    
    /// <summary>
    /// Zero is read as "no previous frame", which makes the first adaptation step zero.
    /// </summary>
    private long lasttimestamp;
    
    // [RESULT DATA]
    private byte[] resultmotionbuffer;
    /// <summary>
    /// Number of blocks that passed the cutoff inside enabled mask cells in the last frame.
    /// </summary>
    private int resultcounter;
    private int resultthreshold;
    private int resultvalue;
    private bool resultsalarm;
    /// <summary>
    /// ExtractBlobs returns null while this is false.
    /// </summary>
    private bool resultmotionvalid;
    
    
    /// <summary>
    /// Sets default tuning values. The per-block activity cutoff of 36 is set only here;
    /// SetupMotion leaves it unchanged. The all-ones mask enables every cell.
    /// </summary>
    public MotionDetector()
    {
      this.motionsensitivity = 60;
      this.motionthreshold = 20;
      this.motionadaptation = 30;
      this.motionpixelsensitivity = 36;
      this.motionmask = new byte[MASKSIZE];

      for (int i = 0; i < MASKSIZE; i++)
      {
        this.motionmask[i] = 255;
      }
    }
    
    /// <summary>
    /// Each value takes effect from the next ProcessFrame. Adaptation must be nonzero because it
    /// ends up as a divisor.
    /// </summary>
    public void SetupMotion(int sensitivity, int threshold, int adaptation, bool generatemetadata)
    {
      this.updatehandle.WaitOne();

      this.motionsensitivity = sensitivity;
      this.motionthreshold = threshold;
      this.motionadaptation = adaptation;
      this.motiongeneratemetadata = generatemetadata;
      
      this.updatehandle.Set();
    }
    
    /// <summary>
    /// Copies exactly the first 150 bytes, so the array must hold at least that many. The bits use
    /// the layout read by isblockpixelmasked.
    /// </summary>
    public void SetupMask(byte[] mask)
    {
      this.updatehandle.WaitOne();

      for (int i = 0; i < MASKSIZE; i++)
      {
        this.motionmask[i] = mask[i];
      }
      
      this.updatehandle.Set();
    }
    
    /// <summary>
    /// Zeroing the stored size makes the next frame of nonzero size fail the geometry check. That
    /// frame then reallocates all buffers and reseeds the background.
    /// </summary>
    public void Reset()
    {
      this.updatehandle.WaitOne();

      this.actualvideowidth = 0;
      this.actualvideoheight = 0;
      
      this.updatehandle.Set();
    }
    
    /// <summary>
    /// Reads a BMP header in place: width at byte 18, signed height at 22, pixel-data offset at 10
    /// with a floor of 54. The pixels are treated as 32-bit whatever the bit-count field says.
    /// </summary>
    public void ProcessFrame(byte[] bitmapdata, long relativetimestamp)
    {
      // calculates frame parameters
      int videowidth = BitConverter.ToInt32(bitmapdata, 18);
      int videoheight = BitConverter.ToInt32(bitmapdata, 22);
      int orientation = 1;
      if (videoheight < 0)
      {
        videoheight = -videoheight;
        orientation = -1;
      }
      
      // executes frame analysis
      this.ProcessFrame(bitmapdata, Math.Max(BitConverter.ToInt32(bitmapdata, 10), VABitmap.BITMAPHEADERSIZE), videowidth, videoheight, orientation, relativetimestamp);
    }

    /// <summary>
    /// Core entry point. Validates bounds, rebuilds state on a geometry change, then runs
    /// grayscale, block averaging, adaptation timing and the core filters in that order, all under
    /// updatehandle.
    /// </summary>
    public void ProcessFrame(byte[] bitmapdata, int offset, int width, int height, int orientation, long relativetimestamp)
    {
      // Records whether buffers were just reallocated, so the background can be seeded from this
      // frame.
      bool parameterreset = false;

      if (bitmapdata == null)
      {
        throw new ArgumentNullException("bitmapdata");
      }

      // frame data must hold width * height 32-bit pixels starting at offset
      if (offset < 0 || width < 0 || height < 0 || (long)offset + (long)width * height * sizeof(int) > bitmapdata.Length)
      {
        throw new ArgumentOutOfRangeException("bitmapdata");
      }
      
      // The try/finally ensures the handle is signaled again even when a filter throws.
      this.updatehandle.WaitOne();
      try
      {
        // checks if detector background object needs initialization or reset
        if (width != this.actualvideowidth || height != this.actualvideoheight || orientation != this.actualorientation)
        {
          resetdetector(width, height);
          parameterreset = true;
        }

        this.actualorientation = orientation;
      
        // initializes grayscale image with video frame size dimensions
        applygrayscalefilter(bitmapdata, videograyscalebuffer, offset, width, height);
      
        // initializes first block-based image object
        applypixellatefilter(videograyscalebuffer, blockgrayscalebuffer, width, height, this.actualblockwidth, this.actualblockheight);
      
        // copies background model
        if (parameterreset)
        {  
          // Seeding the background with the first frame's blocks makes that frame produce zero
          // differences. The fraction buffer starts at zero from allocation.
          Buffer.BlockCopy(blockgrayscalebuffer, 0, blockbackgroundbuffer, 0, blockbuffersize);
        }

        // checks pixel adaptation
        if (this.lasttimestamp == 0)
        {
          // With no previous frame, the elapsed time below becomes zero and is then raised to 1.
          this.lasttimestamp = relativetimestamp;
        }
      
        // Elapsed timestamp units divided by adaptation × 400. Example: 120000 units at adaptation
        // 30 gives 120000 / 12000 = 10, a step of 10/256 per frame.
        this.motionpixeladaptation = relativetimestamp - this.lasttimestamp;
        this.motionpixeladaptation /= this.motionadaptation * 4 * 100;

        this.lasttimestamp = relativetimestamp;
      
        // Caps the step at 60000; a zero step is raised to 1 so the background always keeps
        // moving.
        if (this.motionpixeladaptation > 600 * 100)
        {
          this.motionpixeladaptation = 600 * 100;
        }
        else if (this.motionpixeladaptation == 0)
        {
          this.motionpixeladaptation = 1;
        }
      
        // apply all detection filters
        applycorefilters(blockbackgroundbuffer, blockgrayscalebuffer, this.actualblockwidth, this.actualblockheight, (int)motionpixeladaptation, orientation);
      
        // Refreshed every frame, so switching metadata off also disables ExtractBlobs on the next
        // frame.
        this.resultmotionvalid = this.motiongeneratemetadata;
      }
      finally
      {
        this.updatehandle.Set();
      }
    }
    
    /// <summary>
    /// Returns null when metadata is off. Extraction rewrites visited blocks to 254, so a second
    /// call before the next frame returns an empty list. A positive limit keeps only the largest
    /// rectangles.
    /// </summary>
    public List<Rectangle> ExtractBlobs(int limit = 0)
    {
      if (!this.resultmotionvalid)
      {
        return null;
      }
      
      // NOTE: blob filter holds the update handle because frame processing writes the same state buffer

      List<Rectangle> rectlist;
      this.updatehandle.WaitOne();
      try
      {
        rectlist = extractmotionblobs(this.blockstatebuffer, this.actualblockwidth, this.actualblockheight);
      }
      finally
      {
        this.updatehandle.Set();
      }
      
      // checks if there are more blobs than defined by the limit and, if so, reduces list to target
      if (limit > 0 && rectlist.Count > limit)
      {
        // Sorts by descending area; the long products avoid overflow, since normalized sides can
        // reach 100000 each.
        rectlist.Sort((x, y) => -(((long)x.Width * (long)x.Height).CompareTo(((long)y.Width * (long)y.Height))));
        rectlist.RemoveRange(limit, rectlist.Count - limit);
      }
      
      return rectlist;    
    }
    
    /// <summary>
    /// Renders the last block response buffer as a 24-bit BMP in memory, one pixel per block,
    /// coloured by convertvalue. It uses the frame's row order, so it needs at least one processed
    /// frame.
    /// </summary>
    public unsafe Bitmap GetMotionBitmap(int colors)
    {
      this.updatehandle.WaitOne();
      try
      {
        int offset = VABitmap.BITMAPHEADERSIZE;
        // Each row is 3 bytes per block plus padding. Example: 13 blocks → 39 + 1 = 40 bytes per
        // row, times the block height, plus the 54-byte header.
        int bitmapfilesize = offset + (this.actualblockwidth * 3 + padcount(this.actualblockwidth, 3)) * this.actualblockheight;
        byte[] bitmapdatabuffer = new byte[bitmapfilesize];

        // builds file and image headers (information)
        bitmapdatabuffer[0] = (byte)'B';
        bitmapdatabuffer[1] = (byte)'M';
      
        // 02-05: file size as 32-bit DWord
        Buffer.BlockCopy(BitConverter.GetBytes(bitmapfilesize), 0, bitmapdatabuffer, 2, sizeof(Int32));
      
        // 10-14: offset as Int32
        Buffer.BlockCopy(BitConverter.GetBytes(offset), 0, bitmapdatabuffer, 10, sizeof(Int32));

        // 14-54 image header
        Buffer.BlockCopy(BitConverter.GetBytes(VABitmap.BITMAPINFOHEADERSIZE), 0, bitmapdatabuffer, VABitmap.BITMAPFILEHEADERSIZE, sizeof(Int32));
        Buffer.BlockCopy(BitConverter.GetBytes(this.actualblockwidth), 0, bitmapdatabuffer, 18, sizeof(Int32));
        // A signed height keeps the source orientation, so rows are copied in stored order with no
        // flip.
        Buffer.BlockCopy(BitConverter.GetBytes(this.actualorientation * this.actualblockheight), 0, bitmapdatabuffer, 22, sizeof(Int32));
        // One colour plane and 24 bits per pixel. The remaining header bytes stay zero, which
        // means uncompressed.
        Buffer.BlockCopy(BitConverter.GetBytes((short)1), 0, bitmapdatabuffer, 26, sizeof(Int16));
        Buffer.BlockCopy(BitConverter.GetBytes((short)24), 0, bitmapdatabuffer, 28, sizeof(Int16));
      
        int k = 0;
        int i = offset;
      
        byte r;
        byte g;
        byte b;
        byte v;
      
        // k walks the padded block response buffer; i walks the padded output pixel rows.
        fixed (byte* residualbufferptr = this.resultmotionbuffer, outputbufferptr = bitmapdatabuffer)
        {
          for (int y = 0; y < this.actualblockheight; y++) // rows
          {
            for (int x = 0; x < this.actualblockwidth; x++) // columns
            {
              v = residualbufferptr[k];
              r = 0;
              g = 0;
              b = 0;
            
              convertvalue(v, colors, ref r, ref g, ref b);
              // BMP pixels are stored blue, green, red.
              outputbufferptr[i] = b;
              (outputbufferptr + i)[1] = g;
              (outputbufferptr + i)[2] = r;
            
              k++;
              i += 3;
            }
          
            // padding
            k += padcount(this.actualblockwidth, 1);
            i += padcount(this.actualblockwidth, 3);
          }
        }

        // creates a new bitmap based on a memory stream
        Bitmap bitmap = new Bitmap(new MemoryStream(bitmapdatabuffer));

        // The MemoryStream is not disposed; a GDI+ Bitmap built from a stream relies on the stream
        // staying open.
        return bitmap;
      }
      finally
      {
        this.updatehandle.Set();
      }
    }
    
    /// <summary>
    /// Reads the last frame's results without taking updatehandle.
    /// </summary>
    public bool GetMotionResults(ref int threshold, ref int value)
    {
      threshold = this.resultthreshold;
      value = this.resultvalue;
      return this.resultsalarm;
    }
    
    // 0 -> grayscale
    // 1 -> green
    // 2 -> generic
    // 3 -> hue
    private void convertvalue(byte pixel, int colors, ref byte r, ref byte g, ref byte b)
    {
      // Any other colors value leaves r, g and b as the caller set them (zero, so black). For 2,
      // pixel 0 gives grey 170, 85 gives white, 170 gives (255,170,0) and 255 gives (255,0,0).
      switch (colors)
      {
        case 0:
          r = pixel;
          g = pixel;
          b = pixel;
          break;
        
        case 1:
          r = 0;
          g = pixel;
          b = 0;
          break;
          
        case 2:
          int gradred = pixel;
          if (gradred > 85)
          {
            gradred = 85;
          }

          int gradgreen = 0;
          if (pixel > 85) 
          {
            gradgreen = pixel - 85;
            if (gradgreen > 85)
            {
              gradgreen = 85;
            }
          }

          int gradblue = 0;
          if (pixel >= 170)
          {
            gradblue = pixel - 170;
          }
          
          r = (byte)(170 + gradred);
          g = (byte)(170 + gradred - gradgreen - gradblue*2);
          b = (byte)(170 + gradred - gradgreen*3);
          
          break;

        // Hue ramp in four 64-wide bands: blue → cyan → green → yellow → red; pixel 255 gives
        // (255,3,0).
        case 3:
          
          if (pixel < 64)
          {
            // 0 => 64
            r = 0;
            g = (byte)(pixel * 4);
            b = 255;
          }
          else if (pixel < 128)
          {
            // 64 => 128
            r = 0;
            g = 255;
            b = (byte)(255 - (pixel - 64) * 4);
          }
          else if (pixel < 192)
          {
            // 128 => 192
            r = (byte)((pixel - 128) * 4);
            g = 255;
            b = 0;
          }
          else
          {
            // 192 => 256
            r = 255;
            g = (byte)(255 - (pixel - 192) * 4);
            b = 0;
          }
          
          break;
          
        default:
          break;
      }
    }
    
    /// <summary>
    /// Reads the B, G and R bytes of each 4-byte pixel, weights them 0.114/0.587/0.2989 and
    /// truncates. Input rows need no padding because width × 4 is already a multiple of 4; output
    /// rows are padded to 4 bytes.
    /// </summary>
    private unsafe void applygrayscalefilter(byte[] source, byte[] destination, int offset, int width, int height)
    {
      fixed (byte* sourceptr = source, destinationptr = destination)
      {
        byte* inputptr = sourceptr + offset;
        byte* outputptr = destinationptr;
        
        for (int y = 0; y < height; y++)
        {
          for (int x = 0; x < width; x++)
          {
            *outputptr = (byte)(0.114f * (*inputptr) + 0.587f * *(inputptr + 1) + 0.2989f * *(inputptr + 2));
            inputptr += sizeof(int);
            outputptr ++;
          }
          
          // checks padding in input buffer
          inputptr += padcount(width, sizeof(int));
          
          // checks padding in output buffer
          outputptr += padcount(width, sizeof(byte));
        }
      }
    }
    
    /// <summary>
    /// Averages each 8×8 region into one byte with integer division. The last column and row use
    /// the modulus sizes. Example: width 100 gives 12 full blocks plus one 4-pixel-wide block.
    /// </summary>
    private unsafe void applypixellatefilter(byte[] source, byte[] destination, int videowidth, int videoheight, int blockwidth, int blockheight)
    {
      int index = 0;
      fixed (byte* inputptr = source, outputptr = destination)
      {
        // for each block of the target image
        for (int y = 0; y < blockheight; y++)
        {
          for (int x = 0; x < blockwidth; x++)
          {
            int blockrealwidth = BLOCKSIZE;
            int blockrealheight = BLOCKSIZE;
            
            if (x == blockwidth - 1)
            {
              blockrealwidth = this.actualblockxmodulus == 0 ? BLOCKSIZE : this.actualblockxmodulus;
            }

            if (y == blockheight - 1)
            {
              blockrealheight = this.actualblockymodulus == 0 ? BLOCKSIZE : this.actualblockymodulus;
            }
            
            // calculates average from the block region source image
            int startofblockx = x * BLOCKSIZE;
            int startofblocky = y * BLOCKSIZE;
            
            int subtotal = 0;
            
            for (int i = 0; i < blockrealheight; i++)
            {
              // calculates offset of the row that is being averaged
              int offset = (startofblocky + i) * (videowidth + padcount(videowidth, 1)) + startofblockx;
               
              for (int j = 0; j < blockrealwidth; j++)
              {
                subtotal += inputptr[offset];
                offset++;
              }
            }

            subtotal = subtotal / (blockrealwidth * blockrealheight);
            
            // writes value to destination 
            outputptr[index++] = (byte)subtotal;
          }
          
          // adds padding as needed
          index += padcount(blockwidth, 1);
        }
      }
    }
    
    /// <summary>
    /// For each block: computes the distance to the background, shapes it with
    /// getupdateddifference, applies the mask and counts active blocks, then moves the background
    /// toward the input by at most the adaptation step. The gray input buffer is overwritten with
    /// the response values.
    /// </summary>
    private unsafe void applycorefilters(byte[] source, byte[] destination, int width, int height, int adaptation, int orientation)
    {
      byte background;
      byte intensity;
      byte fraction;

      int l; // source and destination index
      int k; // state buffer index
      int m; // counter

      int y; // background value with fractional part
      int s; // distance between input and background
      int d; // adaptation step
      
      l = 0;
      k = 0;
      m = 0;

      fixed (
        byte* sourceptr = source, // background model
        destinationptr = destination, // gray input, replaced by motion output
        fractionptr = this.blockfractionbuffer,
        maskptr = this.motionmask) // binary detection mask (one bit per mask cell)
      {
        // x is the row index and i the column index. For bottom-up frames k restarts each row at
        // the flipped row, so the state buffer is always top-down.
        for (int x = 0; x < height; x++)
        {
          if (orientation == 1)
          {
            k = (height - 1 - x) * width;
          }
          
          for (int i = 0; i < width; i++) 
          {
            background = sourceptr[l];
            intensity = destinationptr[l];
            fraction = fractionptr[l];

            byte distance = (byte)Math.Abs(intensity - background);
            
            int value;

            // True when the mask bit is set, meaning the cell takes part in detection.
            bool blockpixelismasked = this.isblockpixelmasked(x, i, maskptr, orientation);
            
            // applies in-block mask
            if (!this.motiongeneratemetadata) // will generate motion bitmap
            {
              // Without metadata, disabled cells are forced to 0 in the response. With metadata,
              // every cell responds, but only enabled cells are counted.
              if (blockpixelismasked)
              {
                value = this.getupdateddifference(distance, this.motionsensitivity);
              }
              else // not masked => 0
              {
                value = 0;
              }
            }
            else // no need for masking, just distance map
            {
              value = this.getupdateddifference(distance, this.motionsensitivity);
            }
            
            // getupdateddifference can return up to 355 (for a clamped input of 255), so the value
            // is cut to a byte.
            if (value > 255) 
            {
              value = 255;
            }
            
            destinationptr[l] = (byte)value;
          
            // checks if the pixel intensity is above minimum sensitivity 
            if (value >= this.motionpixelsensitivity)
            {
              // in order to use data to generate blobs we must execute pipeline changes below
              // this changes do not affect result detection and can be discarted if no motion blob is required
              
              if (this.motiongeneratemetadata)
              {
                // sets pixel as active
                blockstatebuffer[k] = 255;
              }
              
              // Only enabled cells feed the motion counter, so a masked-out area never raises the
              // alarm.
              if (blockpixelismasked) // in order to respect the mask, we update the full result state only in non-masked areas
              {
                // increments motion counter
                m++;
              }
            }
            else if (this.motiongeneratemetadata)
            {
              blockstatebuffer[k] = 0;
            }
          
            
            // 8.8 fixed point. Example: background 100, fraction 128 → 25728; intensity 110 → s =
            // 2432; adaptation 10 → y = 25738 → background 100, fraction 138.
            y = 256 * background + fraction;
            
            // subtracts the adapted background value from the input pixel value
            s = 256 * intensity - y;
            
            if (s >= 0)
            {
              // limits the step to the adaptation speed
              d = adaptation;
              // Limiting the step to the remaining gap keeps the background from overshooting the
              // input.
              if (d > s)
              {
                d = s;
              }
            }
            else
            {
              // repeats the operation with negative values
              d = -adaptation;
              
              if (d < s)
              {
                d = s;
              }
            }
            
            // adds step to the adapted pixel
            y += d;
            
            // splits data into the byte structure
            background = (byte)(y / 256);
            // Holds the low 8 bits of y; the next stored pair rebuilds it exactly on the next
            // frame.
            fraction = (byte)(y - background * 256);
            
            // saves background to source buffer, modifying the background model directly
            sourceptr[l] = background;
            
            // saves fractional adaptation
            fractionptr[l] = fraction;
            
            // advances cursors
            l++;
            k++;
          }
          
          // padding is needed for source and destination images
          l += padcount(width, 1);
        }
      }
      
      // Holds a reference to the block gray buffer, not a copy, so the next frame overwrites it.
      this.resultmotionbuffer = destination;
      this.resultcounter = m;

      this.resultthreshold = this.motionthreshold;

      // calculates inflated motion size value
      this.resultvalue = this.getupdatedmotionsize(this.resultcounter, this.actualblockwidth, this.actualblockheight);
      
      if (this.resultvalue > 100)
      {
        this.resultvalue = 100;
      }

      this.resultsalarm = this.resultvalue >= this.resultthreshold;
    }

    /// <summary>
    /// Example 100 × 75: modulus values 4 and 3, blocks 13 × 10. The video buffer is 100 × 75,
    /// block buffers are (13 + 3) × 10 = 160 bytes, and the state buffer is 130 bytes.
    /// </summary>
    private void resetdetector(int width, int height)
    {
      this.actualvideowidth = width;
      this.actualvideoheight = height;
      
      this.actualblockxmodulus = width % BLOCKSIZE;
      this.actualblockymodulus = height % BLOCKSIZE;
      
      this.actualblockwidth = width / BLOCKSIZE + (this.actualblockxmodulus == 0 ? 0 : 1);
      this.actualblockheight = height / BLOCKSIZE + (this.actualblockymodulus == 0 ? 0 : 1);
     
      this.videobuffersize = (this.actualvideowidth + padcount(this.actualvideowidth, 1)) * this.actualvideoheight;
      this.videograyscalebuffer = new byte[this.videobuffersize];

      this.blockbuffersize = (this.actualblockwidth + padcount(this.actualblockwidth, 1)) * this.actualblockheight;
      this.blockgrayscalebuffer = new byte[this.blockbuffersize];
      this.blockbackgroundbuffer = new byte[this.blockbuffersize];
      this.blockfractionbuffer = new byte[this.blockbuffersize];
      
      this.blockdatasize = this.actualblockwidth * this.actualblockheight;
      this.blockstatebuffer = new byte[this.blockdatasize];
    }
    
    /// <summary>
    /// Bytes needed to round a row up to a multiple of 4. Examples: width 13, 1 channel → 3; width
    /// 10, 3 channels → 30 rounds to 32 → 2.
    /// </summary>
    private int padcount(int width, int channels)
    {
      return ((width * channels + DIBALIGN) & ~DIBALIGN) - (width * channels);
    }
    
    /// <summary>
    /// Maps a block to a 40 × 30 mask cell; bottom-up rows are flipped so mask row 0 is the top of
    /// the image. Example: cell row 1, column 5 → bit 45 → byte 5, shift 2.
    /// </summary>
    private unsafe bool isblockpixelmasked(int row, int column, byte* motionmaskptr, int orientation)
    {
      int masky = row * 30 / this.actualblockheight;
      int maskx = column * 40 / this.actualblockwidth;

      // flip bits if image is bottom-up
      if (orientation == 1)
      {
        masky = 29 - masky;
      }
      
      // calculates bit index
      int bitpos = masky * 40 + maskx;
      
      // calculates byte offset
      int byteoffset = bitpos / 8;
      
      // calculates bit offset
      int btoffset = 7 - (bitpos - byteoffset * 8);
        
      // checks if bit is active (sensible to motion)
      bool masked = ((motionmaskptr[byteoffset] >> btoffset) & 1) == 1;
      
      return masked;
    }
    
    // calculates motion threshold best fit
    private int getupdatedmotionsize(int counter, int width, int height)
    {
      // calculates percentage of moving contents
      double result = (counter * 100) / (double)(width * height);

      result = 10000 - (Math.Pow(result - 100, 2));
    
      result = Math.Sqrt(result);

      return (int) Math.Round(result);
    }
    
    // returns distance in a sensitivity-based exponential curve
    private int getupdateddifference(int difference, int sensitivity)
    {
      // calculates exponent
      double exp = (0.5 + (double)sensitivity / 1e2d);
      
      // calculates active distance 
      double y = ((double)difference * sensitivity * 2) / 1e2d;
      if (y > 255)
      {
        y = 255;
      }
      
      // calculates target value after exponential pass
      y = (Math.Pow(Math.Pow(90525, exp) - Math.Pow(355 * (255 - y), exp), 1 / exp)) / 255;

      return (int)Math.Round(y);
    }
    
    /// <summary>
    /// Finds 4-connected groups of 255 blocks with a breadth-first fill and marks each block 254
    /// once reached. The shared queue is empty again after each group, and each group's bounding
    /// box becomes one rectangle.
    /// </summary>
    private unsafe List<Rectangle> extractmotionblobs(byte[] statebuffer, int width, int height)
    {
      // buffer to hold all computed blobs from motion processing
      List<Blob> bloblist = new List<Blob>();
      
      // hook buffer
      Queue<Point> hookqueue = new Queue<Point>();
      
      fixed (byte* statebufferptr = statebuffer)
      {
        for (int y = 0; y < height; y++)
        {
          for (int x = 0; x < width; x++)
          {
            int pointoffset = y * width + x;
            
            byte value = statebufferptr[pointoffset];
            
            if (value == 0 || value == 254)
            {
              continue;
            }
            
            Blob blob = Blob.FromPoint(x, y);
            
            // marks this point as visited
            statebufferptr[pointoffset] = 254;
            
            // burns the pixel
            burnpixel(statebufferptr, ref blob, x, y, hookqueue);
            
            // process hook queue
            while (true)
            {
              if (hookqueue.Count == 0)
              {
                break;
              }
                
              var hook = hookqueue.Dequeue();
              
              burnpixel(statebufferptr, ref blob, hook.X, hook.Y, hookqueue);
            }

            bloblist.Add(blob);
          }
        }
      }
      
      List<Rectangle> rectlist = new List<Rectangle>();
      // Drops boxes under 2 × 2 blocks and scales the rest to the 0..100000 range.
      bloblist.ForEach(item => { if (item.Verify()) { rectlist.Add(item.Normalize(this.actualblockwidth, this.actualblockheight)); } } );


      return rectlist;
    }
    
    /// <summary>
    /// Grows the blob's inclusive bounds to include (x, y), then queues active 4-neighbours. They
    /// are marked 254 when queued, so each block is queued at most once.
    /// </summary>
    unsafe private void burnpixel(byte* statebufferptr, ref Blob blob, int x, int y, Queue<Point> list)
    {
      int pixeloffset = y * this.actualblockwidth + x;
      
      // update blob limits
      if (x < blob.left)
      {
        blob.left = x;
      }
      else if (x > blob.right)
      {
        blob.right = x;
      }

      if (y < blob.top)
      {
        blob.top = y;
      }
      else if (y > blob.bottom)
      {
        blob.bottom = y;
      }

      // fill side pixels and add to hook queue    

      if (x < actualblockwidth - 1 && statebufferptr[pixeloffset + 1] == 255)
      {
        statebufferptr[pixeloffset + 1] = 254;
        list.Enqueue(new Point(x + 1, y));
      }

      if (x > 0 && statebufferptr[pixeloffset - 1] == 255)
      {
        statebufferptr[pixeloffset - 1] = 254;
        list.Enqueue(new Point(x - 1, y));
      }

      if (y < actualblockheight - 1 && statebufferptr[pixeloffset + this.actualblockwidth] == 255)
      {
        statebufferptr[pixeloffset + this.actualblockwidth] = 254;
        list.Enqueue(new Point(x, y + 1));
      }

      if (y > 0 && statebufferptr[pixeloffset - this.actualblockwidth] == 255)
      {
        statebufferptr[pixeloffset - this.actualblockwidth] = 254;
        list.Enqueue(new Point(x, y - 1));
      }
    }

    /// <summary>
    /// Inclusive block-coordinate bounds; passed by ref so burnpixel updates the caller's copy.
    /// </summary>
    private struct Blob
    {
      public int left;
      public int top;
      public int right;
      public int bottom;
      
      public static Blob FromPoint(int x, int y)
      {
        Blob blob = new Blob();
        blob.left = x;
        blob.right = x;
        blob.top = y;
        blob.bottom = y;

        return blob;
      }
      
      public bool Verify()
      {
        int width = this.right - this.left + 1;
        int height = this.bottom - this.top + 1;
        
        if (width < MINBLOBSIZE || height < MINBLOBSIZE)
        {
          return false;
        }
        
        return true;
      }

      /// <summary>
      /// Integer-scaled fractions of the block grid. Example: left 3, right 6, basewidth 13 → X =
      /// 23076, Width = 400000 / 13 = 30769.
      /// </summary>
      public Rectangle Normalize(int basewidth, int baseheight)
      {
        Rectangle rect = new Rectangle();
        rect.X = (int)((long)MAXREL * this.left / basewidth);
        rect.Y = (int)((long)MAXREL * this.top / baseheight);
        rect.Width = (int)((long)MAXREL * (this.right - this.left + 1) / basewidth);
        rect.Height = (int)((long)MAXREL * (this.bottom - this.top + 1) / baseheight);

        return rect;
      }
    }
  }
}
