' Wraps a native MPEG video viewer exported by a C library, with one opaque native viewer handle
' per instance. The constructor gets that handle from CreateViewer, and every public method
' forwards its arguments to the matching Cdecl export with the handle put in front. Dispose passes
' the handle to DisposeViewer, and the handle is the only state the methods share. Return codes
' and ByRef outputs come back unchanged; nothing here checks results, validates arguments or
' copies native memory. The wrapper enforces no order between Prepare, Open, the render calls,
' Close and Unprepare, so callers must sequence them themselves.
Imports System.Runtime.InteropServices

''' <summary>
''' On the class, this attribute drops the runtime's unmanaged-code permission check for every
''' DllImport declared inside it. Each forwarded call, including the per-sample render calls,
''' therefore skips a security stack walk.
''' </summary>
<System.Security.SuppressUnmanagedCodeSecurity> _
Public Class VideoMPEGViewer

  ''' <summary>
  ''' Every import names the same native library and uses Cdecl, where the caller pops the arguments
  ''' after each call. The convention has to match how the library exports its functions, or the
  ''' stack is unbalanced after each call.
  ''' </summary>
  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function CreateViewer() As IntPtr
  End Function

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
  Private Shared Sub DisposeViewer(ByVal handle As IntPtr)
  End Sub

  ''' <summary>
  ''' The window handle crosses as a 64-bit integer in both 32-bit and 64-bit processes, so a
  ''' window's IntPtr is widened with ToInt64 before it is passed.
  ''' </summary>
  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Sub ViewerPrepare(ByVal handle As IntPtr, ByVal windowhandle As Int64)
  End Sub

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Sub ViewerUnprepare(ByVal handle As IntPtr)
  End Sub

  ''' <summary>
  ''' The byte array is marshaled as a pointer to its first element with no length attached, so
  ''' mediatypesize is the only bound the native side receives. nativewidth and nativeheight go by
  ''' reference, so values stored by the native call land in the caller's variables.
  ''' </summary>
  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
  Private Shared Function ViewerOpen(ByVal handle As IntPtr, _
                                     ByVal renderer As Integer, _
                                     ByVal mediatypeid As Integer, _
                                     ByVal colorspace As Integer, _
                                     ByVal mediatype As Byte(), _
                                     ByVal mediatypesize As Integer, _
                                     ByRef nativewidth As Integer, _
                                     ByRef nativeheight As Integer) As Integer
  End Function

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Sub ViewerClose(ByVal handle As IntPtr)
  End Sub

  ''' <summary>
  ''' sampledata is pinned and passed as a pointer to element zero, and the sample is located only
  ''' by sampledataoffset and sampledatasize. With a 4096-byte buffer, offset 100 and size 1500, the
  ''' span is bytes 100 through 1599; that span has to lie inside the array because no length
  ''' travels with the pointer. keyframe crosses as a 32-bit integer, not a Boolean, and alphabitmap
  ''' as a 64-bit value.
  ''' </summary>
  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
  Private Shared Function ViewerRenderMPEGVideoSample(ByVal handle As IntPtr, _
                                                      ByVal keyframe As Integer, _
                                                      ByVal sampledata As Byte(), _
                                                      ByVal sampledatasize As Integer, _
                                                      ByVal sampledataoffset As Integer, _
                                                      ByVal absolutetimestamp As Long, _
                                                      ByVal alphabitmap As Long, _
                                                      ByVal actiondatasize As Integer, _
                                                      ByVal actiondataoffset As Integer) As Integer
  End Function

  ''' <summary>
  ''' Takes the same sample inputs as the render call above. In place of the alpha and action
  ''' arguments it has three ByRef outputs, through which a bitmap header, bitmap data and a size
  ''' come back as plain integers.
  ''' </summary>
  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Function ViewerRenderMPEGVideoSampleDec(ByVal handle As IntPtr, _
                                                         ByVal keyframe As Integer, _
                                                         ByVal sampledata As Byte(), _
                                                         ByVal sampledatasize As Integer, _
                                                         ByVal sampledataoffset As Integer, _
                                                         ByVal absolutetimestamp As Long, _
                                                         ByRef bitmapheader As Long, _
                                                         ByRef bitmapdata As Long, _
                                                         ByRef bitmapsize As Integer) As Integer
  End Function

  ''' <summary>
  ''' Destination and source rectangles are each given as an origin plus width and height, not as
  ''' two corners. A 640 by 480 area at the top left is therefore 0, 0, 640, 480.
  ''' </summary>
  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
  Private Shared Function ViewerSetVideoDestination(ByVal handle As IntPtr, _
                                                    ByVal x As Integer, _
                                                    ByVal y As Integer, _
                                                    ByVal width As Integer, _
                                                    ByVal height As Integer) As Integer
  End Function

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
  Private Shared Function ViewerSetVideoSource(ByVal handle As IntPtr, _
                                               ByVal x As Integer, _
                                               ByVal y As Integer, _
                                               ByVal width As Integer, _
                                               ByVal height As Integer) As Integer
  End Function

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ViewerRepaintVideo(ByVal handle As IntPtr) As Integer
  End Function

  ''' <summary>
  ''' The lens profile array is passed as a pointer with no element count, so the native side
  ''' decides how many values it reads. The second variant adds an aspect ratio and otherwise takes
  ''' the same parameters.
  ''' </summary>
  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Sub ViewerSetupDewarpEffect(ByVal handle As IntPtr, ByVal lensprofiledata As Single(), ByVal tiltorientation As Integer, ByVal outputwidth As Integer)
  End Sub

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
  Private Shared Sub ViewerSetupDewarpEffect2(ByVal handle As IntPtr, ByVal lensprofiledata As Single(), ByVal tiltorientation As Integer, ByVal outputwidth As Integer, ByVal aspectratio As Integer)
  End Sub

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
  Private Shared Sub ViewerSetupDewarpComposition(ByVal handle As IntPtr, ByVal composition As Integer)
  End Sub

  ''' <summary>
  ''' The initial, set and get position calls share one pan, tilt and zoom triple of Single values.
  ''' The get variant takes them by reference so the native call can store the current values in the
  ''' caller's variables.
  ''' </summary>
  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
  Private Shared Sub ViewerSetInitialDewarpPosition(ByVal handle As IntPtr, _
                                                    ByVal panstep As Single, _
                                                    ByVal tiltstep As Single, _
                                                    ByVal zoomstep As Single)
  End Sub

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
  Private Shared Sub ViewerSetDewarpPosition(ByVal handle As IntPtr, _
                                             ByVal panstep As Single, _
                                             ByVal tiltstep As Single, _
                                             ByVal zoomstep As Single)
  End Sub

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Sub ViewerGetDewarpPosition(ByVal handle As IntPtr, _
                                               ByRef panstep As Single, _
                                               ByRef tiltstep As Single, _
                                               ByRef zoomstep As Single)
  End Sub
  ''' <summary>
  ''' The snapshot's header and data come back as Int64 values rather than managed arrays, so the
  ''' marshaler copies nothing. To read what they refer to, the caller has to turn them into
  ''' pointers, for example with New IntPtr.
  ''' </summary>
  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Sub ViewerLockSnapshot(ByVal handle As IntPtr, _
                                          ByRef bitmapheader As Int64, _
                                          ByRef bitmapdata As Int64, _
                                          ByRef bitmapsize As Integer, _
                                          ByRef timestamp As Int64)
  End Sub

  <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)> _
  Private Shared Sub ViewerUnlockSnapshot(ByVal handle As IntPtr)
  End Sub

  ''' <summary>
  ''' Opaque native viewer pointer, set once by the constructor and passed as the first argument of
  ''' every native call. It is never reassigned afterwards, including by Dispose.
  ''' </summary>
  Private handle As IntPtr


  ''' <summary>
  ''' Creates the native viewer immediately, so each instance holds the pointer from a single
  ''' CreateViewer call from construction onward.
  ''' </summary>
  Public Sub New()
    handle = CreateViewer()
  End Sub


  ''' <summary>
  ''' A plain method: the class does not implement IDisposable and has no finalizer, so the native
  ''' viewer is released only when a caller invokes this explicitly.
  ''' </summary>
  Public Sub Dispose()
    DisposeViewer(handle)
  End Sub

  ''' <summary>
  ''' Hands the target window to the native viewer, so the Int64 width rule of the native
  ''' declaration applies here too.
  ''' </summary>
  Public Sub Prepare(ByVal windowhandle As Int64)
    ViewerPrepare(handle, windowhandle)
  End Sub

  Public Sub Unprepare()
    ViewerUnprepare(handle)
  End Sub

  ''' <summary>
  ''' Forwards the ByRef parameters straight into the ByRef native parameters, so the native width
  ''' and height reach the caller's variables. The native status code is returned unchanged.
  ''' </summary>
  Public Function Open(ByVal renderer As Integer, _
                                 ByVal mediatypeid As Integer, _
                                 ByVal colorspace As Integer, _
                                 ByVal mediatype As Byte(), _
                                 ByVal mediatypesize As Integer, _
                                 ByRef nativewidth As Integer, _
                                 ByRef nativeheight As Integer) As Integer
    Return ViewerOpen(handle, renderer, mediatypeid, colorspace, mediatype, mediatypesize, nativewidth, nativeheight)
  End Function

  Public Sub Close()
    ViewerClose(handle)
  End Sub

  ''' <summary>
  ''' Forwards the rendering of one sample; the buffer, offset and size rule of the native
  ''' declaration applies here too. The Integer result is returned without interpretation.
  ''' </summary>
  Public Function RenderMPEGVideoSample(ByVal keyframe As Integer, _
                                                  ByVal sampledata As Byte(), _
                                                  ByVal sampledatasize As Integer, _
                                                  ByVal sampledataoffset As Integer, _
                                                  ByVal absolutetimestamp As Long, _
                                                  ByVal alphabitmap As Long, _
                                                  ByVal actiondatasize As Integer, _
                                                  ByVal actiondataoffset As Integer) As Integer
    Return ViewerRenderMPEGVideoSample(handle, keyframe, sampledata, sampledatasize, sampledataoffset, absolutetimestamp, alphabitmap, actiondatasize, actiondataoffset)
  End Function

  ''' <summary>
  ''' The three ByRef outputs are forwarded directly, so whatever the native side stores is in the
  ''' caller's variables once the call returns.
  ''' </summary>
  Public Function RenderMPEGVideoSampleDec(ByVal keyframe As Integer, _
                                                     ByVal sampledata As Byte(), _
                                                     ByVal sampledatasize As Integer, _
                                                     ByVal sampledataoffset As Integer, _
                                                     ByVal absolutetimestamp As Long, _
                                                     ByRef bitmapheader As Long, _
                                                     ByRef bitmapdata As Long, _
                                                     ByRef bitmapsize As Integer) As Integer

    Return ViewerRenderMPEGVideoSampleDec(handle, keyframe, sampledata, sampledatasize, sampledataoffset, absolutetimestamp, bitmapheader, bitmapdata, bitmapsize)

  End Function

  ''' <summary>
  ''' Forwards the rectangle as given: no clipping or validation happens here, so zero or negative
  ''' sizes reach the native code unchanged.
  ''' </summary>
  Public Function SetVideoDestination(ByVal x As Integer, _
                                      ByVal y As Integer, _
                                      ByVal width As Integer, _
                                      ByVal height As Integer) As Integer
    Return ViewerSetVideoDestination(handle, x, y, width, height)
  End Function

  ''' <summary>
  ''' Passes the source rectangle through as origin plus size, the same way as the destination, and
  ''' returns the native status untouched.
  ''' </summary>
  Public Function SetVideoSource(ByVal x As Integer, _
                                 ByVal y As Integer, _
                                 ByVal width As Integer, _
                                 ByVal height As Integer) As Integer
    Return ViewerSetVideoSource(handle, x, y, width, height)
  End Function

  ''' <summary>
  ''' Only forwards the repaint request; the Integer result is the native status, unchanged.
  ''' </summary>
  Public Function RepaintVideo() As Integer
    Return ViewerRepaintVideo(handle)
  End Function

  ''' <summary>
  ''' Only the array's address is passed, so the array must hold at least as many values as the
  ''' native side reads.
  ''' </summary>
  Public Sub SetupDewarpEffect(ByVal lensprofiledata As Single(), _
                               ByVal tiltorientation As Integer, _
                               ByVal outputwidth As Integer)
    ViewerSetupDewarpEffect(handle, lensprofiledata, tiltorientation, outputwidth)
  End Sub

  Public Sub SetupDewarpEffect2(ByVal lensprofiledata As Single(), _
                                ByVal tiltorientation As Integer, _
                                ByVal outputwidth As Integer, _
                                ByVal aspectratio As Integer)
    ViewerSetupDewarpEffect2(handle, lensprofiledata, tiltorientation, outputwidth, aspectratio)
  End Sub

  Public Sub SetupDewarpComposition(ByVal composition As Integer)
    ViewerSetupDewarpComposition(handle, composition)
  End Sub

  ''' <summary>
  ''' Takes the same three arguments as SetDewarpPosition and differs only in which native export it
  ''' reaches.
  ''' </summary>
  Public Sub SetInitialDewarpPosition(ByVal panstep As Single, _
                                      ByVal tiltstep As Single, _
                                      ByVal zoomstep As Single)
    ViewerSetInitialDewarpPosition(handle, panstep, tiltstep, zoomstep)
  End Sub

  Public Sub SetDewarpPosition(ByVal panstep As Single, _
                               ByVal tiltstep As Single, _
                               ByVal zoomstep As Single)
    ViewerSetDewarpPosition(handle, panstep, tiltstep, zoomstep)
  End Sub

  ''' <summary>
  ''' The caller's three variables receive whatever the native call stores through the references.
  ''' </summary>
  Public Sub GetDewarpPosition(ByRef panstep As Single, _
                              ByRef tiltstep As Single, _
                              ByRef zoomstep As Single)
    ViewerGetDewarpPosition(handle, panstep, tiltstep, zoomstep)
  End Sub

  ''' <summary>
  ''' Returns the snapshot through four ByRef values, including a timestamp. Because these are raw
  ''' numbers, nothing here keeps the underlying memory alive or copies it.
  ''' </summary>
  Public Sub LockSnapshot(ByRef bitmapheader As Int64, _
                         ByRef bitmapdata As Int64, _
                         ByRef bitmapsize As Integer, _
                         ByRef timestamp As Int64)
    ViewerLockSnapshot(handle, bitmapheader, bitmapdata, bitmapsize, timestamp)
  End Sub

  ''' <summary>
  ''' Passes only the viewer handle, so nothing beyond the viewer itself ties this call to the
  ''' values an earlier LockSnapshot returned.
  ''' </summary>
  Public Sub UnlockSnapshot()
    ViewerUnlockSnapshot(handle)
  End Sub


End Class
