/*
 * Managed face of the native viewer object. Creating a CmpegviewerClass creates the COM object
 * with the class ID in the Guid attribute, and each extern method forwards straight to it. The
 * methods cover opening a video stream onto a window handle (three Open variants), feeding
 * samples, choosing source and destination rectangles, repainting, display mode, snapshots, window
 * preparation, and dewarp setup and position. A failing native call surfaces as a COMException
 * because PreserveSig is not set, and each int result is the method's own return value. The object
 * raises the _ImpegviewerEvents interface named in ComSourceInterfaces, which the viewer sink
 * helper implements.
 */
namespace syvaro {
    [System.Runtime.InteropServices.ComSourceInterfacesAttribute("syvaro._ImpegviewerEvents\0\0")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((System.Int16)(1026))]
    [System.Runtime.InteropServices.GuidAttribute("36C7C20E-2140-4C6F-A606-0B326FDEFF2E")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public class CmpegviewerClass : Impegviewer, Cmpegviewer, _ImpegviewerEvents_Event {
        
        /// <summary>
        /// The window handle travels as a 64-bit long. The media type is a byte array whose length
        /// goes separately in mediatypesize, and screenx and screeny go in by value. nativewidth
        /// and nativeheight are ref, so the native call writes two values back into the caller's
        /// variables.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        public virtual extern int Open([System.Runtime.InteropServices.In()] int mediatypeid, [System.Runtime.InteropServices.In()] long handle, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] mediatype, [System.Runtime.InteropServices.In()] int mediatypesize, [System.Runtime.InteropServices.In()] int screenx, [System.Runtime.InteropServices.In()] int screeny, ref int nativewidth, ref int nativeheight);
        
        /// <summary>
        /// Close takes no arguments and returns nothing; a failure arrives only as an exception.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        public virtual extern void Close();
        
        /// <summary>
        /// Takes one sample as an array with a separate size and offset, plus flags and three
        /// 64-bit times. The array goes to native code as a pointer, and nothing here checks size
        /// and offset against its length.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        public virtual extern int RenderMPEGVideoSample([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp, [System.Runtime.InteropServices.In()] long starttime, [System.Runtime.InteropServices.In()] long stoptime);
        
        /// <summary>
        /// Takes four ints, x, y, width and height, by value. SetVideoSource has the identical
        /// shape, so calling the wrong one compiles and silently sends the rectangle to the other
        /// native method.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        public virtual extern int SetVideoDestination([System.Runtime.InteropServices.In()] int x, [System.Runtime.InteropServices.In()] int y, [System.Runtime.InteropServices.In()] int width, [System.Runtime.InteropServices.In()] int height);
        
        /// <summary>
        /// Has the same parameter shape as SetVideoDestination; only the DispId and the native
        /// method differ.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        public virtual extern int SetVideoSource([System.Runtime.InteropServices.In()] int x, [System.Runtime.InteropServices.In()] int y, [System.Runtime.InteropServices.In()] int width, [System.Runtime.InteropServices.In()] int height);
        
        /// <summary>
        /// Takes no arguments; the int is whatever the native method returns.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        public virtual extern int RepaintVideo();
        
        /// <summary>
        /// Takes no arguments and returns nothing, so the caller gets no status beyond a possible
        /// exception.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        public virtual extern void ChangeDisplayMode();
        
        /// <summary>
        /// Takes no arguments and returns no value, so the call's own outcome reaches the caller
        /// only as a possible exception.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        public virtual extern void Snapshot();
        
        /// <summary>
        /// Takes a handle as a 64-bit long, as the Open variants do.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(11)]
        public virtual extern int Prepare([System.Runtime.InteropServices.In()] long handle);
        
        /// <summary>
        /// Takes no arguments; the int comes straight from the native method.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(12)]
        public virtual extern int Unprepare();
        
        /// <summary>
        /// Same as Open with one extra leading int, renderer. Every other parameter keeps its
        /// position and marshaling.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        public virtual extern int Open2([System.Runtime.InteropServices.In()] int renderer, [System.Runtime.InteropServices.In()] int mediatypeid, [System.Runtime.InteropServices.In()] long handle, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] mediatype, [System.Runtime.InteropServices.In()] int mediatypesize, [System.Runtime.InteropServices.In()] int screenx, [System.Runtime.InteropServices.In()] int screeny, ref int nativewidth, ref int nativeheight);
        
        /// <summary>
        /// Takes no arguments; the int comes straight from the native method.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(14)]
        public virtual extern int Restore();
        
        /// <summary>
        /// lensprofiledata is a float array passed to native code as a pointer. tiltorientation and
        /// outputwidth are plain ints passed by value.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(15)]
        public virtual extern int SetupDewarpEffect([System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 3)] float[] lensprofiledata, [System.Runtime.InteropServices.In()] int tiltorientation, [System.Runtime.InteropServices.In()] int outputwidth);
        
        /// <summary>
        /// Takes one int by value; any meaning of its values is decided natively.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(16)]
        public virtual extern int SetupDewarpComposition([System.Runtime.InteropServices.In()] int composition);
        
        /// <summary>
        /// Has the same three floats as SetDewarpPosition. The two differ only in DispId and the
        /// native method called, so mixing them up compiles without complaint.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(17)]
        public virtual extern int SetInitialDewarpPosition([System.Runtime.InteropServices.In()] float panstep, [System.Runtime.InteropServices.In()] float tiltstep, [System.Runtime.InteropServices.In()] float zoomstep);
        
        /// <summary>
        /// Takes pan, tilt and zoom as floats passed by value.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(18)]
        public virtual extern int SetDewarpPosition([System.Runtime.InteropServices.In()] float panstep, [System.Runtime.InteropServices.In()] float tiltstep, [System.Runtime.InteropServices.In()] float zoomstep);
        
        /// <summary>
        /// All three parameters are ref, so the native call writes the current values into the
        /// caller's variables. C# requires those variables to be assigned before the call.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(19)]
        public virtual extern int GetDewarpPosition(ref float panstep, ref float tiltstep, ref float zoomstep);
        
        /// <summary>
        /// Puts renderer first and adds colorspace between mediatypeid and handle. Because several
        /// neighbouring parameters are ints, passing arguments in Open or Open2 order here still
        /// compiles but lands values in the wrong slots.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(20)]
        public virtual extern int Open3([System.Runtime.InteropServices.In()] int renderer, [System.Runtime.InteropServices.In()] int mediatypeid, [System.Runtime.InteropServices.In()] int colorspace, [System.Runtime.InteropServices.In()] long handle, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] mediatype, [System.Runtime.InteropServices.In()] int mediatypesize, [System.Runtime.InteropServices.In()] int screenx, [System.Runtime.InteropServices.In()] int screeny, ref int nativewidth, ref int nativeheight);
        
