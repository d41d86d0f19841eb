/*
 * Exposes the native viewer component to .NET as COM types. CviewerClass is the creatable object,
 * and its extern methods forward to the native code by dispatch ID. Iviewer lists the same members
 * as an interface. Snapshot notifications flow the other way: the event provider looks up a
 * connection point on the component by a fixed interface ID. For each handler added, it advises a
 * new sink helper, which the component calls through OnSnapshot and which forwards to the stored
 * delegate. Removing a handler unadvises its sink by the cookie saved at advise time, and removing
 * the last one releases the connection point so the next add starts over.
 */
namespace atsview2
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;

    /// <summary>
    /// One sink exists per added handler. The component calls OnSnapshot on it, and it forwards the
    /// four values unchanged to the stored delegate.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class _IviewerEvents_SinkHelper : _IviewerEvents
    {
        /// <summary>
        /// Handler this sink forwards to. remove_OnSnapshot finds sinks by comparing against it
        /// with Equals.
        /// </summary>
        public _IviewerEvents_OnSnapshotEventHandler m_OnSnapshotDelegate;
        /// <summary>
        /// Cookie returned by Advise, kept so Unadvise can detach exactly this sink. It stays zero
        /// until add_OnSnapshot stores it.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// The two long values and the size are passed through as given, with no copying or
        /// checking here.
        /// </summary>
        public void OnSnapshot(long snapshotheader, long snapshotdata, int snapshotdatasize, long timestamp)
        {
            // add_OnSnapshot advises the sink before assigning its delegate, so a call arriving in
            // between is dropped here rather than throwing a NullReferenceException.
            if (this.m_OnSnapshotDelegate != null)
            {
                this.m_OnSnapshotDelegate(snapshotheader, snapshotdata, snapshotdatasize, timestamp);
            }
        }

        /// <summary>
        /// Internal, so only code in this assembly creates sinks. The cookie and delegate start
        /// empty and are filled in after Advise succeeds.
        /// </summary>
        internal _IviewerEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_OnSnapshotDelegate = null;
        }
    }

    internal sealed partial class _IviewerEvents_EventProvider : _IviewerEvents_Event, IDisposable
    {
        /// <summary>
        /// Container supplied at construction. Init queries it again each time the connection point
        /// has been released.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Live sinks in the order they were added. It is null after the last handler is removed
        /// and is recreated by Init.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Connection point shared by all sinks. Null means not yet found or already released, and
        /// that is what makes the next add call Init.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Looks up the connection point and starts an empty sink list. It is called only from
        /// add_OnSnapshot, under the lock, when no connection point is held.
        /// </summary>
        private void Init()
        {
            IConnectionPoint RCW;
            // Interface ID built from its 16 raw bytes and passed by reference to
            // FindConnectionPoint.
            Guid gUID = new Guid(new byte[] { 
                0xbb, 0xa6, 0x33, 0xb0, 20, 0xb2, 0x37, 0x41, 0xa8, 0xef, 0x49, 6, 0xdf, 0x7e, 0x51, 0xe0
             });
            // A failed lookup surfaces as an exception from the interop call, leaving
            // m_ConnectionPoint null so a later add tries again.
            this.m_ConnectionPointContainer.FindConnectionPoint(ref gUID, out RCW);
            this.m_ConnectionPoint = RCW;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Each call creates and advises its own sink, so adding the same handler twice gives two
        /// sinks and two calls per snapshot.
        /// </summary>
        public void add_OnSnapshot(_IviewerEvents_OnSnapshotEventHandler handler)
        {
            _IviewerEvents_SinkHelper helper;
            int cookie;
            bool lockTaken = false;
            try
            {
                // Locks on the provider itself, so add and remove cannot interleave on the sink
                // list or on the connection point's lifetime.
                System.Threading.Monitor.Enter(this, ref lockTaken);
                // The first add, and the first add after the last remove, find the connection
                // point again.
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                helper = new _IviewerEvents_SinkHelper();
                cookie = 0;
                // The component may start calling the sink once Advise returns. If Advise throws,
                // the sink is never listed and nothing needs undoing.
                this.m_ConnectionPoint.Advise(helper, out cookie);
                helper.m_dwCookie = cookie;
                helper.m_OnSnapshotDelegate = handler;
                // Listing the sink lets remove_OnSnapshot find it by handler and keeps it
                // referenced from managed code while advised.
                this.m_aEventSinkHelpers.Add(helper);
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Detaches the first sink whose delegate equals the handler. A handler that was never
        /// added, or a null handler, leaves everything unchanged because Equals finds no match.
        /// </summary>
        public void remove_OnSnapshot(_IviewerEvents_OnSnapshotEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                // The list is null before the first add and after the last remove, so a remove at
                // those times does nothing.
                if (this.m_aEventSinkHelpers != null)
                {
                    // count is read before anything is removed. It bounds the scan, and below it
                    // tells whether this was the last sink.
                    int count = this.m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < count)
                    {
                        while (true)
                        {
                            _IviewerEvents_SinkHelper helper = (_IviewerEvents_SinkHelper) this.m_aEventSinkHelpers[index];
                            // Delegate Equals compares target and method, so a handler created
                            // again from the same method and object still matches.
                            if ((helper.m_OnSnapshotDelegate != null) && helper.m_OnSnapshotDelegate.Equals(handler))
                            {
                                // Only one sink is removed per call, so a handler added twice
                                // needs two removes.
                                this.m_aEventSinkHelpers.RemoveAt(index);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // With count 1 read before removal, the list is now empty. For
                                // example, one add followed by one remove releases the connection
                                // point and clears both fields, so the next add runs Init again.
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            index++;
                            if (index >= count)
                            {
                                break;
                            }
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Keeps only the container; no connection point is sought until the first handler is
        /// added. The cast throws InvalidCastException if the object does not implement
        /// IConnectionPointContainer.
        /// </summary>
        public _IviewerEvents_EventProvider(object connectionPointContainer)
        {
            this.m_ConnectionPointContainer = (IConnectionPointContainer) connectionPointContainer;
        }

        /// <summary>
        /// Unadvises every sink and releases the connection point now, then tells the runtime not
        /// to run the finalizer later for this object.
        /// </summary>
        public void Dispose()
        {
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint != null)
                {
                    foreach (_IviewerEvents_SinkHelper helper in this.m_aEventSinkHelpers)
                    {
                        this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                    }
                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                    this.m_ConnectionPoint = null;
                    this.m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Creatable COM class whose extern members are supplied by the runtime and call into the
    /// native component. ComSourceInterfaces names _IviewerEvents as the source of the OnSnapshot
    /// event. The int results are returned as the component gives them.
    /// </summary>
    [ComImport, ClassInterface(ClassInterfaceType.None), Guid("CBB6802F-DD11-4441-AD7B-BE160F1137FE"), ComSourceInterfaces("atsview2._IviewerEvents\0\0"), TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FAggregatable)]
    public class CviewerClass : Iviewer, Cviewer, _IviewerEvents_Event
    {
        /// <summary>
        /// The window handle is typed as a 64-bit long, so a handle held as IntPtr has to be
        /// converted, for example with ToInt64.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int Open([In] long windowhandle);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
        public virtual extern void Close();
        /// <summary>
        /// sampledatasize and sampledataoffset describe where the frame lies inside sampledata.
        /// width and height are passed by reference so the component can write values back into
        /// them.
        /// </summary>
        [DispId(3), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int RenderMJPEGSample([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height);
        [DispId(4), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int SetVideoDestination([In] int x, [In] int y, [In] int width, [In] int height);
        [DispId(5), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int SetVideoSource([In] int x, [In] int y, [In] int width, [In] int height);
        [DispId(6), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int RepaintVideo();
        [DispId(7), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Snapshot();
        /// <summary>
        /// width and height come back only through the out parameters.
        /// </summary>
        [DispId(10), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int OpenCapture(out int width, out int height);
        [DispId(11), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void CloseCapture();
        /// <summary>
        /// data comes back as a long value with size beside it, so this call fills no managed
        /// buffer.
        /// </summary>
        [DispId(12), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int Capture([In] int quality, out long data, out int size);
        [DispId(13), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int Restore();
        /// <summary>
        /// Takes the same first six arguments as RenderMJPEGSample, then extrasize by reference and
        /// the extradata array.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(14)]
        public virtual extern int RenderMJPEGSample2([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref int extrasize, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] extradata);
        [DispId(15), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int AttachDewarpRenderer([In] long windowhandle);
        [DispId(16), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int DetachDewarpRenderer();
        /// <summary>
        /// lensprofiledata is marshalled as a C-style float array. tiltorientation and outputwidth
        /// are plain ints passed as given.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(17)]
        public virtual extern int SetupDewarpEffect([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 3)] float[] lensprofiledata, [In] int tiltorientation, [In] int outputwidth);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(18)]
        public virtual extern int SetupDewarpComposition([In] int composition);
        /// <summary>
        /// Takes the same three floats as SetDewarpPosition, in the same pan, tilt, zoom order.
        /// </summary>
        [DispId(19), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int SetInitialDewarpPosition([In] float panstep, [In] float tiltstep, [In] float zoomstep);
        [DispId(20), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int SetDewarpPosition([In] float panstep, [In] float tiltstep, [In] float zoomstep);
        /// <summary>
        /// The three ref floats let the component write the pan, tilt and zoom values back into the
        /// caller's variables.
        /// </summary>
        [DispId(21), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int GetDewarpPosition(ref float panstep, ref float tiltstep, ref float zoomstep);
        [DispId(30), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int OpenCapture2([In] long windowhandle);
        /// <summary>
        /// Combines the out width and height of OpenCapture with the data and size outputs of
        /// Capture in one call.
        /// </summary>
        [DispId(31), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int Capture2([In] int quality, out int width, out int height, out long data, out int size);
        /// <summary>
        /// Same as SetupDewarpEffect with a trailing aspectratio int.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(40)]
        public virtual extern int SetupDewarpEffect2([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 3)] float[] lensprofiledata, [In] int tiltorientation, [In] int outputwidth, [In] int aspectratio);
        /// <summary>
        /// Like Open, but also passes resizewidth and resizeheight.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(41)]
        public virtual extern int Open2([In] long windowhandle, [In] int resizewidth, [In] int resizeheight);
        /// <summary>
        /// Decoding variant whose results come back by reference: bitmapinfo and bitmapdata as long
        /// values and bitmapdatasize as an int.
        /// </summary>
        [DispId(42), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int RenderMJPEGSampleDec1([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref long bitmapinfo, ref long bitmapdata, ref int bitmapdatasize);
        /// <summary>
        /// Differs from Dec1 by returning bitmapchannels instead of bitmapinfo.
        /// </summary>
        [DispId(43), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int RenderMJPEGSampleDec2([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref long bitmapdata, ref int bitmapdatasize, ref int bitmapchannels);
        /// <summary>
        /// Same arguments as RenderMJPEGSampleDec1 plus a trailing flip int passed in.
        /// </summary>
        [DispId(44), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int RenderMJPEGSampleDec1Flip([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref long bitmapinfo, ref long bitmapdata, ref int bitmapdatasize, [In] int flip);
        /// <summary>
        /// Same arguments as RenderMJPEGSampleDec2 plus a trailing flip int passed in.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(45)]
        public virtual extern int RenderMJPEGSampleDec2Flip([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref long bitmapdata, ref int bitmapdatasize, ref int bitmapchannels, [In] int flip);
    }

    /// <summary>
    /// Lists the same members with the same dispatch IDs as CviewerClass, so callers can hold the
    /// object through this interface rather than the class.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable), Guid("51789DD9-EE18-48B5-BAC4-E1A5E5AF8610"), ComImport]
    public interface Iviewer
    {
        [DispId(1), MethodImpl(MethodImplOptions.InternalCall)]
        int Open([In] long windowhandle);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
        void Close();
        [DispId(3), MethodImpl(MethodImplOptions.InternalCall)]
        int RenderMJPEGSample([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height);
        [DispId(4), MethodImpl(MethodImplOptions.InternalCall)]
        int SetVideoDestination([In] int x, [In] int y, [In] int width, [In] int height);
        [DispId(5), MethodImpl(MethodImplOptions.InternalCall)]
        int SetVideoSource([In] int x, [In] int y, [In] int width, [In] int height);
        [DispId(6), MethodImpl(MethodImplOptions.InternalCall)]
        int RepaintVideo();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(7)]
        void Snapshot();
        [DispId(10), MethodImpl(MethodImplOptions.InternalCall)]
        int OpenCapture(out int width, out int height);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(11)]
        void CloseCapture();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(12)]
        int Capture([In] int quality, out long data, out int size);
        [DispId(13), MethodImpl(MethodImplOptions.InternalCall)]
        int Restore();
        [DispId(14), MethodImpl(MethodImplOptions.InternalCall)]
        int RenderMJPEGSample2([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref int extrasize, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] extradata);
        [DispId(15), MethodImpl(MethodImplOptions.InternalCall)]
        int AttachDewarpRenderer([In] long windowhandle);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(16)]
        int DetachDewarpRenderer();
        [DispId(17), MethodImpl(MethodImplOptions.InternalCall)]
        int SetupDewarpEffect([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 3)] float[] lensprofiledata, [In] int tiltorientation, [In] int outputwidth);
        [DispId(18), MethodImpl(MethodImplOptions.InternalCall)]
        int SetupDewarpComposition([In] int composition);
        [DispId(19), MethodImpl(MethodImplOptions.InternalCall)]
        int SetInitialDewarpPosition([In] float panstep, [In] float tiltstep, [In] float zoomstep);
        [DispId(20), MethodImpl(MethodImplOptions.InternalCall)]
        int SetDewarpPosition([In] float panstep, [In] float tiltstep, [In] float zoomstep);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(21)]
        int GetDewarpPosition(ref float panstep, ref float tiltstep, ref float zoomstep);
        [DispId(30), MethodImpl(MethodImplOptions.InternalCall)]
        int OpenCapture2([In] long windowhandle);
        [DispId(31), MethodImpl(MethodImplOptions.InternalCall)]
        int Capture2([In] int quality, out int width, out int height, out long data, out int size);
        [DispId(40), MethodImpl(MethodImplOptions.InternalCall)]
        int SetupDewarpEffect2([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 3)] float[] lensprofiledata, [In] int tiltorientation, [In] int outputwidth, [In] int aspectratio);
        [DispId(41), MethodImpl(MethodImplOptions.InternalCall)]
        int Open2([In] long windowhandle, [In] int resizewidth, [In] int resizeheight);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(42)]
        int RenderMJPEGSampleDec1([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref long bitmapinfo, ref long bitmapdata, ref int bitmapdatasize);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(43)]
        int RenderMJPEGSampleDec2([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref long bitmapdata, ref int bitmapdatasize, ref int bitmapchannels);
        [DispId(44), MethodImpl(MethodImplOptions.InternalCall)]
        int RenderMJPEGSampleDec1Flip([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref long bitmapinfo, ref long bitmapdata, ref int bitmapdatasize, [In] int flip);
        [DispId(45), MethodImpl(MethodImplOptions.InternalCall)]
        int RenderMJPEGSampleDec2Flip([In, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 0, SizeConst = 1)] byte[] sampledata, [In] int sampledatasize, [In] int sampledataoffset, [In] long absolutetimestamp, ref int width, ref int height, ref long bitmapdata, ref int bitmapdatasize, ref int bitmapchannels, [In] int flip);
    }

    /// <summary>
    /// Signature of snapshot handlers. It matches OnSnapshot argument for argument, so the sink
    /// helper forwards without any conversion. ComVisible(false) keeps the delegate type out of
    /// COM.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IviewerEvents_OnSnapshotEventHandler([In] long snapshotheader, [In] long snapshotdata, [In] int snapshotdatasize, [In] long timestamp);

    /// <summary>
    /// Dispatch-only outgoing interface that the component calls and the sink helper implements.
    /// Its single member, OnSnapshot, has dispatch ID 1.
    /// </summary>
    [ComImport, Guid("B033A6BB-B214-4137-A8EF-4906DF7E51E0"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface _IviewerEvents
    {
        [DispId(1), MethodImpl(MethodImplOptions.InternalCall)]
        void OnSnapshot([In] long snapshotheader, [In] long snapshotdata, [In] int snapshotdatasize, [In] long timestamp);
    }
}
