/*
 * Works on raw byte arrays through pinned pointers: copying a range, shrinking 16-bit
 * high-byte-first values to single bytes, finding the first match of a byte pattern, and zeroing a
 * range. Pointer access has no bounds checks, so callers must keep every index and size inside the
 * arrays.
 */
namespace syranor
{
    public static class FastVB
    {
        public static unsafe void FastCopy(byte[] source, int sourceindex, byte[] destination, int destinationindex, int size)
        {
            fixed (byte* sourcePtr = source, destPtr = destination)
            {
                for (int i = 0; i < size; i++)
                {
                    destPtr[destinationindex + i] = sourcePtr[sourceindex + i];
                }
            }
        }

        public static unsafe void FastCopyScale(byte[] source, int sourceindex, byte[] destination, int destinationindex, int size)
        {
            fixed (byte* sourcePtr = source, destPtr = destination)
            {
                for (int i = 0; i < size; i++)
                {
                    // Each output byte reads two source bytes, high byte first, so the source
                    // range is 2*size bytes long.
                    int upper = sourcePtr[sourceindex + (i * 2)];
                    int lower = sourcePtr[sourceindex + (i * 2) + 1];
                    upper = (upper << 8) + lower;
                    // Maps 0..65535 onto 0..255, rounding down; e.g. 32768 gives 32768*255/65535 =
                    // 127.
                    upper = (upper * 255) / 65535;
                    destPtr[destinationindex + i] = (byte)upper;
                }
            }
        }

        public static unsafe int FastByteIndexOf(byte[] source, int startindex, byte[] search, int maxtosearch)
        {
            int result = -1;
            bool found = false;
            int sourcelen = source.Length - startindex;
            int searchlen = search.Length;

            // A positive maxtosearch limits the window to that many bytes after startindex; zero
            // or negative searches to the array's end.
            if (maxtosearch > 0 && maxtosearch < sourcelen) { sourcelen = maxtosearch; }
            // An empty pattern matches at startindex at once.
            if (searchlen == 0) { return startindex; }
            if (searchlen > sourcelen) { return -1; }

            fixed (byte* sourcePtr = source, searchPtr = search)
            {
                // The last start leaves room for the whole pattern, e.g. window 10 and pattern 3
                // try offsets 0 through 7.
                for (int i = startindex; i <= startindex + (sourcelen - searchlen); i++)
                {
                    for (int j = 0; j < searchlen; j++)
                    {
                        found = true;
                        if (sourcePtr[i + j] != searchPtr[j])
                        {
                            found = false;
                            break;
                        }
                    }
                    // The result is an absolute index into source, or -1 when nothing matched.
                    if (found) { result = i; break; }
                }
            }
            return result;
        }

        public static unsafe void FastZeroMemory(byte[] buffer, int startindex, int size)
        {
            fixed (byte* bufferPtr = buffer)
            {
                for (int i = 0; i < size; i++)
                {
                    bufferPtr[startindex + i] = 0;
                }
            }
        }
    }
}
