/*
 * COM interface of the native player object. The Guid is its interface ID, and CmpegplayerClass
 * implements it with matching signatures and DispIds. Because the interface is ComImport, the
 * order of its members sets the vtable slots the runtime calls through. Inserting, removing or
 * reordering members would make calls land on the wrong native method. Without PreserveSig, a
 * failed native result is raised as a COMException, and the declared int is the method's return
 * value.
 */
namespace syvaro {
    [System.Runtime.InteropServices.TypeLibTypeAttribute((System.Int16)(4160))]
    [System.Runtime.InteropServices.GuidAttribute("ACD83925-47F1-46B9-A503-B0940BF78C29")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface Impegplayer {
        
        /// <summary>
        /// The DispId and signature must stay identical to CmpegplayerClass.Open, or the class no
        /// longer maps onto this slot.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        int Open([System.Runtime.InteropServices.In()] int formattag, [System.Runtime.InteropServices.In()] int subtype, [System.Runtime.InteropServices.In()] int datasize, [System.Runtime.InteropServices.In()] int callbackmode);
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        void Close();
        
        /// <summary>
        /// The byte array is passed as a native pointer. sampledatasize and sampledataoffset are
        /// separate arguments, and no managed code checks them against the array's length.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        int RenderMPEGAudioSample([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp, [System.Runtime.InteropServices.In()] long starttime, [System.Runtime.InteropServices.In()] long stoptime);
        
        /// <summary>
        /// Left and right levels are independent ints passed straight to native code.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        void SetVolume([System.Runtime.InteropServices.In()] int leftvolumelevel, [System.Runtime.InteropServices.In()] int rightvolumelevel);
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        void Reset();
        
        /// <summary>
        /// Follows Reset both in declaration order and in DispId. Its parameters are those of
        /// RenderMPEGAudioSample without the start and stop times.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        int RenderMPEGAudioSample2([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp);
        
        /// <summary>
        /// rawdata and rawdatasize are ref, so the native side writes results back into the
        /// caller's variables. Their types, 64-bit and 32-bit, must match the native declaration
        /// exactly.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        int RenderMPEGAudioSampleDec([System.Runtime.InteropServices.In()] short sampleflags, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [System.Runtime.InteropServices.In()] int sampledatasize, [System.Runtime.InteropServices.In()] int sampledataoffset, [System.Runtime.InteropServices.In()] long absolutetimestamp, ref long rawdata, ref int rawdatasize);
    }
}
