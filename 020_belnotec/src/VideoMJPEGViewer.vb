Imports System.Runtime.InteropServices
Imports System.Security

''' <summary>
''' Wraps one native MJPEG viewer. The attribute skips the code-access security stack walk that
''' would otherwise run on every native call, including each rendered frame.
''' </summary>
<SuppressUnmanagedCodeSecurity()>
Public Class VideoMJPEGViewer
    ''' <summary>
    ''' Native viewer created in New and passed as the first argument of every call.
    ''' </summary>
    Private handle As IntPtr
    ''' <summary>
    ''' Every import uses Cdecl. Each signature must match its native export exactly, because a
    ''' wrong type or order misreads the arguments on the native side.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CreateViewer() As IntPtr
    End Function
    ''' <summary>
    ''' Takes the pointer CreateViewer returned. IntPtr is pointer-sized, so the same declaration
    ''' fits both 32-bit and 64-bit processes.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub DisposeViewer(handle As IntPtr)
    End Sub
    ''' <summary>
    ''' windowhandle is declared Int64, so it always crosses as a 64-bit value whatever the process
    ''' bitness. The native parameter must be 64 bits wide for the arguments to line up.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerOpen(handle As IntPtr, windowhandle As Int64)
    End Sub
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerClose(handle As IntPtr)
    End Sub
    ''' <summary>
    ''' sampledata is a blittable Byte array, so the marshaller passes a pointer to its first
    ''' element and no length. sampledatasize and sampledataoffset are the only extents the native
    ''' side receives. width and height are ByRef, so the native code gets their addresses, and
    ''' whatever it stores there is in the caller's variables when the call returns.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerRenderMJPEGSample(handle As IntPtr, sampledata As Byte(), sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer)
    End Sub
    ''' <summary>
    ''' actiondatasize and actiondataoffset sit between the timestamp and the width and height
    ''' outputs. Inserting or moving an argument here would shift every later one on the native
    ''' side.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerRenderMJPEGSampleEx(handle As IntPtr, sampledata As Byte(), sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, actiondatasize As Integer, actiondataoffset As Integer, ByRef width As Integer, ByRef height As Integer)
    End Sub
    ''' <summary>
    ''' bitmapheader, bitmapdata and bitmapsize are ByRef, so the native side writes a 64-bit value
    ''' into each of the first two and an Integer into the third.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerRenderMJPEGSampleDec1(handle As IntPtr, sampledata As Byte(), sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer, ByRef bitmapheader As Int64, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer)
    End Sub
    ''' <summary>
    ''' Same argument list as Dec1 without bitmapheader, so bitmapdata follows height directly.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerRenderMJPEGSampleDec2(handle As IntPtr, sampledata As Byte(), sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer)
    End Sub
    ''' <summary>
    ''' Identical to Dec1 except for flip, a trailing Integer passed by value after bitmapsize.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerRenderMJPEGSampleDec1Flip(handle As IntPtr, sampledata As Byte(), sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer, ByRef bitmapheader As Int64, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer, flip As Integer)
    End Sub
    ''' <summary>
    ''' Identical to Dec2 except for the trailing flip Integer.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerRenderMJPEGSampleDec2Flip(handle As IntPtr, sampledata As Byte(), sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer, flip As Integer)
    End Sub
    ''' <summary>
    ''' Destination and source both take a rectangle as four Integers in x, y, width, height order,
    ''' all passed by value.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerSetVideoDestination(handle As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer)
    End Sub
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerSetVideoSource(handle As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer)
    End Sub
    ''' <summary>
    ''' All four outputs are ByRef. timestamp is 64 bits wide, like absolutetimestamp on the render
    ''' calls.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerLockSnapshot(handle As IntPtr, ByRef bitmapheader As Int64, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer, ByRef timestamp As Int64)
    End Sub
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerUnlockSnapshot(handle As IntPtr)
    End Sub
    ''' <summary>
    ''' Among the rendering and snapshot imports, only this one returns a value. RepaintVideo hands
    ''' the Integer back unchanged.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ViewerRepaintVideo(handle As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Unlike ViewerOpen, this takes no window handle and instead writes two Integers back through
    ''' their addresses.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerOpenCapture(handle As IntPtr, ByRef width As Integer, ByRef height As Integer)
    End Sub
    ''' <summary>
    ''' mouse and active are Integers rather than Booleans, so they cross as plain 32-bit values
    ''' with no Boolean conversion.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerOpenCapture2(handle As IntPtr, windowhandle As Int64, mouse As Integer, active As Integer)
    End Sub
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerCloseCapture(handle As IntPtr)
    End Sub
    ''' <summary>
    ''' Returns an Integer and also writes data as a 64-bit value and size as an Integer through
    ''' their addresses.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ViewerCapture(handle As IntPtr, quality As Integer, ByRef data As Int64, ByRef size As Integer) As Integer
    End Function
    ''' <summary>
    ''' Differs from ViewerCapture only by the width and height outputs placed between quality and
    ''' data.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ViewerCapture2(handle As IntPtr, quality As Integer, ByRef width As Integer, ByRef height As Integer, ByRef data As Int64, ByRef size As Integer) As Integer
    End Function
    ''' <summary>
    ''' Takes its window handle as Int64, like ViewerOpen and ViewerOpenCapture2.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerAttachDewarpRenderer(handle As IntPtr, windowhandle As Int64)
    End Sub
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerDetachDewarpRenderer(handle As IntPtr)
    End Sub
    ''' <summary>
    ''' lensprofiledata is a Single array, passed as a pointer to its first float with no element
    ''' count. How many values are read is decided on the native side.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerSetupDewarpEffect(handle As IntPtr, lensprofiledata() As Single, tiltorientation As Integer, outputwidth As Integer)
    End Sub
    ''' <summary>
    ''' Same as ViewerSetupDewarpEffect with aspectratio appended as a trailing Integer.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerSetupDewarpEffect2(handle As IntPtr, lensprofiledata() As Single, tiltorientation As Integer, outputwidth As Integer, aspectratio As Integer)
    End Sub
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerSetupDewarpComposition(handle As IntPtr, composition As Integer)
    End Sub
    ''' <summary>
    ''' The initial and current position setters both pass pan, tilt and zoom by value in that
    ''' order.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerSetInitialDewarpPosition(handle As IntPtr, panstep As Single, tiltstep As Single, zoomstep As Single)
    End Sub
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerSetDewarpPosition(handle As IntPtr, panstep As Single, tiltstep As Single, zoomstep As Single)
    End Sub
    ''' <summary>
    ''' Takes the same three values in the same order as the setters, but ByRef, so the native side
    ''' can write them back.
    ''' </summary>
    <DllImport("nortevio.video.mjpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ViewerGetDewarpPosition(handle As IntPtr, ByRef panstep As Single, ByRef tiltstep As Single, ByRef zoomstep As Single)
    End Sub
    ''' <summary>
    ''' Allocates the native viewer. Every instance needs a matching Dispose.
    ''' </summary>
    Public Sub New()
        ' Each instance owns one native viewer. Every wrapper below reads this field, so all of
        ' them act on the viewer created here.
        handle = CreateViewer()
    End Sub
    ''' <summary>
    ''' The class declares no finalizer and does not implement IDisposable, so the native viewer is
    ''' released only by an explicit call here.
    ''' </summary>
    Public Sub Dispose()
        ' Passes the same handle New stored. The release itself happens entirely in native code.
        DisposeViewer(handle)
    End Sub
    ''' <summary>
    ''' Open and Close, OpenCapture and CloseCapture, and AttachDewarpRenderer and
    ''' DetachDewarpRenderer all act on the existing handle. None of them creates or releases it.
    ''' </summary>
    Public Sub Open(windowhandle As Int64)
        ' The window handle arrives already as Int64. For a WinForms control, Handle.ToInt64()
        ' yields such a value.
        ViewerOpen(handle, windowhandle)
    End Sub
    Public Sub Close()
        ' Needs no argument besides the handle, so the window given to Open is not passed again.
        ViewerClose(handle)
    End Sub
    ''' <summary>
    ''' The public wrappers add only the handle, so the argument rules are those of the native calls
    ''' above.
    ''' </summary>
    Public Sub RenderMJPEGSample(sampledata() As Byte, sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer)
        ' width and height are forwarded ByRef, so the caller's own variables are written. For
        ' example, variables w and h passed here hold the native values as soon as this returns.
        ViewerRenderMJPEGSample(handle, sampledata, sampledatasize, sampledataoffset, absolutetimestamp, width, height)
    End Sub
    Public Sub RenderMJPEGSampleEx(sampledata() As Byte, sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, actiondatasize As Integer, actiondataoffset As Integer, ByRef width As Integer, ByRef height As Integer)
        ' The action offset and size go through by value, exactly as given.
        ViewerRenderMJPEGSampleEx(handle, sampledata, sampledatasize, sampledataoffset, absolutetimestamp, actiondatasize, actiondataoffset, width, height)
    End Sub
    Public Sub RenderMJPEGSampleDec1(sampledata() As Byte, sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer, ByRef bitmapheader As Int64, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer)
        ' Every output is forwarded ByRef, so the caller sees all of them. If bitmapdata holds an
        ' address, New IntPtr(bitmapdata) gives a pointer that Marshal.Copy accepts for reading
        ' bitmapsize bytes.
        ViewerRenderMJPEGSampleDec1(handle, sampledata, sampledatasize, sampledataoffset, absolutetimestamp, width, height, bitmapheader, bitmapdata, bitmapsize)
    End Sub
    Public Sub RenderMJPEGSampleDec2(sampledata() As Byte, sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer)
        ' Like RenderMJPEGSampleDec1 but with no header output to receive.
        ViewerRenderMJPEGSampleDec2(handle, sampledata, sampledatasize, sampledataoffset, absolutetimestamp, width, height, bitmapdata, bitmapsize)
    End Sub
    Public Sub RenderMJPEGSampleDec1Flip(sampledata() As Byte, sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer, ByRef bitmapheader As Int64, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer, flip As Integer)
        ' flip goes through by value after the outputs, matching the native order.
        ViewerRenderMJPEGSampleDec1Flip(handle, sampledata, sampledatasize, sampledataoffset, absolutetimestamp, width, height, bitmapheader, bitmapdata, bitmapsize, flip)
    End Sub
    Public Sub RenderMJPEGSampleDec2Flip(sampledata() As Byte, sampledatasize As Integer, sampledataoffset As Integer, absolutetimestamp As Int64, ByRef width As Integer, ByRef height As Integer, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer, flip As Integer)
        ' Same as RenderMJPEGSampleDec1Flip without the header output.
        ViewerRenderMJPEGSampleDec2Flip(handle, sampledata, sampledatasize, sampledataoffset, absolutetimestamp, width, height, bitmapdata, bitmapsize, flip)
    End Sub
    Public Sub SetVideoDestination(x As Integer, y As Integer, width As Integer, height As Integer)
        ' The four rectangle values are passed by value and nothing is returned.
        ViewerSetVideoDestination(handle, x, y, width, height)
    End Sub
    Public Sub SetVideoSource(x As Integer, y As Integer, width As Integer, height As Integer)
        ' Same rectangle order as SetVideoDestination: x, y, width, height.
        ViewerSetVideoSource(handle, x, y, width, height)
    End Sub
    Public Sub LockSnapshot(ByRef bitmapheader As Int64, ByRef bitmapdata As Int64, ByRef bitmapsize As Integer, ByRef timestamp As Int64)
        ' This class keeps no record of whether a snapshot is locked, so pairing this call with
        ' UnlockSnapshot is the caller's job.
        ViewerLockSnapshot(handle, bitmapheader, bitmapdata, bitmapsize, timestamp)
    End Sub
    Public Sub UnlockSnapshot()
        ' Takes only the handle. The release does not depend on the values LockSnapshot returned.
        ViewerUnlockSnapshot(handle)
    End Sub
    Public Function RepaintVideo() As Integer
        ' The native Integer result is returned without interpretation.
        Return ViewerRepaintVideo(handle)
    End Function
    ''' <summary>
    ''' The capture size is reported through width and height.
    ''' </summary>
    Public Sub OpenCapture(ByRef width As Integer, ByRef height As Integer)
        ' The native size is written straight into the caller's width and height through the ByRef
        ' chain.
        ViewerOpenCapture(handle, width, height)
    End Sub
    Public Sub OpenCapture2(windowhandle As Int64, mouse As Integer, active As Integer)
        ' The window handle and both Integer flags pass by value. Nothing is returned.
        ViewerOpenCapture2(handle, windowhandle, mouse, active)
    End Sub
    Public Sub CloseCapture()
        ' Takes only the handle, like Close, and ends whatever OpenCapture or OpenCapture2 began
        ' on this viewer.
        ViewerCloseCapture(handle)
    End Sub
    Public Function Capture(quality As Integer, ByRef data As Int64, ByRef size As Integer) As Integer
        ' The return value, data and size all come straight from the native call. If data holds an
        ' address, converting it with New IntPtr(data) lets Marshal.Copy read size bytes from it.
        Return ViewerCapture(handle, quality, data, size)
    End Function
    Public Function Capture2(quality As Integer, ByRef width As Integer, ByRef height As Integer, ByRef data As Int64, ByRef size As Integer) As Integer
        ' Same as Capture but also fills the caller's width and height.
        Return ViewerCapture2(handle, quality, width, height, data, size)
    End Function
    Public Sub AttachDewarpRenderer(windowhandle As Int64)
        ' The window handle is forwarded as Int64, matching the native declaration.
        ViewerAttachDewarpRenderer(handle, windowhandle)
    End Sub
    Public Sub DetachDewarpRenderer()
        ' Needs only the handle. The window given to AttachDewarpRenderer is not passed again.
        ViewerDetachDewarpRenderer(handle)
    End Sub
    Public Sub SetupDewarpEffect(lensprofiledata() As Single, tiltorientation As Integer, outputwidth As Integer)
        ' The array reaches native code as a pointer to its first element. The array's length is
        ' not sent.
        ViewerSetupDewarpEffect(handle, lensprofiledata, tiltorientation, outputwidth)
    End Sub
    Public Sub SetupDewarpEffect2(lensprofiledata() As Single, tiltorientation As Integer, outputwidth As Integer, aspectratio As Integer)
        ' Identical to SetupDewarpEffect with aspectratio forwarded last.
        ViewerSetupDewarpEffect2(handle, lensprofiledata, tiltorientation, outputwidth, aspectratio)
    End Sub
    Public Sub SetupDewarpComposition(composition As Integer)
        ' composition passes by value as a single Integer.
        ViewerSetupDewarpComposition(handle, composition)
    End Sub
    Public Sub SetInitialDewarpPosition(panstep As Single, tiltstep As Single, zoomstep As Single)
        ' The three Singles pass by value. The native side's response to them is not visible here.
        ViewerSetInitialDewarpPosition(handle, panstep, tiltstep, zoomstep)
    End Sub
    Public Sub SetDewarpPosition(panstep As Single, tiltstep As Single, zoomstep As Single)
        ' Uses the same argument order as SetInitialDewarpPosition: pan, tilt, then zoom.
        ViewerSetDewarpPosition(handle, panstep, tiltstep, zoomstep)
    End Sub
    Public Sub GetDewarpPosition(ByRef panstep As Single, ByRef tiltstep As Single, ByRef zoomstep As Single)
        ' The three ByRef Singles are written by the native call, so the caller's variables hold
        ' the reported pan, tilt and zoom afterwards.
        ViewerGetDewarpPosition(handle, panstep, tiltstep, zoomstep)
    End Sub
End Class
