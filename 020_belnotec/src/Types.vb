''' <summary>
''' Defines shared codes and record shapes: enums for server contexts, admin sections, media kinds,
''' codec subtypes, audio tags and device event sources, plus structures for parsed AV1 and H.265
''' header fields, a Win32 interop record, callback delegates and a file parser contract. Several
''' enums are not plain lists: one is a set of bit flags, some group values by decade, and one marks
''' numbered ranges with FIRST/LAST pairs. Most members carry explicit numbers, so reordering them
''' keeps their values, but editing a number changes the meaning of any value already stored.
''' </summary>
Public Enum APISERVERCONTEXT As Integer
    ADMINISTRATOR
    SERVER
End Enum
''' <summary>
''' Each section is its own power of two, so sections combine with Or and test with And; for example
''' DEVICES Or USERS is 17, and (17 And USERS) &lt;&gt; 0. ANY is bit 1024, separate from every
''' single section rather than the sum of them (255).
''' </summary>
Public Enum ADMINSECTION As Integer
    DEVICES = 1
    RECORDINGS = 2
    VIEWS = 4
    ADDONS = 8
    USERS = 16
    EXTERNAL = 32
    LICENSE = 64
    SERVERS = 128
    ANY = 1024
End Enum
''' <summary>
''' NO (-1) and ANY (99) sit outside the 0 to 2 range of the concrete media kinds, so code that uses
''' a kind as an index must handle them separately.
''' </summary>
Public Enum SAMPLEMEDIATYPE As Integer
    NO = -1
    VIDEO = 0
    AUDIO = 1
    TEXT = 2
    ANY = 99
End Enum
Public Enum SAMPLEVIDEOTYPE As Integer
    NONE = 0
    MJPEG = 1
    MPEG = 2
    H264 = 3
    H265 = 4
    AV1 = 5
    ''' <summary>
    ''' A decoded frame handed over as a GPU texture rather than as a coded sample.
    ''' </summary>
    WINTEX = 6
    GENERIC = 100
