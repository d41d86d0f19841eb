' Holds the mutable state of one RTSP client session as public fields that the code driving the
' connection reads and writes. The fields cover the sockets, the HTTP GET and POST request objects
' and streams, request bookkeeping, authentication values, per-media SDP and transport parameters
' for the video, audio and application streams, and the RTP/RTCP helpers. The class has no
' methods, so keeping the fields consistent with each other is up to the callers. The constructor
' only sizes the receive buffer, creates the wait handles and presets the channel ids.
Option Strict On
Option Explicit On

Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class MainRTSPState
	Public rtspaddress As String
	Public rtsppath As String
	Public rtspendpoint As IPEndPoint
	''' <summary>
	''' Holds two sockets at indices 0 and 1, because a VB array bound is the upper index, so
	''' rtspsocketindex can only address 0 or 1.
	''' </summary>
	Public rtspsockets(1) As Socket
	Public rtspsocketindex As Integer
	Public httpendpoint As IPEndPoint
	Public httpguid As String
	Public httpgetrequest As HttpWebRequest
	Public httpgetresponse As HttpWebResponse
	Public httpgetresponsestream As System.IO.Stream
	Public httppostrequest As HttpWebRequest
	Public httppostrequeststream As System.IO.Stream
	Public httpsposturi As Uri
	Public httpspostdatasent As Integer
	Public maincommand As String
	Public mainrtspcommand As String
	Public cseq As Integer
	''' <summary>
	''' Allocated by the constructor, and receivebuffersize starts equal to its length.
	''' </summary>
	Public receivebuffer() As Byte
	Public receivebuffersize As Integer
	Public receivetype As Integer
	''' <summary>
	''' Holds 256 bytes, indices 0 to 255.
	''' </summary>
	Public uselessbuffer(255) As Byte
	Public mainresponsestring As String
	Public rtspdatastring As String
	Public rtspdatasize As Integer
	Public rtspdataread As Integer
	Public httpdatasize As Integer
	Public httpdataread As Integer
	Public parseerror As Boolean
	Public awaitingdata As Boolean
	Public clientvideoport As Integer
	Public clientaudioport As Integer
	Public clientapplicationport As Integer
	Public videortpchannel As Short
	Public videortcpchannel As Short
	Public audiortpchannel As Short
	Public audiortcpchannel As Short
	Public applicationrtpchannel As Short
	Public applicationrtcpchannel As Short
	''' <summary>
	''' Holds three bytes, indices 0 to 2.
	''' </summary>
	Public binaryheader(2) As Byte
	Public binarydata() As Byte
	Public binarydataoffset As Integer
	Public binarydatasize As Integer
	Public binarychannel As Integer
	Public videortcpsenderror As Boolean
	Public audiortcpsenderror As Boolean
	Public applicationrtcpsenderror As Boolean
	Public sendbuffer() As Byte
	Public sendbufferlength As Integer
	Public sendbufferoffset As Integer
	Public reconnected As Boolean
	Public authset As Boolean
	Public basicauth As Boolean
	Public digestauth As Boolean
	Public digestrtspuri As String
	Public digesthttpuri As String
	Public digestnonce As String
	Public digestrealm As String
	Public digestopaque As String
	Public contenttype As String
	Public contentbase As String
	Public contentrtsplength As Integer
	Public contenthttplength As Integer
	Public videosubsessionexists As Boolean
	Public videopayload As Integer
	Public videortpmap As String
	Public videofmtp As String
	Public videocontrol As String
	Public videosubsessionsetup As Boolean
	Public videotransportssrc As String
	''' <summary>
	''' Has two slots, indices 0 and 1, like the audio and application server port arrays.
	''' </summary>
	Public videoserverports(1) As Integer
	''' <summary>
	''' The constructor does not create these lists or the other codec lists, so they are Nothing
	''' until something assigns them.
	''' </summary>
	Public videoh264spslist As System.Collections.Generic.List(Of Byte())
	Public videoh264ppslist As System.Collections.Generic.List(Of Byte())
	Public videoh264width As Integer
	Public videoh264height As Integer
	Public videoh264packetization As Integer
	Public videoav1profile As Integer
	Public videoav1levelidx As Integer
	Public videoav1tier As Integer
	Public videoh265vpslist As System.Collections.Generic.List(Of Byte())
	Public videoh265spslist As System.Collections.Generic.List(Of Byte())
	Public videoh265ppslist As System.Collections.Generic.List(Of Byte())
	Public videoh265transmissionmode As Integer
	Public videoh265maxdondiff As Integer
	Public videoh265width As Integer
	Public videoh265height As Integer
	Public videompeg4visualrate As Integer
	Public videompeg4visualconfiguration() As Byte
	Public videompeg4visualconfigurationsize As Integer
	Public videompeg4visualwidth As Integer
	Public videompeg4visualheight As Integer
	Public audiosubsessionexists As Boolean
	Public audiopayload As Integer
	Public audiortpmap As String
	Public audiofmtp As String
	Public audiocontrol As String
	Public audiosubsessionsetup As Boolean
	Public audiotransportssrc As String
	Public audioserverports(1) As Integer
	Public audiompeg4genericrate As Integer
	Public audiompeg4genericmode As String
	Public audiompeg4genericconfig As String
	Public audiompeg4genericsizelength As Integer
	Public audiompeg4genericindexlength As Integer
	Public audiompeg4genericbitrate As Integer
	Public applicationsubsessionexists As Boolean
	Public applicationpayload As Integer
	Public applicationrtpmap As String
	Public applicationfmtp As String
	Public applicationcontrol As String
	Public applicationsubsessionsetup As Boolean
	Public applicationtransportssrc As String
	Public applicationserverports(1) As Integer
	Public applicationrate As Integer
	Public rtspsession As String
	Public setupmedia As String
	Public sdpdescription As String
	Public isplaying As Boolean
	Public rtpinfo As String
	Public teardown As Integer
	Public teardownused As Boolean
	''' <summary>
	''' Manual-reset and created unsignalled: once Set, it lets every waiter through until Reset is
	''' called.
	''' </summary>
	Public teardownhandle As ManualResetEvent
	Public sendsynchandle As AutoResetEvent
	Public connectionhandle As AutoResetEvent
	Public keepalivehandle As AutoResetEvent
	Public udphandle As AutoResetEvent
	''' <summary>
	''' The receivers, the sender and the RTCP objects are not created here and stay Nothing until
	''' assigned.
	''' </summary>
	Public videortpreceiver As RTPReceiver
	Public audiortpreceiver As RTPReceiver
	Public applicationrtpreceiver As RTPReceiver
	Public audiortpsender As RTPSender
	Public videortcp As RTPRTCP
	Public audiortcp As RTPRTCP
	Public applicationrtcp As RTPRTCP
	Public setparameterflag As Boolean
	Public getparameterflag As Boolean

	Public Sub New(ByVal buffersize As Integer)
		teardownhandle = New ManualResetEvent(False)
		' These auto-reset events start signalled, so the first WaitOne returns at once. Each Set
		' then releases a single waiter and the event resets itself, which lets each event guard
		' one section at a time.
		sendsynchandle = New AutoResetEvent(True)
		connectionhandle = New AutoResetEvent(True)
		keepalivehandle = New AutoResetEvent(True)
		udphandle = New AutoResetEvent(True)
		' ReDim takes the upper bound, so New(4096) gives indices 0 to 4095 and a
		' receivebuffersize of 4096, and buffersize 0 gives an empty array.
		ReDim receivebuffer(buffersize - 1)
		receivebuffersize = buffersize
		' Channel ids start at -1 instead of the Short default of 0, so an id that was never set
		' can't be mistaken for channel 0.
		videortpchannel = -1S
		videortcpchannel = -1S
		audiortpchannel = -1S
		audiortcpchannel = -1S
		applicationrtpchannel = -1S
		applicationrtcpchannel = -1S
	End Sub
End Class
