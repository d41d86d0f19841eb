/*
 * Unsafe byte-array helpers for copying, downscaling 16-bit samples to 8 bits, searching for a
 * byte pattern, zeroing, and rotating the bits of each byte. Each method pins its arrays with
 * fixed and works one byte or sample at a time. The methods share no state and can be called in
 * any order. Pointer indexing is not range-checked, so callers must keep every index and size
 * inside the arrays.
 */
using System;
using System.Runtime.CompilerServices;

namespace syranor
{
    public static class cVB
    {

        public unsafe static void FastCopy(byte[] source, int sourceindex, byte[] destination, int destinationindex, int size)
        {
            fixed (byte* src_p = source, dest_p = destination)
            {
                for (int i = 0; i < size; i++)
                {
                    dest_p[destinationindex + i] = src_p[sourceindex + i];
                }
            }
        }

        /// <summary>
        /// Reads size 16-bit values starting at sourceindex, so source needs 2 * size bytes from
        /// there, and writes size bytes.
        /// </summary>
        public unsafe static void FastCopyScale(byte[] source, int sourceindex, byte[] destination, int destinationindex, int size)
        {

            int value, z;
            fixed (byte* src_p = source, dest_p = destination)
            {
                for (int i = 0; i < size; i++)
                {
                    //take the first byte of the next 16-bit value
                    value = *((byte*)((Int16*)(src_p + sourceindex) + i));
                    //take the second byte
                    z = *((byte*)((Int16*)(src_p + sourceindex) + i) + 1);
                    // The first byte becomes the high byte, so samples are read big-endian
                    // whatever the platform's byte order.
                    value <<= 8;
                    value |= z;
                    //scaling
                    value = value * 255 / 65535;
                    // Integer division truncates: 0xFFFF gives 255, and 0x8000 gives 32768 * 255 /
                    // 65535 = 127.
                    dest_p[destinationindex + i] = (byte)value;
                }
            }
        }

        /// <summary>
        /// Returns the absolute index of the first match at or after startindex, or -1.
        /// </summary>
        public unsafe static int FastByteIndexOf(byte[] source, int startindex, byte[] search, int maxtosearch)
        {
            int result = -1;
            bool areequal = false;
            int maxposition = source.Length - startindex;
            int searchlen = search.Length;
            // A maxtosearch of zero or less, or one past the end of source, means search to the
            // end.
            if (maxtosearch > 0 && maxtosearch < maxposition)
                maxposition = maxtosearch;


            if (searchlen == 0)
                return startindex;
            else if (searchlen > maxposition)
                return -1;
            else
                fixed (byte* toSearch = source, mask = search)
                {
                    // The last start position still leaves room for the whole pattern: with length
                    // 10, startindex 2 and a 3-byte pattern, ptr runs from 2 to 7.
                    for (Int32 ptr = startindex; ptr <= startindex + maxposition - searchlen; ptr++)
                    {
                        for (int i = 0; i < searchlen; i++)
                        {
                            areequal = true;
                            if (toSearch[ptr + i] != mask[i])
                            {
                                areequal = false;
                                break;
                            }
                        }
                        if (areequal)
                        {
                            result = ptr;
                            break;
                        }
                    }
                }

            return result;
        }

        public unsafe static void FastZeroMemory(byte[] buffer, int startindex, int size)
        {
            fixed (byte* dest_p = buffer)
            {
                for (int i = 0; i < size; i++)
                {
                    dest_p[startindex + i] = 0;
                }
            }
        }

        public unsafe static void FastRotateBytesLeft(byte[] buffer, int startindex, int size)
        {
            byte z;
            bool overflow;
            fixed (byte* arr = buffer)
            {
                for (int i = startindex; i < startindex + size; i++)
                {
                    z = arr[i];
                    // A set top bit wraps to bit 0, so 0x81 becomes 0x03.
                    overflow = z > 127;
                    z <<= 1;
                    if (overflow) z++;
                    arr[i] = z;
                }
            }
        }

        public unsafe static void FastRotateBytesRight(byte[] buffer, int startindex, int size)
        {
            byte z;
            bool overflow;
            fixed (byte* arr = buffer)
            {
                for (int i = startindex; i < startindex + size; i++)
                {
                    z = arr[i];
                    // A set low bit wraps to bit 7, so 0x81 becomes 0xC0.
                    overflow = (z & 1) == 1;
                    z >>= 1;
                    if (overflow) z |= 128;
                    arr[i] = z;
                }
            }
        }

    }
}