End Enum
''' <summary>
''' Values are grouped by decade per codec, with a key-frame member and an other-frame member in
''' each group, and ACTION at 128 sits above all of them. Declared As Short, so every value must fit
''' in -32768 to 32767.
''' </summary>
Public Enum SAMPLEVIDEOSUBTYPE As Short
    NONE = 0
    MJPEG = 1
    MPEGKEY = 11
    MPEGOTHER = 12
    H264KEY = 21
    H264OTHER = 23
    H265KEY = 30
    H265OTHER = 31
    AV1KEY = 40
    AV1OTHER = 42
    ACTION = 128
End Enum
''' <summary>
''' These numbers follow the obu_type codes of the AV1 bitstream format, so they must match the
''' values read from the stream and must not be renumbered.
''' </summary>
Public Enum OBUType As Integer
    OBU_SEQUENCE_HEADER = 1
    OBU_TEMPORAL_DELIMITER = 2
    OBU_FRAME_HEADER = 3
    OBU_TILE_GROUP = 4
    OBU_METADATA = 5
    OBU_FRAME = 6
    OBU_REDUNDANT_FRAME_HEADER = 7
    OBU_TILE_LIST = 8
    OBU_PADDING = 15
End Enum
''' <summary>
''' Holds frame header syntax elements as plain fields. Flags are stored as Integer rather than
''' Boolean, and every field starts at zero in a new instance.
''' </summary>
Public Structure AV1OBUFrameHeader
    Public showexistingframe As Integer
    Public frametype As Integer
    Public frameisintra As Integer
    Public showframe As Integer
    Public showableframe As Integer
    Public framepresentationtime As Long
    Public errorresilientmode As Integer
    Public disablecdfupdate As Integer
    Public allowscreencontenttools As Integer
    Public forceintegermv As Integer
    Public currentframeid As Long
    Public framesizeoverrideflag As Integer
    Public orderhint As Integer
    Public primaryrefframe As Integer
    Public refreshframeflags As Integer
    Public framewidth As Integer
    Public frameheight As Integer
    Public upscaledwidth As Integer
    Public micols As Integer
    Public mirows As Integer
    Public renderwidth As Integer
    Public renderheight As Integer
End Structure
''' <summary>
''' In a new instance, generalprofilecompatibilityflag is Nothing, because a structure cannot
''' initialise an array field, so it must be allocated before it is indexed.
''' </summary>
Public Structure H265ProfileTierLevel
    Public generalprofilespace As Integer
    Public generaltierflag As Boolean
    Public generalprofileidc As Integer
    Public generalprofilecompatibilityflag() As Boolean
    Public generalprogressivesourceflag As Boolean
    Public generalinterlacedsourceflag As Boolean
    Public generalnonpackedconstraintflag As Boolean
    Public generalframeonlyconstraintflag As Boolean
    Public generallevelidc As Integer
End Structure
''' <summary>
''' Holds only the leading VUI elements, aspect ratio and overscan. In the H.265 standard, sarwidth
''' and sarheight carry values only when aspectratioidc selects the extended SAR code.
''' </summary>
Public Structure H265VUI
    Public aspectratioinfopresentflag As Boolean
    Public aspectratioidc As Integer
    Public sarwidth As Integer
    Public sarheight As Integer
    Public overscaninfopresentflag As Boolean
    Public overscanappropriateflag As Boolean
End Structure
Public Enum SAMPLEAUDIOTYPE As Integer
    NONE = 0
    G711 = 1
    G711A = 2
    G726 = 3
    DVI4 = 4
    AAC = 5
End Enum
''' <summary>
''' Declared As Short. Codes are grouped by decade: plain G711/G726 codes from 1 to 4, S-prefixed
''' variants from 10 to 13, SAAC codes from 20 to 38, and PCM codes at 50 and 51.
''' </summary>
Public Enum SAMPLEAUDIOSUBTYPE As Short
    NONE = 0
    G711_64 = 1
    G726_32 = 2
    G726_24 = 3
    G711A_64 = 4
    SG711_64 = 10
    SG726_32 = 11
    SG726_24 = 12
    SG711A_64 = 13
    SAAC_8_8 = 20
    SAAC_8_12 = 21
    SAAC_8_16 = 22
    SAAC_8_24 = 23
    SAAC_8_32 = 24
    SAAC_16_12 = 25
    SAAC_16_16 = 26
    SAAC_16_24 = 27
    SAAC_16_32 = 28
    SAAC_16_48 = 29
    SAAC_16_64 = 30
    SAAC_32_16 = 31
    SAAC_32_24 = 32
    SAAC_32_32 = 33
    SAAC_32_48 = 34
    SAAC_32_64 = 35
    SAAC_32_128 = 36
    SAAC_44_XXX = 37
    SAAC_48_XXX = 38
    ''' <summary>
    ''' Derived rather than literal: SAMPLEAUDIOTYPE.DVI4 is 4, so this is 40. Changing DVI4
    ''' silently moves this code.
    ''' </summary>
    DVI4_32 = (SAMPLEAUDIOTYPE.DVI4 * 10)
    ''' <summary>
    ''' 16-bit linear PCM, mono 8 kHz, in the byte order of the machine (POS) or swapped (NEG).
    ''' </summary>
    AUDIOSUBTYPE_PCMPOS16 = 50
    AUDIOSUBTYPE_PCMNEG16 = 51
    ''' <summary>
    ''' An alias with the same value, 50, as AUDIOSUBTYPE_PCMPOS16. Because two names share one
    ''' value, Enum.ToString and parsing round trips for 50 do not reliably return one particular
    ''' name.
    ''' </summary>
    SAMPLEAUDIOSUBTYPE_PCM_MONO_8KHZ16BITS = AUDIOSUBTYPE_PCMPOS16
End Enum
Public Enum SAMPLEAUDIOTAG As Integer
    'technically these can be anything depending on the format header
    G711TAG1 = 495
    G711TAG2 = 496
    G726TAG1 = 751
    G726TAG2 = 1007
    AACTAG = 255
    DVI4TAG = 10005
End Enum
Public Enum SAMPLETEXTTYPE As Integer
    NONE = 0
    TRANSACT = 1
End Enum
Public Enum DEVICESOURCEGROUP As Integer
    BASIC = 1
    CUSTOM = 2
    LPRECOGNITION = 3
    SERVER = 5
    ONVIF = 6
    COMPLEX = 7
    TRANSACT = 8
End Enum
''' <summary>
''' MINVALUE and NONE are both 0, and MAXVALUE is 255. Each FIRST/LAST pair bounds an inclusive
''' range, for example 41 to 50 is 10 user sources. EXTENDEDTRANSACT at 1000 lies above MAXVALUE, so
''' a range check against MINVALUE to MAXVALUE excludes it.
''' </summary>
Public Enum DEVICESOURCE As Integer
    MINVALUE = 0
    MAXVALUE = 255
    NONE = 0
    BASICMOTION = 1
    BASICLOSS = 2
    BASICINPUT1 = 3
    BASICINPUT2 = 4
    BASICINPUT3 = 5
    BASICINPUT4 = 6
    LPRUNREGISTERED = 7
    LPRWHITELISTED = 8
    LPRBLACKLISTED = 9
    LPRUSER1 = 10
    LPRUSER2 = 11
    BASICINPUT5 = 12
    BASICINPUT6 = 13
    BASICINPUT7 = 14
    BASICINPUT8 = 15
    BASICINPUT9 = 16
    BASICINPUT10 = 17
    BASICINPUT11 = 18
    BASICINPUT12 = 19
    BASICQUALITY = 32
    SERVERMOTION = 40
    USERFIRST = 41
    USERLAST = 50
    CUSTOMFIRST = 51
    CUSTOMLAST = 100
    SPECIALMANUALRECORDING = 110
    ONVIFFIRST = 111
    ONVIFLAST = 130
    COMPLEXFIRST = 131
    COMPLEXLAST = 150
    CUSTOMFIRST2 = 151
    CUSTOMLAST2 = 200
    NEURALFIRST = 201
    NEURALLAST = 250
    EXTENDEDTRANSACT = 1000
