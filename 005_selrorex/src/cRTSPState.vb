' Holds, as public fields, the whole mutable state of one RTSP session: sockets and HTTP tunnel
' objects, receive and send buffers with their progress counters, authentication data, the
' SDP-derived parameters of the video, audio and application subsessions, and the RTP and RTCP
' objects for them. Receivers such as the text and H.264 ones take an instance in their
' constructors. Apart from the constructor, which sizes the receive buffer, it has no logic, and
' the only synchronization it carries is its set of wait handles.
Imports System.Net

Public Class cRTSPState
    Public rtspaddress As String
    Public rtsppath As String
    Public rtspendpoint As IPEndPoint
    ''' <summary>
    ''' VB array bounds are upper indexes, so this array holds two sockets; the same rule makes
    ''' binaryheader three bytes, each serverports array two entries and uselessbuffer 256 bytes.
    ''' </summary>
    Public rtspsockets(1) As Net.Sockets.Socket
    Public rtspsocketindex As Integer
    Public httpendpoint As IPEndPoint
    Public httpguid As String
    Public httpgetrequest As HttpWebRequest
    Public httpgetresponse As HttpWebResponse
    Public httpgetresponsestream As IO.Stream
    Public httppostrequest As HttpWebRequest
    Public httppostrequeststream As IO.Stream
    Public maincommand As String
    Public mainrtspcommand As String
    Public cseq As Integer
    Public receivebuffer() As Byte
    Public receivebuffersize As Integer
    Public receivetype As Integer
    Public uselessbuffer(255) As Byte
    Public mainresponsestring As String
    Public rtspdatastring As String
    Public rtspdatasize As Integer
    Public rtspdataread As Integer
    Public httpdatasize As Integer
    Public httpdataread As Integer
    Public parseerror As Boolean
    Public awaitingdata As Boolean
    Public videortpchannel As Byte
    Public videortcpchannel As Byte
    Public audiortpchannel As Byte
    Public audiortcpchannel As Byte
    Public applicationrtpchannel As Byte
    Public applicationrtcpchannel As Byte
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
    Public videoserverports(1) As Integer
    Public videoh264configuration() As Byte
    Public videoh264configurationsize As Integer
    Public videoh264width As Integer
    Public videoh264height As Integer
    Public videoh264packetization As Integer
    ''' <summary>
    ''' The three H.265 parameter set lists are declared without New and start as Nothing, so they
    ''' must be created before anything is added.
    ''' </summary>
    Public videoh265vpslist As List(Of Byte())
    Public videoh265spslist As List(Of Byte())
    Public videoh265ppslist As List(Of Byte())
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
    ''' Created unsignaled, so a wait blocks until Set is called, and as a ManualResetEvent it then
    ''' stays signaled for every later waiter until Reset.
    ''' </summary>
    Public teardownhandle As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' These AutoResetEvents start signaled, so the first WaitOne returns at once and resets the
    ''' handle; each later waiter blocks until the holder calls Set, letting one thread through at a
    ''' time.
    ''' </summary>
    Public sendsynchandle As New Threading.AutoResetEvent(True)
    Public connectionhandle As New Threading.AutoResetEvent(True)
    Public keepalivehandle As New Threading.AutoResetEvent(True)
    Public udphandle As New Threading.AutoResetEvent(True)
    Public videortpreceiver As cRTPReceiver
    Public audiortpreceiver As cRTPReceiver
    Public applicationrtpreceiver As cRTPReceiver
    Public audiortpsender As cRTPSender
    Public videortcp As cRTCP
    Public audiortcp As cRTCP
    Public applicationrtcp As cRTCP
    Public setparameterflag As Boolean
    Public getparameterflag As Boolean
    ''' <summary>
    ''' buffersize is a byte count while ReDim takes the upper index, hence the minus one: 4096
    ''' gives indexes 0 to 4095, and 0 gives an empty array.
    ''' </summary>
    Public Sub New(buffersize As Integer)
        ReDim receivebuffer(buffersize - 1)
        receivebuffersize = buffersize
    End Sub
End Class
