/*
 * Decodes compressed audio samples through a native MPEG player. The player is reopened whenever
 * the codec subtype changes and, for most subtypes, whenever the sample size changes.
 * DecodeAudioSample reads the subtype, timestamp and flags from each sample's 28-byte header,
 * calls closecore and opencore when needed, and passes the rest of the sample to the player. The
 * decoded output is copied from native memory into a byte array that is reused between calls.
 */
using System;
using System.Runtime.InteropServices;
using belnotec;
using syvaro;




namespace telnotro
{
public class cDSOUNDDecoder
{
CmpegplayerClass coreplayer;
SAMPLEAUDIOSUBTYPE audiosubtype;
int audiosamplesize;
bool audiostatus;	/// 0 - closed, 1 - open
/// <summary>
/// The array returned by DecodeAudioSample is kept here and overwritten by the next call that
/// produces output of the same size.
/// </summary>
byte[] decodeddata;


public cDSOUNDDecoder() {
	this.coreplayer = new CmpegplayerClass();
	this.audiostatus = false;
	}



public void Close() {
	this.closecore();
	}



/// @condition samplesize >= 36
///, because av data at least needs 36 bytes as its header size
public byte[] DecodeAudioSample(byte[] sampledata, int samplesize) {
	/// codec changed check
	SAMPLEAUDIOSUBTYPE curaudiosubtype = (SAMPLEAUDIOSUBTYPE)sampledata[2];
	// The header is read as: subtype byte at offset 2, 64-bit timestamp at offset 6 and 16-bit
	// flags at offset 26; the payload starts at offset 28.
	short flags = BitConverter.ToInt16(sampledata, 26);
	long pts = BitConverter.ToInt64(sampledata, 6);
	bool codecchanged = false;
	if(curaudiosubtype != this.audiosubtype) { codecchanged = true; }
	// Subtypes 20 to 38 are opened without a size, so a size change reopens the player only for
	// other subtypes.
	if(samplesize != this.audiosamplesize) { if((int)curaudiosubtype < 20 || (int)curaudiosubtype > 38) { codecchanged = true; } }
	if(codecchanged == true) {
		this.closecore();
		this.audiosubtype = curaudiosubtype;
		this.audiosamplesize = samplesize;
		this.opencore();
		}
	if(this.audiostatus == false) return null;	/// maybe closed core
	long infopointer = 0;
	int datasize = 0;
	// Example: a 100-byte sample passes 72 payload bytes starting at index 28.
	this.coreplayer.RenderMPEGAudioSampleDec(flags, sampledata, samplesize - 28, 28, pts, ref infopointer, ref datasize);
	// Keeps sampledata reachable until the native call has returned.
	GC.KeepAlive(sampledata);
	if(datasize == 0) return null;
	if(this.decodeddata == null || this.decodeddata.Length != datasize)
		this.decodeddata = new byte[datasize];
	IntPtr datapointer = new IntPtr(infopointer);
	Marshal.Copy(datapointer, decodeddata, 0, datasize);
	return this.decodeddata;
	}



/// <summary>
/// Maps the subtype to the player's audio type code. An unlisted subtype outside 20 to 38 returns
/// without opening, so audiostatus stays false as closecore left it, and every sample returns null
/// until the subtype changes.
/// </summary>
void opencore() {
	int audiotype;
	switch(this.audiosubtype) {
		case SAMPLEAUDIOSUBTYPE.ACAAC: audiotype = 495; break;
		case SAMPLEAUDIOSUBTYPE.ACAC3: audiotype = 496; break;
		case SAMPLEAUDIOSUBTYPE.ACMP3: audiotype = 751; break;
		case SAMPLEAUDIOSUBTYPE.AC_QCELP: audiotype = 1007; break;
		case SAMPLEAUDIOSUBTYPE.ACMPA: audiotype = 10005; break;
		default:
			if((int)this.audiosubtype >= 20 && (int)this.audiosubtype <= 38) { audiotype = 255; break; }
			return;
		}
	int datasize;
	if(audiotype != 255) {
		datasize = this.audiosamplesize - 28;
		}
	else {
		datasize = 0;
		}
	int val_opencore =  this.coreplayer.Open(audiotype, (int)this.audiosubtype, datasize, 1);
	this.audiostatus = val_opencore == 0;
	}



void closecore() {
	this.coreplayer.Close();
	this.audiosubtype = 0;
	this.audiosamplesize = 0;
	this.audiostatus = false;
	}
}
}