End Enum
Public Enum DeviceTypeOptions As Integer
    IOPARSERTYPE = 1
End Enum
Public Delegate Sub MetaDataCallback(context As Short, deviceid As Short, itemlist As MetaItemList)
''' <summary>
''' Takes the same parameters as the .NET RemoteCertificateValidationCallback, with a device id
''' placed in front.
''' </summary>
Public Delegate Function DeviceCertificateCallback(deviceid As Short, certificate As Security.Cryptography.X509Certificates.X509Certificate, chain As Security.Cryptography.X509Certificates.X509Chain, sslpolicyerrors As Net.Security.SslPolicyErrors) As Boolean
''' <summary>
''' Has the same shape as System.Threading.ParameterizedThreadStart but is a distinct type, so the
''' two are not interchangeable without a conversion.
''' </summary>
Public Delegate Sub ParametrizedThreadStart(state As Object)
''' <summary>
''' The field order and sizes mirror the Win32 COPYDATASTRUCT used with WM_COPYDATA. A VB structure
''' uses sequential layout by default, so reordering or retyping these fields would break interop.
''' </summary>
Public Structure CopyDataStruct
    Public dwData As IntPtr
    Public cbData As UInteger
    Public lpData As IntPtr
End Structure
Public Interface IFileParser
    Event ParsedSample(sample As MediaSample)
    Function ParseFileSync(path As String, Optional trim As Integer = 0) As Boolean
    Function ParseFileAsync(path As String) As Boolean
    Function GetNextSample(cancel As Boolean) As MediaSample
End Interface
