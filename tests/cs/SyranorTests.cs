/*
 * Checks the FastVB byte helpers: a byte-pattern search with a start index and a limit argument, a
 * scaled copy of 16-bit pairs into bytes, and zeroing a range.
 */
using syranor;
using Xunit;

public class SyranorTests
{
    [Fact]
    public void ByteSearchFindsBoundaryWithinLimit()
    {
        byte[] data = System.Text.Encoding.ASCII.GetBytes("xx--myboundary\r\nContent");
        byte[] boundary = System.Text.Encoding.ASCII.GetBytes("--myboundary");
        Assert.Equal(2, FastVB.FastByteIndexOf(data, 0, boundary, 0));
        // Start 3 lies past the match at 2, so nothing is found.
        Assert.Equal(-1, FastVB.FastByteIndexOf(data, 3, boundary, 0));
        Assert.Equal(-1, FastVB.FastByteIndexOf(data, 0, boundary, 10));
    }

    [Fact]
    public void ScaledCopyMapsSixteenBitToEightBit()
    {
        byte[] source = { 0xFF, 0xFF, 0x00, 0x00, 0x80, 0x00 };
        byte[] destination = new byte[4];
        FastVB.FastCopyScale(source, 0, destination, 1, 3);
        // Three pairs fill indices 1 to 3 and index 0 stays 0; the pair 0x80,0x00 gives 127, not
        // 128.
        Assert.Equal(new byte[] { 0, 255, 0, 127 }, destination);
        FastVB.FastZeroMemory(destination, 1, 2);
        Assert.Equal(new byte[] { 0, 0, 0, 127 }, destination);
    }
}
