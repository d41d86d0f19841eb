using System;

namespace talrito
{
  public static class VABitmap
  {
    public const int BITMAPFILEHEADERSIZE = 14;
    public const int BITMAPINFOHEADERSIZE = 40;
    public const int BITMAPHEADERSIZE = 54;
    public const int DIBALIGN = 3;

    public static unsafe byte[] GrayScale(byte[] bitmapdata, ref int width, ref int height, ref int stride, bool[] mask)
    {
      int bitcount;
  
      if (!readbitmapheader(bitmapdata, out width, out height, out bitcount))
      {
        return null;
      }
      
      int actualheight = Math.Abs(height);
      int channels = bitcount >> 3;
      int pixeloffset = Math.Max(BitConverter.ToInt32(bitmapdata, 10), BITMAPHEADERSIZE);

      // pixel data described by the header must be present in the buffer
      if (width > 0 && actualheight > 0)
      {
        long rowsize = (long)width * channels + padcount(width, channels);
        long required = pixeloffset + rowsize * (actualheight - 1) + (long)(width - 1) * channels + 3;
        if (bitmapdata.Length < required)
        {
          return null;
        }
      }

      stride = width + padcount(width, 1);
      byte[] result = new byte[stride * actualheight];
      
      // actual bitmap data source pointer is given by the file header
      int bitmapoffset = pixeloffset;
      int resultoffset = 0;
      
      fixed (byte* bitmapdataptr = bitmapdata, resultdataptr = result)
      {
        // walks through all pixels and copies the data
        for (int i = 0; i < actualheight; i++)
        {
          for (int j = 0; j < width; j++)
          {
            resultdataptr[resultoffset] = (byte)(
              0.114 * bitmapdataptr[bitmapoffset] + 
              0.587 * bitmapdataptr[bitmapoffset + 1] + 
              0.2989 * bitmapdataptr[bitmapoffset + 2]); 
            bitmapoffset += channels;
            resultoffset++;
          }
          
          // jumps if there is some padding in the source data
          bitmapoffset += padcount(width, channels);

          // jumps if there is some padding in the output data
          resultoffset += padcount(width, 1);
        }
        
        // checks if detection mask is given
        if (mask != null)
        {
          applymask(resultdataptr, width, height, stride, mask);
        }
      }
    
      return result;
    }

    private static bool readbitmapheader(byte[] bitmapdata, out int width, out int height, out int bitcount)
    {
      width = 0;
      height = 0;
      bitcount = 0;
      
      if (bitmapdata.Length < BITMAPHEADERSIZE)
      {
        return false;
      }

      width = BitConverter.ToInt32(bitmapdata, 18);
      height = BitConverter.ToInt32(bitmapdata, 22);
      bitcount = BitConverter.ToInt16(bitmapdata, 28);
      
      if (width < 0 || height == int.MinValue)
      {
        return false;
      }

      // internal color representation is associated to a bit depth
      if (!(bitcount == 24 || bitcount == 32))
      {
        return false;
      }
      
      return true;
    }

    private static unsafe void applymask(byte* greybitmapptr, int width, int height, int stride, bool[] mask)
    {
      int index = 0;

      float granularityx = width / 40f;
      float granularityy = Math.Abs(height) / 30f;

      int x1, y1, x2, y2;

      // rasterizes the 40 x 30 binary list into image coordinates
      for (int i = 0; i < 30; i++)
      {
        for (int j = 0; j < 40; j++)
        {
          if (!mask[index])
          {
            // applies mask for a block of the level image by "erasing" it to black (0)
            // values are rounded to the closest integer
            x1 = (int)Math.Round(j * granularityx);
            x2 = (int)Math.Round((j + 1) * granularityx);
            if (x2 > width + 1)
            {
              x2 = width + 1;
            }
            
            if (height > 0) // image is bottom-up (coordinates are bottom-left)
            {
              y1 = (int)Math.Round((29 - i) * granularityy);
              y2 = (int)Math.Round((29 - i + 1) * granularityy);
              if (y2 > height + 1)
              {
                y2 = height + 1;
              }
            }
            else // image is top-down (coordinates are top-left)
            {
              y1 = (int)Math.Round(i * granularityy);
              y2 = (int)Math.Round((i + 1) * granularityy);
              if (y2 > -height + 1)
              {
                y2 = -height + 1;
              }
            }

            for (int y = y1; y < y2; y++)
            {
              int rowoffset = y * stride;
              for (int x = x1; x < x2; x++)
              {
                int offset = rowoffset + x;
                greybitmapptr[offset] = 0;
              }
            }
          }

          index++;
        }
      }
    }
    
    private static int padcount(int width, int channels)
    {
      return ((width * channels + DIBALIGN) & ~DIBALIGN) - (width * channels);
    }
  }
}
