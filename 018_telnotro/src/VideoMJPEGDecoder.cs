/*
 * Decodes MJPEG samples through a native viewer opened once at construction. It returns either
 * native pointers to the decoded frame or a complete BMP file image in a recycled buffer.
 * DecodeSampleBitmap calls DecodeSamplePointer and places the native info header and pixels after
 * a BITMAPFILEHEADER it writes itself. A native decoding exception dumps the failing sample to the
 * diagnostics folder and becomes an InvalidOperationException, unless no diagnostics path is set.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using belnotec;
using dalbemex;
using System.Text;

namespace telnotro
{
    public class VideoMJPEGDecoder
    {
        private VideoMJPEGViewer videoviewer;
        private BufferRecycler bufferrecycler;

        /// <summary>
        /// isbuffersynchronous goes to the recycler and decides whether each GetBuffer call frees
        /// all earlier buffers.
        /// </summary>
        public VideoMJPEGDecoder(MainTimer timer, bool isbuffersynchronous)
        {
            bufferrecycler = new BufferRecycler(timer, isbuffersynchronous);
            videoviewer = new VideoMJPEGViewer();
            videoviewer.Open(0L);
        }

        public void Close()
        {
            videoviewer.Close();
            videoviewer.Dispose();
            bufferrecycler.Close();
        }

        // Video decoding:

        public PointerState DecodeSamplePointer(MediaSample sample, ref int width, ref int height)
        {
            PointerState output = new PointerState();
            long infopointer = 0;
            long datapointer = 0;
            int datasize = 0;
            try
            {
                // The payload starts at HEADERSIZE and is mediasize minus HEADERSIZE bytes long;
                // the viewer fills in width and height.
                videoviewer.RenderMJPEGSampleDec1Flip(sample.samplebuffer, sample.mediasize - MediaSample.HEADERSIZE, MediaSample.HEADERSIZE, 0, ref width, ref height, ref infopointer, ref datapointer, ref datasize, 0);
            }
            catch
            {
                // With an empty DiagPath the handler returns, so the exception is swallowed and
                // the result depends on whether datasize was set.
                videoerrorhandler(sample);
            }
            // A zero size yields a PointerState with zero pointers, which DecodeSampleBitmap
            // treats as no frame.
            if (datasize == 0)
            {
                return output;
            }
            output.infopointer = new IntPtr(infopointer);
            output.datapointer = new IntPtr(datapointer);
            output.datasize = datasize;
            return output;
        }

        /// <summary>
        /// Returns null when nothing was decoded; otherwise the first buffersize bytes of
        /// bufferdata form the BMP file. For 640x480 24-bit pixels (921600 bytes), fullsize is
        /// 921654 and pixels start at offset 54; a newly allocated buffer would hold 1024 + 1024 *
        /// 900 = 922624 bytes.
        /// </summary>
        public BufferState DecodeSampleBitmap(MediaSample sample, ref int width, ref int height)
        {
            PointerState output = DecodeSamplePointer(sample, ref width, ref height);
            if (output.infopointer == IntPtr.Zero)
                return null;
            // full size is:
            // 14 bytes of bitmapfileheader +
            // 40 bytes of bitmapinfoheader +
            // actual decoded data size.
            int fullsize = Constants.BITMAPFILEHEADERSIZE + Constants.BITMAPINFOHEADERSIZE + output.datasize; // size of final bmp
            int bufferdataoffset = Constants.BITMAPFILEHEADERSIZE + Constants.BITMAPINFOHEADERSIZE;
            BufferState buffer = bufferrecycler.GetBuffer(fullsize);
            // bitmapfileheader:
            // WORD: bfType
            buffer.bufferdata[0] = 0x42; // 'B'
            buffer.bufferdata[1] = 0x4d; // 'M'
                                         // 4 bytes: bfSize
            buffer.bufferdata[6] = 0;
            buffer.bufferdata[7] = 0;
            buffer.bufferdata[8] = 0;
            buffer.bufferdata[9] = 0;
            Buffer.BlockCopy(BitConverter.GetBytes(fullsize), 0, buffer.bufferdata, 2, 4);
            // 4 bytes: bfOffBits
            Buffer.BlockCopy(BitConverter.GetBytes(bufferdataoffset), 0, buffer.bufferdata, 10, 4);
            // bitmapinfoheader:
            Marshal.Copy(output.infopointer, buffer.bufferdata, Constants.BITMAPFILEHEADERSIZE, Constants.BITMAPINFOHEADERSIZE);
            // bitmapdata:
            Marshal.Copy(output.datapointer, buffer.bufferdata, bufferdataoffset, output.datasize);
            return buffer;
        }

        /// <summary>
        /// Writes the raw sample to DiagPath +
        /// "video-error-&lt;device&gt;-&lt;time&gt;\frame-01.dat", ignoring file errors, then
        /// always throws. DiagPath is concatenated directly, so it has to end with a path
        /// separator.
        /// </summary>
        private void videoerrorhandler(MediaSample sample)
        {
            if (CommonShared.DiagPath == "")
                return;
            short deviceid = sample.deviceid;
            string foldername = CommonShared.DiagPath + "video-error-" + deviceid.ToString() + "-" + DateTime.Now.ToString("yyMMdd-HHmmssfff") + @"\";
            try { Directory.CreateDirectory(foldername); } catch { };
            string filename = "frame-01.dat";
            try { File.WriteAllBytes(foldername + filename, sample.samplebuffer); } catch { };
            throw new InvalidOperationException("Irrecoverable video bitstream error (dumped in the diag folder).");
        }
    }
}
