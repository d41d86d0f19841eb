/*
 * Size limits and the byte sizes of the two BMP headers written ahead of decoded pixels.
 */
namespace telnotro
{
    public static class Constants
    {
        public const int MAXMEDIATYPELENGTH = 4096;
        public const int BITMAPFILEHEADERSIZE = 14;
        public const int BITMAPINFOHEADERSIZE = 40;
    }
}
