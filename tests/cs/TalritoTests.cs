/*
 * Tests MotionDetector with uniform synthetic frames built by Frame. Repeating the same grey value
 * reports no motion, while a jump to a brighter frame does. A frame that throws partway does not
 * block later setup or processing.
 */
using talrito;
using Xunit;

public class TalritoTests
{
    private static byte[] Frame(int width, int height, byte value)
    {
        // a bottom-up 32 bpp bitmap: file header, BITMAPINFOHEADER, then the pixels
        byte[] dib = new byte[VABitmap.BITMAPHEADERSIZE + width * height * 4];
        System.BitConverter.GetBytes(width).CopyTo(dib, 18);
        System.BitConverter.GetBytes(height).CopyTo(dib, 22);
        // Every byte after the header, in all four channels, gets the same value, so the image is
        // flat grey.
        for (int i = VABitmap.BITMAPHEADERSIZE; i < dib.Length; i++) dib[i] = value;
        return dib;
    }

    [Fact]
    public void MotionBetweenDifferentFramesOnly()
    {
        var still = new MotionDetector();
        var moving = new MotionDetector();
        int threshold = 0, value = 0;
        for (int i = 0; i < 5; i++)
        {
            still.ProcessFrame(Frame(160, 120, 20), i * 400_0000L);
            moving.ProcessFrame(Frame(160, 120, 20), i * 400_0000L);
        }
        // After five equal frames, one detector sees the same frame again and the other sees a
        // much brighter one.
        still.ProcessFrame(Frame(160, 120, 20), 5 * 400_0000L);
        moving.ProcessFrame(Frame(160, 120, 230), 5 * 400_0000L);
        Assert.False(still.GetMotionResults(ref threshold, ref value));
        Assert.True(moving.GetMotionResults(ref threshold, ref value));
        Assert.True(value > 0);
    }

    [Fact]
    public void FrameThatFailsLeavesTheDetectorUsable()
    {
        var detector = new MotionDetector();
        // an adaptation of 0 makes the frame's adaptation step divide by zero
        detector.SetupMotion(60, 20, 0, false);
        Assert.Throws<System.DivideByZeroException>(() => detector.ProcessFrame(Frame(16, 16, 20), 0));
        // Running setup on another thread with a 5-second wait shows the failed frame left nothing
        // that blocks it.
        Assert.True(System.Threading.Tasks.Task.Run(() => detector.SetupMotion(60, 20, 30, false)).Wait(5000));
        detector.ProcessFrame(Frame(16, 16, 20), 400_0000L);
    }
}
