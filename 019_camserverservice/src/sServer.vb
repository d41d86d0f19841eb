Imports System.Threading
Imports System.Management
Imports System.Text
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Net.Sockets
Imports System.Drawing.Drawing2D
Imports System.DirectoryServices.Protocols
Imports System.Web.Services
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports Microsoft.Web.Services3
Imports belnotec
Imports solrenor
Imports privaza
Imports zalvatra
Imports priraren
Imports selrorex
Imports pelbera
Imports belsarel
Imports atsonvif
Imports pelverex
Imports talrito
Imports jalderex
Imports dalbemex
Imports drasario
Imports seltanex

''' <summary>
''' Declares the sServer class.
''' Supports the common methods of the service.
''' </summary>
Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Declares the state shared by the sServer Windows service, which derives from ServiceBase. It
    ''' holds fixed timing, port and size constants, Win32 and native entry points, and filesystem
    ''' paths. It also holds database handles, server settings, timers, event dictionaries, and
    ''' arrays of parsers, drivers and engines. Durations come in two units: plain Integer
    ''' milliseconds such as DEVICETIMEOUT, and Long counts of 100-nanosecond ticks such as SECOND
    ''' (10,000,000 per second). Pairs of constants that express one span in both units have to be
    ''' changed together.
    ''' </summary>
    Friend WithEvents EventLog1 As System.Diagnostics.EventLog

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Millisecond timeouts: DEVICETIMEOUT is 10 seconds and ONVIFTIMEOUT 40 seconds, so ONVIF
    ''' operations get four times the plain device allowance.
    ''' </summary>
    Private Const DEVICETIMEOUT As Integer = 10000
    Private Const ONVIFTIMEOUT As Integer = 40000
    ''' <summary>
    ''' Default ports 80, 443 and 554 match the standard assignments for HTTP, HTTPS and RTSP.
    ''' </summary>
    Private Const HTTPPORT As Integer = 80
    Private Const HTTPSPORT As Integer = 443
    Private Const RTSPPORT As Integer = 554
    Private Const MAXRECORDERS As Integer = 5
    Private Const PTZDEFAULTSPEED As Integer = 90
    Private Const PTZMAXTOURS As Integer = 100
    Private Const PTZTOURRESUMETIMEDEFAULT As Integer = 90
    ''' <summary>
    ''' PTZTIMEWINDOWMS and PTZTIMEWINDOW100NS express the same 30-second window in two units. 30000
    ''' ms × 10,000 ticks per ms = 300,000,000 ticks, so if one is changed the other must be changed
    ''' to match.
    ''' </summary>
    Private Const PTZTIMEWINDOWMS As Integer = 30000
    Private Const PTZTIMEWINDOW100NS As Long = 300000000
    ''' <summary>
    ''' 1,200,000,000 ticks of 100 ns is 120 seconds, that is 2 × MINUTES. REPLAYMINLOGINTERVAL and
    ''' ATOMDIVISOR hold the same value.
    ''' </summary>
    Private Const PTZMINLOGINTERVAL As Long = 1200000000

    ''' <summary>
    ''' SetErrorMode takes a bit mask. Combining SEM_FAILCRITICALERRORS (1) and
    ''' SEM_NOOPENFILEERRORBOX (&amp;H8000) with Or stops Windows from raising critical-error and
    ''' file-open message boxes, which a service without a desktop cannot answer. The call returns
    ''' the previous mode.
    ''' </summary>
    Private Declare Function SetErrorMode Lib "kernel32.dll" (ByVal wMode As UInteger) As UInteger
    Private Const SEM_FAILCRITICALERRORS As UInteger = 1
    Private Const SEM_NOOPENFILEERRORBOX As UInteger = &H8000UI

    ''' <summary>
    ''' Millisecond intervals: 30 seconds for reconnecting, 1 second for input polling and 2 minutes
    ''' for dataset work.
    ''' </summary>
    Private Const RECONNECTINTERVAL As Integer = 30000
    Private Const PULLINPUTINTERVAL As Integer = 1000
    Private Const DATASETINTERVAL As Integer = 120000
    Private Const MINTOURRESUMETIMEINTERVAL As Integer = 10
    ''' <summary>
    ''' PERIODICINTERVAL is one minute in milliseconds, and the TICKS constants below read as counts
    ''' of such periods. If each counter advances once per PERIODICINTERVAL, 180 ticks span three
    ''' hours, 120 two hours, 60 one hour, 4 four minutes, 2 two minutes and 1 every period.
    ''' </summary>
    Private Const PERIODICINTERVAL As Integer = 60000
    Private Const PERIODICDATACLEANINGTICKS As Integer = 180
    Private Const PERIODICTIMEZONETICKS As Integer = 180
    Private Const PERIODICLICENSECHECKTICKS As Integer = 60
    Private Const PERIODICTIMESYNCTICKS As Integer = 2
    Private Const PERIODICSPACECHECKTICKS As Integer = 1
    Private Const PERIODICLOGRESETTICKS As Integer = 120
    Private Const PERIODICEVENTSTICKS As Integer = 4
    Private Const PERIODICCENTRALIZETICKS As Integer = 2
    Private Const HEARTBEATINTERVAL As Integer = 1000

    ''' <summary>
    ''' ATOMDIVISOR must stay equal to ATOMMINUTES × MINUTES (2 × 600,000,000). Integer division of
    ''' a tick count by it groups times into two-minute steps, for example 3,000,000,000 \
    ''' 1,200,000,000 = 2.
    ''' </summary>
    Private Const ATOMDIVISOR As Long = 1200000000
    Private Const ATOMMINUTES As Integer = 2
    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"
    ''' <summary>
    ''' BACKUPALARMOFFSET has the same value as SECOND, one second in 100-ns ticks.
    ''' </summary>
    Private Const BACKUPALARMOFFSET As Integer = 10000000
    Private Const EVENTMAXOPEN As Integer = 1000
    Private Const EVENTMAXDATACOUNT As Integer = 10
    Private Const REPLAYMINLOGINTERVAL As Long = 1200000000
    ''' <summary>
    ''' Binary size units: MBSIZE is 2^20 bytes and GBSIZE is 2^30. For example, 5,368,709,120 bytes
    ''' \ GBSIZE = 5.
    ''' </summary>
    Private Const MBSIZE As Long = 1048576
    Private Const GBSIZE As Long = 1073741824
    ''' <summary>
    ''' One second and one minute in 100-ns DateTime ticks. Long keeps products such as 4 × MINUTES
    ''' (2,400,000,000) from overflowing Integer.
    ''' </summary>
    Private Const SECOND As Long = 10000000
    Private Const MINUTES As Long = 600000000

    ''' <summary>
    ''' This is the ANSI form of the Win32 call. The caller must pre-size both StringBuilder buffers
    ''' and pass their capacities. The serial number, maximum component length and file system flags
    ''' come back through the ByRef arguments. A False result means the call failed and none of the
    ''' outputs should be relied on.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32.dll" _
        Alias "GetVolumeInformationA" (<MarshalAs(UnmanagedType.LPStr)> ByVal root As String, <MarshalAs(UnmanagedType.LPStr)> ByVal volumename As StringBuilder, ByVal volumenamesize As UInt32, _
        ByRef serialnumber As UInt32, ByRef maxlength As UInt32, ByRef flags As UInt32, <MarshalAs(UnmanagedType.LPStr)> ByVal filesystemname As StringBuilder, _
        ByVal filesystemnamesize As UInt32) As Boolean

    Private exepath As String
    Private rootpath As String
    Private datapath As String
    Private mailpath As String
    Private updatepath As String
    Private updatebinpath As String
    Private addonlprpath As String
    Private addonuicpath As String
    Private recordindexpathold As String
    Private fakepath As String
    Private importpath As String
    Private logpath As String
    Private httprootpath As String
    Private httpexportpath As String
    Private sslcertificatespath As String
    Private dnnpath As String
    Private dnnbenchmarkpath As String
    Private connectpath As String
    Private edgepath As String
    Private recoverpath As String
    Private diagpath As String
    Private metascenepath As String
    Private metafacepath As String
    Private metapersonpath As String
    Private metavehiclepath As String
    Private metatransactpath As String
    Private metadatapathattached As Boolean

    Private serverdata As SQLiteData
    Private metadata As SQLiteData
    Private controldata As SQLiteData
    Private serverset As SQLiteResultSet
    Private serverdataset As MainServerDataSet
    Private administratordataset As MainAdministratorDataSet
    Private datacontext As Integer

    Private servermainid As Short
    Private serverrealid As Short
    Private servername As String
    Private serverdevices As Integer
    Private serversessionid As Long
    Private serverwebclient As Boolean
    Private serverwebforcetls As Boolean
    Private servercentralizedata As Integer
    Private serverbackup As Boolean
    Private serversystemid As Integer
    Private serveredition As Integer
    Private servercertpolicy As Integer
    ''' <summary>
    ''' These fields are Public so other types can read them. AES keys of 128, 192 and 256 bits are
    ''' 16, 24 and 32 bytes long, and each size has a matching string field below.
    ''' </summary>
    Public serveraeskey128 As Byte()
    Public serveraeskey192 As Byte()
    Public serveraeskey256 As Byte()
    Public serveraesstring128 As String
    Public serveraesstring192 As String
    Public serveraesstring256 As String

    Private keyadmin As String
    Private keymetadatapath As String
    Private keywankey As String
    Private keyhttpport As Integer
    Private keyhttpuser As String
    Private keyhttppass As String
    Private keyrealtime As Integer
    Private keydecodestrictmode As Integer
    Private keylocalip As String
    Private keymulticastsourceip As String
    Private keydlnaaddressip As String
    Private keyforcedserverid As Short
    Private keylanguagecode As String
    Private keylanguagecodes As String()

    Private startupcompleted As Boolean
    Private startflag As Boolean
    Private shutdownflag As Integer

    Private sharedmutex As CommonSharedMutex
    Private iscleanstart As Boolean
    Private connectionprovider As cMasterListener
    Private administratorcommander As BaseCommander
    Private globaltimer As MainTimer
    ''' <summary>
    ''' System.Threading.Timer instances are kept in fields because a timer with no remaining
    ''' reference can be garbage-collected and stop firing.
    ''' </summary>
    Private periodictimer As System.Threading.Timer
    Private datasettimer As System.Threading.Timer
    Private administratorwatchdog As System.Threading.Timer
    Private recorderinterfaceprovider As MediaInterfaceProvider
    Private basematrix As cMatrix
    Private uploadmatrix As cUploadMatrix
    Private tcpreceiver As belnotec.APITCPReceiver
    Private basedevicedescriptors() As DeviceDescriptor
    ''' <summary>
    ''' These parser arrays are two-dimensional and take two indexes per element, unlike the
    ''' one-dimensional per-device arrays of IO parsers, drivers and engines below.
    ''' </summary>
    Private basemjpegparsers(,) As cMJPEGParser
    Private baseaudioparsers(,) As cAudioParser
    Private basertspparsers(,) As BaseRTSPParser
    Private baseonvifrtspparsers(,) As ONVIFRTSPParser
    Private basecaptureparsers(,) As CaptureParser
    Private basefileparsers(,) As FileParser
    Private baseioparsers() As BaseIOParser
    Private baseeventparsers() As EventParser
    Private basedataconnectors() As NetworkDataConnector
    Private baseptzdrivers() As BasePTZDriver
    Private baseregulartours() As PTZTour
    Private baseeventtours() As PTZTour
    Private baseippings() As IPPing
    Private basemotiondetectors() As MotionDetector
    Private basenativeedgestorage() As NativeEdgeStorage
    Private baseonvifedgestorage() As ONVIFEdgeStorage
    Private baseonvifobjectparsers() As ONVIFObjectParser
    Private basedynamiceventparsers() As DynamicEventParser
    Private baseprotectcontrollers() As ProtectController
    Private baseneuralengines() As SceneEngine
    Private basepixelengines() As SceneEngine
    Private baseptzstatepresets() As Integer

    ''' <summary>
    ''' Event bookkeeping keyed by integer or string identifiers. Dictionary does no locking of its
    ''' own, so any access from more than one thread, such as timer callbacks, must be serialized by
    ''' the caller.
    ''' </summary>
    Private eventsourcetimers As Dictionary(Of Integer, EventMainTimer)
    Private eventhandletimers As Dictionary(Of Integer, EventMainTimer)
    Private eventdelaytimers As Dictionary(Of Integer, EventDelayTimer)
    Private eventdictionary As Dictionary(Of String, MainEvent)
    Private eventdataliststore As Dictionary(Of Integer, List(Of String))
    Private eventdatatimestore As Dictionary(Of Integer, EventDataContext)
    Private eventservereventid As Long

    Private netmanager As cNetManager
    Private atssystem As sSystem
    Private metadatacode As String
    Private metadatadeviceid As Short
    Private serverupdater As SoftwareUpdater
    Private lprengine As BaseLPREngine
    Private uicengine As BaseLPREngine
    Private virtualserver As cTCPPortForwarder

    Private dynamicsources As Dictionary(Of Integer, Integer)
    Private dynamicschedules As Dictionary(Of Integer, Integer)
    Private clusterserverid As Short
    Private clusterdataset As MainServerDataSet

    Private liveexstates As Dictionary(Of Short, String)

    Private detectordynamicid As Long
    Private detectorparams As AsyncDetectorParams

    Private searcher1 As ONVIFSearcher
    Private searcher2 As UpnpSearcher
    Private searcher3 As DNSSearcher

    Private checktimer As System.Threading.Timer
    Private checksignal As Boolean
    ''' <summary>
    ''' An AutoResetEvent returns to non-signaled after releasing a single waiter, so each Set wakes
    ''' at most one waiting thread.
    ''' </summary>
    Private checkhandle As AutoResetEvent

    Private islicensehackedlast As Boolean
    Private islicensehackednow As Boolean

    Private mediastorestatdictionary As Dictionary(Of Short, Long)
    Private clientmediaconnectionid As Long

    Private periodiclicencecheckcounter As Integer
    Private periodictimesynccounter As Integer
    Private periodiclogresetcounter As Integer
    Private periodiceventscounter As Integer
    Private periodiccentralizecounter As Integer

    Private bookmarkid As Long

    Private complexcounterpending As Boolean

    Private autobackupcounter As Integer
    Private autobackupfail As Boolean
    Private websocketserver As NORTEVIOWebSocketServer
    Private sslcertificate As X509Certificate2
    Private transactionid As Long
    Private gpumanager As GPUUnitManager
    Private gpuusegpu As Integer
    Private gpumap As String
    Private heartbeattimer As System.Threading.Timer
    Private dlnacoreserver As DLNAServer
    Private mediastorelock As Boolean
    Private tlsprotocols As SslProtocols
    Private servermetadataid As Long
    Private captureengine As CaptureEngine
    Private swiftserver As SwiftServer
    Private swiftuploadthread As Thread
    Private edgeuploadthread As Thread
    Private jpeginfo As System.Drawing.Imaging.ImageCodecInfo
    Private jpegparams As System.Drawing.Imaging.EncoderParameters
    Private jpegqualityparam As System.Drawing.Imaging.EncoderParameter
    Private facesplitdata As SQLiteSplitData
    Private personsplitdata As SQLiteSplitData
    Private vehiclesplitdata As SQLiteSplitData
    Private transactsplitdata As SQLiteSplitData
    Private benchmarkrunning As Boolean
    Private benchmarkcontext As Short
    Private benchmarkneuralid As Integer
    Private benchmarkflags As Integer
    Private benchmarkcpu As String
    Private benchmarkram As String
    Private benchmarkdriver As String
    Private benchmarkosname As String
    Private benchmarkosbuild As String
    Private benchmarkbios As String
    Private benchmarkresult As NeuralBenchmark
    Private benchmarktype As Integer
    Private benchmarkcpumatrix As String
    Private benchmarkgpumatrix As String
    Private benchmarkcputest As DecoderCPUTest
    Private benchmarkgputest As DecoderGPUTest
    Private featureserverdetectid As Integer
    Private checkplateid As Long
    Private plateoffset As Integer
    Private complexfloatingtimer As System.Threading.Timer
    Private guardisactive As Boolean
    Private httpchannelimageflag As Boolean
    Private lprenginelicensenotified As Integer
    Private uicenginelicensenotified As Integer
    Private featuredatafilter As FeatureDataFilter
    Private recordremovalstore As Dictionary(Of Short, Long)

    Private Const NEURALMAXGPUCOUNT As Integer = 16
    ''' <summary>
    ''' In 100-ns ticks, 40,000,000 is 4 seconds for NEURALMAXUNSEENTIME and 100,000,000 is 10
    ''' seconds for NEURALMAXALARMTIME.
    ''' </summary>
    Private Const NEURALMAXUNSEENTIME As Long = 40000000
    Private Const NEURALMAXALARMTIME As Long = 100000000
    Private Const NEURALDATACOUNT As Integer = 1000

    ''' <summary>
    ''' Writes the SysWOW64 directory path into a caller-sized ANSI buffer and returns the length
    ''' copied. It returns zero on failure, for example on 32-bit Windows. A return larger than
    ''' usize gives the buffer size needed.
    ''' </summary>
    Private Declare Function GetSystemWow64DirectoryA Lib "Kernel32.dll" (ByVal lpbuffer As StringBuilder, ByVal usize As UInt32) As UInt32

    ''' <summary>
    ''' A nonzero return means success. The process handle and the priority class value are both
    ''' supplied by the caller.
    ''' </summary>
    Private Declare Function SetPriorityClass Lib "Kernel32.dll" (ByVal proc As IntPtr, ByVal priorityclass As UInt32) As Integer

    ''' <summary>
    ''' Native export from atssupport.dll using the C calling convention, which must match how the
    ''' export was built or the stack is left unbalanced. The date and time parts are passed as
    ''' separate Integers, and an Integer result comes back.
    ''' </summary>
    <DllImport("atssupport.dll", EntryPoint:="atsSetLocalTime", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function atsSetLocalTime(ByVal year As Integer, ByVal month As Integer, _
                                            ByVal day As Integer, ByVal hour As Integer, ByVal minute As Integer, _
                                            ByVal second As Integer, ByVal millisecond As Integer) As Integer
    End Function

End Class
