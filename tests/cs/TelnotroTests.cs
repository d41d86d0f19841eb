/*
 * Decodes real compressed video through the H.264 and MJPEG decoders and checks the 32 bpp bitmaps
 * they return. Pictures are made at run time: EncodeH264 runs ffmpeg and cuts its byte stream into
 * NAL units, and EncodeJpeg draws with System.Drawing. H264Sample and JpegSample then wrap those
 * bytes in MediaSample buffers laid out as the receivers lay them out. AssertRedOverBlue checks
 * the BMP header and one pixel from each of the bottom and top rows. Other tests check that bad
 * input yields null without harming later decoding, and that output buffers are reused only after
 * their reference is released.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using belnotec;
using dalbemex;
using telnotro;
using Xunit;

public class TelnotroTests
{
    // H.264 pictures 64x48, top half red and bottom half blue: an IDR picture and a P picture made at
    // test time by Debian's ffmpeg (libx264), split into its NAL units (start codes removed).
    private static List<byte[]> EncodeH264()
    {
        var info = new ProcessStartInfo("ffmpeg",
            "-hide_banner -loglevel error -f lavfi -i color=c=red:s=64x48:r=25 " +
            "-vf drawbox=x=0:y=24:w=64:h=24:color=blue:t=fill -frames:v 2 " +
            "-c:v libx264 -profile:v baseline -pix_fmt yuv420p -f h264 -")
        { UseShellExecute = false, RedirectStandardOutput = true };
        byte[] stream;
        using (var process = Process.Start(info))
        using (var output = new MemoryStream())
        {
            // All of stdout is read before WaitForExit, so a full pipe cannot stall the process.
            process.StandardOutput.BaseStream.CopyTo(output);
            process.WaitForExit();
            stream = output.ToArray();
        }
        var starts = new List<int>();
        // Records the index just after each 00 00 01 start code; a 4-byte code 00 00 00 01 matches
        // the same test one byte later.
        for (int i = 0; i + 2 < stream.Length; i++)
            if (stream[i] == 0 && stream[i + 1] == 0 && stream[i + 2] == 1) starts.Add(i + 3);
        var units = new List<byte[]>();
        for (int n = 0; n < starts.Count; n++)
        {
            // A unit ends 3 bytes before the next unit's payload; trailing zeros are then trimmed,
            // which also drops the extra leading zero of a 4-byte start code.
            int end = n + 1 < starts.Count ? starts[n + 1] - 3 : stream.Length;
            while (end > starts[n] && stream[end - 1] == 0) end--;
            var unit = new byte[end - starts[n]];
            Buffer.BlockCopy(stream, starts[n], unit, 0, unit.Length);
            units.Add(unit);
        }
        return units;
    }

    private static byte[] Unit(List<byte[]> units, int type, int index = 0)
    {
        // The low five bits of the first byte are the H.264 NAL unit type; callers pass 5 for an
        // IDR slice, 7 for SPS, 8 for PPS and 1 for a non-IDR slice. The indexer throws if fewer
        // than index+1 units of that type exist.
        return units.FindAll(u => (u[0] & 31) == type)[index];
    }

    // as the RTSP H.264 receiver builds a sample: 3-byte start codes; a key sample carries the sync
    // header (short media type, then SPS and PPS) ahead of its slice
    private static MediaSample H264Sample(byte[] slice, byte[] sps, byte[] pps)
    {
        // A null sps marks a P sample, and pps is then not read.
        bool key = sps != null;
        byte[] mediadata = null;
        int mediasize = CommonShared.CreateShortMediaTypeData(ref mediadata, SAMPLEVIDEOTYPE.H264, 64, 48);
        // New arrays are zeroed, so writing 1 at config[2] and after the SPS forms 00 00 01 start
        // codes; a 10-byte SPS and a 4-byte PPS give 3+10+3+4 = 20 bytes, with the second 1 at
        // index 15.
        byte[] config = key ? new byte[3 + sps.Length + 3 + pps.Length] : new byte[0];
        if (key)
        {
            config[2] = 1;
            sps.CopyTo(config, 3);
            config[3 + sps.Length + 2] = 1;
            pps.CopyTo(config, 3 + sps.Length + 3);
        }
        // The size covers the 3-byte start code and the slice and, for key samples, the sync
        // header InsertSyncHeader writes: the media type and config data plus six more bytes.
        int samplesize = 3 + slice.Length + (key ? 4 + mediasize + 2 + config.Length : 0);
        var sample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, (short)(key ? SAMPLESUBTYPE.VIDEO.H264I : SAMPLESUBTYPE.VIDEO.H264P),
            0, samplesize, 0, 0);
        // The payload starts after the 28-byte sample header; InsertSyncHeader moves offset past
        // what it writes, so the slice lands right after it.
        int offset = 28;
        if (key) sample.InsertSyncHeader(ref offset, mediasize, mediadata, config.Length, config);
        // Only the third byte needs setting, because the first two are already zero.
        sample.samplebuffer[offset + 2] = 1;
        slice.CopyTo(sample.samplebuffer, offset + 3);
        return sample;
    }

    // as the HTTP MJPEG parsers build a sample: the JPEG right after the 28-byte header
    private static MediaSample JpegSample(byte[] jpeg)
    {
        var sample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, (short)SAMPLESUBTYPE.VIDEO.MJPEG, 0, jpeg.Length, 0, 0);
        jpeg.CopyTo(sample.samplebuffer, 28);
        return sample;
    }

    private static byte[] EncodeJpeg(int width, int height)
    {
        using (var bitmap = new Bitmap(width, height))
        using (var graphics = Graphics.FromImage(bitmap))
        using (var output = new MemoryStream())
        {
            graphics.FillRectangle(Brushes.Red, 0, 0, width, height / 2);
            // Using height - height / 2 lets the blue part fully cover odd heights.
            graphics.FillRectangle(Brushes.Blue, 0, height / 2, width, height - height / 2);
            bitmap.Save(output, ImageFormat.Jpeg);
            return output.ToArray();
        }
    }

    // a bottom-up 32 bpp DIB after the 14-byte file header: bottom row blue, top row red
    private static void AssertRedOverBlue(BufferState buffer, int width, int height)
    {
        byte[] dib = buffer.bufferdata;
        Assert.Equal((byte)'B', dib[0]);
        Assert.Equal((byte)'M', dib[1]);
        // 54 is the 14-byte file header plus the 40-byte BITMAPINFOHEADER; for 40x30 the size is
        // 54 + 4800 = 4854.
        Assert.Equal(54 + width * height * 4, buffer.buffersize);
        Assert.Equal(width, BitConverter.ToInt32(dib, 18));
        Assert.Equal(height, BitConverter.ToInt32(dib, 22));
        Assert.Equal(32, BitConverter.ToInt16(dib, 28));
        // Rows run bottom-up, so bottom and top index the middle pixel of the first and last
        // stored rows; byte 0 of a pixel is blue and byte 2 is red.
        int bottom = 54 + (width / 2) * 4;
        int top = 54 + ((height - 1) * width + width / 2) * 4;
        Assert.True(dib[bottom] > 200 && dib[bottom + 2] < 60, "bottom row is blue");
        Assert.True(dib[top + 2] > 200 && dib[top] < 60, "top row is red");
    }

    private static VideoMPEGDecoder H264Decoder(MainTimer timer)
    {
        // as the service starts its GPU manager and the decode stream makes its H.264 decoder
        var gpumanager = new GPUUnitManager("C", "A");
        gpumanager.SetGlobalDecodeStrictMode(1);
        return new VideoMPEGDecoder(timer, false, gpumanager, (int)VideoMPEGDecoder.DECODERTYPE.H264, 0,
            (int)VideoMPEGDecoder.DECODEFILTER.POINT, 0, 0, -1, false, false);
    }

    [Fact]
    public void H264SamplesDecodeTo32BppBitmaps()
    {
        var units = EncodeH264();
        var timer = new MainTimer(0);
        var decoder = H264Decoder(timer);
        int width = 0, height = 0;
        // The key sample joins the IDR slice with SPS and PPS, and width and height come back
        // through ref.
        BufferState key = decoder.DecodeSampleBitmap(H264Sample(Unit(units, 5), Unit(units, 7), Unit(units, 8)), ref width, ref height);
        Assert.NotNull(key);
        Assert.Equal(64, width);
        Assert.Equal(48, height);
        AssertRedOverBlue(key, 64, 48);
        // The P picture depends on decoder state from the key sample, so this call must come after
        // it.
        BufferState next = decoder.DecodeSampleBitmap(H264Sample(Unit(units, 1), null, null), ref width, ref height);
        Assert.NotNull(next);
        AssertRedOverBlue(next, 64, 48);
        decoder.Close();
        timer.Close();
    }

    [Fact]
    public void H264DecoderWaitsForAKeyframeAndSkipsDamagedOnes()
    {
        var units = EncodeH264();
        var timer = new MainTimer(0);
        var decoder = H264Decoder(timer);
        int width = 0, height = 0;
        // no keyframe yet: a P picture is dropped
        Assert.Null(decoder.DecodeSampleBitmap(H264Sample(Unit(units, 1), null, null), ref width, ref height));
        // a keyframe whose slice data is garbage gives no picture
        byte[] garbage = (byte[])Unit(units, 5).Clone();
        // Bytes from index 4 on are overwritten, keeping the type byte so the unit still reads as
        // an IDR slice.
        for (int i = 4; i < garbage.Length; i++) garbage[i] = (byte)(i * 37);
        Assert.Null(decoder.DecodeSampleBitmap(H264Sample(garbage, Unit(units, 7), Unit(units, 8)), ref width, ref height));
        // a sample whose sync header is not one gives no picture
        var broken = H264Sample(Unit(units, 5), Unit(units, 7), Unit(units, 8));
        // Byte 28 is where the payload, and so the sync header, begins.
        broken.samplebuffer[28] = 0;
        Assert.Null(decoder.DecodeSampleBitmap(broken, ref width, ref height));
        // the next good keyframe decodes
        BufferState key = decoder.DecodeSampleBitmap(H264Sample(Unit(units, 5), Unit(units, 7), Unit(units, 8)), ref width, ref height);
        Assert.NotNull(key);
        AssertRedOverBlue(key, 64, 48);
        decoder.Close();
        timer.Close();
    }

    [Fact]
    public void JpegSampleDecodesTo32BppBitmap()
    {
        var timer = new MainTimer(0);
        var decoder = new VideoMJPEGDecoder(timer, false);
        int width = 0, height = 0;
        BufferState buffer = decoder.DecodeSampleBitmap(JpegSample(EncodeJpeg(40, 30)), ref width, ref height);
        Assert.NotNull(buffer);
        Assert.Equal(40, width);
        Assert.Equal(30, height);
        AssertRedOverBlue(buffer, 40, 30);
        decoder.Close();
        timer.Close();
    }

    [Fact]
    public void CorruptJpegGivesNoBitmap()
    {
        var timer = new MainTimer(0);
        var decoder = new VideoMJPEGDecoder(timer, false);
        int width = 0, height = 0;
        byte[] jpeg = EncodeJpeg(40, 30);
        byte[] notjpeg = new byte[jpeg.Length];
        for (int i = 0; i < notjpeg.Length; i++) notjpeg[i] = (byte)(i * 37);
        Assert.Null(decoder.DecodeSampleBitmap(JpegSample(notjpeg), ref width, ref height));
        // A JPEG start marker with nothing after it makes a truncated stream.
        Assert.Null(decoder.DecodeSampleBitmap(JpegSample(new byte[] { 0xFF, 0xD8, 0xFF }), ref width, ref height));
        // A valid JPEG after the two failures still decodes.
        Assert.NotNull(decoder.DecodeSampleBitmap(JpegSample(jpeg), ref width, ref height));
        decoder.Close();
        timer.Close();
    }

    [Fact]
    public void BitmapBuffersAreReusedOnlyWhenReleased()
    {
        var timer = new MainTimer(0);
        var decoder = new VideoMJPEGDecoder(timer, false);
        int width = 0, height = 0;
        MediaSample sample = JpegSample(EncodeJpeg(40, 30));
        BufferState first = decoder.DecodeSampleBitmap(sample, ref width, ref height);
        // Holding a reference keeps first's buffer out of reuse, so the next decode must get
        // another array.
        first.AddRef();
        BufferState second = decoder.DecodeSampleBitmap(sample, ref width, ref height);
        Assert.NotSame(first.bufferdata, second.bufferdata);
        second.AddRef();
        // Releasing first lets the third decode take its array back, while second stays held and
        // cannot be chosen.
        first.RemoveRef();
        BufferState third = decoder.DecodeSampleBitmap(sample, ref width, ref height);
        Assert.Same(first.bufferdata, third.bufferdata);
        decoder.Close();
        timer.Close();
    }
}