        /// <summary>
        /// Same as SetupDewarpEffect with an extra aspectratio int at the end.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(21)]
        public virtual extern int SetupDewarpEffect2([System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 3)] float[] lensprofiledata, [System.Runtime.InteropServices.In()] int tiltorientation, [System.Runtime.InteropServices.In()] int outputwidth, [System.Runtime.InteropServices.In()] int aspectratio);
        
        /// <summary>
        /// Same as RenderMPEGVideoSample without starttime and stoptime.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(22)]
        public virtual extern int RenderMPEGVideoSample2([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp);
        
        /// <summary>
        /// Takes the same inputs as RenderMPEGVideoSample2. bitmapinfo and bitmapdata (both 64-bit)
        /// and bitmapdatasize are ref, so the native call fills them in the caller's variables.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(23)]
        public virtual extern int RenderMPEGVideoSampleDec1([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp, ref long bitmapinfo, ref long bitmapdata, ref int bitmapdatasize);
        
        /// <summary>
        /// Takes the same inputs as RenderMPEGVideoSample2 but returns four values through ref:
        /// bitmapdata (64-bit), bitmapdatasize, bitmapchannels and keyframe.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(24)]
        public virtual extern int RenderMPEGVideoSampleDec2([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp, ref long bitmapdata, ref int bitmapdatasize, ref int bitmapchannels, ref int keyframe);
    }
}
