Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Addressing
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens
Imports System.Net
Imports System.Threading
Imports System.Net.Sockets
Imports belnotec
Imports solrenor
Imports System.Text
Imports System.IO

''' <summary>
''' Probes one network address to find out what kind of device answers there. StartDetectDevice
''' queues detectdevicecore on the thread pool. That first checks that a TCP connection is possible,
''' which also sets remoteendpoint. It then tries native HTTP identification and ONVIF discovery in
''' the requested order. The outcome is written into an AsyncDetectorParams and reported through
''' DeviceDetected. Fields such as commands, devicetypetable, remoteendpoint and connectsocket are
''' per-instance state that each detection run overwrites.
''' </summary>
Public Class HTTPDetector

    ''' <summary>
    ''' Raised exactly once per StartDetectDevice call, on the worker thread that ran
    ''' detectdevicecore; params.basicresult is 0 when identified, -1 when no TCP connection could
    ''' be made, and -2 when neither detection path succeeded.
    ''' </summary>
    Public Event DeviceDetected(ByVal sender As HTTPDetector, ByVal clientcontext As Short, ByVal params As AsyncDetectorParams)

    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"

    ''' <summary>
    ''' Each of these relative request paths is appended to the scheme and "address:port" of
    ''' remoteendpoint by detectdevicecorenative.
    ''' </summary>
    Private Const AXISCMDTYPE As String = "/axis-cgi/view/param.cgi?action=list&group=root.Brand.ProdNbr"

    Private Const IQEYECMDTYPE As String = "/get.oid?2.8"
    Private Const IOIMAGECMDTYPE As String = "/execute.cgi?opname=get_unit_info"

    Private Const AXIS2CMDTYPE As String = "/axis-cgi/admin/getparam.cgi?root.BRAND.PRODNBR"
    Private Const SANYOCMDTYPE As String = "/cgi-bin/cam_set.cgi?status=1"
    Private Const PANASONICCMDTYPE As String = "/cgi-bin/getinfo?FILE=1"
    Private Const ATEASCMDTYPE As String = "/ateasdetect?hash="
    Private Const WISENETTYPE As String = "/stw-cgi/system.cgi?msubmenu=deviceinfo&action=view"

    ''' <summary>
    ''' Added to the index of the matching HYBRIDBRANDS entry to form hybridbrandid, so the first
    ''' entry yields 10 and the second 11.
    ''' </summary>
    Private HYBRIDOFFSET As Integer = 10

    ''' <summary>
    ''' Each entry is searched case-insensitively in the string returned by the ONVIF
    ''' GetDeviceInformation call; the first one found sets the hybrid brand id.
    ''' </summary>
    Private HYBRIDBRANDS() As String = New String() {"Samsung", "Vivotek"}

    ''' <summary>
    ''' Per-read inactivity limit in milliseconds for httpreadurl; if a single Read does not return
    ''' within 20000 ms, the response stream is closed from the thread pool.
    ''' </summary>
    Private Const READTIMEOUT As Integer = 20000
    ''' <summary>
    ''' Virtual port count given to ONVIF-detected types and to generic brand-1 native types.
    ''' </summary>
    Private Const ONVIFVIRTUALPORTS As Integer = 8

    ''' <summary>
    ''' Replaced on each StartDetectDevice call; detectdevicecorenative scans it to map a native
    ''' model string to a type id and brand id.
    ''' </summary>
    Private devicetypetable As MainAdministratorDataSet.DEVICETYPESDataTable

    ''' <summary>
    ''' Set by tcpconnect and closed either there or by tcptimerelapsed when the connect timeout
    ''' fires.
    ''' </summary>
    Private connectsocket As Socket
    Private remoteendpoint As IPEndPoint

    ''' <summary>
    ''' Overwritten by each httpreadurl call, so only the most recent request and response are held
    ''' here.
    ''' </summary>
    Private request As HttpWebRequest
    Private response As HttpWebResponse

    ''' <summary>
    ''' The array index doubles as the case selector in detectdevicecorenative, so reordering
    ''' entries changes which parser handles which response. Entries are probed from index 0 upward
    ''' and probing stops at the first response that parses.
    ''' </summary>
    Private commands(7) As String

    'connect timeout
    Private tcptimer As Timer

    ''' <summary>
    ''' Supplied by the owner and invoked with context 0 for every HTTPS certificate check, both in
    ''' httpreadurl and in the ONVIF bindings.
    ''' </summary>
    Private certificatecallback As DeviceCertificateCallback


    ''' <summary>
    ''' Fills the probe table in its fixed order. Index 2 gets a bare prefix here that
    ''' StartDetectDevice later extends with the encoded password.
    ''' </summary>
    Public Sub New(ByVal callback As DeviceCertificateCallback)
        commands(0) = AXISCMDTYPE
        commands(1) = WISENETTYPE
        commands(2) = ATEASCMDTYPE
        commands(3) = IQEYECMDTYPE
        commands(4) = IOIMAGECMDTYPE
        commands(5) = AXIS2CMDTYPE
        commands(6) = SANYOCMDTYPE
        commands(7) = PANASONICCMDTYPE
        certificatecallback = callback
        ' Created disarmed (infinite due time); tcpconnect arms it only for the duration of a
        ' Connect call.
        tcptimer = New Timer(AddressOf tcptimerelapsed, Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub

#Region "Public Methods"

    ''' <summary>
    ''' Accepts a media profile only when both token and name are non-empty and each is at most 200
    ''' characters; invalid profiles are dropped when dynamic profiles are built.
    ''' </summary>
    Public Shared Function CheckProfile(ByVal profile As OnvifMedia.Profile) As Boolean
        If profile Is Nothing Then Return False
        If profile.token Is Nothing OrElse profile.token = "" Then Return False
        If profile.Name Is Nothing OrElse profile.Name = "" Then Return False
        If profile.token.Length > 200 Or profile.Name.Length > 200 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Same acceptance rule as the media 1 overload, applied to media 2 profiles.
    ''' </summary>
    Public Shared Function CheckProfile(ByVal profile As OnvifMedia2.MediaProfile) As Boolean
        If profile Is Nothing Then Return False
        If profile.token Is Nothing OrElse profile.token = "" Then Return False
        If profile.Name Is Nothing OrElse profile.Name = "" Then Return False
        If profile.token.Length > 200 Or profile.Name.Length > 200 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Copies the request into a fresh AsyncDetectorParams and returns immediately. The result
    ''' arrives later through DeviceDetected, carrying the same clientcontext.
    ''' </summary>
    Public Sub StartDetectDevice(ByVal id As Long, ByVal clientcontext As Short, ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal typetable As MainAdministratorDataSet.DEVICETYPESDataTable, ByVal prioritizeonvif As Boolean, ByVal createuser As Boolean, ByVal usehttps As Boolean)

        Dim params As New AsyncDetectorParams(id)

        params.detectclientcontext = clientcontext
        params.detectaddress = address
        params.detectusername = username
        params.detectpassword = password
        params.detecttimeout = timeout
        params.detectprioritizeonvif = prioritizeonvif
        params.detectcreateuser = createuser
        params.detectusehttps = usehttps

        ' Stored on the instance rather than in params, so a second call made before a run
        ' finishes replaces the table that run reads.
        devicetypetable = typetable

        ' Appends the UTF-8 bytes of the password as Base64; for example, password "abc" gives the
        ' suffix "YWJj". An empty password leaves only the bare prefix.
        commands(2) = ATEASCMDTYPE & If(password <> "", Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(password)), "")

        ' The worker receives params as its state object; everything after this point runs on a
        ' thread-pool thread.
        ThreadPool.QueueUserWorkItem(AddressOf detectdevicecore, params)

    End Sub


    ''' <summary>
    ''' Only the connect timer is released; no socket or HTTP stream is left open between runs.
    ''' </summary>
    Public Sub Close()
        tcptimer.Dispose()
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Control flow: resolve the port, check TCP reachability, then run the two detectors in
    ''' priority order. The second detector runs only if the first returns False. The event is
    ''' raised on each of the three exit paths.
    ''' </summary>
    Private Sub detectdevicecore(ByVal state As Object)

        Dim detectresult As Boolean

        Dim params As AsyncDetectorParams = CType(state, AsyncDetectorParams)

        Dim addressassole As String = ""

        ' The helper returns the port found in the address (0 if none) and passes the bare host
        ' part out through addressassole, which is then used for the connect.
        Dim port As Integer = CommonShared.GetNetworkPort(params.detectaddress, addressassole)
        ' No explicit port means the scheme default: 80 for HTTP and 443 for HTTPS.
        If port = 0 Then
            If params.detectusehttps = False Then
                port = 80
            Else
                port = 443
            End If
        End If

        'instance cannot be connected
        If tcpconnect(addressassole, port, params.detecttimeout) = -1 Then
            ' tcpconnect must run first because it sets remoteendpoint, which every later HTTP and
            ' ONVIF URL is built from.
            params.basicresult = -1
            RaiseEvent DeviceDetected(Me, params.detectclientcontext, params)
            Exit Sub
        End If

        ' Both detectors write into the same params object, so a failed first attempt may leave
        ' partial values behind when the second one runs.
        If params.detectprioritizeonvif = True Then
            'try onvif for generic webserver or cameras
            detectresult = detectdevicecoreonvif(params)

            'if failed, try native or other devices
            If detectresult = False Then
                detectresult = detectdevicecorenative(params)
            End If
        Else
            'try native for speakers, networkmics etc
            detectresult = detectdevicecorenative(params)

            If detectresult = False Then
                detectresult = detectdevicecoreonvif(params)
            End If
        End If


        ' basicisonvif, set by whichever detector succeeded, tells the receiver which set of
        ' out/prop fields is meaningful.
        If detectresult = True Then 'Device is known and device profile is completed
            params.basicresult = 0
            RaiseEvent DeviceDetected(Me, params.detectclientcontext, params)
        Else
            ' -2 covers every case where the host accepted TCP but neither native probing nor
            ' ONVIF produced a usable result.
            params.basicresult = -2
            RaiseEvent DeviceDetected(Me, params.detectclientcontext, params)
        End If

    End Sub

    ''' <summary>
    ''' Probes each command URL in table order until one response yields a device name. It then maps
    ''' that name to a type through devicetypetable and, for brand ids 1 and 6, reads capability
    ''' parameters into the prop fields. It returns False when no name is found, no type matches, or
    ''' a required capability request returns nothing.
    ''' </summary>
    Private Function detectdevicecorenative(ByVal params As AsyncDetectorParams) As Boolean

        Dim readresult As String
        Dim nativedevicename As String = ""

        Dim selecteddevicename As String = ""

        Dim brandid As Integer

        Dim axisstyle As Boolean = False
        Dim axisstyledirectaudio As Boolean = False
        Dim wisestyle As Boolean = False
        Dim axisgeneric As Boolean = False

        'read device name
        Dim start As Integer

        Dim pos2 As Integer

        Dim httputil As String
        If params.detectusehttps = False Then
            httputil = HTTP
        Else
            httputil = HTTPS
        End If

        Dim i As Integer

        ' A failed or empty HTTP read simply moves on to the next command. A response that does
        ' not parse also falls through to the next index, because only the success branches leave
        ' the loop.
        For i = 0 To commands.Length - 1

            ' remoteendpoint.ToString() yields "address:port" for IPv4, so the URL always carries
            ' the port that the TCP check connected to.
            readresult = httpreadurl(httputil & remoteendpoint.ToString() & commands(i), params.detectusername, params.detectpassword, params.detecttimeout)

            If readresult <> "" Then

                Select Case i

                    Case 0

                        ' Example: "root.Brand.ProdNbr=X100\r\n" gives the fixed prefix plus
                        ' "X100". Trailing spaces and line breaks are trimmed and the result is
                        ' uppercased.
                        If readresult.StartsWith("root.Brand.ProdNbr=") = True Then
                            start = readresult.LastIndexOf("="c)
                            nativedevicename = "AXIS" & readresult.Substring(start + 1)

                            ' axisstyle later triggers the type-id check that can reclassify the
                            ' device as a generic brand-1 type.
                            nativedevicename = nativedevicename.TrimEnd(" "c, CChar(vbLf), CChar(vbCr)).ToUpperInvariant
                            axisstyle = True

                            Exit For
                        End If


                    Case 1

                        'Wisenet
                        start = readresult.IndexOf("Model=", StringComparison.OrdinalIgnoreCase)
                        ' The model is the text after "Model=" up to the next CR or LF. A value on
                        ' the last line with no line break after it is not accepted.
                        If start > -1 Then
                            pos2 = readresult.IndexOfAny({CChar(vbCr), CChar(vbLf)}, start + 6)
                            If pos2 > -1 Then
                                nativedevicename = readresult.Substring(start + 6, pos2 - (start + 6)).Trim
                                wisestyle = True
                            End If
                        End If

                        ' Once a model is found, the loop ends for this command even if DeviceType
                        ' is missing.
                        If wisestyle Then
                            start = readresult.IndexOf("DeviceType=", StringComparison.OrdinalIgnoreCase)
                            If start > -1 Then
                                pos2 = readresult.IndexOfAny({CChar(vbCr), CChar(vbLf)}, start + 11)
                                If pos2 > -1 Then
                                    Dim devicetype As String = readresult.Substring(start + 11, pos2 - (start + 11)).Trim.ToLowerInvariant

                                    ' These device types carry no video, so the brand-6 branch
                                    ' later skips video queries and marks the device as audio-only
                                    ' with fake video.
                                    If devicetype = "networkspeaker" OrElse devicetype = "networkmic" OrElse devicetype = "audiobridge" OrElse devicetype = "iobox" Then
                                        axisstyledirectaudio = True
                                    End If
                                End If
                            End If

                            Exit For
                        End If


                    Case 2

                        ' Example: "devicetype=ABC\r\n" gives "ABC". Only CR and LF are trimmed
                        ' here; case is kept as received.
                        If readresult.StartsWith("devicetype=") = True Then
                            start = readresult.LastIndexOf("="c)
                            nativedevicename = readresult.Substring(start + 1)
                            nativedevicename = nativedevicename.TrimEnd(CChar(vbLf), CChar(vbCr))
                            Exit For
                        End If


                    Case 3

                        ' First looks for the longer marker in any case. The name runs to the next
                        ' "<", so the response is expected to be markup.
                        start = readresult.IndexOf("IQEYE", StringComparison.InvariantCultureIgnoreCase)

                        If start > -1 Then

                            pos2 = readresult.IndexOf("<"c, start)
                            If pos2 > -1 Then
                                nativedevicename = readresult.Substring(start, pos2 - start).ToUpperInvariant
                                Exit For
                            End If

                        End If

                        ' The fallback search is case-sensitive and matches the shorter marker, so
                        ' it may capture a longer token that merely starts with it.
                        start = readresult.IndexOf("IQ")

                        If start > -1 Then

                            pos2 = readresult.IndexOf("<"c, start)
                            If pos2 > -1 Then
                                nativedevicename = readresult.Substring(start, pos2 - start).ToUpperInvariant
                                Exit For
                            End If

                        End If

                    Case 4

                        'io image
                        start = readresult.IndexOf("box_type: ", StringComparison.InvariantCulture)
                        ' The end search starts at the marker itself rather than after it, so the
                        ' value is the text between "box_type: " and the next line break.
                        If start > -1 Then
                            pos2 = readresult.IndexOfAny(New Char() {CChar(vbLf), CChar(vbCr)}, start)

                            If pos2 > -1 Then
                                nativedevicename = readresult.Substring(start + "box_type: ".Length, pos2 - (start + "box_type: ".Length))
                                Exit For
                            End If
                        End If

                    Case 5 'Axis old
                        ' Same extraction as case 0 but for the uppercase parameter name returned
                        ' by the older endpoint. axisstyle is not set here, so no reclassification
                        ' follows.
                        If readresult.StartsWith("root.BRAND.PRODNBR=") = True Then
                            start = readresult.LastIndexOf("="c)
                            nativedevicename = "AXIS" & readresult.Substring(start + 1)

                            nativedevicename = nativedevicename.TrimEnd(" "c, CChar(vbLf), CChar(vbCr)).ToUpperInvariant
                            Exit For
                        End If

                    Case 6

                        'Sanyo
                        start = readresult.IndexOf("model_name:", StringComparison.InvariantCulture)
                        ' The name between "model_name:" and the line break has surrounding
                        ' parentheses stripped, for example "(ABC)" becomes "ABC".
                        If start > -1 Then
                            pos2 = readresult.IndexOfAny(New Char() {CChar(vbLf), CChar(vbCr)}, start)

                            If pos2 > -1 Then
                                nativedevicename = readresult.Substring(start + "model_name:".Length, pos2 - (start + "model_name:".Length))
                                nativedevicename = nativedevicename.Trim("("c, ")"c)
                                Exit For
                            End If
                        End If

                    Case 7

                        'Panasonic
                        start = readresult.IndexOf("NAME=", StringComparison.InvariantCulture)
                        ' The value after "NAME=" up to the next line break is taken as is,
                        ' without trimming.
                        If start > -1 Then
                            pos2 = readresult.IndexOfAny(New Char() {CChar(vbLf), CChar(vbCr)}, start)

                            If pos2 > -1 Then
                                nativedevicename = readresult.Substring(start + "NAME=".Length, pos2 - (start + "NAME=".Length))
                                Exit For
                            End If
                        End If
                End Select

            End If

        Next


        ' An empty name means no command both answered and parsed.
        If nativedevicename = "" Then Return (False)

        'find generic device type
        If wisestyle Then
            ' Brand-6 devices bypass the type table entirely and always use the shared generic id
            ' 999999.
            brandid = 6
            params.outnativetypeid = 999999
        Else
            Dim i1 As Integer
            ' Picks the longest typename that is a prefix of the native name. For example, with
            ' names "AB" and "ABC" and device "ABCD", "ABC" wins. Brand and type id come from that
            ' row.
            For i1 = 0 To devicetypetable.Count - 1
                Dim typename As String = devicetypetable(i1).typename

                ' IndexOf(...) = 0 means the typename is a prefix of the native name.
                If nativedevicename.IndexOf(typename) = 0 Then
                    If typename.Length > selecteddevicename.Length Then

                        selecteddevicename = typename
                        params.outnativetypeid = devicetypetable(i1).id
                        brandid = devicetypetable(i1).brandid

                    End If
                End If
            Next
        End If

        'Patch for Axis cameras: known Q60xx types keep their native type
        If axisstyle Then
            '60xx cameras
            Select Case params.outnativetypeid
                ' Only these listed type ids keep their specific table type. Any other id,
                ' including 0 when nothing matched, turns the device into the generic brand-1 type
                ' 999999, which is then probed for capabilities.
                Case 91 To 93, 101 To 111, 201 To 208, 218, 301 To 304, 401 To 403, 501 To 505, 601 To 604
                    'do nothing
                Case Else
                    axisgeneric = True
                    brandid = 1
                    params.outnativetypeid = 999999
            End Select
        End If


        ' Without a generic or brand-6 classification, a device whose name matched no table entry
        ' is rejected.
        If Not axisgeneric AndAlso Not wisestyle AndAlso selecteddevicename = "" Then Return (False)

        ' From here on a True result means native detection; the ONVIF out fields are not filled.
        params.basicisonvif = False

        'switch by class
        Select Case brandid
            ' Brand ids other than 1 and 6 fall through the Select and return True with only
            ' outnativetypeid set.
            Case 1 'check for camera params and capabilities

                ' A specific brand-1 table type needs no capability probing; its properties come
                ' from the table row.
                If axisgeneric = False Then
                    Return (True)
                End If

                params.propbrandid = brandid

                params.propname = nativedevicename

                ' One request lists every parameter group the capability parsing below needs, so a
                ' single response feeds all the extractvalueaxis calls.
                Dim optionalparams As String = "&group=root.Properties.Image,root.Properties.PTZ,root.ImageSource,root.IOPort,root.Properties.Audio,root.AutoTracking"

                readresult = httpreadurl(httputil & remoteendpoint.ToString() & "/axis-cgi/param.cgi?action=list" & optionalparams, params.detectusername, params.detectpassword, params.detecttimeout)

                ' Without the parameter list a generic type cannot be described, so detection
                ' fails here even though a name was found.
                If readresult = "" Then Return False

                Dim tempvalue As String

                'video formats
                tempvalue = extractvalueaxis(readresult, "root.Properties.Image.Format", "="c)

                ' Each supported codec appends its numeric code. For example, "jpeg,mjpeg,h264"
                ' yields " 1 3", trimmed to "1 3".
                If tempvalue <> "" Then
                    If tempvalue.IndexOf("mjpeg", StringComparison.OrdinalIgnoreCase) > -1 Then
                        params.propvideoformat &= " 1"
                    End If

                    If tempvalue.IndexOf("mpeg4", StringComparison.OrdinalIgnoreCase) > -1 Then
                        params.propvideoformat &= " 2"
                    End If

                    If tempvalue.IndexOf("h264", StringComparison.OrdinalIgnoreCase) > -1 Then
                        params.propvideoformat &= " 3"
                    End If

                    If tempvalue.IndexOf("h265", StringComparison.OrdinalIgnoreCase) > -1 Then
                        params.propvideoformat &= " 4"
                    End If

                    If tempvalue.IndexOf("av1", StringComparison.OrdinalIgnoreCase) > -1 Then
                        params.propvideoformat &= " 5"
                    End If

                    params.propvideoformat = params.propvideoformat.TrimStart

                End If

                'video resolutions
                tempvalue = extractvalueaxis(readresult, "root.Properties.Image.Resolution", "="c)

                If tempvalue <> "" Then

                    ' The resolution list is passed through DeviceResolutionHelper and stored only
                    ' when it produced a non-empty result.
                    Dim resolutionhelper As DeviceResolutionHelper = DeviceResolutionHelper.FromString(tempvalue)

                    If resolutionhelper.IsEmpty = False Then
                        params.propvideoresolution = resolutionhelper.ToString()
                    End If

                End If


                'ptz capability
                Dim propptz As String = extractvalueaxis(readresult, "root.Properties.PTZ.PTZ", "="c)
                Dim propdigitalptz As String = extractvalueaxis(readresult, "root.Properties.PTZ.DigitalPTZ", "="c)

                ' Mechanical PTZ is reported only when PTZ is "yes" and DigitalPTZ is "no". A
                ' missing value is an empty string, which gives 0.
                params.propautptz = If(propptz.ToLowerInvariant() = "yes" AndAlso propdigitalptz.ToLowerInvariant() = "no", 1, 0)

                'video ports
                Dim ports As String = extractvalueaxis(readresult, "root.ImageSource.NbrOfSources", "="c)
                Dim portcount As Short

                ' The source count is capped at 32; a value that fails to parse leaves propports
                ' untouched.
                If ports <> "" Then
                    If CommonShared.ParseValue(ports, portcount) = True Then
                        If portcount > 32 Then
                            portcount = 32
                        End If
                        params.propports = portcount
                    End If
                End If

                ' Zero sources, whether missing or unparsable, is treated as a device with one
                ' fake video port.
                If params.propports = 0 Then
                    params.propfakevideo = 1
                    params.propports = 1
                End If

                'alarm
                Dim r1 As Integer
                Dim inputparam As String
                Dim directionparam As String
                Dim configurableparam As String

                Dim irs As Integer = 0
                Dim ors As Integer = 0

                ' Walks I0 to I15 and stops at the first port with no Direction entry, so
                ' numbering must be contiguous for later ports to count.
                For r1 = 0 To 15
                    inputparam = "root.IOPort.I" & Converter.ToString(r1)

                    directionparam = extractvalueaxis(readresult, inputparam & ".Direction", "="c)
                    configurableparam = extractvalueaxis(readresult, inputparam & ".Configurable", "="c)

                    ' A configurable port is counted on both sides. For example, I0 input
                    ' configurable plus I1 output gives 2 inputs and 2 outputs.
                    Dim configurable As Boolean = (configurableparam.ToLowerInvariant() = "yes")

                    If directionparam = "" Then Exit For

                    Select Case directionparam.ToLowerInvariant()
                        Case "input"
                            irs += 1
                            If configurable Then
                                ors += 1
                            End If

                        Case "output"
                            ors += 1
                            If configurable Then
                                irs += 1
                            End If
                    End Select

                Next

                ' Both counts are capped at 8 to fit the stored range.
                If irs > 8 Then irs = 8
                If ors > 8 Then ors = 8

                params.propinputs = irs
                params.propoutputs = ors

                'audio
                Dim audioparam As String = extractvalueaxis(readresult, "root.Properties.Audio.Audio", "="c)
                Dim audioduplex As String = extractvalueaxis(readresult, "root.Properties.Audio.DuplexMode", "="c)

                ' Audio "yes" gives 1; any full or half duplex mode then raises it to 2,
                ' overriding the first value.
                If audioparam.IndexOf("yes", StringComparison.OrdinalIgnoreCase) > -1 Then
                    params.propaudio = 1
                End If

                If audioduplex.IndexOf("full", StringComparison.OrdinalIgnoreCase) > -1 OrElse audioduplex.IndexOf("half", StringComparison.OrdinalIgnoreCase) > -1 Then
                    params.propaudio = 2
                End If

                ' Fixed values for generic brand-1 types: 8 custom streams, no relative zoom and
                ' ONVIF virtual ports.
                params.propcustomstreams = 8

                If params.propautptz = 1 Then
                    ' Auto tracking is recorded only when PTZ was detected and the A0 tracking
                    ' parameter is present at all, whatever its value.
                    If extractvalueaxis(readresult, "root.AutoTracking.A0.Running", "="c) <> "" Then
                        params.propautotracking = 1
                    End If
                End If

                params.proprelativezoom = 0

                params.propvirtualports = ONVIFVIRTUALPORTS

                params.propoptions = 1


            ' The brand-6 path reads an attribute list of the form <attribute name="..."
            ' value="..."/> through extractvaluewise, plus a separate codec list for resolutions.
            Case 6
                'wise
                'check for camera params and capabilities

                params.propbrandid = brandid

                params.propname = nativedevicename

                ' The attributes response is mandatory; without it detection fails.
                readresult = httpreadurl(httputil & remoteendpoint.ToString() & "/stw-cgi/attributes.cgi", params.detectusername, params.detectpassword, params.detecttimeout)

                If readresult = "" Then Return False

                Dim tempvalue As String

                'video formats

                If axisstyledirectaudio = False Then

                    ' The uppercased codec list is matched case-sensitively against the same codes
                    ' as the brand-1 path, 1 through 5.
                    tempvalue = extractvaluewise(readresult, "VideoEncodingType").ToUpperInvariant

                    If tempvalue.IndexOf("MJPEG") > -1 Then
                        params.propvideoformat &= " 1"
                    End If

                    If tempvalue.IndexOf("MPEG4") > -1 Then
                        params.propvideoformat &= " 2"
                    End If

                    If tempvalue.IndexOf("H264") > -1 Then
                        params.propvideoformat &= " 3"
                    End If

                    If tempvalue.IndexOf("H265") > -1 Then
                        params.propvideoformat &= " 4"
                    End If

                    If tempvalue.IndexOf("AV1") > -1 Then
                        params.propvideoformat &= " 5"
                    End If

                    params.propvideoformat = params.propvideoformat.TrimStart

                    'ptz capability

                    tempvalue = extractvaluewise(readresult, "Continuous.Pan")
                    params.propautptz = If(tempvalue.ToLowerInvariant() = "true", 1, 0)

                    tempvalue = extractvaluewise(readresult, "MaxChannel")

                    Dim maxport As Integer

                    ' Negative or unparsable channel counts are ignored; valid ones are capped at
                    ' 32.
                    If tempvalue <> "" AndAlso Integer.TryParse(tempvalue, maxport) AndAlso maxport >= 0 Then
                        params.propports = System.Math.Min(maxport, 32)
                    End If

                    ' A missing channel count, or a count of 0, still gives one port.
                    If params.propports = 0 Then
                        params.propports = 1
                    End If

                    tempvalue = extractvaluewise(readresult, "MaxAudioInput")

                    Dim maxaudioinput As Integer

                    ' Audio input alone gives 1; an audio output then sets 2 whether or not inputs
                    ' exist.
                    If tempvalue <> "" AndAlso Integer.TryParse(tempvalue, maxaudioinput) AndAlso maxaudioinput > 0 Then
                        params.propaudio = 1
                    End If

                    tempvalue = extractvaluewise(readresult, "MaxAudioOutput")

                    Dim maxaudiooutput As Integer

                    If tempvalue <> "" AndAlso Integer.TryParse(tempvalue, maxaudiooutput) AndAlso maxaudiooutput > 0 Then
                        params.propaudio = 2
                    End If
                Else
                    ' Audio-only device types get one fake video port and full audio without any
                    ' video queries.
                    params.propfakevideo = 1
                    params.propports = 1
                    params.propaudio = 2
                End If

                'alarm
                tempvalue = extractvaluewise(readresult, "MaxAlarmInput")

                Dim maxalarminput As Integer

                ' Alarm counts are accepted from 0 upward and capped at 8; missing or invalid
                ' values leave the fields unchanged.
                If tempvalue <> "" AndAlso Integer.TryParse(tempvalue, maxalarminput) AndAlso maxalarminput >= 0 Then
                    params.propinputs = System.Math.Min(maxalarminput, 8)
                End If

                tempvalue = extractvaluewise(readresult, "MaxAlarmOutput")

                Dim maxalarmoutput As Integer

                If tempvalue <> "" AndAlso Integer.TryParse(tempvalue, maxalarmoutput) AndAlso maxalarmoutput >= 0 Then
                    params.propoutputs = System.Math.Min(maxalarmoutput, 8)
                End If

                'resolutions
                If params.propfakevideo = 0 Then

                    ' Resolutions are read only for devices with real video, and a failed codec
                    ' request fails detection.
                    Dim codecresult As String = httpreadurl(httputil & remoteendpoint.ToString() & "/stw-cgi/media.cgi?msubmenu=videocodecinfo&action=view", params.detectusername, params.detectpassword, params.detecttimeout)

                    If codecresult = "" Then Return False

                    Dim startpos As Integer = 0
                    Dim endpos As Integer = 0

                    Dim resolutionhelper As DeviceResolutionHelper = DeviceResolutionHelper.FromEmpty()
                    Dim tokens() As String

                    ' Splits the response into lines on CR or LF. An empty line between CR and LF
                    ' has fewer than three tokens and is skipped.
                    Do
                        endpos = codecresult.IndexOfAny(New Char() {CChar(vbCr), CChar(vbLf)}, startpos)

                        If endpos = -1 Then endpos = codecresult.Length

                        ' In a dot-separated line such as "a.General.b.c", the third token "b" is
                        ' added as a resolution when the second token is "general" in any case.
                        tokens = codecresult.Substring(startpos, endpos - startpos).Split("."c)

                        If tokens.Length >= 3 Then

                            If tokens(1).ToLowerInvariant = "general" Then
                                resolutionhelper.AddString(tokens(2))
                            End If

                        End If

                        ' When the last character is a line break, the next pass reads an empty
                        ' tail of length 0 and then ends because endpos equals the length.
                        startpos = endpos + 1

                    Loop Until endpos = codecresult.Length

                    ' Sorted before serialisation so the stored list has a stable order.
                    resolutionhelper.Sort()

                    If resolutionhelper.IsEmpty = False Then
                        params.propvideoresolution = resolutionhelper.ToString
                    End If
                End If

                'autotracking
                If params.propautptz = 1 AndAlso extractvaluewise(readresult, "AIAutoTracking").ToLowerInvariant = "true" Then
                    ' Requires both continuous pan support and the tracking attribute set to
                    ' "true".
                    params.propautotracking = 1
                End If

                'streams
                params.propcustomstreams = 8

                'zoom
                params.proprelativezoom = 0

                ' Unlike the brand-1 path, brand-6 types get no virtual ports and options 0.
                params.propvirtualports = 0

                params.propoptions = 0

        End Select

        ' Reached for brand 1 generic, brand 6, and any other brand id found in the table.
        Return (True)

    End Function

    ''' <summary>
    ''' Resolves the address to an IPv4 endpoint and tries one TCP connect bounded by tcptimer. It
    ''' returns 0 on success and -1 otherwise, and leaves remoteendpoint set for the HTTP and ONVIF
    ''' calls that follow.
    ''' </summary>
    Private Function tcpconnect(ByVal address As String, ByVal port As Integer, ByVal connecttimeout As Integer) As Integer

        Dim hostaddress As IPAddress = Nothing

        ' A literal IP is used as given; otherwise DNS is queried, and a lookup failure or an
        ' empty result returns -1.
        If Not IPAddress.TryParse(address, hostaddress) Then
            Dim hostentry As System.Net.IPHostEntry

            Try
                hostentry = Dns.GetHostEntry(address)
            Catch ex As Exception
                Return (-1)
            End Try

            If hostentry.AddressList Is Nothing OrElse UBound(hostentry.AddressList) = -1 Then
                Return (-1)
            End If

            Dim ipa As IPAddress
            Dim found As Boolean

            ' Only the first IPv4 address is used because the socket below is created for
            ' InterNetwork.
            For Each ipa In hostentry.AddressList
                If ipa.AddressFamily = AddressFamily.InterNetwork Then
                    hostaddress = ipa
                    found = True
                    Exit For
                End If
            Next

            ' A name that resolves only to non-IPv4 addresses fails here.
            If Not found Then Return (-1)
        End If

        If hostaddress Is Nothing Then
            Return (-1)
        End If

        'tcp connect setup
        connectsocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' remoteendpoint is assigned before the connect, so it reflects this target even when the
        ' connect fails.
        remoteendpoint = New IPEndPoint(hostaddress, port)

        ' If Connect blocks past connecttimeout milliseconds, tcptimerelapsed closes the socket,
        ' and Connect then throws and yields -1.
        tcptimer.Change(connecttimeout, Timeout.Infinite)

        Dim result As Integer = 0

        Try
            connectsocket.Connect(remoteendpoint)
        Catch ex As Exception
            result = -1
        End Try

        ' The connection is only a reachability check and is closed straight away; later requests
        ' open their own connections.
        connectsocket.Close()

        ' Disarmed after the attempt so a late timer tick does not act on this socket.
        tcptimer.Change(Timeout.Infinite, Timeout.Infinite)

        Return (result)
    End Function

    ''' <summary>
    ''' Performs one GET and returns the whole body decoded as ASCII. It returns "" for a malformed
    ''' URI, any request or response error, or a non-success status. A read failure midway returns
    ''' whatever was read before it.
    ''' </summary>
    Private Function httpreadurl(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer) As String

        Dim abort As Boolean

        Dim requesturi As Uri

        Try
            requesturi = New Uri(address)
        Catch ex As Exception
            Return ("")
        End Try

        Try
            request = CType(WebRequest.Create(requesturi), HttpWebRequest)
        Catch ex As Exception
            Return ("")
        End Try

        ' timeout bounds the request and the wait for the response headers; reading the body is
        ' bounded separately by READTIMEOUT per read.
        request.Timeout = timeout
        request.Proxy = Nothing
        request.KeepAlive = False
        ' Credentials are attached only when a user name or password is given, so anonymous probes
        ' send none.
        If username <> "" OrElse password <> "" Then
            request.Credentials = New NetworkCredential(username, password)
        End If

        ' Raises the per-host connection limit so that parallel probes to the same endpoint are
        ' not queued behind each other.
        If request.ServicePoint.ConnectionLimit <> 1000 Then
            request.ServicePoint.ConnectionLimit = 1000
        End If

        ' Certificate acceptance is decided entirely by the owner's callback, called with context
        ' 0.
        request.ServerCertificateValidationCallback = Function(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslpolicyerrors As System.Net.Security.SslPolicyErrors) Me.certificatecallback.Invoke(0, certificate, chain, sslpolicyerrors)

        Try
            ' A WebException that carries a response (for example an error status) has that
            ' response closed before returning "", so the connection is released.
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException

            If ex.Response IsNot Nothing Then
                Try
                    ex.Response.Close()
                Catch ex2 As Exception

                End Try
            End If

            Return ("")
        Catch ex As Exception
            Return ("")
        End Try

        Dim responsestream As Stream = Nothing
        Try
            ' If the body stream cannot be obtained, the response is closed and "" returned.
            responsestream = response.GetResponseStream()
        Catch ex As Exception
            abort = True
        End Try

        If abort Then
            Try
                response.Close()
            Catch ex As Exception

            End Try
            Return ("")
        End If

        'use a stringbuilder
        Dim sb As New StringBuilder
        ' Each Read asks for at most 1024 bytes of this 4096-byte buffer.
        Dim buffer(4095) As Byte
        Dim size As Integer

        Do
            'register wait handler for the manual event
            Dim manualevent As New ManualResetEvent(False)

            ' Arms a one-shot wait: if manualevent is not set within READTIMEOUT,
            ' readtimercallback closes the stream, which makes the blocked Read fail.
            Dim registeredwait As RegisteredWaitHandle = ThreadPool.RegisterWaitForSingleObject(manualevent, New WaitOrTimerCallback(AddressOf readtimercallback), responsestream, READTIMEOUT, True)

            Try
                ' A Read that throws, including one interrupted by the timeout close, is treated
                ' as end of data.
                size = responsestream.Read(buffer, 0, 1024)
            Catch ex As Exception
                size = 0
            End Try

            ' Setting the event, unregistering and closing follow the Read, so a wait that has not
            ' fired is cancelled; each loop pass uses a fresh event.
            manualevent.Set()
            registeredwait.Unregister(Nothing)
            manualevent.Close()

            If size > 0 Then
                ' Bytes are decoded as ASCII chunk by chunk, so non-ASCII content does not come
                ' through intact.
                sb.Append(Encoding.ASCII.GetString(buffer, 0, size))
            Else
                Exit Do
            End If
        Loop

        Try
            responsestream.Close()
        Catch ex As Exception

        End Try

        ' A body of length 0 also yields "", which callers treat the same as a failure.
        Return (sb.ToString())
    End Function

    ''' <summary>
    ''' Timeout handler for httpreadurl's per-read wait. It acts only when the wait actually timed
    ''' out.
    ''' </summary>
    Private Sub readtimercallback(ByVal state As Object, ByVal timedout As Boolean)
        ' The callback also runs when the event is set normally, with timedout False; nothing must
        ' happen then.
        If Not timedout Then
            Return
        End If

        ' Closing the stream is the only way to unblock the synchronous Read; exceptions from the
        ' close are ignored.
        Dim readstream As Stream = CType(state, Stream)
        'abort the web request, don't care about positioning
        Try
            readstream.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Connect-timeout handler: disarms the timer and closes the socket so that a blocked Connect
    ''' in tcpconnect throws.
    ''' </summary>
    Private Sub tcptimerelapsed(ByVal sender As Object)
        tcptimer.Change(Timeout.Infinite, Timeout.Infinite)
        connectsocket.Close()
    End Sub

    ''' <summary>
    ''' Runs the ONVIF sequence against remoteendpoint. It optionally creates a user, then reads
    ''' device information and capabilities, trying hashed and then plain-text authentication. It
    ''' collects service addresses, reads media 1 and media 2 profiles, and builds a MainDeviceType
    ''' and the dynamic profile list in params. It returns True only when at least one valid profile
    ''' exists and the version string fits.
    ''' </summary>
    Private Function detectdevicecoreonvif(ByVal params As AsyncDetectorParams) As Boolean

        Dim ra As Integer

        'build onvif web services
        Dim httputil As String
        If params.detectusehttps = False Then
            httputil = HTTP
        Else
            httputil = HTTPS
        End If

        ' The device service always sits at the fixed path on the same host and port that passed
        ' the TCP check.
        Dim devicebinding As New OnvifDevice.DeviceBinding(0, certificatecallback)
        devicebinding.Timeout = params.detecttimeout
        devicebinding.Proxy = Nothing
        devicebinding.Url = httputil & remoteendpoint.ToString & "/onvif/device_service"

        ' Optionally creates the given credentials as an administrator before any other call; if
        ' the device rejects this, ONVIF detection fails.
        If params.detectcreateuser = True Then

            Dim users(0) As OnvifDevice.User

            users(0) = New OnvifDevice.User()
            users(0).UserLevel = OnvifDevice.UserLevel.Administrator
            users(0).Username = params.detectusername
            users(0).Password = params.detectpassword

            Try
                devicebinding.CreateUsers(users)
            Catch ex As Exception
                devicebinding.Dispose()
                Return (False)
            End Try

        End If

        'get device capabilities
        Dim deviceinfo As String = ""
        Dim profiles() As OnvifMedia.Profile = Nothing
        Dim mediaprofiles() As OnvifMedia2.MediaProfile = Nothing

        Dim newtype As New MainDeviceType

        ' Doubles as the authentication scheme code for authenticateprotocol: 2 sends a hashed
        ' token and 1 a plain-text token. Each failed attempt lowers it by one.
        Dim maxcapabilityiterations As Integer = 2

        Dim tempstring As String
        Dim model As String
        Dim firmware As String
        Dim serial As String

        Dim capabilities As OnvifDevice.Capabilities

        Dim failed As Boolean

        ' With credentials, the first pass uses the hashed token and the second the plain-text
        ' token. Without credentials, both passes are unauthenticated.
        Do
            If params.detectusername <> "" AndAlso params.detectpassword <> "" Then
                authenticateprotocol(devicebinding, params.detectusername, params.detectpassword, maxcapabilityiterations)
            End If

            tempstring = ""
            model = ""
            firmware = ""
            serial = ""

            failed = False

            Try
                ' Both calls must succeed on the same pass. The string returned by the information
                ' call is later scanned for hybrid brand names.
                deviceinfo = devicebinding.GetDeviceInformation(model, firmware, serial, tempstring)
                capabilities = devicebinding.GetCapabilities(New OnvifDevice.CapabilityCategory(0) {})
            Catch ex As Exception
                capabilities = Nothing
                failed = True
            End Try

            ' On success maxcapabilityiterations keeps the scheme that worked (2 or 1); after two
            ' failures it reaches 0.
            If failed = False Then Exit Do

            maxcapabilityiterations -= 1

        Loop While maxcapabilityiterations > 0

        'check return string
        If maxcapabilityiterations = 0 Then
            ' 0 means both schemes failed.
            devicebinding.Dispose()
            Return (False)
        End If

        devicebinding.Dispose()

        'get address of services
        If capabilities Is Nothing OrElse capabilities.Device Is Nothing Then
            ' Device capabilities are required; each other service address is optional and left
            ' unset when absent.
            Return (False)
        End If

        ' Service addresses are stored in the form returned by getrelativeserviceaddress, so they
        ' can be recombined with the device host later.
        params.outdynamicdeviceaddress = "/onvif/device_service"

        Dim relative As String

        If capabilities.Media IsNot Nothing AndAlso capabilities.Media.XAddr IsNot Nothing Then
            relative = getrelativeserviceaddress(capabilities.Media.XAddr)
            params.outdynamicmediaaddress = relative
        End If

        If capabilities.PTZ IsNot Nothing AndAlso capabilities.PTZ.XAddr IsNot Nothing Then
            relative = getrelativeserviceaddress(capabilities.PTZ.XAddr)
            params.outdynamicptzaddress = relative
        End If

        If capabilities.Events IsNot Nothing AndAlso capabilities.Events.XAddr IsNot Nothing Then
            relative = getrelativeserviceaddress(capabilities.Events.XAddr)
            params.outdynamiceventaddress = relative
        End If

        If capabilities.Analytics IsNot Nothing AndAlso capabilities.Analytics.XAddr IsNot Nothing Then
            relative = getrelativeserviceaddress(capabilities.Analytics.XAddr)
            params.outdynamicanalyticsaddress = relative
        End If

        If capabilities.Imaging IsNot Nothing AndAlso capabilities.Imaging.XAddr IsNot Nothing Then
            relative = getrelativeserviceaddress(capabilities.Imaging.XAddr)
            params.outdynamicimagingservice = relative
        End If

        'get device profiles
        Dim mediabinding As New OnvifMedia.MediaBinding(0, certificatecallback)
        mediabinding.Timeout = params.detecttimeout
        mediabinding.Proxy = Nothing

        ' A stored address that starts with ":" carries its own port, so only the host is
        ' prepended. Otherwise the full "host:port" of remoteendpoint is used.
        If params.outdynamicmediaaddress.StartsWith(":") = False Then
            mediabinding.Url = httputil & remoteendpoint.ToString() & params.outdynamicmediaaddress
        Else
            mediabinding.Url = httputil & remoteendpoint.Address.ToString() & params.outdynamicmediaaddress
        End If

        'loop on authentication schemes
        Dim detectedauthentication As Integer = maxcapabilityiterations

        ' Retries GetProfiles with one scheme lower only when device access used the hashed scheme
        ' (2); a device reached with plain text gets a single attempt.
        Do
            'set active authentication scheme
            If params.detectusername <> "" AndAlso params.detectpassword <> "" Then
                authenticateprotocol(mediabinding, params.detectusername, params.detectpassword, maxcapabilityiterations)
            End If

            failed = False

            Try
                profiles = mediabinding.GetProfiles()
            Catch ex As Exception
                failed = True
            End Try

            ' Exit on success or once the plain-text scheme has been tried.
            If failed = False OrElse maxcapabilityiterations = 1 Then Exit Do

            maxcapabilityiterations -= 1

        Loop

        ' If no scheme worked for media, the scheme that worked for the device service is restored
        ' for the calls that follow.
        If failed Then maxcapabilityiterations = detectedauthentication

        Dim audiosources() As OnvifMedia.AudioSourceConfiguration

        Try
            ' Audio source configurations are optional; any failure just means no audio is
            ' reported.
            audiosources = mediabinding.GetAudioSourceConfigurations()
        Catch ex As Exception
            audiosources = Nothing
        End Try

        mediabinding.Dispose()

        'get service addresses
        devicebinding = New OnvifDevice.DeviceBinding(0, certificatecallback)
        ' A fresh device binding is created because the first one was disposed after capability
        ' discovery.
        devicebinding.Timeout = params.detecttimeout
        devicebinding.Proxy = Nothing
        devicebinding.Url = httputil & remoteendpoint.ToString() & "/onvif/device_service"

        If params.detectusername <> "" AndAlso params.detectpassword <> "" Then
            ' Uses the scheme settled above, so no retry happens for the services query.
            authenticateprotocol(devicebinding, params.detectusername, params.detectpassword, maxcapabilityiterations)
        End If

        Dim services() As OnvifDevice.Service = Nothing

        Try
            ' A failing services query is ignored; the media 2, recording, search and replay
            ' addresses then stay unset.
            services = devicebinding.GetServices(False)
        Catch ex As Exception

        End Try

        If services IsNot Nothing Then
            For ra = 0 To UBound(services)

                ' An entry with an empty namespace is skipped.
                If services(ra).Namespace = "" Then Continue For

                ' Media 2 is matched on its exact namespace, while the other services are matched
                ' by namespace suffix.
                If services(ra).Namespace = "http://www.onvif.org/ver20/media/wsdl" AndAlso services(ra).XAddr IsNot Nothing Then
                    relative = getrelativeserviceaddress(services(ra).XAddr)
                    params.outdynamicmedia2address = relative
                End If

                If services(ra).Namespace.EndsWith("/ver10/recording/wsdl") AndAlso services(ra).XAddr IsNot Nothing Then
                    relative = getrelativeserviceaddress(services(ra).XAddr)
                    params.outdynamicrecordingaddress = relative
                End If

                If services(ra).Namespace.EndsWith("/ver10/search/wsdl") AndAlso services(ra).XAddr IsNot Nothing Then
                    relative = getrelativeserviceaddress(services(ra).XAddr)
                    params.outdynamicsearchaddress = relative
                End If

                If services(ra).Namespace.EndsWith("/ver10/replay/wsdl") AndAlso services(ra).XAddr IsNot Nothing Then
                    relative = getrelativeserviceaddress(services(ra).XAddr)
                    params.outdynamicreplayaddress = relative
                End If

            Next
        End If

        devicebinding.Dispose()

        ' Media 2 profiles are queried only when the device advertised a media 2 service; a
        ' failure leaves mediaprofiles as Nothing.
        If params.outdynamicmedia2address <> "" Then
            Dim media2binding As New OnvifMedia2.Media2Binding(0, certificatecallback)
            media2binding.Timeout = params.detecttimeout
            media2binding.Proxy = Nothing

            If params.outdynamicmedia2address.StartsWith(":") = False Then
                media2binding.Url = httputil & remoteendpoint.ToString() & params.outdynamicmedia2address
            Else
                media2binding.Url = httputil & remoteendpoint.Address.ToString() & params.outdynamicmedia2address
            End If

            If params.detectusername <> "" AndAlso params.detectpassword <> "" Then
                authenticateprotocol(media2binding, params.detectusername, params.detectpassword, maxcapabilityiterations)
            End If

            Try
                mediaprofiles = media2binding.GetProfiles(Nothing, Nothing)
            Catch ex As Exception

            End Try

            media2binding.Dispose()
        End If

        ' Empty arrays are normalised to Nothing so that the checks below only need one test.
        If profiles IsNot Nothing AndAlso profiles.Length = 0 Then
            profiles = Nothing
        End If

        If mediaprofiles IsNot Nothing AndAlso mediaprofiles.Length = 0 Then
            mediaprofiles = Nothing
        End If

        ' Without any profiles from either media service there is nothing to configure.
        If profiles Is Nothing AndAlso mediaprofiles Is Nothing Then
            Return False
        End If

        'parse capabilities
        Dim ts As MainDeviceType = newtype

        ' The model string becomes the type name and the friendly name, each capped at 100
        ' characters.
        ts.typename = model

        If ts.typename.Length > 100 Then
            ts.typename = ts.typename.Substring(0, 100)
        End If

        ' Any advertised PTZ service counts as PTZ capability.
        If capabilities.PTZ Is Nothing Then
            ts.autptz = 0
        Else
            ts.autptz = 1
        End If

        ts.ports = 1
        ts.brandid = 0

        'check for additional camera features
        ts.inputs = 0
        ts.outputs = 0

        ' I/O connector counts are clamped to the range 0 to 8; without I/O capabilities both stay
        ' 0.
        If Not capabilities.Device.IO Is Nothing Then

            ts.inputs = capabilities.Device.IO.InputConnectors
            ts.outputs = capabilities.Device.IO.RelayOutputs

            If ts.inputs < 0 Then ts.inputs = 0
            If ts.outputs < 0 Then ts.outputs = 0

            If ts.inputs > 8 Then ts.inputs = 8
            If ts.outputs > 8 Then ts.outputs = 8
        End If

        ts.audiomode = 0

        ' Any audio source configuration marks audio as 2; otherwise it stays 0.
        If audiosources IsNot Nothing AndAlso audiosources.Length > 0 Then
            ts.audiomode = 2
        End If

        ts.friendname = ts.typename                                       'calculate friend name

        If ts.friendname.Length > 100 Then
            ts.friendname = ts.friendname.Substring(0, 100)
        End If

        ' Records the authentication scheme that worked (2 hashed, 1 plain text) so later
        ' connections to this type use it too.
        ts.authtype = maxcapabilityiterations

        ts.customstreams = 0                                              'no custom streams
        ts.autotracking = 0                                               'no autotracking
        ts.patrolling = 0                                                 'no patrolling
        ts.relativezoom = 0                                               'no relative zoom
        ts.fakevideo = 0                                                  'no fake video
        ts.virtualports = ONVIFVIRTUALPORTS

        ts.sharedtypeid = 0

        ' The first HYBRIDBRANDS entry found in the device information string wins; with no match,
        ' hybridbrandid is left unchanged.
        For ra = 0 To (HYBRIDBRANDS.Length - 1)
            If deviceinfo.IndexOf(HYBRIDBRANDS(ra), StringComparison.OrdinalIgnoreCase) > -1 Then
                ts.hybridbrandid = HYBRIDOFFSET + ra
                Exit For
            End If
        Next

        ' ts is only an alias of newtype, so clearing it does not affect the object stored next.
        ts = Nothing

        ' params receives the same object that all the ts assignments above changed.
        params.outdynamictype = newtype

        'create dynamic profiles
        Dim dynamicprofiles() As AsyncDynamicProfile = Nothing
        Dim count As Integer = 0

        ' Media 2 profiles take precedence whenever any exist; the media 1 list is used only in
        ' their absence.
        If mediaprofiles Is Nothing Then

            'null string will preserve storage of non media 1.0 service
            params.outdynamicmedia2address = ""

            'fill struct for communication with server
            ReDim dynamicprofiles(profiles.Length - 1)

            ' The array is sized for every profile but filled only with valid ones, and count
            ' tracks how many were kept.
            For ra = 0 To profiles.Length - 1

                If CheckProfile(profiles(ra)) = True Then

                    dynamicprofiles(count) = New AsyncDynamicProfile()

                    With dynamicprofiles(count)
                        ' The id is the profile's position in the device list plus one, so skipped
                        ' profiles leave gaps. For example, three profiles with the second invalid
                        ' give ids 1 and 3.
                        .id = ra + 1
                        .token = profiles(ra).token
                        .name = profiles(ra).Name
                        'visibility will be set by server
                    End With
                    count += 1
                End If
            Next

            ' mediaservice 0 selects media 1 and 1 selects media 2 for later use of this type.
            newtype.mediaservice = 0

        Else 'fill struct for communication with server

            ReDim dynamicprofiles(mediaprofiles.Length - 1)

            For ra = 0 To mediaprofiles.Length - 1

                If CheckProfile(mediaprofiles(ra)) = True Then

                    dynamicprofiles(count) = New AsyncDynamicProfile

                    With dynamicprofiles(count)
                        .id = ra + 1
                        .token = mediaprofiles(ra).token
                        .name = mediaprofiles(ra).Name
                    End With
                    count += 1

                End If
            Next

            newtype.mediaservice = 1

        End If

        ' All profiles failing CheckProfile counts as a failed detection.
        If count = 0 Then Return (False)

        ' Shrinks the array to the valid entries only, dropping the unfilled tail.
        ReDim Preserve dynamicprofiles(count - 1)

        'get onvif versions
        Dim versions As String = ""

        ' Builds "major.minor" pairs joined by commas. For example, versions 2.40 and 2.60 give
        ' "2.40,2.60" once the trailing comma is trimmed.
        If capabilities.Device.System IsNot Nothing AndAlso capabilities.Device.System.SupportedVersions IsNot Nothing Then
            For ra = 0 To UBound(capabilities.Device.System.SupportedVersions)
                versions &= Converter.ToString(capabilities.Device.System.SupportedVersions(ra).Major) & "." & Converter.ToString(capabilities.Device.System.SupportedVersions(ra).Minor) & ","
            Next
        End If

        versions = versions.TrimEnd(","c)

        ' A version list longer than 250 characters fails detection instead of being truncated.
        If versions.Length > 250 Then Return False

        params.basicisonvif = True

        ' The dynamic id passed in at construction is echoed back so the receiver can match the
        ' result to its request.
        params.outdynamicid = params.dynamicid
        params.outdynamicprofiles = dynamicprofiles
        params.outdynamicversions = versions

        'device detection and profile setup completed, return
        Return (True)

    End Function

    ''' <summary>
    ''' Reduces an advertised service URL to an optional port part plus path and query, for
    ''' recombining with the known host. For example, port 8080 with path /onvif/media gives
    ''' ":8080/onvif/media", and port 80 or 443 gives "/onvif/media".
    ''' </summary>
    Private Function getrelativeserviceaddress(ByVal address As String) As String

        ' Null, empty or blank addresses and unparsable ones all return "", which leaves the
        ' related service unset.
        If address = "" Then Return ("")

        If address.Trim = "" Then Return ("")

        Dim serviceuri As Uri = Nothing
        ' Relative input is accepted as well; it is returned trimmed and unchanged.
        If Not Uri.TryCreate(address, UriKind.RelativeOrAbsolute, serviceuri) Then Return ("")

        Dim port As Integer

        ' Only an absolute URI has a port; the 80 used for a relative URI just keeps the port part
        ' empty.
        If serviceuri.IsAbsoluteUri Then
            port = serviceuri.Port
        Else
            port = 80
        End If

        Dim sb As String = ""

        ' Ports 80 and 443 are left implicit so the caller's connection port applies; any other
        ' port is kept explicitly with a leading colon.
        Select Case port
            Case 80
            Case 443
            Case Else
                sb = ":" & Converter.ToString(port)
        End Select

        ' Checked after the port switch, but for relative input the port part is never used.
        If serviceuri.IsAbsoluteUri = False Then
            Return address.Trim
        End If

        ' An absolute URI with no meaningful path yields only the port part, which may be "".
        If serviceuri.PathAndQuery Is Nothing Then
            Return sb
        End If

        If serviceuri.PathAndQuery = "" OrElse serviceuri.PathAndQuery = "/" Then
            Return sb
        End If

        ' Guarantees a single slash between the port part and the path.
        If serviceuri.PathAndQuery.StartsWith("/") = False Then
            sb &= "/"
        End If

        sb &= serviceuri.PathAndQuery

        'safe trim
        If sb.Length > 200 Then sb = sb.Substring(0, 200)

        'return filtered path and query
        Return (sb)

    End Function

    ''' <summary>
    ''' Attaches a WS-Security user name token to an ONVIF client binding. Type 1 sends the password
    ''' in plain text and type 2 sends it hashed; any other type leaves the binding untouched. HTTP
    ''' credentials with the same user and password are set as well.
    ''' </summary>
    Private Sub authenticateprotocol(ByVal protocol As WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)

        Dim token As Microsoft.Web.Services3.Security.Tokens.UsernameToken

        Select Case type
            Case 1
                token = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, PasswordOption.SendPlainText)

            Case 2
                token = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, PasswordOption.SendHashed)

            Case Else
                Return

        End Select

        ' The policy pairs WS-Addressing with the token assertion and replaces any policy already
        ' on the binding.
        Dim securitypolicy As New Policy()
        Dim assertion As SecurityAssertion = New SecurityAssertion(token)

        securitypolicy.Assertions.Add(New AddressingAssertion())
        securitypolicy.Assertions.Add(assertion)

        protocol.Credentials = New NetworkCredential(username, password)

        'Forza l'autenticazione
        protocol.SetPolicy(securitypolicy)

    End Sub

    ''' <summary>
    ''' Returns the value of one "name=value" line from a parameter listing. For example, with
    ''' "root.A.B=yes\r\n" and parameter "root.A.B", it returns "yes". It returns "" when the
    ''' parameter is not present.
    ''' </summary>
    Private Function extractvalueaxis(ByVal data As String, ByVal parameter As String, ByVal separator As Char) As String
        Dim NEWLINE() As Char = {CChar(vbCr), CChar(vbLf)}

        Dim ra As Integer

        ' Matching is case-insensitive and includes the separator, so "root.A.B" does not match a
        ' line for "root.A.BC".
        ra = data.IndexOf(parameter & separator, StringComparison.OrdinalIgnoreCase)
        If ra = -1 Then Return ("")

        ' The search for the line end starts right after the separator; a value on the last line
        ' with no line break after it runs to the end of the data.
        Dim nextret As Integer = data.IndexOfAny(NEWLINE, ra + parameter.Length + 1)

        Dim line As String
        ' The line is trimmed before the name and separator are cut off, so trailing whitespace is
        ' removed from the value.
        If nextret = -1 Then
            line = data.Substring(ra)
            line = line.Trim
        Else
            line = data.Substring(ra, nextret - ra)
            line = line.Trim
        End If

        'found only parameter.
        Return line.Substring(parameter.Length + 1)

    End Function

    ''' <summary>
    ''' Returns the value attribute of the element whose name attribute equals parameter. For
    ''' example, &lt;attribute name="MaxChannel" value="4"/&gt; gives "4". Any missing piece returns
    ''' "".
    ''' </summary>
    Private Function extractvaluewise(ByVal data As String, ByVal parameter As String) As String
        Dim ra As Integer

        ' The name match is case-sensitive and must use double quotes exactly as written.
        ra = data.IndexOf("name=""" & parameter & """")

        If ra = -1 Then Return ("")

        ' Searches backwards from the name to the opening of the enclosing attribute element, then
        ' forwards to its self-closing end.
        Dim previousattrib As Integer = data.LastIndexOf("<attribute", ra)

        If previousattrib = -1 Then Return ("")

        Dim nextattrendtag As Integer = data.IndexOf("/>", previousattrib)

        If nextattrendtag = -1 Then Return ("")

        ' Limiting the search to this one element keeps "value=" from being picked up in a
        ' neighbouring attribute.
        Dim attribline As String = data.Substring(previousattrib, nextattrendtag + 2 - previousattrib)

        ra = attribline.IndexOf("value=")

        If ra = -1 Then Return ("")

        ' Takes the first double quote after "value=" as the start of the value and the next one
        ' as its end.
        Dim startstring As Integer = attribline.IndexOf("""", ra + 6)

        If startstring = -1 Then Return ("")

        Dim endstring As Integer = attribline.IndexOf("""", startstring + 1)

        If endstring = -1 Then Return ("")

        ' The text between the quotes is returned trimmed.
        Return attribline.Substring(startstring + 1, endstring - startstring - 1).Trim

    End Function

#End Region

End Class
