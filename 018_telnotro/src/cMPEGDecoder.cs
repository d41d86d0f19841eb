/*
 * Decodes compressed video samples of one fixed media type through a native MPEG viewer, and can
 * wrap each decoded frame as an in-memory BMP. Configuration samples carry the media type.
 * DecodeSamplePointer parses that type, and when it is new or different, or the reset counter has
 * run out, it closes the viewer, keeps a deep copy and calls opencore. opencore picks codec
 * settings through the configure methods and the GPU manager before opening the viewer. Frame
 * samples are decoded only while mpegstatusex is 1, that is, after a configuration sample has been
 * accepted and before any later render exception.
 */
using System;
using System.Runtime.InteropServices;
using belnotec;
using syvaro;
using dalbemex;




namespace telnotro
{
public class cMPEGDecoder
{
/// <summary>
/// Number of configuration samples after which the viewer is reopened even if the media type is
/// unchanged: 60 * 60 = 3600. MJPG streams use 1800 * 60 = 108000 instead.
/// </summary>
const int RESETINTERVAL = 60 * 60;

Cmpegviewer coreviewer;
cMediaType actualmediatype;
int nativewidth;
int nativeheight;
int mpegstatusex;	/// 0 - none, 1 - open
/// <summary>
/// Counts configuration samples since the last reopen and is compared against the reset interval in
/// DecodeSamplePointer.
/// </summary>
int resetcounter;
BufferState decodedbitmap;
BufferRecycler bufferrecycler;
cGPUManager gpumanager;
int optionusegpu;
int optionhighfps;
int optiongpuwidth;
int optiongpuheight;
sSize optiontargetsize;
int optioncudaindex;
int colorspace;	/// 0 - rgb, 1 - yuv



public cMPEGDecoder(cTimer timer, bool isbuffersynchronous, cGPUManager manager, int videotypeid, int usegpu, int highfps, int gpuwidth, int gpuheight, int cudaindex, sSize targetsize) {
	this.bufferrecycler = new BufferRecycler(timer, isbuffersynchronous);
	this.gpumanager = manager;
	this.actualmediatype = new cMediaType();
	this.actualmediatype.mediatypeid = videotypeid;
	this.optionusegpu = usegpu;
	this.optionhighfps = highfps;
	this.optiongpuwidth = gpuwidth;
	this.optiongpuheight = gpuheight;
	this.optioncudaindex = cudaindex;
	this.optiontargetsize = targetsize;
	this.coreviewer = new CmpegviewerClass();
	}



public void Close() {
	this.coreviewer.Close();
	this.resetvariables();
	this.bufferrecycler.Close();
	}



/// <summary>
/// Runs the MJPG configuration in test mode starting from a bitrate of 10000000. If no GPU unit
/// overrides it, the bitrate stays at 10000000 and the result is false, so a true result needs the
/// manager to return at least 20054016.
/// </summary>
public bool TryConfigureMJPG(int videowidth, int videoheight) {
	int bitrate = 10000000;
	this.configureMJPG(videowidth, videoheight, ref bitrate, true);
	return bitrate >= 20054016;
	}



/// <summary>
/// @condition samplesize >= 36
/// , because av data at least needs 36 bytes as its header size
/// </summary>
/// <param name="sampledata"></param>
/// <param name="samplesize"></param>
/// <param name="options"></param>
/// <returns></returns>
public PointerState DecodeSamplePointer(int headeroffset, short samplesubtype, short sampleflags, byte[] sampledata, int samplesize, int options, ref int width, ref int height) {
	PointerState donebufferstate;
	int mediatypeid;
	bool isvidstream;
	cMediaType mediatype;
	int resetinterval;
	donebufferstate = new PointerState();
	// Read position of the payload inside sampledata. It starts after the caller's header and is
	// moved past, or back over, the media type data below.
	var index = headeroffset;
	mediatypeid = (int)cCommon.GetVideoType((SAMPLEVIDEOSUBTYPE)samplesubtype);
	if(mediatypeid != this.actualmediatype.mediatypeid) {	/// sample sub type doesn't match to the actual type
		return donebufferstate;
		}
	isvidstream = true;
	// Only these subtypes carry media type data; every other subtype of the matching type is
	// treated as frame data.
	switch((SAMPLEVIDEOSUBTYPE)samplesubtype) {
		case SAMPLEVIDEOSUBTYPE.VideoConfiguration: break;
		case SAMPLEVIDEOSUBTYPE.VideoConfigurationMJPG: break;
		case SAMPLEVIDEOSUBTYPE.VideoConfigurationH265: break;
		case SAMPLEVIDEOSUBTYPE.NoVideo: break;
		default: isvidstream = false; break;
		}
	if(!isvidstream) {
		// Frame data that arrives before any accepted configuration sample, or after a render
		// exception, is dropped.
		if(this.mpegstatusex == 0) {
			return donebufferstate;
			}
		}
	else {
		if(mediatypeid != (int)SAMPLEVIDEOTYPE.VTMJPG) mediatype = cMediaType.FromDataShallow(mediatypeid, sampledata, headeroffset);
		else mediatype = cMediaType.FromMJPEGVideo(width, height);	/// if the media type is MJPG, we don't have full info for width and height, however, we can handle it by default configuration (fullhd)
		resetinterval = RESETINTERVAL;
		// MJPG streams reopen after a longer interval and always render with flags 0x111 instead
		// of the caller's flags.
		if(mediatypeid == (int)SAMPLEVIDEOTYPE.VTMJPG) { resetinterval = 1800 * 60; sampleflags = 0x111; }
		// A media type that cannot be parsed disables decoding until the next valid configuration
		// sample.
		if(mediatype == null) {
			this.mpegstatusex = 0;
			return donebufferstate;
			}
		// Skips the media type block, so that when no reopen happens, rendering starts at the
		// frame bytes that follow it.
		index += mediatype.GetSampleDataOffset();
		this.mpegstatusex = 1;
		this.resetcounter++;
		bool mediatypechanged = false;
		// A mediaseries of 0 means no type has been opened since the last reset, so the first
		// configuration sample always opens the core.
		if(this.actualmediatype.mediaseries == 0) {
			mediatypechanged = true;
			}
		else {
			mediatypechanged = this.actualmediatype.IsDifferentFrom(mediatype);
			}
		if(mediatypechanged || resetcounter >= resetinterval) {
			this.resetcounter = 0;
			this.coreviewer.Close();
			this.resetvariables();
			mediatype.MakeDeep();
			this.actualmediatype = mediatype;
			this.mpegstatusex = 1;
			this.opencore();	/// makes configuration and opens the core
			// After a reopen the decoder is also fed the media configuration bytes, so the index
			// moves back by mediaconfigsize. Example: headeroffset 36, sample data offset 40 and
			// config size 24 give a render start of 36 + 40 - 24 = 52.
			index -= this.actualmediatype.mediaconfigsize;
			}
		}
	bool renderexceptionflag = false;
	long infopointer = 0;
	long datapointer = 0;
	int datasize = 0;
	try {
		// The length passed is everything from index to samplesize. The native call fills in the
		// frame info pointer, the pixel pointer and the pixel byte count.
		this.coreviewer.RenderMPEGVideoSampleDec1(sampleflags, sampledata, samplesize - index, index, 0, ref infopointer, ref datapointer, ref datasize);
		}
	catch(System.Exception) {
		renderexceptionflag = true;
		}
	// Any exception from the native render resets the viewer with Restore, ignoring Restore's own
	// failure. It also clears mpegstatusex, so frame samples wait for the next configuration
	// sample.
	if(renderexceptionflag) {
		try { this.coreviewer.Restore(); } catch {  }
		this.mpegstatusex = 0;
		}
	// Keeps sampledata reachable until the native call has returned.
	GC.KeepAlive(sampledata);
	// The reported size is always the native size from the last successful open, or zero after a
	// reset, even when no frame is returned.
	width = nativewidth;
	height = nativeheight;
	if(renderexceptionflag || datasize == 0) {
		return donebufferstate;
		}
	donebufferstate.infopointer = new IntPtr(infopointer);
	donebufferstate.datapointer = new IntPtr(datapointer);
	donebufferstate.datasize = datasize;
	return donebufferstate;
	}



public BufferState DecodeSampleBitmap(int headeroffset, short samplesubtype, short sampleflags, byte[] sampledata, int samplesize, int options, ref int width, ref int height) {
	PointerState donepointerstate = this.DecodeSamplePointer(headeroffset, samplesubtype, sampleflags, sampledata, samplesize, options, ref width, ref height);
	// A zero info pointer means DecodeSamplePointer produced no frame, so no bitmap is built.
	if(donepointerstate.infopointer == IntPtr.Zero) return null;
	// 54 bytes cover the 14-byte BMP file header and the 40-byte info header that come before the
	// pixels. Example: 8294400 pixel bytes give a file size of 8294454.
	int recomputedsize = 54 + donepointerstate.datasize;
	int datastartindex = 54;
	// The buffer comes from the recycler and is also kept in decodedbitmap until the next call
	// replaces it.
	this.decodedbitmap = this.bufferrecycler.GetBuffer(recomputedsize);
	this.decodedbitmap.bufferdata[0] = (byte)'B';
	this.decodedbitmap.bufferdata[1] = (byte)'M';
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



/// <summary>
/// Builds the decoder's media configuration from actualmediatype and opens the viewer. The codec
/// settings chosen here also set colorspace, which is passed to Open3.
/// </summary>
void opencore() {
	byte[] mediadata;
	int mediadatasize;
	SAMPLEVIDEOTYPE videotype;
	int videowidth, videoheight;
	int bitrate;
	sSize size;
	float aspectratio;
	int val_opencore;	/// c++ CmpegviewerClass::Open와 반환값 일치함. 0: ok
	int width = 0, height = 0;
	/// 단수/복수 미디어 데이터 매칭, 코덱별 해상도와 비트레이트 추정치 계산
	mediadata = null;
	mediadatasize = 0;
	switch(this.actualmediatype.mediaseries) {
		case 1:	/// 단 - 28, 36바이트
			/// +++++++++++++++++++ mediatypedata: 압축 헤더, mediatypesize: 압축 헤더 크기
			mediadata = cStreamCompress.Decompress(this.actualmediatype.mediatypedata, 0, ref mediadatasize);
			break;
		case 100:	/// 복 - 44바이트 이상
			// Series 100 stores only the codec, width and height. The configure methods may
			// replace the default 10000000 bitrate with a GPU decoder rate before the long form is
			// built.
			videotype = 0; videowidth = 0; videoheight = 0;
			bitrate = 10000000;
			cCommon.ParseShortMediaTypeData(this.actualmediatype.mediatypedata, ref videotype, ref videowidth, ref videoheight);
			switch(videotype) {
				case SAMPLEVIDEOTYPE.VTH264:
					this.configureH264(videowidth, videoheight, ref bitrate);
					break;
				case SAMPLEVIDEOTYPE.VTH265:
					this.configureH265(videowidth, videoheight, ref bitrate);
					break;
				case SAMPLEVIDEOTYPE.VTMJPG:
					this.configureMJPG(videowidth, videoheight, ref bitrate, false);
					break;
				}
			size = this.optiontargetsize;
			// A target that has only a width gets a height from the source aspect ratio. Example:
			// width 640 for a 1920x1080 source gives 1920/1080 = 1.778 and a height of 640/1.778 =
			// 360. A portrait or square source such as 1080x1920, or an unknown 0x0 size, gets a
			// height of 640.
			if(size.width > 0 && size.height == 0) {
				if(videoheight >= videowidth) {
					size.height = size.width;
					}
				else {
					aspectratio = (float)videowidth / (float)videoheight;
					size.height = (int)Math.Round((double)((float)size.width / aspectratio));
					}
				}
			mediadatasize = cCommon.CreateLongMediaTypeData(ref mediadata, videotype, videowidth, videoheight, bitrate, size);
			break;
		}
	// Any other mediaseries value opens the viewer with null data and size 0.
	val_opencore = this.coreviewer.Open3(0, this.actualmediatype.mediatypeid, this.colorspace, 0, mediadata, mediadatasize, 0, 0, ref width, ref height);
	GC.KeepAlive(mediadata);
	// On a negative result, nativewidth and nativeheight keep the zeros that resetvariables set
	// just before this call.
	if(val_opencore < 0) return;
	this.nativewidth = width;
	this.nativeheight = height;
	}



/// <summary>
/// Clears state before a reopen or close but keeps mediatypeid, because DecodeSamplePointer
/// compares every sample's type against it.
/// </summary>
void resetvariables() {
	this.mpegstatusex = 0;
	int prevmediatypeid = this.actualmediatype.mediatypeid;
	this.actualmediatype.Reset();
	this.actualmediatype.mediatypeid = prevmediatypeid;
	this.nativewidth = 0;
	this.nativeheight = 0;
	}



/// <summary>
/// Colorspace is always 0 for H.264. The GPU is considered only when the options request it and the
/// video reaches the GPU width or height threshold.
/// </summary>
void configureH264(int videowidth, int videoheight, ref int bitrate) {
	int usegpu = 0;
	int testcodec = 0;
	int testscale = 1;
	int index = 0;
	bool rateoverride = false;
	this.colorspace = 0;
	if((this.optionusegpu == 1 && this.optionhighfps == 1) || this.optionusegpu == 2) {
		if(videowidth >= this.optiongpuwidth || videoheight >= this.optiongpuheight) {
			cGPUUnit unit;
			if(this.optioncudaindex == -1) {
				// A cuda index of -1 lets the manager choose a unit; any other value asks for that
				// specific unit.
				unit = this.gpumanager.GetUnitDynamic(SAMPLEVIDEOTYPE.VTH264, false, true);
				}
			else {
				unit = this.gpumanager.GetUnitStatic(SAMPLEVIDEOTYPE.VTH264, this.optioncudaindex);
				}
			// A unit with code "I" keeps the CPU path and leaves the incoming bitrate untouched.
			if(unit.code == "I") usegpu = 0;
			else {
				usegpu = 2;
				testcodec = unit.options;
				// Bit 0x8 is added whenever a target size is configured.
				if(!this.optiontargetsize.IsEmpty()) testcodec |= 0x8;
				index = unit.index;
				rateoverride = true;
				}
			}
		}
	if(rateoverride) bitrate = this.gpumanager.GetBitrateForDecoder(usegpu, testcodec, testscale, index);
	}



/// <summary>
/// Unlike H.264 and MJPG, the GPU unit is requested on every open regardless of the GPU options,
/// cuda index or video size. A GPU unit also switches colorspace to 1.
/// </summary>
void configureH265(int videowidth, int videoheight, ref int bitrate) {
	int usegpu = 1;
	int testcodec = 0;
	int testscale = 1;
	int index = 0;
	bool rateoverride = false;
	cGPUUnit unit = this.gpumanager.GetUnitDynamic(SAMPLEVIDEOTYPE.VTH265, false, false);
	if(unit.code == "I") {
		this.colorspace = 0;
		usegpu = 1;	/// go to cpu mode
		}
	else {
		this.colorspace = 1;
		usegpu = 2;
		testcodec = unit.options;
		index = unit.index;
		rateoverride = true;
		}
	if(rateoverride) bitrate = this.gpumanager.GetBitrateForDecoder(usegpu, testcodec, testscale, index);
	}



/// 여기서 videowidth, videoheight는 mjpgdecoder에서 전송 데이터 다시 받을 때 헤더로 알아낸 너비, 높이 값, 임베디드 미디어 데이터에는 MJPG의 경우 너비, 높이가 없기 때문에 디코더 단계에서 M,T 스푸핑 값을 읽게 됨(즉 0을 읽음). 때문에 디폴트 너비, 높이 값이 너비, 높이로 간주됨.
void configureMJPG(int videowidth, int videoheight, ref int bitrate, bool test) {
	// Always reports GPU mode 2 to the bitrate query. When test is false, as in the call from
	// opencore, the option and size checks are bypassed so a unit is always requested.
	int usegpu = 2;
	int testcodec = 0;
	int testscale = 1;
	int index = 0;
	bool rateoverride = false;
	if((this.optionusegpu == 1 && this.optionhighfps == 1) || this.optionusegpu == 2 || test == false) {	/// opencore를 통하지 않을 경우는 무조건 GPU를 검사한다
		if(videowidth >= this.optiongpuwidth || videoheight >= this.optiongpuheight || test == false) {
			cGPUUnit unit;
			if(this.optioncudaindex == -1) {
				unit = this.gpumanager.GetUnitDynamic(SAMPLEVIDEOTYPE.VTMJPG, test, false);
				}
			else {
				unit = this.gpumanager.GetUnitStatic(SAMPLEVIDEOTYPE.VTMJPG, this.optioncudaindex);
				}
			if(!(unit.code == "I")) {
				testcodec = unit.options;
				// Bit 0x2 is always added to the unit's options for MJPG.
				testcodec |= 0x2;
				if(!this.optiontargetsize.IsEmpty()) testcodec |= 0x8;
				index = unit.index;
				rateoverride = true;
				}
			}
		}
	if(rateoverride) bitrate = this.gpumanager.GetBitrateForDecoder(usegpu, testcodec, testscale, index);
	}
}
}
