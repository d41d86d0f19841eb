/*
 * Decodes samples of one fixed video type (MJPEG, MPEG-4, H.264, H.265 or AV1) through a native
 * viewer, returning native frame pointers or a BMP in a recycled buffer. Each keyframe's headers
 * are parsed into a media type. The viewer is opened on the first good keyframe and reopened when
 * that type changes, and non-keyframes are dropped until a keyframe parses. For series-100 media
 * types, opencore has a per-codec configure method choose a CPU or GPU decoder through
 * GPUUnitManager, setting colorspace and the rate packed into the media type data. Samples since
 * the last keyframe are kept so that a native failure can dump them.
 */
using belnotec;
using dalbemex;
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace telnotro
{
    public class VideoMPEGDecoder
    {
        // videotypeid values: compared with MediaSample.GetVideoType, so they carry the SAMPLEVIDEOTYPE codes
        public enum DECODERTYPE
        {
            MJPEG = SAMPLEVIDEOTYPE.MJPEG,
            MPEG4 = SAMPLEVIDEOTYPE.MPEG,
            H264 = SAMPLEVIDEOTYPE.H264,
            H265 = SAMPLEVIDEOTYPE.H265,
            AV1 = SAMPLEVIDEOTYPE.AV1
        }

        // highfps values: POINT stands where the older callers pass 1
        public enum DECODEFILTER
        {
            POINT = 1
        }

        /// <summary>
        /// Opened by opencore, closed on every reopen and in Close; nothing is rendered into it
        /// before the first keyframe.
        /// </summary>
        private VideoMPEGViewer videoviewer;
        /// <summary>
        /// mediatypeid is fixed by the constructor and survives resetvariables; mediaseries 0 marks
        /// that no stream is open, which forces a reopen on the next keyframe.
        /// </summary>
        private BaseMediaType currentmediatype;
        /// <summary>
        /// nativewidth and nativeheight hold the frame size reported by the viewer's last
        /// successful Open. They are 0 after a reset or a failed Open and are copied into the
        /// caller's width and height after every render.
        /// </summary>
        private int nativewidth;
        private int nativeheight;
        /// <summary>
        /// 0 until a keyframe's headers parse, 1 afterwards; while it is 0 every non-keyframe is
        /// dropped, and a keyframe whose headers fail to parse sets it back to 0.
        /// </summary>
        private int mpegstatusex;
        private BufferRecycler bufferrecycler;
        private GPUUnitManager gpumanager;

        // Configuration:
        private int optionusegpu;
        private int optionhighfps;
        /// <summary>
        /// The configure methods consider a GPU unit only when the video is at least optiongpuwidth
        /// wide or at least optiongpuheight tall. GPU use also needs optionusegpu 2, or
        /// optionusegpu 1 together with optionhighfps 1.
        /// </summary>
        private int optiongpuwidth;
        private int optiongpuheight;
        /// <summary>
        /// -1 selects a unit dynamically from the CUDA and DX candidates. Any other value asks for
        /// that CUDA unit, through GetUnitTest when optiontestunit is set and through GetUnitStatic
        /// otherwise.
        /// </summary>
        private int optioncudaindex;
        private bool optionkeepongpu;
        private bool optiontestunit;
        /// <summary>
        /// Set by the configure methods and passed to the viewer's Open; keeps its previous value
        /// (0 at start) when opencore runs without configuring.
        /// </summary>
        private int colorspace;

        // Logging:
        private List<MediaSample> govlist = new List<MediaSample>();

        /// <summary>
        /// The viewer is created here but opened only by the first good keyframe; samples whose
        /// video type differs from videotypeid are ignored.
        /// </summary>
        public VideoMPEGDecoder(MainTimer timer, bool isbuffersynchronous,
            GPUUnitManager manager, int videotypeid,
            int usegpu, int highfps, int gpuwidth, int gpuheight, int cudaindex, bool keepongpu,
            bool testunit = false)
        {
            // initialize core:
            bufferrecycler = new BufferRecycler(timer, isbuffersynchronous);
            gpumanager = manager;
            currentmediatype = new BaseMediaType();
            currentmediatype.mediatypeid = videotypeid;

            // initialize options:
            optionusegpu = usegpu;
            optionhighfps = highfps;
            optionhighfps = highfps;
            optiongpuwidth = gpuwidth;
            optiongpuheight = gpuheight;
            optioncudaindex = cudaindex;
            optionkeepongpu = keepongpu;
            optiontestunit = testunit;

            // initialize viewer:
            videoviewer = new VideoMPEGViewer();
        }

        /// <summary>
        /// Closes and disposes the viewer, resets the stream state and then stops the recycler's
        /// reclaim timer.
        /// </summary>
        public void Close()
        {
            videoviewer.Close();
            videoviewer.Dispose();
            // reset state (to handle repeated conversions):
            resetvariables();
            // close bufferrecycler:
            bufferrecycler.Close();
        }

        /// <summary>
        /// Runs the MJPEG decoder selection in test mode and reports whether the resulting rate
        /// reaches 20054016. configureMJPG changes the rate only when a CUDA or DX unit is picked,
        /// so with no such unit it stays 10000000 and the result is false. colorspace is set as a
        /// side effect.
        /// </summary>
        public bool TryConfigureMJPG(int videowidth, int videoheight)
        {
            int videorate = 10000000;
            configureMJPG(videowidth, videoheight, ref videorate, true);
            return videorate >= 20054016;
        }

        // Video decoding:

        public PointerState DecodeSamplePointer(MediaSample sample, ref int width, ref int height)
        {
            PointerState output = new PointerState();
            // read sample values:
            int samplesize = MediaSample.HEADERSIZE;
            // The subtype is mapped to a video type; a type other than the one this decoder was
            // built for returns an empty result and leaves width and height unchanged.
            SAMPLEVIDEOTYPE videotype = MediaSample.GetVideoType(sample.mediasubtype);
            if ((int)videotype != currentmediatype.mediatypeid)
            {
                return output;
            }
            if (mpegstatusex == 0 && !sample.videokeyframe)
            {
                // drop unsuitable (non-keyframe) samples
                return output;
            }
            // processing keyframe for for headers:
            if (sample.videokeyframe)
            {
                BaseMediaType mediatypenew;
                // MJPEG keyframes get a media type built from the caller's width and height; other
                // types parse headers that start at HEADERSIZE.
                if (videotype == SAMPLEVIDEOTYPE.MJPEG)
                {
                    // no additional headers emitted to MJPG samples by LAV:
                    mediatypenew = BaseMediaType.FromVideoType(videotype, width, height);
                }
                else
                {
                    // parse headers:
                    mediatypenew = BaseMediaType.FromDataShallow((int)videotype, sample.samplebuffer, samplesize);
                }
                if (mediatypenew == null)
                {
                    // A failed parse puts the stream back to waiting for a keyframe, so the
                    // following non-keyframes are dropped too.
                    mpegstatusex = 0;
                    return output;
                }
                // samplesize becomes the offset of the frame data: HEADERSIZE plus the header
                // length reported by the parsed type.
                samplesize += mediatypenew.GetSampleDataOffset();
                mpegstatusex = 1;
                // check if reopening is required:
                bool requestreopen = false;
                // mediaseries 0 means nothing has been opened since the last reset, so the first
                // good keyframe always opens the viewer.
                if (currentmediatype.mediaseries == 0)
                    requestreopen = true;
                else
                    requestreopen = currentmediatype.IsDifferentFrom(mediatypenew);
                // On a reopen the viewer is closed, the state is reset, the new type is stored and
                // opencore runs, in that order. The data offset is then moved back by
                // mediaconfigsize, so the renderer also receives the config bytes. For example, a
                // data offset of 40 and a config size of 30 give a start of HEADERSIZE + 10.
                if (requestreopen)
                {
                    // close current stream:
                    videoviewer.Close();
                    // reset decoder variables;
                    resetvariables();
                    // assign new mediatype:
                    mediatypenew.MakeDeep();
                    currentmediatype = mediatypenew;
                    // resetvariables cleared mpegstatusex, so it is set back to 1 before the
                    // stream is opened.
                    mpegstatusex = 1;
                    // open new stream:
                    opencore();
                    // shift datastart to skip config data:
                    samplesize -= currentmediatype.mediaconfigsize;
                }
            }
            // render video:
            long rawinfopointer = 0;
            long rawdatapointer = 0;
            int rawdatasize = 0;
            // Cleared on each keyframe, or once it holds more than 120 samples, before the sample
            // is added. It therefore holds the samples since the last keyframe, at most 121, and
            // is never empty when the error handler reads it.
            if (sample.videokeyframe || govlist.Count > 120)
                govlist.Clear();
            govlist.Add(sample);
            // A native exception goes to videoerrorhandler, which throws InvalidOperationException
            // unless DiagPath is empty; in that case decoding continues with whatever sizes were
            // set.
            try
            {
                // The frame data is passed from offset samplesize for mediasize minus samplesize
                // bytes, with the keyframe flag as 1 or 0.
                videoviewer.RenderMPEGVideoSampleDec(
                    sample.videokeyframe ? 1 : 0, sample.samplebuffer, sample.mediasize - samplesize,
                    samplesize, 0, ref rawinfopointer, ref rawdatapointer, ref rawdatasize);
            }
            catch
            {
                // error recovery failed for some reason, dump all samples since last keyframe to diag folder for inspection
                videoerrorhandler();
            }
            // write output:
            width = nativewidth;
            height = nativeheight;
            // The caller's width and height now hold the native size even when this returns an
            // empty result.
            if (rawdatasize == 0)
            {
                return output;
            }
            output.infopointer = new IntPtr(rawinfopointer);
            output.datapointer = new IntPtr(rawdatapointer);
            output.datasize = rawdatasize;
            return output;
        }

        /// <summary>
        /// Uses the same BMP layout as VideoMJPEGDecoder: a 14-byte file header written here, the
        /// viewer's 40-byte info header, then the pixels at offset 54. Returns null when nothing
        /// was decoded.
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
        /// Only series-100 media types get a media type blob. The short data is parsed for type and
        /// size, the matching configure method may change the rate (starting at 10000000) and
        /// colorspace, and CreateLongMediaTypeData packs them. Other series open with no blob and
        /// the current colorspace. videoprofile is always 0 here.
        /// </summary>
        private void opencore()
        {
            byte[] rawmediatype = null;
            int rawmediasize = 0;
            int decodedwidth = 0;
            int decodedheight = 0;
            int videoprofile = 0;
            int videoseries = currentmediatype.mediaseries;
            if (videoseries == 100)
            {
                // parse from long format
                SAMPLEVIDEOTYPE db_type = 0;
                int db_width = 0;
                int db_height = 0;
                int db_rate = 10000000;
                CommonShared.ParseShortMediaTypeData(currentmediatype.mediatypedata, ref db_type, ref db_width, ref db_height);
                // Types without a case, MPEG-4 among them, keep the rate 10000000 and the previous
                // colorspace.
                switch (db_type)
                {
                    case SAMPLEVIDEOTYPE.H264:
                        configureH264(db_width, db_height, ref db_rate); break;
                    case SAMPLEVIDEOTYPE.H265:
                        configureH265(db_width, db_height, ref db_rate); break;
                    case SAMPLEVIDEOTYPE.AV1:
                        configureAV1(db_width, db_height, ref db_rate); break;
                    case SAMPLEVIDEOTYPE.MJPEG:
                        configureMJPG(db_width, db_height, ref db_rate, false); break;
                }
                rawmediasize = CommonShared.CreateLongMediaTypeData(ref rawmediatype, db_type, db_width, db_height, db_rate);
            }
            int retcode = videoviewer.Open(videoprofile, currentmediatype.mediatypeid, colorspace,
                rawmediatype, rawmediasize, ref decodedwidth, ref decodedheight);
            GC.KeepAlive(rawmediatype); // outside of VideoMPEGViewer.Open, rawmediatype may be released by GC
            // A negative return leaves nativewidth and nativeheight at the 0 set by
            // resetvariables, so later frames report a 0 size.
            if (retcode < 0)
                return;
            nativewidth = decodedwidth;
            nativeheight = decodedheight;
        }

        /// <summary>
        /// The type id is saved before Reset and restored after it, so the type filter in
        /// DecodeSamplePointer keeps working across reopens and repeated conversions.
        /// </summary>
        private void resetvariables()
        {
            mpegstatusex = 0;
            int mtid = currentmediatype.mediatypeid;
            currentmediatype.Reset();
            currentmediatype.mediatypeid = mtid;
            nativewidth = 0;
            nativeheight = 0;
        }

        /// <summary>
        /// Chooses the H.264 decoder and, when a choice is made, asks GPUUnitManager for its rate.
        /// Decoder 0 is kept when no GPU is allowed, when the size is below both thresholds, or
        /// when the unit code is "I" or unknown. "C" gives decoder 2 and "A" gives decoder 3, both
        /// with the unit's options and index.
        /// </summary>
        private void configureH264(int videowidth, int videoheight, ref int bitrate)
        {
            int selectdecoder = 0;
            int selectmode = 0;
            int selectwidth = 1;
            int selectindex = 0;
            bool rateoverride = false;
            // selectwidth becomes 2 only when the width exceeds 3840 and the height exceeds 2160:
            // 7680x4320 qualifies, but 3840x2160 and 5120x1440 do not. This case also forces a
            // rate query, even for decoder 0.
            if (videowidth > 3840 && videoheight > 2160)
            {
                selectwidth = 2;
                rateoverride = true;
            }
            colorspace = 2; // perform final conversion on CPU
            if ((optionusegpu == 1 && optionhighfps == 1) ||
                (optionusegpu == 2))
            {
                // Either dimension reaching its threshold is enough: with thresholds of 1920x1080,
                // a 1280x1080 video qualifies by its height.
                if (videowidth >= optiongpuwidth || videoheight >= optiongpuheight)
                {
                    GPUUnit selectunit;
                    if (optioncudaindex == -1)
                    {
                        selectunit = gpumanager.GetUnitDynamic(SAMPLEVIDEOTYPE.H264, false, new string[] { "C", "A" });
                    } else if (!optiontestunit)
                    {
                        selectunit = gpumanager.GetUnitStatic(SAMPLEVIDEOTYPE.H264, "C", optioncudaindex);
                    } else
                    {
                        selectunit = gpumanager.GetUnitTest(SAMPLEVIDEOTYPE.H264, "C", optioncudaindex);
                    }
                    if (selectunit.unitcode == "I") // disabled
                    {
                        selectdecoder = 0;
                    }
                    else if (selectunit.unitcode == "C") // CUDA
                    {
                        selectdecoder = 2;
                        selectmode = selectunit.unitoptions;
                        selectindex = selectunit.unitindex;
                        // The keep-on-GPU option adds flag 8 to the CUDA mode only; the DX branch
                        // ignores it.
                        if (optionkeepongpu) { selectmode |= 8; }
                        rateoverride = true;
                    }
                    else if (selectunit.unitcode == "A") // DX11 or DX12
                    {
                        selectdecoder = 3;
                        selectmode = selectunit.unitoptions;
                        selectindex = selectunit.unitindex;
                        rateoverride = true;
                    }
                }
            }
            if (rateoverride)
            {
                // Without an override the caller's bitrate is left unchanged.
                bitrate = gpumanager.GetBitrateForDecoder(selectdecoder, selectmode, selectwidth, selectindex);
            }
        }

        /// <summary>
        /// Uses the same selection as configureH264, with the H.265 type passed to the unit
        /// lookups.
        /// </summary>
        private void configureH265(int videowidth, int videoheight, ref int bitrate)
        {
            int selectdecoder = 0;
            int selectmode = 0;
            int selectwidth = 1;
            int selectindex = 0;
            bool rateoverride = false;
            if (videowidth > 3840 && videoheight > 2160)
            {
                selectwidth = 2;
                rateoverride = true;
            }
            colorspace = 2; // perform final conversion on CPU
            if ((optionusegpu == 1 && optionhighfps == 1) ||
                (optionusegpu == 2))
            {
                if (videowidth >= optiongpuwidth || videoheight >= optiongpuheight)
                {
                    GPUUnit selectunit;
                    if (optioncudaindex == -1)
                    {
                        selectunit = gpumanager.GetUnitDynamic(SAMPLEVIDEOTYPE.H265, false, new string[] { "C", "A" });
                    } else if (!optiontestunit)
                    {
                        selectunit = gpumanager.GetUnitStatic(SAMPLEVIDEOTYPE.H265, "C", optioncudaindex);
                    } else
                    {
                        selectunit = gpumanager.GetUnitTest(SAMPLEVIDEOTYPE.H265, "C", optioncudaindex);
                    }
                    if (selectunit.unitcode == "I") // disabled
                    {
                        selectdecoder = 0;
                    }
                    else if (selectunit.unitcode == "C") // CUDA
                    {
                        selectdecoder = 2;
                        selectmode = selectunit.unitoptions;
                        selectindex = selectunit.unitindex;
                        if (optionkeepongpu) { selectmode |= 8; }
                        rateoverride = true;
                    }
                    else if (selectunit.unitcode == "A") // DX11 or DX12
                    {
                        selectdecoder = 3;
                        selectmode = selectunit.unitoptions;
                        selectindex = selectunit.unitindex;
                        rateoverride = true;
                    }
                }
            }
            if (rateoverride)
            {
                bitrate = gpumanager.GetBitrateForDecoder(selectdecoder, selectmode, selectwidth, selectindex);
            }
        }

        /// <summary>
        /// Differs from the H.264 selection in three ways. colorspace starts at 1 and becomes 2
        /// only when a CUDA or DX unit is chosen. The mode is preset to 3 or 1 by keepongpu. The
        /// rate is always queried, so with no GPU, decoder 0 is still asked for a rate with the
        /// preset mode.
        /// </summary>
        private void configureAV1(int videowidth, int videoheight, ref int bitrate)
        {
            int selectdecoder = 0;
            int selectmode = 0;
            int selectwidth = 1;
            int selectindex = 0;
            bool rateoverride = false;
            if (videowidth > 3840 && videoheight > 2160)
            {
                selectwidth = 2;
                rateoverride = true;
            }
            colorspace = 1; // perform final conversion on GPU, if 10-bit, then in 10 bits
            selectmode = optionkeepongpu ? 3 : 1;
            rateoverride = true;
            if ((optionusegpu == 1 && optionhighfps == 1) ||
                (optionusegpu == 2))
            {
                if (videowidth >= optiongpuwidth || videoheight >= optiongpuheight)
                {
                    GPUUnit selectunit;
                    if (optioncudaindex == -1)
                    {
                        selectunit = gpumanager.GetUnitDynamic(SAMPLEVIDEOTYPE.AV1, false, new string[] { "C", "A" });
                    } else if (!optiontestunit)
                    {
                        selectunit = gpumanager.GetUnitStatic(SAMPLEVIDEOTYPE.AV1, "C", optioncudaindex);
                    } else
                    {
                        selectunit = gpumanager.GetUnitTest(SAMPLEVIDEOTYPE.AV1, "C", optioncudaindex);
                    }
                    if (selectunit.unitcode == "I") // disabled
                    {
                        selectdecoder = 0;
                    }
                    else if (selectunit.unitcode == "C") // CUDA
                    {
                        colorspace = 2;
                        selectdecoder = 2;
                        selectmode = selectunit.unitoptions;
                        selectindex = selectunit.unitindex;
                        if (optionkeepongpu) { selectmode |= 8; }
                        rateoverride = true;
                    }
                    else if (selectunit.unitcode == "A") // DX11 or DX12
                    {
                        colorspace = 2;
                        selectdecoder = 3;
                        selectmode = selectunit.unitoptions;
                        selectindex = selectunit.unitindex;
                        rateoverride = true;
                    }
                }
            }
            if (rateoverride)
            {
                bitrate = gpumanager.GetBitrateForDecoder(selectdecoder, selectmode, selectwidth, selectindex);
            }
        }

        /// <summary>
        /// The decoder defaults to 2 rather than 0. With test false, as from opencore, the GPU
        /// branch and the unit lookup are always entered, whatever the size. With test true, as
        /// from TryConfigureMJPG, the usual GPU and size gates apply and test is passed to
        /// GetUnitDynamic. Both unit branches add flag 2 to the mode, and an "I" or unknown unit
        /// leaves the rate unchanged.
        /// </summary>
        private void configureMJPG(int videowidth, int videoheight, ref int bitrate, bool test)
        {
            int selectdecoder = 2;
            int selectmode = 0;
            int selectwidth = 1;
            int selectindex = 0;
            bool rateoverride = false;
            colorspace = 2; // perform final conversion on CPU
            if (optionusegpu == 1 && optionhighfps == 1 ||
                optionusegpu == 2 ||
                !test)
            {
                if (videowidth >= optiongpuwidth || videoheight >= optiongpuheight || !test)
                {
                    GPUUnit selectunit;
                    if (optioncudaindex == -1)
                    {
                        selectunit = gpumanager.GetUnitDynamic(SAMPLEVIDEOTYPE.MJPEG, test, new string[] { "C", "A" });
                    } else if (!optiontestunit)
                    {
                        selectunit = gpumanager.GetUnitStatic(SAMPLEVIDEOTYPE.MJPEG, "C", optioncudaindex);
                    } else
                    {
                        selectunit = gpumanager.GetUnitTest(SAMPLEVIDEOTYPE.MJPEG, "C", optioncudaindex);
                    }
                    if (selectunit.unitcode == "C") // CUDA
                    {
                        selectmode = selectunit.unitoptions;
                        selectmode |= 2;
                        selectindex = selectunit.unitindex;
                        if (optionkeepongpu) { selectmode |= 8; }
                        rateoverride = true;
                    }
                    else if (selectunit.unitcode == "A") // DX11 or DX12
                    {
                        selectdecoder = 3;
                        selectmode = selectunit.unitoptions;
                        selectmode |= 2;
                        selectindex = selectunit.unitindex;
                        rateoverride = true;
                    }
                }
            }
            if (rateoverride)
            {
                bitrate = gpumanager.GetBitrateForDecoder(selectdecoder, selectmode, selectwidth, selectindex);
            }
        }

        /// <summary>
        /// Dumps every sample since the last keyframe into a folder named from the first sample's
        /// device id and the current time, ignoring file errors, then always throws. With an empty
        /// DiagPath it returns without throwing.
        /// </summary>
        private void videoerrorhandler()
        {
            if (CommonShared.DiagPath == "")
                return;
            short deviceid = govlist[0].deviceid;
            string foldername = CommonShared.DiagPath + "video-error-" + deviceid.ToString() + "-" + DateTime.Now.ToString("yyMMdd-HHmmssfff") + @"\";
            try { Directory.CreateDirectory(foldername); } catch { };
            for (int i = 0; i < govlist.Count; i++)
            {
                // Names use at least two digits: the 10th sample becomes frame-10.dat, and past 99
                // the names grow to three digits, as in frame-121.dat.
                string filename = "frame-" + (i + 1).ToString("00") + ".dat";
                try { File.WriteAllBytes(foldername + filename, govlist[i].samplebuffer); } catch { };
            }
            throw new InvalidOperationException("Irrecoverable video bitstream error (dumped in the diag folder).");
        }
    }
}
