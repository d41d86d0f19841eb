/*
 * Native pointers to a decoded frame's info header and pixels, plus the pixel byte count.
 */
using System;

namespace telnotro
{
    public struct PointerState
    {
        public IntPtr infopointer;
        public IntPtr datapointer;
        public int datasize;
    }
}
