/*
 * Decodes MJPEG samples through a native viewer that is opened once at the target size. Frames
 * come back either as native pointers or as an in-memory BMP. DecodeSampleBitmap calls
 * DecodeSamplePointer, writes a BMP file header into a buffer from the recycler, and copies the
 * frame's info header and pixels behind it. Render failures are absorbed: the viewer is restored
 * and an empty pointer state is returned.
 */
using System;
using System.Runtime.InteropServices;
using belnotec;
using atsview2;
using syvaro;
using dalbemex;




namespace telnotro
{
public class cMJPEGDecoder
{
Cviewer coreviewer;
BufferState decodedbitmap;
BufferRecycler bufferrecycler;
sSize optiontargetsize;



public cMJPEGDecoder(cTimer timer, bool isbuffersynchronous, sSize targetsize) {
	this.bufferrecycler = new BufferRecycler(timer, isbuffersynchronous);
	this.optiontargetsize = targetsize;
	this.coreviewer = new CviewerClass();
	this.coreviewer.Open2(0, targetsize.width, targetsize.height);
	}



public void Close() {
	this.coreviewer.Close();
	this.bufferrecycler.Close();
	}



public PointerState DecodeSamplePointer(int headeroffset, byte[] sampledata, int samplesize, ref int width, ref int height) {
	PointerState donebufferstate;
	donebufferstate = new PointerState();
	bool renderexceptionflag = false;
	long infopointer = 0;
	long datapointer = 0;
	int datasize = 0;
	try {
		// The payload starts at headeroffset and runs to samplesize. Width and height are passed
		// by reference and filled in by the viewer together with the two pointers and the pixel
		// byte count.
		this.coreviewer.RenderMJPEGSampleDec1Flip(sampledata, samplesize - headeroffset, headeroffset, 0, ref width, ref height, ref infopointer, ref datapointer, ref datasize, 0);
		}
	catch(System.Exception) { renderexceptionflag = true; }
	if(renderexceptionflag) {
		// Restore resets the viewer after a failed render, and any exception it throws is ignored.
		try { this.coreviewer.Restore(); } catch {  }
		}
	// Keeps sampledata reachable until the native call has returned.
	GC.KeepAlive(sampledata);
	if(renderexceptionflag || datasize == 0) return donebufferstate;
	donebufferstate.infopointer = new IntPtr(infopointer);
	donebufferstate.datapointer = new IntPtr(datapointer);
	donebufferstate.datasize = datasize;
	return donebufferstate;
	}



public BufferState DecodeSampleBitmap(int headeroffset, byte[] sampledata, int samplesize, ref int width, ref int height) {
	PointerState donepointerstate = this.DecodeSamplePointer(headeroffset, sampledata, samplesize, ref width, ref height);
	// A zero info pointer means DecodeSamplePointer produced no frame, so no bitmap is built.
	if(donepointerstate.infopointer == IntPtr.Zero) return null;
	// Example: 6220800 pixel bytes give a file size of 6220854, written at offset 2. The pixel
	// data starts at offset 54, after the 14-byte BMP file header and the 40-byte info header.
	int recomputedsize = 54 + donepointerstate.datasize;
	int datastartindex = 54;
	this.decodedbitmap = this.bufferrecycler.GetBuffer(recomputedsize);
	this.decodedbitmap.bufferdata[0] = (byte)'B';
	this.decodedbitmap.bufferdata[1] = (byte)'M';
	// Bytes 6 to 9 are the reserved BMP header fields and must be zero.
	this.decodedbitmap.bufferdata[6] = (byte)0;
	this.decodedbitmap.bufferdata[7] = (byte)0;
	this.decodedbitmap.bufferdata[8] = (byte)0;
	this.decodedbitmap.bufferdata[9] = (byte)0;
	Buffer.BlockCopy(BitConverter.GetBytes(recomputedsize), 0, this.decodedbitmap.bufferdata, 2, 4);
	Buffer.BlockCopy(BitConverter.GetBytes(datastartindex), 0, this.decodedbitmap.bufferdata, 10, 4);
	Marshal.Copy(donepointerstate.infopointer, this.decodedbitmap.bufferdata, Constants.BITMAPFILEHEADERSIZE, Constants.BITMAPINFOHEADERSIZE);
	Marshal.Copy(donepointerstate.datapointer, this.decodedbitmap.bufferdata, datastartindex, donepointerstate.datasize);
	return this.decodedbitmap;
	}
}
}
