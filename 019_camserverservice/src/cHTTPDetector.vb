Imports belnotec
Imports atsonvif
Imports System.Net.Sockets
Imports System.Threading
Imports System.Web.Services
Imports System.Net
Imports System.IO
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens
Imports solrenor
Imports seltanex
Imports OnvifDevice
Imports OnvifMedia
Imports OnvifMedia2
Imports System.Text

Public Class cHTTPDetector

    ''' <summary>
    ''' Handler signature for DeviceDetected. detectdevicecore raises it on a thread-pool thread,
    ''' passing back the same params object with basicresult set: 0 when a probe identified the
    ''' device, -1 when the TCP connect test failed, -2 when both the native and the ONVIF probe
    ''' failed.
    ''' </summary>
    Public Delegate Sub DeviceDetectedEventHandler(sender As cHTTPDetector, clientcontext As Int16, params As cAsyncDetectParams)

    Public Event DeviceDetected As DeviceDetectedEventHandler

    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"

    ''' <summary>
    ''' Probe paths are tried in array order by detectdevicecorenative, and the array index selects
    ''' the parser in its Select Case. Reordering these assignments in New changes which parser
    ''' reads which response.
    ''' </summary>
    Private Const AXISCMDTYPE As String = "/axis-cgi/view/param.cgi?action=list&group=root.Brand.ProdNbr"
    Private Const IQEYECMDTYPE As String = "/get.oid?2.8"
    Private Const IOIMAGECMDTYPE As String = "/execute.cgi?opname=get_unit_info"
    Private Const AXIS2CMDTYPE As String = "/axis-cgi/admin/getparam.cgi?root.BRAND.PRODNBR"
    Private Const SANYOCMDTYPE As String = "/cgi-bin/cam_set.cgi?status=1"
    Private Const PANASONICCMDTYPE As String = "/cgi-bin/getinfo?FILE=1"
    ''' <summary>
    ''' StartDetectDevice appends the Base64 of the UTF-8 password to this query. For example,
    ''' password "ab" gives the bytes 0x61 0x62, so the request ends "?hash=YWI=". With an empty
    ''' password the hash parameter stays empty.
    ''' </summary>
    Private Const ATEASCMDTYPE As String = "/ateasdetect?hash="

    ''' <summary>
    ''' The ONVIF probe sets hybridbrandid to this offset plus the index of the first HYBRIDBRANDS
    ''' entry found in the device information. A match on the second entry therefore gives 10 + 1 =
    ''' 11.
    ''' </summary>
    Private HYBRIDOFFSET As Integer = 10
    Private HYBRIDBRANDS() As String = {"Samsung", "Vivotek"}

    ''' <summary>
    ''' Limit in milliseconds for each single Read in httpreadurl. If a Read blocks longer than
    ''' this, readtimercallback closes the stream and the body read so far is returned.
    ''' </summary>
    Private Const READTIMEOUT As Integer = 20000

    ''' <summary>
    ''' Copied into the virtualports field of every device type built by the ONVIF probe.
    ''' </summary>
    Private ONVIFVIRTUALPORTS As Integer = 8

    ''' <summary>
    ''' Assigned by StartDetectDevice and read by the longest-prefix type match in
    ''' detectdevicecorenative.
    ''' </summary>
    Private devicetypetable As cAdministratorDataSet.DEVICETYPESDataTable

    ''' <summary>
    ''' Both fields are rewritten by each tcpconnect call. Every later native and ONVIF URL of the
    ''' detection is built from remoteendpoint, so the connect test must run first.
    ''' </summary>
    Private tcpsocket As Socket
    Private remoteendpoint As IPEndPoint

    ''' <summary>
    ''' Overwritten by every httpreadurl call; the fields hold only the latest request and response.
    ''' </summary>
    Private request As HttpWebRequest
    Private response As HttpWebResponse

    ''' <summary>
    ''' Seven probe paths, indexes 0 to 6, filled by New.
    ''' </summary>
    Private commands(6) As String

    ''' <summary>
    ''' Created disarmed. tcpconnect arms it with the connect timeout so that tcptimerelapsed can
    ''' close the socket and end a Connect that blocks too long.
    ''' </summary>
    Private tcptimer As Threading.Timer

    ''' <summary>
    ''' Accepts a media profile only when its token and name are both non-empty and each is at most
    ''' 200 characters. A 201-character token is rejected. The ONVIF probe uses this to filter
    ''' profiles before copying them.
    ''' </summary>
    Public Shared Function CheckProfile(profile As OnvifMedia.Profile) As Boolean

        If profile Is Nothing Then Return False

        If profile.token Is Nothing OrElse profile.token = "" Then Return False
        If profile.Name Is Nothing OrElse profile.Name = "" Then Return False
        ' Or evaluates both lengths, which is harmless here because the lines above have already
        ' ruled out Nothing for both.
        If profile.token.Length > 200 Or profile.Name.Length > 200 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Same acceptance rule as the overload above, applied to Media2 profiles.
    ''' </summary>
    Public Shared Function CheckProfile(profile As OnvifMedia2.MediaProfile) As Boolean

        If profile Is Nothing Then Return False

        If profile.token Is Nothing OrElse profile.token = "" Then Return False
        If profile.Name Is Nothing OrElse profile.Name = "" Then Return False
        If profile.token.Length > 200 Or profile.Name.Length > 200 Then Return False

        Return True

    End Function

    Public Sub New()

        ' The order here fixes the probe order and the Select Case indexes in
        ' detectdevicecorenative.
        commands(0) = AXISCMDTYPE
        commands(1) = IQEYECMDTYPE
        commands(2) = IOIMAGECMDTYPE
        commands(3) = AXIS2CMDTYPE
        commands(4) = SANYOCMDTYPE
        commands(5) = PANASONICCMDTYPE
        commands(6) = ATEASCMDTYPE

        ' Infinite due time and period keep the timer from firing until tcpconnect calls Change.
        tcptimer = New Threading.Timer(New Threading.TimerCallback(AddressOf tcptimerelapsed), Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)

    End Sub

    ''' <summary>
    ''' Packs the arguments into a cAsyncDetectParams, queues detectdevicecore on the thread pool
    ''' and returns at once. The outcome is delivered only through the DeviceDetected event.
    ''' </summary>
    Public Sub StartDetectDevice(id As Long, clientcontext As Int16, address As String, username As String, password As String, timeout As Integer, typetable As cAdministratorDataSet.DEVICETYPESDataTable, prioritizeonvif As Boolean, createuser As Boolean, usehttps As Boolean, forcestatic As Boolean)

        Dim params As New cAsyncDetectParams(id) With {.detectclientcontext = clientcontext, .detectaddress = address, .detectusername = username, .detectpassword = password,
                                                       .detecttimeout = timeout, .detectprioritizeonvif = prioritizeonvif, .detectcreateuser = createuser, .detectusehttps = usehttps, .detectforcestatic = forcestatic}

        devicetypetable = typetable

        ' The hash goes onto the last command, which is probed last and read by Case 6.
        If password <> "" Then commands(6) &= Convert.ToBase64String(Encoding.UTF8.GetBytes(password))

        ThreadPool.QueueUserWorkItem(AddressOf detectdevicecore, params)

    End Sub

    ''' <summary>
    ''' Disposes the connect timer. tcpconnect calls Change on it, so Close must not run while a
    ''' detection is still pending.
    ''' </summary>
    Public Sub Close()

        tcptimer.Dispose()

    End Sub

    ''' <summary>
    ''' Worker entry point. It resolves the port, runs a TCP reachability test that also fixes
    ''' remoteendpoint, then runs the two probes in the requested order and raises DeviceDetected
    ''' exactly once on each path that returns.
    ''' </summary>
    Private Sub detectdevicecore(state As Object)

        Dim params As cAsyncDetectParams = state

        Dim addressname As String = ""
        Dim port As Integer = cCommon.GetNetworkPort(params.detectaddress, addressname)

        ' A port of 0 from GetNetworkPort is treated as none given, and the default follows the
        ' https flag.
        If port = 0 Then
            If Not params.detectusehttps Then
                port = 80
            Else
                port = 443
            End If
        End If

        Dim result As Integer
        ' The connect test must come before either probe, because both build their URLs from the
        ' remoteendpoint it sets.
        result = tcpconnect(addressname, port, params.detecttimeout)
        If result = -1 Then
            params.basicresult = -1
            RaiseEvent DeviceDetected(Me, params.detectclientcontext, params)
            Exit Sub
        End If

        Dim succeeded As Boolean
        ' The second probe runs only when the first returns False, so a device answering both is
        ' classified by whichever probe is prioritised.
        If params.detectprioritizeonvif Then
            succeeded = detectdevicecoreonvif(params)
            If Not succeeded Then succeeded = detectdevicecorenative(params)
        Else
            succeeded = detectdevicecorenative(params)
            If Not succeeded Then succeeded = detectdevicecoreonvif(params)
        End If

        If succeeded Then
            params.basicresult = 0
            RaiseEvent DeviceDetected(Me, params.detectclientcontext, params)
        Else
            params.basicresult = -2
            RaiseEvent DeviceDetected(Me, params.detectclientcontext, params)
        End If

    End Sub

    ''' <summary>
    ''' Native identification runs in three stages. It first GETs each command path until one
    ''' response yields a type name, then picks the devicetypetable entry whose typename is the
    ''' longest prefix of that name. For a static response without a listed id, it marks the device
    ''' generic and fills capability fields from a parameter listing.
    ''' </summary>
    Private Function detectdevicecorenative(params As cAsyncDetectParams) As Boolean

        Dim nativetypename As String = ""
        Dim devicetype As String

        Dim index As Integer
        Dim intermediate As Integer

        Dim maxlen As Integer
        Dim maxindex As Integer

        Dim brandid As Integer

        Dim isstatic As Boolean
        Dim isgeneric As Boolean

        Dim commonfields As String

        ' The scheme is chosen once and reused for every request of this probe.
        Dim protocol As String = If(Not params.detectusehttps, HTTP, HTTPS)

        For n As Integer = 0 To UBound(commands)

            devicetype = httpreadurl(protocol & remoteendpoint.ToString & commands(n), params.detectusername, params.detectpassword, params.detecttimeout)
            ' An empty string means the request failed or the body was empty, and the next command
            ' is tried.
            If devicetype = "" Then Continue For

            Select Case n
                Case 0
                    ' Keeps the text after the last "=", prefixed with the literal brand text,
                    ' then trims trailing space and line breaks and upper-cases it. Only this case
                    ' sets isstatic, which later enables the generic fallback.
                    If devicetype.StartsWith("root.Brand.ProdNbr=") Then
                        index = devicetype.LastIndexOf("="c)
                        nativetypename = "AXIS" & devicetype.Substring(index + 1)
                        nativetypename = nativetypename.TrimEnd(" "c, CChar(vbLf), CChar(vbCr)).ToUpperInvariant
                        isstatic = True
                        Exit For
                    End If
                Case 1
                    ' A case-insensitive search for the longer marker is tried first, then a
                    ' case-sensitive "IQ". Each keeps the text up to the next "<". For example,
                    ' "<b>IQeye 755</b>" yields "IQEYE 755". With no "<" after the marker, the
                    ' loop moves to the next command.
                    index = devicetype.IndexOf("IQEYE", StringComparison.InvariantCultureIgnoreCase)
                    If index > -1 Then
                        intermediate = devicetype.IndexOf("<"c, index)
                        If intermediate > -1 Then
                            nativetypename = devicetype.Substring(index, intermediate - index).ToUpperInvariant
                            Exit For
                        End If
                    End If
                    index = devicetype.IndexOf("IQ")
                    If index > -1 Then
                        intermediate = devicetype.IndexOf("<"c, index)
                        If intermediate > -1 Then
                            nativetypename = devicetype.Substring(index, intermediate - index).ToUpperInvariant
                            Exit For
                        End If
                    End If
                Case 2
                    ' Takes the value after "box_type: " up to the first CR or LF, so "box_type:
                    ' X1\r\n" gives "X1". A value on an unterminated last line is not accepted.
                    index = devicetype.IndexOf("box_type: ", StringComparison.InvariantCulture)
                    If index > -1 Then
                        intermediate = devicetype.IndexOfAny(New Char() {CChar(vbLf), CChar(vbCr)}, index)
                        If intermediate > -1 Then
                            nativetypename = devicetype.Substring(index + "box_type: ".Length, intermediate - index - "box_type: ".Length)
                            Exit For
                        End If
                    End If
                Case 3
                    ' Same extraction as Case 0 for the upper-case key, but it does not set
                    ' isstatic, so this result is never made generic.
                    If devicetype.StartsWith("root.BRAND.PRODNBR=") Then
                        index = devicetype.LastIndexOf("="c)
                        nativetypename = "AXIS" & devicetype.Substring(index + 1)
                        nativetypename = nativetypename.TrimEnd(" "c, CChar(vbLf), CChar(vbCr)).ToUpperInvariant
                        Exit For
                    End If
                Case 4
                    ' Takes the text after "model_name:" up to the line end and strips parentheses
                    ' from both ends. For example, "model_name:(VCC-1)\n" gives "VCC-1". Spaces
                    ' are not trimmed.
                    index = devicetype.IndexOf("model_name:", StringComparison.InvariantCulture)
                    If index > -1 Then
                        intermediate = devicetype.IndexOfAny(New Char() {CChar(vbLf), CChar(vbCr)}, index)
                        If intermediate > -1 Then
                            nativetypename = devicetype.Substring(index + "model_name:".Length, intermediate - index - "model_name:".Length)
                            nativetypename = nativetypename.Trim("("c, ")"c)
                            Exit For
                        End If
                    End If
                Case 5
                    ' Takes the text after the first case-sensitive "NAME=" up to the line end,
                    ' without trimming or changing case.
                    index = devicetype.IndexOf("NAME=", StringComparison.InvariantCulture)
                    If index > -1 Then
                        intermediate = devicetype.IndexOfAny(New Char() {CChar(vbLf), CChar(vbCr)}, index)
                        If intermediate > -1 Then
                            nativetypename = devicetype.Substring(index + "NAME=".Length, intermediate - index - "NAME=".Length)
                            Exit For
                        End If
                    End If
                Case 6
                    ' Takes the text after the last "=" with trailing CR and LF removed. Case is
                    ' kept as sent.
                    If devicetype.StartsWith("devicetype=") Then
                        index = devicetype.LastIndexOf("="c)
                        nativetypename = devicetype.Substring(index + 1)
                        nativetypename = nativetypename.TrimEnd(CChar(vbLf), CChar(vbCr))
                        Exit For
                    End If
            End Select

        Next

        If nativetypename = "" Then
            Return False
        End If

        ' Longest-prefix match. An entry matches when nativetypename starts with its typename.
        ' With "AB1234" and entries "AB" and "AB12", "AB12" wins. The strict ">" keeps the first
        ' of equal-length matches, and an empty typename can never win.
        maxlen = 0
        maxindex = -1

        For n As Integer = 0 To devicetypetable.Count - 1

            devicetype = devicetypetable(n).typename

            If nativetypename.IndexOf(devicetype) = 0 Then

                If devicetype.Length > maxlen Then

                    maxlen = devicetype.Length

                    maxindex = n

                    ' The id and brand are updated with each new best match, so after the loop
                    ' they belong to the winner.
                    params.outnativetypeid = devicetypetable(maxindex).id
                    brandid = devicetypetable(maxindex).brandid

                End If

            End If

        Next

        ' Only a static response can become generic, and only when forcestatic is off. An id
        ' inside the listed ranges, such as 105, is kept; any other id, such as 150, is replaced
        ' by the generic id below.
        If isstatic AndAlso Not params.detectforcestatic Then
            Select Case params.outnativetypeid
                Case 91 To 93, 101 To 111, 201 To 208, 218, 301 To 304, 401 To 403, 501 To 505, 601 To 604
                Case Else
                    isgeneric = True
            End Select
        End If

        ' The generic case succeeds even when no table entry matched; otherwise a missing match
        ' fails the native probe.
        If isgeneric Then
            params.outnativetypeid = 999999
            brandid = 1
        ElseIf maxindex = -1 Then
            Return False
        End If

        params.basicisonvif = False

        ' The generic branch sets brandid to 1, so only a generic result gets past these two
        ' checks. A matched type returns with just outnativetypeid set.
        If brandid <> 1 Then Return True

        If Not isgeneric Then Return True

        params.propbrandid = 1
        params.propname = nativetypename

        ' A single parameter-list request fetches all the groups needed below. Each property is
        ' then read from that body with extractvalue.
        commonfields = "&group=root.Properties.Image,root.Properties.PTZ,root.ImageSource,root.IOPort,root.Properties.Audio,root.AutoTracking"
        devicetype = httpreadurl(protocol & remoteendpoint.ToString & "/axis-cgi/param.cgi?action=list" & commonfields, params.detectusername, params.detectpassword, params.detecttimeout)
        If devicetype = "" Then Return False

        Dim imageformat As String = extractvalue(devicetype, "root.Properties.Image.Format", "="c)
        Dim resolution As String
        Dim ptz As String
        Dim digitalptz As String
        Dim sources As String
        Dim sourcecount As Int16
        Dim iobase As String
        Dim direction As String
        Dim configurable As Boolean
        Dim audio As String
        Dim duplex As String

        If imageformat <> "" Then
            ' Builds a space-separated code list that is appended to any existing value. For
            ' example, "jpeg,mjpeg,h264" gives " 1 3", and the trim turns it into "1 3".
            If imageformat.IndexOf("mjpeg", StringComparison.OrdinalIgnoreCase) > -1 Then params.propvideoformat &= " 1"
            If imageformat.IndexOf("mpeg4", StringComparison.OrdinalIgnoreCase) > -1 Then params.propvideoformat &= " 2"
            If imageformat.IndexOf("h264", StringComparison.OrdinalIgnoreCase) > -1 Then params.propvideoformat &= " 3"
            If imageformat.IndexOf("h265", StringComparison.OrdinalIgnoreCase) > -1 Then params.propvideoformat &= " 4"
            params.propvideoformat = params.propvideoformat.TrimStart()
        End If

        resolution = extractvalue(devicetype, "root.Properties.Image.Resolution", "="c)
        If resolution <> "" Then
            ' The resolution is stored only when cResolutionHelper parses it to a non-empty value.
            Dim storedresolution As cResolutionHelper = cResolutionHelper.FromString(resolution)
            If Not storedresolution.IsEmpty Then params.propvideoresolution = storedresolution.ToString
        End If

        ptz = extractvalue(devicetype, "root.Properties.PTZ.PTZ", "="c)
        digitalptz = extractvalue(devicetype, "root.Properties.PTZ.DigitalPTZ", "="c)
        ' The flag is 1 only for a mechanical PTZ: PTZ must be "yes" and DigitalPTZ "no". Missing
        ' keys read as "" and give 0.
        params.propautptz = If(ptz.ToLowerInvariant() = "yes" AndAlso digitalptz.ToLowerInvariant() = "no", 1, 0)

        sources = extractvalue(devicetype, "root.ImageSource.NbrOfSources", "="c)
        If sources <> "" Then
            ' Values that fail to parse leave propports unchanged. Values above 32 are clamped, so
            ' "40" becomes 32.
            If cCommon.ParseValue(sources, sourcecount) Then
                If sourcecount > 32 Then sourcecount = 32
                params.propports = sourcecount
            End If
        End If

        ' Motion detection is decided before the zero-port substitution, so a fake single video
        ' port never gets it.
        If params.propports > 0 Then params.propmotiondetection = 2

        If params.propports = 0 Then
            params.propfakevideo = 1
            params.propports = 1
        End If

        Dim inputs As Integer = 0
        Dim outputs As Integer = 0

        ' Scans I0 to I15 and stops at the first port without a Direction. A configurable port
        ' counts on both sides. For example, a configurable input I0 and a fixed output I1 give
        ' inputs 1 and outputs 2.
        For n As Integer = 0 To 15

            iobase = "root.IOPort.I" & cConvert.ToString(n)

            direction = extractvalue(devicetype, iobase & ".Direction", "="c)
            configurable = (extractvalue(devicetype, iobase & ".Configurable", "="c).ToLowerInvariant() = "yes")

            If direction = "" Then Exit For

            Select Case direction.ToLowerInvariant
                Case "input"
                    inputs += 1
                    If configurable Then
                        outputs += 1
                    End If
                Case "output"
                    outputs += 1
                    If configurable Then
                        inputs += 1
                    End If
            End Select

        Next

        ' Both counts are capped at 8.
        If inputs > 8 Then inputs = 8
        If outputs > 8 Then outputs = 8

        params.propinputs = inputs
        params.propoutputs = outputs

        audio = extractvalue(devicetype, "root.Properties.Audio.Audio", "="c)
        duplex = extractvalue(devicetype, "root.Properties.Audio.DuplexMode", "="c)

        ' An audio value containing "yes" gives 1. A full or half duplex mode gives 2 whatever the
        ' audio value is.
        If audio.IndexOf("yes", StringComparison.OrdinalIgnoreCase) > -1 Then params.propaudio = 1
        If duplex.IndexOf("full", StringComparison.OrdinalIgnoreCase) > -1 OrElse duplex.IndexOf("half", StringComparison.OrdinalIgnoreCase) > -1 Then params.propaudio = 2

        params.propcustomstreams = 8
        ' Auto tracking needs the mechanical PTZ flag and a non-empty A0.Running value.
        If params.propautptz = 1 AndAlso extractvalue(devicetype, "root.AutoTracking.A0.Running", "="c) <> "" Then params.propautotracking = 1
        params.proprelativezoom = 0

        params.propvirtualports = 8

        params.propoptions = 1

        Return True

    End Function

    ''' <summary>
    ''' Returns 0 when a TCP connection to the address and port can be opened within connecttimeout
    ''' milliseconds, and -1 otherwise. Either way the socket is closed immediately, while
    ''' remoteendpoint stays set for the probes.
    ''' </summary>
    Private Function tcpconnect(address As String, port As Integer, connecttimeout As Integer) As Integer

        Dim addressfound As Boolean
        Dim hostentry As IPHostEntry
        Dim hostaddress As IPAddress = Nothing

        ' A literal IP is used as given. A host name is resolved through DNS, and its first IPv4
        ' address is used.
        If Not IPAddress.TryParse(address, hostaddress) Then

            Try
                hostentry = Dns.GetHostEntry(address)
            Catch ex As Exception
                Return -1
            End Try

            ' A failed lookup or an empty address list both end in -1.
            If hostentry.AddressList Is Nothing OrElse UBound(hostentry.AddressList) = -1 Then Return -1

            ' The loop variable is the same hostaddress. When no IPv4 entry exists it holds the
            ' last entry, but addressfound stays False and the function returns -1.
            For Each hostaddress In hostentry.AddressList
                If hostaddress.AddressFamily = AddressFamily.InterNetwork Then
                    addressfound = True
                    Exit For
                End If
            Next

            If addressfound = False Then Return -1

        End If

        If hostaddress Is Nothing Then Return -1

        tcpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        remoteendpoint = New IPEndPoint(hostaddress, port)

        ' The timer is armed before the blocking Connect. If it fires, tcptimerelapsed closes the
        ' socket, Connect throws and the result becomes -1. It is disarmed afterwards so it cannot
        ' close a later socket.
        tcptimer.Change(connecttimeout, Threading.Timeout.Infinite)

        Dim result As Integer = 0

        Try
            tcpsocket.Connect(remoteendpoint)
        Catch ex As Exception
            result = -1
        End Try

        tcpsocket.Close()

        tcptimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)

        Return result

    End Function

    ''' <summary>
    ''' Issues a GET and returns the body decoded as ASCII, or "" on any failure: a bad URL, an
    ''' error status, no stream, or an empty body. The body is read in 1024-byte chunks, and each
    ''' read is guarded by READTIMEOUT.
    ''' </summary>
    Private Function httpreadurl(address As String, username As String, password As String, requesttimeout As Integer) As String

        Dim readstream As Stream = Nothing
        Dim abortread As Boolean

        Dim url As Uri
        Try
            url = New Uri(address)
        Catch ex As Exception
            Return ""
        End Try

        Try
            request = CType(WebRequest.Create(url), HttpWebRequest)
        Catch ex As Exception
            Return ""
        End Try

        ' Credentials are attached when either value is present, so HttpWebRequest can answer an
        ' authentication challenge from the device.
        If username <> "" OrElse password <> "" Then
            request.Credentials = New NetworkCredential(username, password)
        End If

        ' Raises the per-host connection limit of the shared service point to 1000.
        If request.ServicePoint.ConnectionLimit <> 1000 Then
            request.ServicePoint.ConnectionLimit = 1000
        End If

        Dim result As String
        Dim readbytes As Integer
        Dim bytearray(1023) As Byte

        request.Timeout = requesttimeout
        ' No proxy and no keep-alive, so each probe talks directly to the device on its own
        ' connection.
        request.Proxy = Nothing
        request.KeepAlive = False

        Try
            ' GetResponse throws for error statuses such as 401 or 404. The error response is
            ' closed to free its connection, and the probe counts as an empty answer.
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Try
                    ex.Response.Close()
                Catch ex2 As Exception
                End Try
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try

        Try
            readstream = response.GetResponseStream()
        Catch ex As Exception
            abortread = True
        End Try

        If abortread Then

            Try
                response.Close()
            Catch ex As Exception
            End Try

            Return ""

        End If

        result = ""

        ' Each read gets a one-shot wait on a fresh event. If the event is not set within
        ' READTIMEOUT, readtimercallback closes the stream, the blocked Read throws, readbytes
        ' becomes 0 and the loop ends with the text read so far.
        Do

            Dim handle = New ManualResetEvent(False)
            Dim registeredwait As RegisteredWaitHandle = ThreadPool.RegisterWaitForSingleObject(handle, New WaitOrTimerCallback(AddressOf readtimercallback), readstream, READTIMEOUT, True)

            Try
                readbytes = readstream.Read(bytearray, 0, 1024)
            Catch ex As Exception
                readbytes = 0
            End Try

            ' Setting the event completes the registered wait without a timeout, so the callback
            ' leaves the stream open. The registration and the event are released on every pass.
            handle.Set()
            registeredwait.Unregister(Nothing)
            handle.Close()

            ' Zero means end of stream, a read error or a watchdog timeout.
            If readbytes <= 0 Then Exit Do

            ' Each chunk is decoded on its own as ASCII, so any byte above 127 becomes "?".
            result &= Encoding.ASCII.GetString(bytearray, 0, readbytes)

        Loop

        Try
            readstream.Close()
        Catch ex As Exception
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Registered wait callback from httpreadurl. It acts only on a timeout, closing the stream
    ''' passed as state to end the pending Read.
    ''' </summary>
    Private Sub readtimercallback(state As Object, timedout As Boolean)

        If Not timedout Then Exit Sub

        Dim timedstream As Stream = CType(state, Stream)

        Try
            timedstream.Close()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Timer callback from tcpconnect. It disarms the timer so it fires once, then closes the
    ''' socket to abort a Connect still in progress.
    ''' </summary>
    Private Sub tcptimerelapsed(sender As Object)

        tcptimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        tcpsocket.Close()

    End Sub

    ''' <summary>
    ''' ONVIF identification. It optionally creates a user, then reads device information and
    ''' capabilities, falling back from hashed to plain-text tokens. Next it fetches Media profiles,
    ''' audio sources, the service list and Media2 profiles. It fills outdynamictype and the profile
    ''' list, succeeding only with at least one valid profile and a version list of at most 250
    ''' characters.
    ''' </summary>
    Private Function detectdevicecoreonvif(params As cAsyncDetectParams) As Boolean

        Dim protocol As String = If(Not params.detectusehttps, HTTP, HTTPS)

        Dim deviceentity As DeviceBinding = New DeviceBinding
        deviceentity.Timeout = params.detecttimeout
        deviceentity.Proxy = Nothing
        ' The device service is assumed at its fixed path on the endpoint that passed the connect
        ' test.
        deviceentity.Url = protocol & remoteendpoint.ToString & "/onvif/device_service"

        Dim referencetoken As String

        ' User creation runs before any authenticated call. A failure ends the ONVIF probe with
        ' False.
        If params.detectcreateuser Then

            Dim usertocreate As OnvifDevice.User() = New OnvifDevice.User(0) {}
            usertocreate(0) = New OnvifDevice.User With {.UserLevel = OnvifDevice.UserLevel.Administrator, .Username = params.detectusername, .Password = params.detectpassword}

            Try
                deviceentity.CreateUsers(usertocreate)
            Catch ex As Exception
                deviceentity.Dispose()
                Return False
            End Try

        End If

        Dim logonresult As String = ""
        Dim mediaprofiles As OnvifMedia.Profile() = Nothing
        Dim mediaprofiles2 As OnvifMedia2.MediaProfile() = Nothing

        Dim devicetype As New MainDeviceType

        ' 2 selects hashed and 1 plain-text tokens in authenticateprotocol. Each failure lowers
        ' the value, and reaching 0 fails the probe. Without credentials the two attempts are
        ' identical unauthenticated retries.
        Dim authenticationtype As Integer = 2
        Dim exceptioncaught As Boolean

        Dim manufacturer As String
        Dim model As String
        Dim firmware As String
        Dim serial As String

        Dim deviceinfo As OnvifDevice.Capabilities

        Do

            If params.detectusername <> "" AndAlso params.detectpassword <> "" Then
                authenticateprotocol(deviceentity, params.detectusername, params.detectpassword, authenticationtype)
            End If

            manufacturer = ""
            model = ""
            firmware = ""
            serial = ""

            exceptioncaught = False

            Try
                ' Both calls share one Try, so a failure of either one triggers a retry with the
                ' next authentication type.
                logonresult = deviceentity.GetDeviceInformation(manufacturer, model, firmware, serial)
                deviceinfo = deviceentity.GetCapabilities(New OnvifDevice.CapabilityCategory(0) {})
            Catch ex As Exception
                deviceinfo = Nothing
                exceptioncaught = True
            End Try

            If exceptioncaught Then
                authenticationtype -= 1
                If authenticationtype = 0 Then
                    deviceentity.Dispose()
                    Return False
                Else
                    Continue Do
                End If
            End If

            Exit Do

        Loop

        deviceentity.Dispose()

        If deviceinfo Is Nothing OrElse deviceinfo.Device Is Nothing Then
            Return False
        Else
            ' The device address is recorded only once capabilities with a Device section have
            ' been received.
            params.outdynamicdeviceaddress = "/onvif/device_service"
        End If

        ' Each advertised XAddr is reduced by getrelativeserviceaddress to an optional ":port"
        ' plus a path, so it can be joined to the connected address.
        If deviceinfo.Media IsNot Nothing AndAlso deviceinfo.Media.XAddr IsNot Nothing Then
            referencetoken = getrelativeserviceaddress(deviceinfo.Media.XAddr)
            params.outdynamicmediaaddress = referencetoken
        End If

        If deviceinfo.PTZ IsNot Nothing AndAlso deviceinfo.PTZ.XAddr IsNot Nothing Then
            referencetoken = getrelativeserviceaddress(deviceinfo.PTZ.XAddr)
            params.outdynamicptzaddress = referencetoken
        End If

        If deviceinfo.Events IsNot Nothing AndAlso deviceinfo.Events.XAddr IsNot Nothing Then
            referencetoken = getrelativeserviceaddress(deviceinfo.Events.XAddr)
            params.outdynamiceventaddress = referencetoken
        End If

        If deviceinfo.Analytics IsNot Nothing AndAlso deviceinfo.Analytics.XAddr IsNot Nothing Then
            referencetoken = getrelativeserviceaddress(deviceinfo.Analytics.XAddr)
            params.outdynamicanalyticsaddress = referencetoken
        End If

        If deviceinfo.Imaging IsNot Nothing AndAlso deviceinfo.Imaging.XAddr IsNot Nothing Then
            referencetoken = getrelativeserviceaddress(deviceinfo.Imaging.XAddr)
            params.outdynamicimagingservice = referencetoken
        End If

        Dim mediaentity As OnvifMedia.MediaBinding = New OnvifMedia.MediaBinding
        mediaentity.Timeout = params.detecttimeout
        mediaentity.Proxy = Nothing

        If Not params.outdynamicmediaaddress.StartsWith(":") Then
            mediaentity.Url = protocol & remoteendpoint.ToString & params.outdynamicmediaaddress
        Else
            mediaentity.Url = protocol & remoteendpoint.Address.ToString & params.outdynamicmediaaddress
        End If

        ' GetProfiles is retried from the current type down to 1. If every attempt fails, the type
        ' that worked for the device service is restored for the calls that follow.
        Dim savedtype As Integer = authenticationtype

        Do

            If params.detectusername <> "" AndAlso params.detectpassword <> "" Then
                authenticateprotocol(mediaentity, params.detectusername, params.detectpassword, authenticationtype)
            End If

            exceptioncaught = False

            Try
                mediaprofiles = mediaentity.GetProfiles()
            Catch ex As Exception
                exceptioncaught = True
            End Try

            ' The loop ends on success or after type 1 has been tried, so authenticationtype never
            ' drops to 0 here.
            If Not exceptioncaught OrElse authenticationtype = 1 Then Exit Do

            authenticationtype -= 1

        Loop

        If exceptioncaught Then authenticationtype = savedtype

        Dim audiosources As OnvifMedia.AudioSourceConfiguration()

        Try
            ' Uses whatever policy the last profile attempt set. Any failure counts as no audio.
            audiosources = mediaentity.GetAudioSourceConfigurations()
        Catch ex As Exception
            audiosources = Nothing
        End Try

        mediaentity.Dispose()

        ' A fresh device binding is authenticated with the type settled on above, for the service
        ' listing.
        deviceentity = New DeviceBinding
        deviceentity.Timeout = params.detecttimeout
        deviceentity.Proxy = Nothing
        deviceentity.Url = protocol & remoteendpoint.ToString & "/onvif/device_service"

        If params.detectusername <> "" AndAlso params.detectpassword <> "" Then
            authenticateprotocol(deviceentity, params.detectusername, params.detectpassword, authenticationtype)
        End If

        Dim availableservices As OnvifDevice.Service() = Nothing

        Try
            availableservices = deviceentity.GetServices(False)
        Catch ex As Exception
        End Try

        ' Media2 is matched by its exact namespace, and recording, search and replay by namespace
        ' suffix. A later matching entry overwrites an earlier one.
        If availableservices IsNot Nothing Then
            For n As Integer = 0 To UBound(availableservices)
                If availableservices(n).Namespace <> "" Then
                    If availableservices(n).Namespace = "http://www.onvif.org/ver20/media/wsdl" AndAlso availableservices(n).XAddr IsNot Nothing Then
                        referencetoken = getrelativeserviceaddress(availableservices(n).XAddr)
                        params.outdynamicmedia2address = referencetoken
                    End If
                    If availableservices(n).Namespace.EndsWith("/ver10/recording/wsdl") AndAlso availableservices(n).XAddr IsNot Nothing Then
                        referencetoken = getrelativeserviceaddress(availableservices(n).XAddr)
                        params.outdynamicrecordingaddress = referencetoken
                    End If
                    If availableservices(n).Namespace.EndsWith("/ver10/search/wsdl") AndAlso availableservices(n).XAddr IsNot Nothing Then
                        referencetoken = getrelativeserviceaddress(availableservices(n).XAddr)
                        params.outdynamicsearchaddress = referencetoken
                    End If
                    If availableservices(n).Namespace.EndsWith("/ver10/replay/wsdl") AndAlso availableservices(n).XAddr IsNot Nothing Then
                        referencetoken = getrelativeserviceaddress(availableservices(n).XAddr)
                        params.outdynamicreplayaddress = referencetoken
                    End If
                End If
            Next
        End If

        deviceentity.Dispose()

        ' Media2 profiles are requested only when the service was listed. A failure leaves
        ' mediaprofiles2 as Nothing, so the Media1 profiles are used.
        If params.outdynamicmedia2address <> "" Then

            Dim media2entity As OnvifMedia2.Media2Binding = New OnvifMedia2.Media2Binding
            media2entity.Timeout = params.detecttimeout
            media2entity.Proxy = Nothing

            If Not params.outdynamicmedia2address.StartsWith(":") Then
                media2entity.Url = protocol & remoteendpoint.ToString & params.outdynamicmedia2address
            Else
                media2entity.Url = protocol & remoteendpoint.Address.ToString & params.outdynamicmedia2address
            End If

            If params.detectusername <> "" AndAlso params.detectpassword <> "" Then
                authenticateprotocol(media2entity, params.detectusername, params.detectpassword, authenticationtype)
            End If

            Try
                mediaprofiles2 = media2entity.GetProfiles(Nothing, Nothing)
            Catch ex As Exception
            End Try

            media2entity.Dispose()

        End If

        ' Empty arrays are turned into Nothing, so the probe needs at least one non-empty list
        ' from either service.
        If mediaprofiles IsNot Nothing AndAlso UBound(mediaprofiles) = -1 Then mediaprofiles = Nothing

        If mediaprofiles2 IsNot Nothing AndAlso UBound(mediaprofiles2) = -1 Then mediaprofiles2 = Nothing

        If mediaprofiles Is Nothing AndAlso mediaprofiles2 Is Nothing Then
            Return False
        End If

        ' The manufacturer string serves as the type name, cut to 100 characters, and as the
        ' friendly name, cut to 50.
        With devicetype
            .typename = manufacturer
            If .typename.Length > 100 Then .typename = .typename.Substring(0, 100)
            If deviceinfo.PTZ Is Nothing Then .autptz = 0 Else .autptz = 1
            .ports = 1
            .brandid = 0
            .motiondetection = 0
            .inputs = 0
            .outputs = 0
            ' Connector counts reported by the device are clamped to the range 0 to 8.
            If deviceinfo.Device.IO IsNot Nothing Then
                .inputs = deviceinfo.Device.IO.InputConnectors
                .outputs = deviceinfo.Device.IO.RelayOutputs
                If .inputs < 0 Then .inputs = 0
                If .outputs < 0 Then .outputs = 0
                If .inputs > 8 Then .inputs = 8
                If .outputs > 8 Then .outputs = 8
            End If
            .audiomode = 0
            If audiosources IsNot Nothing AndAlso UBound(audiosources) > -1 Then .audiomode = 2
            .friendname = .typename
            If .friendname.Length > 50 Then .friendname = .friendname.Substring(0, 50)
            ' Records the authentication type that worked: 1 for plain text, 2 for hashed.
            .authtype = authenticationtype
            .customstreams = 0
            .autotracking = 0
            .patrolling = 0
            .relativezoom = 0
            .fakevideo = 0
            .virtualports = ONVIFVIRTUALPORTS
            .sharedtypeid = 0
            .analytics = 0
            Dim brandindex As Integer
            ' Each entry is searched case-insensitively in the GetDeviceInformation return value,
            ' and the first hit sets the offset-based id. With no hit, hybridbrandid is left as it
            ' was.
            For index As Integer = 0 To HYBRIDBRANDS.Length - 1
                brandindex = logonresult.IndexOf(HYBRIDBRANDS(index), StringComparison.OrdinalIgnoreCase)
                If brandindex > -1 Then
                    .hybridbrandid = HYBRIDOFFSET + index
                    Exit For
                End If
            Next
        End With

        params.outdynamictype = devicetype

        Dim profilecount As Integer
        Dim profiles() As cDynamicProfile

        ' Media2 profiles are preferred when present. On the Media1 path the Media2 address is
        ' cleared, so it is not kept without profiles read from it.
        If mediaprofiles2 Is Nothing Then

            params.outdynamicmedia2address = ""
            ' The array is sized for all profiles but filled compactly. id keeps the 1-based
            ' position in the device list, so valid profiles 1 and 3 around an invalid profile 2
            ' give ids 1 and 3 in a two-element array.
            Dim cnt As Integer = UBound(mediaprofiles) + 1
            ReDim profiles(cnt - 1)
            For n As Integer = 0 To cnt - 1
                If CheckProfile(mediaprofiles(n)) Then
                    profiles(profilecount) = New cDynamicProfile
                    With profiles(profilecount)
                        .id = n + 1
                        .token = mediaprofiles(n).token
                        .name = mediaprofiles(n).Name
                    End With
                    profilecount += 1
                End If
            Next

            devicetype.mediaservice = 0

        Else

            Dim cnt As Integer = UBound(mediaprofiles2) + 1
            ReDim profiles(cnt - 1)
            For n As Integer = 0 To cnt - 1
                If CheckProfile(mediaprofiles2(n)) Then
                    profiles(profilecount) = New cDynamicProfile
                    With profiles(profilecount)
                        .id = n + 1
                        .token = mediaprofiles2(n).token
                        .name = mediaprofiles2(n).Name
                    End With
                    profilecount += 1
                End If
            Next

            devicetype.mediaservice = 1

        End If

        ' No profile passed CheckProfile, so the device is not accepted as ONVIF.
        If profilecount = 0 Then Return False

        ReDim Preserve profiles(profilecount - 1)

        Dim versionlist As String = ""

        ' Builds "Major.Minor" pairs joined by commas. Versions 2.60 and 2.40 give "2.60,2.40"
        ' once the trailing comma is trimmed.
        If deviceinfo.Device.System IsNot Nothing AndAlso deviceinfo.Device.System.SupportedVersions IsNot Nothing Then
            For n As Integer = 0 To UBound(deviceinfo.Device.System.SupportedVersions)
                versionlist &= cConvert.ToString(deviceinfo.Device.System.SupportedVersions(n).Major) & "." & cConvert.ToString(deviceinfo.Device.System.SupportedVersions(n).Minor) & ","
            Next
        End If

        versionlist = versionlist.TrimEnd(","c)

        If versionlist.Length > 250 Then Return False

        ' basicisonvif and the output fields are set only after every check has passed.
        params.basicisonvif = True

        params.outdynamicid = params.dynamicid
        params.outdynamicprofiles = profiles
        params.outdynamicversions = versionlist

        Return True

    End Function

    Private Function getrelativeserviceaddress(address As String) As String

        If address = "" Then Return ""
        If address.Trim = "" Then Return ""

        Dim serviceuri As Uri = Nothing

        If Not Uri.TryCreate(address, UriKind.RelativeOrAbsolute, serviceuri) Then Return ""

        Dim port As Integer

        ' A relative address is given port 80, so no ":port" prefix is built, and it is returned
        ' trimmed below.
        If serviceuri.IsAbsoluteUri Then
            port = serviceuri.Port
        Else
            port = 80
        End If

        Dim result As String = ""

        Select Case port
            Case 80
            Case 443
            Case Else
                result = ":" & cConvert.ToString(port)
        End Select

        If Not serviceuri.IsAbsoluteUri Then
            Return address.Trim
        ElseIf serviceuri.PathAndQuery Is Nothing Then
            Return result
        ElseIf serviceuri.PathAndQuery = "" OrElse serviceuri.PathAndQuery = "/" Then
            Return result
        End If

        If Not serviceuri.PathAndQuery.StartsWith("/") Then result &= "/"
        result &= serviceuri.PathAndQuery

        If result.Length > 200 Then result = result.Substring(0, 200)

        Return result

    End Function

    ''' <summary>
    ''' Sets a WS-Security policy with a username token on the client protocol: type 1 sends the
    ''' password as plain text, type 2 sends it hashed. Any other type returns early and leaves the
    ''' existing credentials and policy untouched. HTTP-level credentials are set as well.
    ''' </summary>
    Private Sub authenticateprotocol(protocol As WebServicesClientProtocol, username As String, password As String, type As Integer)

        Dim token As UsernameToken

        Select Case type
            Case 1
                token = New UsernameToken(username, password, PasswordOption.SendPlainText)
            Case 2
                token = New UsernameToken(username, password, PasswordOption.SendHashed)
            Case Else
                Exit Sub
        End Select

        Dim assertion As New SecurityAssertion(token)
        Dim securitypolicy As New Design.Policy

        ' The policy carries both an addressing assertion and the token assertion. SetPolicy
        ' replaces the policy set by an earlier call on the same protocol.
        securitypolicy.Assertions.Add(New AddressingAssertion)
        protocol.Credentials = New NetworkCredential(username, password)

        securitypolicy.Assertions.Add(assertion)
        protocol.SetPolicy(securitypolicy)

    End Sub

    ''' <summary>
    ''' Returns the text that follows "parameter" plus the separator, up to the next CR or LF,
    ''' matching the key case-insensitively. For example, "root.Properties.PTZ.PTZ=yes\r\n" gives
    ''' "yes". A missing key gives "".
    ''' </summary>
    Private Function extractvalue(data As String, parameter As String, separator As Char) As String

        Dim endlinechars() As Char = {ControlChars.Cr, ControlChars.Lf}

        Dim index As Integer = data.IndexOf(parameter & separator, StringComparison.OrdinalIgnoreCase)
        If index = -1 Then Return ""

        ' The line-end search starts after the separator. With no line end, the value runs to the
        ' end of the data.
        Dim intermediate As Integer = data.IndexOfAny(endlinechars, index + parameter.Length + 1)

        Dim value As String

        If intermediate = -1 Then
            value = data.Substring(index).Trim()
        Else
            ' The trim applies to the whole "key=value" line, so trailing spaces go but a space
            ' right after the separator stays in the returned value.
            value = data.Substring(index, intermediate - index).Trim()
        End If

        Return value.Substring(parameter.Length + 1)

    End Function

End Class
