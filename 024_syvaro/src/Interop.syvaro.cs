/*
 * Declares managed views of a COM object with no managed bodies: a dual interface taking byte
 * arrays, rectangles, float triples and 64-bit handles, a dispatch-only callback interface, and
 * two delegates whose parameter lists copy those callbacks. Calls reach the COM object once it is
 * cast to these interfaces, and outputs come back through ref parameters or callbacks.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace syvaro
{
    /// <summary>
    /// With no InterfaceType attribute the runtime treats this as a dual interface and calls it
    /// through the vtable, whose slots follow declaration order, so members must not be reordered
    /// or inserted in between. Without PreserveSig, a failing HRESULT is raised as an exception and
    /// each int result is the method's return value.
    /// </summary>
    [ComImport()]
    [Guid("E5234FAC-DA4E-4965-A592-C9CD867FB1B5")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface Impegviewer
    {
        /// <summary>
        /// nativewidth and nativeheight are passed by reference, so whatever the callee writes into
        /// them is visible to the caller after the call.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int Open([In] int mediatypeid, [In] long handle, [In][MarshalAs(UnmanagedType.LPArray, SizeConst = 1, SizeParamIndex = 0)] byte[] mediatype, [In] int mediatypesize, [In] int screenx, [In] int screeny, ref int nativewidth, ref int nativeheight);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Close();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int RenderMPEGVideoSample([In] short sampleflags, [In][MarshalAs(UnmanagedType.LPArray, SizeConst = 1, SizeParamIndex = 0)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, [In] long starttime, [In] long stoptime);

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetVideoDestination([In] int x, [In] int y, [In] int width, [In] int height);

        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetVideoSource([In] int x, [In] int y, [In] int width, [In] int height);

        [DispId(6)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int RepaintVideo();

        [DispId(7)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void ChangeDisplayMode();

        [DispId(8)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Snapshot();

        [DispId(11)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int Prepare([In] long handle);

        [DispId(12)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int Unprepare();

        /// <summary>
        /// Takes the same parameters as Open, with a leading renderer value added.
        /// </summary>
        [DispId(13)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int Open2([In] int renderer, [In] int mediatypeid, [In] long handle, [In][MarshalAs(UnmanagedType.LPArray, SizeConst = 1, SizeParamIndex = 0)] byte[] mediatype, [In] int mediatypesize, [In] int screenx, [In] int screeny, ref int nativewidth, ref int nativeheight);

        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int Restore();

        /// <summary>
        /// lensprofiledata is marshaled as a native array whose declared constant size is three
        /// floats.
        /// </summary>
        [DispId(15)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetupDewarpEffect([In][MarshalAs(UnmanagedType.LPArray, SizeConst = 3, SizeParamIndex = 0)] float[] lensprofiledata, [In] int tiltorientation, [In] int outputwidth);

        [DispId(16)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetupDewarpComposition([In] int composition);

        [DispId(17)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetInitialDewarpPosition([In] float panstep, [In] float tiltstep, [In] float zoomstep);

        [DispId(18)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetDewarpPosition([In] float panstep, [In] float tiltstep, [In] float zoomstep);

        /// <summary>
        /// All three steps are passed by reference so the callee can fill them in; callers read
        /// them after the call returns.
        /// </summary>
        [DispId(19)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int GetDewarpPosition(ref float panstep, ref float tiltstep, ref float zoomstep);

        /// <summary>
        /// Takes the same parameters as Open2, with colorspace inserted after mediatypeid.
        /// </summary>
        [DispId(20)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int Open3([In] int renderer, [In] int mediatypeid, [In] int colorspace, [In] long handle, [In][MarshalAs(UnmanagedType.LPArray, SizeConst = 1, SizeParamIndex = 0)] byte[] mediatype, [In] int mediatypesize, [In] int screenx, [In] int screeny, ref int nativewidth, ref int nativeheight);

        /// <summary>
        /// Takes the same parameters as SetupDewarpEffect, with a trailing aspectratio.
        /// </summary>
        [DispId(21)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetupDewarpEffect2([In][MarshalAs(UnmanagedType.LPArray, SizeConst = 3, SizeParamIndex = 0)] float[] lensprofiledata, [In] int tiltorientation, [In] int outputwidth, [In] int aspectratio);

        /// <summary>
        /// Takes the same parameters as RenderMPEGVideoSample, without the starttime and stoptime
        /// arguments.
        /// </summary>
        [DispId(22)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int RenderMPEGVideoSample2([In] short sampleflags, [In][MarshalAs(UnmanagedType.LPArray, SizeConst = 1, SizeParamIndex = 0)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp);

        /// <summary>
        /// bitmapinfo, bitmapdata and bitmapdatasize are passed by reference, so the callee's
        /// values come back to the caller, the first two as 64-bit integers.
        /// </summary>
        [DispId(23)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int RenderMPEGVideoSampleDec1([In] short sampleflags, [In][MarshalAs(UnmanagedType.LPArray, SizeConst = 1, SizeParamIndex = 0)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref long bitmapinfo, ref long bitmapdata, ref int bitmapdatasize);

        /// <summary>
        /// Differs from RenderMPEGVideoSampleDec1 by dropping bitmapinfo and adding bitmapchannels
        /// and keyframe, all passed by reference like the other outputs.
        /// </summary>
        [DispId(24)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int RenderMPEGVideoSampleDec2([In] short sampleflags, [In][MarshalAs(UnmanagedType.LPArray, SizeConst = 1, SizeParamIndex = 0)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref long bitmapdata, ref int bitmapdatasize, ref int bitmapchannels, ref int keyframe);
    }

    /// <summary>
    /// Marked IsIDispatch, so calls on this interface are routed by DispId through IDispatch rather
    /// than by vtable slot; the DispId values, not the declaration order, decide which member a
    /// call reaches.
    /// </summary>
    [ComImport()]
    [Guid("597C409C-BE6D-4382-BA16-1C371FC6D536")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface _ImpegviewerEvents
    {
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnSnapshot([In] long snapshotdata, [In] int snapshotdatasize, [In] long timestamp);

        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnSnapshot2([In] long snapshotheader, [In] long snapshotdata, [In] int snapshotdatasize, [In] long timestamp);
    }

    /// <summary>
    /// Parameter list matches OnSnapshot2 exactly so a handler of this type can take that
    /// callback's arguments; ComVisible(false) keeps the delegate out of COM type export.
    /// </summary>
    [ComVisible(false)]
    public delegate void _ImpegviewerEvents_OnSnapshot2EventHandler([In] long snapshotheader, [In] long snapshotdata, [In] int snapshotdatasize, [In] long timestamp);

    /// <summary>
    /// Parameter list matches OnSnapshot exactly, one argument fewer than the OnSnapshot2 delegate,
    /// and it is likewise kept out of COM type export.
    /// </summary>
    [ComVisible(false)]
    public delegate void _ImpegviewerEvents_OnSnapshotEventHandler([In] long snapshotdata, [In] int snapshotdatasize, [In] long timestamp);
}
