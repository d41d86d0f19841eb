/*
 * Managed face of the native player object. Creating a CmpegplayerClass creates the COM object
 * with the class ID in the Guid attribute, and each extern method forwards straight to the native
 * implementation. Opening a stream, feeding audio samples, setting volume, resetting and closing
 * are all native calls, and no state is kept here. Because PreserveSig is not set, a failing
 * native call surfaces as a COMException, and each int result is the method's own return value.
 */
namespace syvaro {
    [System.Runtime.InteropServices.ComSourceInterfacesAttribute("syvaro._ImpegplayerEvents\0\0")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((System.Int16)(1026))]
    [System.Runtime.InteropServices.GuidAttribute("53BBC94D-5C98-4532-9BFF-9EAB37F3A104")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public class CmpegplayerClass : Impegplayer, Cmpegplayer, _ImpegplayerEvents_Event {
        
        /// <summary>
        /// Its DispId and signature match Impegplayer.Open. All four ints pass by value and nothing
        /// here validates them.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        public virtual extern int Open([System.Runtime.InteropServices.In()] int formattag, [System.Runtime.InteropServices.In()] int subtype, [System.Runtime.InteropServices.In()] int datasize, [System.Runtime.InteropServices.In()] int callbackmode);
        
        /// <summary>
        /// Close takes no arguments and returns nothing; a failure arrives only as an exception.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        public virtual extern void Close();
        
        /// <summary>
        /// The byte array is handed to native code as a pointer. sampledatasize and
        /// sampledataoffset travel separately, and nothing on the managed side compares them with
        /// the array's length. It also carries flags and three 64-bit time values.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        public virtual extern int RenderMPEGAudioSample([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp, [System.Runtime.InteropServices.In()] long starttime, [System.Runtime.InteropServices.In()] long stoptime);
        
        /// <summary>
        /// Left and right levels are separate ints passed straight through. Any range limit is
        /// enforced, if at all, by the native side.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        public virtual extern void SetVolume([System.Runtime.InteropServices.In()] int leftvolumelevel, [System.Runtime.InteropServices.In()] int rightvolumelevel);
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        public virtual extern void Reset();
        
        /// <summary>
        /// Takes the same leading parameters as RenderMPEGAudioSample but drops starttime and
        /// stoptime.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        public virtual extern int RenderMPEGAudioSample2([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp);
        
        /// <summary>
        /// Takes the same inputs as RenderMPEGAudioSample2. rawdata (64-bit) and rawdatasize are
        /// ref, so the native call writes values back into the caller's variables, which C#
        /// requires to be assigned before the call.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        public virtual extern int RenderMPEGAudioSampleDec([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp, ref long rawdata, ref int rawdatasize);
    }
}
