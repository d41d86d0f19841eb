' Runs a UPnP/DLNA media server: an HTTP listener serves device and service descriptions, answers
' SOAP control calls and passes media sockets to a matrix, while an SSDP multicast socket
' announces the server and answers searches. StartServer must run first; it prepares the SOAP
' namespace manager, protocol info, HTTP listener, channel map and SSDP socket, then starts a
' timer that repeats the alive notices. Channels are keyed by a hex MD5 of their name: Browse puts
' that key into each item URL, and the res request looks it up again in the map. Three
' AutoResetEvents, each created signalled, serve as locks: one for announcing versus shutdown, one
' for the channel list and map, and one for the closed flag versus stream opening. StopServer
' closes HTTP, sends byebye for every device, closes the socket and blocks new streams.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports solrenor.StringHelper
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Threading
Imports camserver_service.My.Resources
Imports belnotec
Imports solrenor
Imports belsarel
Imports zalvatra
Imports System.Xml
Imports System.Security.Cryptography

Public Class cDLNAServer
    'server definitions
    Private Const SSDPINTERVAL As Integer = 60000
    ''' <summary>
    ''' The standard SSDP multicast group; it is used together with port 1900 both as the send
    ''' target for NOTIFY messages and as the group that is joined for M-SEARCH requests.
    ''' </summary>
    Private Const SSDPADDRESS As String = "239.255.255.250"
    Private Const SSDPPORT As Integer = 1900
    ''' <summary>
    ''' Size of the single receive buffer. A datagram longer than this is cut off by the socket, and
    ''' only the first read bytes are parsed.
    ''' </summary>
    Private Const SSDPBUFFERSIZE As Integer = 4096
    ''' <summary>
    ''' The SOAP envelope namespace. It is registered under the "soap" prefix for XPath lookups on
    ''' incoming requests and is reused when the response envelope is built.
    ''' </summary>
    Private Const SOAPENVELOPE As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const SOAPENCODING As String = "http://schemas.xmlsoap.org/soap/encoding/"
    Private Const SOAPNSDC As String = "http://purl.org/dc/elements/1.1/"
    Private Const SOAPNSSEC As String = "http://www.sec.co.kr/"
    ''' <summary>
    ''' The DIDL-Lite namespace and the dc, dlna, upnp and sec prefixes below are declared on the
    ''' root of every Browse result.
    ''' </summary>
    Private Const SOAPDIDL As String = "urn:schemas-upnp-org:metadata-1-0/DIDL-Lite/"
    Private Const SOAPNSDLNA As String = "urn:schemas-dlna-org:metadata-1-0/"
    Private Const SOAPNSUPNP As String = "urn:schemas-upnp-org:metadata-1-0/upnp/"
    Private Const VIDEOMIME As String = "video/mp4"
    ''' <summary>
    ''' Used when a Browse call gives no RequestedCount, a value that will not parse, or zero.
    ''' </summary>
    Private Const DLNADEFAULTCOUNT As Integer = 1000

    'values
    Private Enum DLNAFLAGS As ULong
        ''' <summary>
        ''' Each flag sets one bit from 20 up to 31 of the DLNA.ORG_FLAGS word; flagstostring prints
        ''' the word as the leading eight hex digits.
        ''' </summary>
        DLNAV15 = 2 ^ 20
        CONNECTIONSTALL = 2 ^ 21
        BACKGROUNDTRANSFERMODE = 2 ^ 22
        INTERACTIVETRANSFERMODE = 2 ^ 23
        STREAMINGTRANSFERMODE = 2 ^ 24
        RTSPPAUSE = 2 ^ 25
        SNINCREASE = 2 ^ 26
        S0INCREASE = 2 ^ 27
        PLAYCONTAINER = 2 ^ 28
        BYTEBASEDSEEK = 2 ^ 29
        TIMEBASEDSEEK = 2 ^ 30
        SENDERPACED = 2 ^ 31
    End Enum
    ''' <summary>
    ''' The streaming flag set, made of bits 20, 22 and 24, which is 0x01500000. The members are
    ''' combined as Int32 and then cast back to the enum.
    ''' </summary>
    Private protocolstreaming As DLNAFLAGS = CType(CType(DLNAFLAGS.DLNAV15, Int32) _
                                              Or CType(DLNAFLAGS.STREAMINGTRANSFERMODE, Int32) _
                                              Or CType(DLNAFLAGS.BACKGROUNDTRANSFERMODE, Int32), DLNAFLAGS)
    ''' <summary>
    ''' The comma-joined list of source protocol strings. StartServer builds it and the
    ''' GetProtocolInfo action returns it.
    ''' </summary>
    Private protocolinfo As String

    'ssdp variables
    Private ssdpendpoint As IPEndPoint
    ''' <summary>
    ''' The address that is advertised in every Location header and res URL. StartServer also uses
    ''' it as the local interface for the multicast membership.
    ''' </summary>
    Private ssdpipaddress As IPAddress
    Private ssdphttpport As Integer
    Private ssdpsocket As Socket
    Private ssdptimer As Timer
    Private ssdpguid As Guid
    Private ssdpoption As MulticastOption
    ''' <summary>
    ''' A single buffer shared by every BeginReceiveFrom. Only one receive is pending at a time,
    ''' because each callback re-arms the next one only after it has finished parsing.
    ''' </summary>
    Private ssdpbuffer(SSDPBUFFERSIZE - 1) As Byte

    'devices
    Private upnplist As New List(Of cUPNPDevice)
    ''' <summary>
    ''' Created signalled, so the first WaitOne passes. It serialises the timer's alive notices
    ''' against StopServer's byebye notices and timer disposal.
    ''' </summary>
    Private timerhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Guards channellist and channelmap. refreshchannels swaps both under this lock, and readers
    ''' hold it only while they look up or iterate.
    ''' </summary>
    Private refreshhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Guards dlnaclosed. Because of this lock, a stream cannot be opened after StopServer has
    ''' marked the server closed.
    ''' </summary>
    Private streamerhandle As New AutoResetEvent(True)

    'server variables
    Private WithEvents httpserver As ATEASHTTPServer
    ''' <summary>
    ''' The friendly name that is put into description.xml.
    ''' </summary>
    Private friendname As String
    ''' <summary>
    ''' Holds the "soap" prefix mapping that the control handler needs to select the SOAP Body.
    ''' StartServer creates it before the HTTP listener starts.
    ''' </summary>
    Private manager As XmlNamespaceManager
    Private channellist As cDLNAChannelList
    ''' <summary>
    ''' Maps the MD5 hex key of each channel name to its channel. The res handler uses it to resolve
    ''' a requested file.
    ''' </summary>
    Private channelmap As New Dictionary(Of String, cDLNAChannel)
    Private dlnaclosed As Boolean
    ''' <summary>
    ''' Receives the client socket when a media stream is opened. SetMatrix must have been called
    ''' before any stream request arrives.
    ''' </summary>
    Private servermatrix As cMatrix

    'API functions
    Public Sub SetMatrix(matrix As cMatrix)
        servermatrix = matrix
    End Sub
    ''' <summary>
    ''' Replaces the channel list at run time. The new map and list become visible atomically to
    ''' Browse and res requests.
    ''' </summary>
    Public Sub Import(list As cDLNAChannelList)
        refreshchannels(list)
    End Sub
    Public Sub StartServer(address As IPAddress, port As Integer, name As String, list As cDLNAChannelList)
        'create namespace manager
        manager = New XmlNamespaceManager(New NameTable)
        ' Incoming SOAP bodies are selected with the XPath "//soap:Body". That XPath fails unless
        ' this prefix is registered.
        manager.AddNamespace("soap", SOAPENVELOPE)

        'create protocol info
        Dim lines As List(Of String) = getinfolines()
        ' getinfolines currently yields a single line, so this is one protocol string with no
        ' commas.
        protocolinfo = String.Join(",", lines)

        'start the listener for the server
        httpserver = New ATEASHTTPServer(port, 0, "\", Nothing, "", True, SslProtocols.None)
        httpserver.Listen()

        'start network announcing
        ssdpendpoint = New IPEndPoint(IPAddress.Parse(SSDPADDRESS), SSDPPORT)
        ' These values are stored before refreshchannels and the device list are built, because
        ' the Location URL and the Browse res URLs are built from them.
        ssdpipaddress = address
        ssdphttpport = port
        ssdpguid = Guid.NewGuid
        friendname = name
        ' The map is built before announcing starts, so that a client can browse as soon as it
        ' sees an alive or search response.
        refreshchannels(list)

        'start announcing
        Dim devices() As String = {
            "upnp:rootdevice",
            "urn:schemas-upnp-org:device:MediaServer:1",
            "urn:schemas-upnp-org:service:ContentDirectory:1",
            "urn:schemas-upnp-org:service:ConnectionManager:1",
            "urn:schemas-upnp-org:service:X_MS_MediaReceiverRegistrar:1",
            "uuid:" & ssdpguid.ToString
        }
        ' One UDP socket does both jobs: it sends multicast NOTIFY messages and unicast search
        ' replies, and it receives M-SEARCH requests.
        ssdpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

        'create the multicast receiver and sending map
        Dim mce As New IPEndPoint(address, SSDPPORT)
        Dim mcp As New IPEndPoint(IPAddress.Parse(SSDPADDRESS), SSDPPORT)
        ' Joins the SSDP group on the interface of the given address, so that searches arriving on
        ' that interface reach this socket.
        ssdpoption = New MulticastOption(mcp.Address, mce.Address)

        'allow re-use of the socket
        Try : ssdpsocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1) : Catch ex As Exception : End Try

        'bind to the multicast address and add membership
        Try : ssdpsocket.Bind(mce) : Catch ex As Exception : End Try
        ' Any failure of reuse, bind or membership is ignored. The server then keeps running, but
        ' it may not receive searches.
        Try : ssdpsocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, ssdpoption) : Catch ex As Exception : End Try

        'build upnp device list
        Dim location As New Uri("http://" & ssdpipaddress.ToString & ":" & Converter.ToString(port) & "/mm/description.xml")
        ' Creates one cUPNPDevice per entry, six in all. Each one is announced and matched against
        ' searches on its own.
        For i As Integer = 0 To UBound(devices)
            upnplist.Add(New cUPNPDevice(ssdpguid, devices(i), location, ssdpipaddress))
        Next

        'prepare the buffer to receive the initial answer
        Dim ep As EndPoint = New IPEndPoint(IPAddress.Any, SSDPPORT)

        'prepare for receiving
        Try
            ' The sender's address is written back into ep when the receive completes.
            ' receivecallback passes its own endpoint for that.
            ssdpsocket.BeginReceiveFrom(ssdpbuffer, 0, SSDPBUFFERSIZE, SocketFlags.None, ep, New AsyncCallback(AddressOf receivecallback), Nothing)
        Catch ex As Exception
        End Try

        'create announcing timer with 60 seconds interval
        ssdptimer = New Timer(AddressOf ssdptimercallback, Nothing, 1500, SSDPINTERVAL)
    End Sub

    ''' <summary>
    ''' The HTTP listener is closed first, so no new control or media requests arrive while SSDP
    ''' shuts down.
    ''' </summary>
    Public Sub StopServer()
        'stop the listener
        httpserver.Close()

        'stop announcing
        timerhandle.WaitOne()
        For i As Integer = 0 To upnplist.Count - 1
            notifydevice(upnplist(i), "byebye")
        Next
        ssdptimer.Dispose()
        ssdptimer = Nothing
        timerhandle.Set()

        'close socket
        Try : ssdpsocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.DropMembership, ssdpoption) : Catch ex As Exception : End Try
        ssdpsocket.Close()

        ' From here on the res handler refuses to open streams. Any OpenDLNAStream that is already
        ' in progress finishes before the flag is set.
        streamerhandle.WaitOne()
        dlnaclosed = True
        streamerhandle.Set()
    End Sub

    Private Sub ssdptimercallback(state As Object)
        ' The callback holds timerhandle for the whole burst, so StopServer cannot dispose the
        ' timer halfway through.
        timerhandle.WaitOne()

        If ssdptimer IsNot Nothing Then
            For i As Integer = 0 To upnplist.Count - 1
                notifydevice(upnplist(i), "alive")
            Next
        End If

        timerhandle.Set()
    End Sub

    ''' <summary>
    ''' Multicasts one SSDP NOTIFY for a device. The message argument becomes the NTS value, "alive"
    ''' or "byebye". The headers are ASCII, each one ends with CRLF, and a blank line closes them.
    ''' </summary>
    Private Sub notifydevice(device As cUPNPDevice, message As String)
        'create ssdp entries
        Dim headers As String = "Host: 239.255.255.250:" & Converter.ToString(SSDPPORT) & vbCrLf & _
                           "Cache-Control: max-age=1200" & vbCrLf & _
                           "Location: " & device.upnpdescriptor.ToString & vbCrLf & _
                           "NTS: ssdp:" & message & vbCrLf & _
                           "NT: " & device.upnptype & vbCrLf & _
                               "USN: " & device.upnpusn & vbCrLf & _
                               "Server: NORTEVIO DLNA Server" & vbCrLf
        Dim messageinfo As String = "NOTIFY * HTTP/1.1" & vbCrLf & headers & vbCrLf
        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(messageinfo)
        ' The send is asynchronous and errors are ignored. sendcallback completes the send.
        Try : ssdpsocket.BeginSendTo(data, 0, data.Length, SocketFlags.None, ssdpendpoint, New AsyncCallback(AddressOf sendcallback), Nothing) : Catch ex As Exception : End Try
    End Sub

    ''' <summary>
    ''' Ends each async send, both for NOTIFY messages and for search replies. Failures, such as a
    ''' socket closed during shutdown, are discarded.
    ''' </summary>
    Private Sub sendcallback(ByVal ar As System.IAsyncResult)
        Try : ssdpsocket.EndSendTo(ar) : Catch ex As Exception : End Try
    End Sub

    ''' <summary>
    ''' Handles one SSDP datagram and then always re-arms the receive. If EndReceiveFrom throws,
    ''' read stays 0, parsing is skipped and the next receive is still started.
    ''' </summary>
    Private Sub receivecallback(ByVal ar As System.IAsyncResult)
        Dim read As Integer

        'prepare the buffer to receive the next answer
        Dim ep As EndPoint = New IPEndPoint(IPAddress.Any, SSDPPORT)

        Try
            ' Completes the receive. ep receives the sender's endpoint, and responses to searches
            ' are sent there by unicast.
            read = ssdpsocket.EndReceiveFrom(ar, ep)
        Catch ex As Exception
        End Try

        If read > 0 Then

            'set up the receive buffer 
            Dim stream As New System.IO.MemoryStream(ssdpbuffer, 0, read)
            Dim reader As New System.IO.StreamReader(stream, System.Text.ASCIIEncoding.ASCII)

            'read first line 
            Dim line As String = reader.ReadLine()
            ' In VB a Nothing string compares equal to "". An empty datagram or one whose first
            ' line is blank is therefore ignored.
            If (line <> "") Then

                'parse the data to see what was actually sent 
                Dim http() As String = line.Split(New Char() {" "}, 2)
                Select Case http(0).Trim.ToLowerInvariant
                    Case "m-search"
                        ' Scans header lines until the blank line that ends the headers, or until
                        ' the end of the data. Only the first ST header is acted on.
                        Do
                            line = reader.ReadLine()
                            If (line = "") Then
                                Exit Do
                            End If
                            ' Splits at the first colon only, so a value such as
                            ' "urn:schemas-upnp-org:device:MediaServer:1" stays whole. A line
                            ' without a colon is skipped.
                            Dim leftright() As String = line.Split(New Char() {":"}, 2)
                            If UBound(leftright) = 1 Then
                                If leftright(0).Trim.ToLowerInvariant = "st" Then
                                    Dim st As String = leftright(1).Trim
                                    respondtosearch(ep, st)
                                    Exit Do
                                End If
                            End If
                        Loop
                End Select
            End If
            reader.Close()
            stream.Close()
        End If

        'prepare the buffer to receive the next answer
        ep = New IPEndPoint(IPAddress.Any, SSDPPORT)

        'prepare to receive another broadcast 
        Try
            ' Re-arming happens after parsing, because the next datagram would overwrite the
            ' shared ssdpbuffer.
            ssdpsocket.BeginReceiveFrom(ssdpbuffer, 0, SSDPBUFFERSIZE, SocketFlags.None, ep, New AsyncCallback(AddressOf receivecallback), Nothing)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sends one unicast HTTP 200 datagram for each device whose type matches the search target. A
    ''' target that matches nothing sends no reply.
    ''' </summary>
    Private Sub respondtosearch(endpoint As IPEndPoint, stvalue As String)
        ' ssdp:all is matched case-insensitively and becomes the empty target, which matches all
        ' six devices. Any other target must equal a device type exactly, including case.
        If (stvalue.ToLowerInvariant = "ssdp:all") Then
            stvalue = ""
        End If

        For i As Integer = 0 To upnplist.Count - 1
            If stvalue = "" OrElse stvalue = upnplist(i).upnptype Then
                Dim responseheader As String = "Cache-Control: max-age=1200" & vbCrLf & _
                                               "Ext: " & vbCrLf & _
                                               "Location: " & upnplist(i).upnpdescriptor.ToString & vbCrLf & _
                                               "ST: " & upnplist(i).upnptype & vbCrLf & _
                                               "USN: " & upnplist(i).upnpusn & vbCrLf & _
                                               "Date: " & DateTime.UtcNow.ToString("R") & vbCrLf & _
                                               "Server: NORTEVIO DLNA Server" & vbCrLf
                ' The status line and headers end with CRLF, and an empty line closes the
                ' response.
                Dim messageinfo As String = "HTTP/1.1 200 OK" & vbCrLf & responseheader & vbCrLf
                Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(messageinfo)
                Try : ssdpsocket.BeginSendTo(data, 0, data.Length, SocketFlags.None, endpoint, New AsyncCallback(AddressOf sendcallback), Nothing) : Catch ex As Exception : End Try
            End If
        Next
    End Sub
    ''' <summary>
    ''' Serves one HTTP request, choosing the reply from the last backslash-separated segment of the
    ''' resource path. A name that is not listed keeps a size of 0 and no data.
    ''' </summary>
    Private Sub httpserver_HandleResource(request As HTTPState) Handles httpserver.HandleResource
        'no size
        request.resourcesize = 0

        'determine what we need to send
        Dim index As Integer = request.responseresource.LastIndexOf("\")
        Dim file As String
        If index = -1 Then
            file = request.responseresource
        Else
            ' For example, a resource of "\mm\description.xml" gives "description.xml", and
            ' "\mm\file\<key>\res" gives "res".
            file = request.responseresource.Substring(index + 1)
        End If

        Select Case file
            Case "description.xml"
                'create description file
                Dim descriptiondata As String = dlna_description
                ' Fills the stored description template with the uuid of this session's GUID and
                ' with the friendly name. Search replies advertise the same uuid, so they match.
                descriptiondata = SafeReplace(descriptiondata, "#ateasreplaceudn", "uuid:" & ssdpguid.ToString, True, False)
                descriptiondata = SafeReplace(descriptiondata, "#ateasreplacefriend", friendname, True, False)

                'convert 
                Dim convertdata As Byte() = Encoding.UTF8.GetBytes(descriptiondata)

                'announce data
                request.resourcedata = convertdata
                request.resourcesize = convertdata.Length
            Case "ateassmall.png"
                request.resourcedata = dlna_ateassmallpng
                request.resourcesize = request.resourcedata.Length
            Case "ateassmall.jpg"
                request.resourcedata = dlna_ateassmalljpg
                request.resourcesize = request.resourcedata.Length
            Case "ateaslarge.png"
                request.resourcedata = dlna_ateaslargepng
                request.resourcesize = request.resourcedata.Length
            Case "ateaslarge.jpg"
                request.resourcedata = dlna_ateaslargejpg
                request.resourcesize = request.resourcedata.Length
            ' The three service descriptions are stored texts that are sent unchanged as UTF-8.
            Case "contentdirectory.xml"
                'get stored file
                Dim responsedata As String = dlna_contentdirectory
                Dim convertdata As Byte() = Encoding.UTF8.GetBytes(responsedata)
                request.resourcedata = convertdata
                request.resourcesize = convertdata.Length
            Case "connectionmanager.xml"
                'get stored file
                Dim responsedata As String = dlna_connectionmanager
                Dim convertdata As Byte() = Encoding.UTF8.GetBytes(responsedata)
                request.resourcedata = convertdata
                request.resourcesize = convertdata.Length
            Case "msmediareceiverregistrar.xml"
                'get stored file
                Dim responsedata As String = dlna_msmediareceiverregistrar
                Dim convertdata As Byte() = Encoding.UTF8.GetBytes(responsedata)
                request.resourcedata = convertdata
                request.resourcesize = convertdata.Length
            Case "control"
                'no post data given
                If request.requestpostdata Is Nothing Then Exit Sub
                Dim xmldoc As New XmlDocument
                Dim params As New Dictionary(Of String, String)

                'load document
                Try : xmldoc.LoadXml(request.requestpostdatatext) : Catch ex As Exception : Exit Sub : End Try

                'select soap
                Dim bodynode As XmlNode = xmldoc.SelectSingleNode("//soap:Body", manager)
                If bodynode Is Nothing OrElse Not bodynode.HasChildNodes Then Exit Sub

                'get method name
                Dim methodnode As XmlNode = bodynode.FirstChild
                If methodnode.LocalName = "" OrElse methodnode.NamespaceURI = "" Then Exit Sub
                Dim methodname As String = methodnode.LocalName

                'handle parameters
                Dim childnode As XmlNode
                For Each childnode In methodnode.ChildNodes
                    'make sure we have name and value
                    If childnode.LocalName <> "" AndAlso childnode.InnerText IsNot Nothing Then
                        ' If an argument name repeats, the first value is kept. Values are
                        ' trimmed.
                        If Not params.ContainsKey(childnode.LocalName) Then
                            params.Add(childnode.LocalName, childnode.InnerText.Trim)
                        End If
                    End If
                Next

                'prepare response parameters
                params = preparesoapresponse(methodname, params)
                ' Nothing means the action is not supported. The request is then left with size 0.
                If params Is Nothing Then Exit Sub

                'create soap response
                Dim responsedata As String = createsoapresponse(methodnode, params)
                Dim convertdata As Byte() = Encoding.UTF8.GetBytes(responsedata)

                'set response data
                request.resourcedata = convertdata
                request.resourcesize = convertdata.Length
                request.resourceforcetype = "xml"
                request.responseextraheaders = New Dictionary(Of String, String)
                ' The EXT header is added with an empty value next to the XML response.
                request.responseextraheaders.Add("EXT", "")
            Case "res"
                'cut off \res
                Dim justfile As String = request.responseresource.Substring(0, request.responseresource.Length - 4)
                index = justfile.LastIndexOf("\")
                If index > -1 Then
                    Dim mediafile As String = justfile.Substring(index + 1)
                    If mediafile <> "" Then
                        Dim channel As cDLNAChannel = Nothing
                        ' The lock is held only for the lookup, so a concurrent refreshchannels
                        ' cannot swap the map during it.
                        refreshhandle.WaitOne()
                        channelmap.TryGetValue(mediafile, channel)
                        refreshhandle.Set()

                        'set response data
                        If channel IsNot Nothing Then
                            ' For GET, only the streaming headers and a fixed size are set here.
                            ' For any other method, the client socket is handed over to the
                            ' matrix.
                            If request.requestmethod = HTTPMETHOD.GET Then
                                'set size for streaming
                                request.resourcesize = 999999999999999
                                request.resourceforcetype = "mp4"
                                Dim lastchange As DateTime = Now
                                request.responseextraheaders = New Dictionary(Of String, String)
                                request.responseextraheaders.Add("Last-Modified", lastchange.ToUniversalTime.ToString("R"))
                                ' With the streaming flags this header ends in
                                ' DLNA.ORG_FLAGS=01500000 followed by 24 zeros.
                                request.responseextraheaders.Add("contentFeatures.dlna.org", "DLNA.ORG_PN=AVC_MP4_MP_SD_AAC_MULT5;DLNA.ORG_OP=01;DLNA.ORG_CI=0;DLNA.ORG_FLAGS=" & flagstostring(protocolstreaming))
                                request.responseextraheaders.Add("transferMode.dlna.org", "Streaming")
                            Else
                                ' The closed check and OpenDLNAStream run under streamerhandle, so
                                ' StopServer cannot mark the server closed halfway through opening
                                ' a stream.
                                streamerhandle.WaitOne()
                                If dlnaclosed Then
                                    streamerhandle.Set()
                                Else
                                    ' Marks the socket as given over to DLNA streaming before the
                                    ' matrix takes it.
                                    request.isdlnastreamsocket = True
                                    Dim result As Boolean = False
                                    Try
                                        result = servermatrix.OpenDLNAStream(channel.deviceid, request.socket)
                                    Finally
                                        streamerhandle.Set()
                                    End Try

                                    'break if not ok
                                    If Not result Then
                                        Try : request.socket.Shutdown(SocketShutdown.Both) : Catch ex As Exception : End Try
                                        request.socket.Close()
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Maps a SOAP action name, compared case-insensitively, to the response arguments. Returning
    ''' Nothing means the action is not supported, while an empty dictionary, as for X_SetBookmark,
    ''' still produces an empty response element.
    ''' </summary>
    Private Function preparesoapresponse(soapmethod As String, soapparams As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim response As New Dictionary(Of String, String)
        Select Case soapmethod.ToLowerInvariant
            Case "getsortcapabilities"
                response.Add("SortCaps", "")
            Case "getsearchcapabilities"
                response.Add("SearchCaps", "")
            Case "getsystemupdateid"
                ' A fixed update ID of "1". Browse returns the same UpdateID.
                response.Add("Id", "1")
            Case "isauthorized", "isvalidated"
                response.Add("Result", "1")
            Case "registerdevice"
                response.Add("RegistrationRespMsg", "")
            Case "getcurrentconnectionids"
                response.Add("ConnectionIDs", "0")
            Case "getprotocolinfo"
                ' Only the Source list is returned; the empty Sink means this server does not
                ' accept incoming media.
                response.Add("Source", protocolinfo)
                response.Add("Sink", "")
            Case "getcurrentconnectioninfo"
                response.Add("RcsID", "-1")
                response.Add("AVTransportID", "-1")
                response.Add("ProtocolInfo", "")
                response.Add("PeerConnectionmanager", "")
                response.Add("PeerConnectionID", "0")
                response.Add("Direction", "Output")
                response.Add("Status", "OK")
            Case "x_getfeaturelist"
                response.Add("FeatureList", dlna_x_featurelist)
            Case "x_setbookmark"
                'do nothing!
            Case "browse"
                ' handlebrowse adds Result, NumberReturned, TotalMatches and UpdateID to the
                ' response dictionary.
                handlebrowse(soapparams, response)
            Case Else
                Return Nothing
        End Select

        Return response
    End Function
    ''' <summary>
    ''' Builds the SOAP envelope for a reply. For example, a Browse action in the ContentDirectory
    ''' namespace gets a u:BrowseResponse element in that namespace, with one unqualified child per
    ''' argument in dictionary order.
    ''' </summary>
    Private Function createsoapresponse(soapmethodnode As XmlNode, soapparams As Dictionary(Of String, String)) As String
        Dim doc As New XmlDocument
        doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", ""))

        Dim xmlsoappath As XmlElement = doc.CreateElement("SOAP-ENV", "Envelope", SOAPENVELOPE)
        doc.AppendChild(xmlsoappath)
        ' The encodingStyle attribute is placed in the envelope namespace, so it is written with
        ' the SOAP-ENV prefix.
        xmlsoappath.SetAttribute("encodingStyle", SOAPENVELOPE, SOAPENCODING)

        Dim bodynode As XmlElement = doc.CreateElement("SOAP-ENV:Body", SOAPENVELOPE)
        doc.DocumentElement.AppendChild(bodynode)

        Dim resultnode As XmlElement = doc.CreateElement("u:" & soapmethodnode.LocalName & "Response", soapmethodnode.NamespaceURI)
        bodynode.AppendChild(resultnode)

        For Each kvp As KeyValuePair(Of String, String) In soapparams
            Dim xmlelement As XmlElement = doc.CreateElement(kvp.Key)
            ' InnerText escapes markup. The DIDL-Lite XML from Browse is therefore sent as escaped
            ' text inside Result, not as child elements.
            xmlelement.InnerText = kvp.Value
            resultnode.AppendChild(xmlelement)
        Next

        Return doc.OuterXml
    End Function
    ''' <summary>
    ''' Builds the source protocol strings for GetProtocolInfo. The single entry is
    ''' "http-get:*:video/mp4:DLNA.ORG_OP=01;DLNA.ORG_CI=0;DLNA.ORG_FLAGS=" followed by the 32-digit
    ''' flags string.
    ''' </summary>
    Private Function getinfolines() As List(Of String)
        Dim result As New List(Of String)
        result.Add("http-get:*:" & VIDEOMIME & ":" & "DLNA.ORG_OP=01;" _
                 & "DLNA.ORG_CI=0;" _
                 & "DLNA.ORG_FLAGS=" & flagstostring(protocolstreaming))
        Return result
    End Function

    ''' <summary>
    ''' Returns 32 characters: the flags as eight uppercase hex digits, then 24 zeros. For
    ''' 0x01500000 that is "01500000" followed by 24 zeros.
    ''' </summary>
    Private Function flagstostring(flags As DLNAFLAGS) As String
        Return String.Format("{0:X8}{1:D24}", CType(flags, ULong), 0)
    End Function
    ''' <summary>
    ''' Builds the DIDL-Lite Result for a Browse call. BrowseMetadata returns a single root
    ''' container. Any other flag returns a page of channels as video items.
    ''' </summary>
    Private Sub handlebrowse(params As Dictionary(Of String, String), ByRef result As Dictionary(Of String, String))
        'get parameters
        Dim objectid As String = Nothing
        Dim browseflag As String = Nothing
        params.TryGetValue("ObjectID", objectid)
        params.TryGetValue("BrowseFlag", browseflag)
        Dim startingindex As Integer = 0
        Dim requestedcount As Integer = DLNADEFAULTCOUNT
        Dim matchestotal As Integer = 0
        Dim value As String = Nothing
        Dim parsed As Integer
        ' StartingIndex and RequestedCount keep their defaults of 0 and 1000 when they are missing
        ' or do not parse.
        If params.TryGetValue("StartingIndex", value) AndAlso cCommon.ParseValue(value, parsed) Then startingindex = parsed
        If params.TryGetValue("RequestedCount", value) AndAlso cCommon.ParseValue(value, parsed) Then requestedcount = parsed
        If requestedcount = 0 Then requestedcount = DLNADEFAULTCOUNT

        'create response
        Dim resultdoc As New XmlDocument
        Dim resultpath As XmlElement = resultdoc.CreateElement("", "DIDL-Lite", SOAPDIDL)
        resultpath.SetAttribute("xmlns:dc", SOAPNSDC)
        resultpath.SetAttribute("xmlns:dlna", SOAPNSDLNA)
        resultpath.SetAttribute("xmlns:upnp", SOAPNSUPNP)
        resultpath.SetAttribute("xmlns:sec", SOAPNSSEC)
        resultdoc.AppendChild(resultpath)
        Dim xmlitempath As XmlElement
        If browseflag.ToLowerInvariant = "browsemetadata" Then
            'in metadata only the container is returned
            refreshhandle.WaitOne()
            ' childCount is the number of channels in the list. Only the count is read under the
            ' lock.
            Dim containercount As Integer = channellist.Count
            refreshhandle.Set()

            xmlitempath = resultdoc.CreateElement("", "container", SOAPDIDL)
            xmlitempath.SetAttribute("restricted", "0")
            xmlitempath.SetAttribute("childCount", Converter.ToString(containercount))
            xmlitempath.SetAttribute("id", "0")
            xmlitempath.SetAttribute("parentID", "0")
            Dim xmlname As XmlElement = resultdoc.CreateElement("upnp", "class", SOAPNSUPNP)
            xmlname.InnerText = "object.container"
            xmlitempath.AppendChild(xmlname)
            xmlname = resultdoc.CreateElement("dc", "date", SOAPNSDC)
            xmlname.InnerText = Now.ToString("o")
            xmlitempath.AppendChild(xmlname)
            xmlname = resultdoc.CreateElement("dc", "title", SOAPNSDC)
            xmlname.InnerText = "media"
            xmlitempath.AppendChild(xmlname)

            resultdoc.DocumentElement.AppendChild(xmlitempath)
            ' Metadata always returns exactly one object, the container.
            matchestotal = 1
        Else
            'find the channels to return
            refreshhandle.WaitOne()
            ' Pages through the channel list. For example, with 5 channels, StartingIndex 3 and
            ' RequestedCount 10, the counters run from 3 up to 12 and stop at 5, so items 3 and 4
            ' are returned and NumberReturned is 2.
            For counter As Integer = startingindex To startingindex + requestedcount - 1
                If counter >= channellist.Count Then Exit For
                xmlitempath = resultdoc.CreateElement("", "item", SOAPDIDL)
                xmlitempath.SetAttribute("restricted", "1")
                ' The item id is the channel's MD5 key, the same value that the res URL and
                ' channelmap use.
                xmlitempath.SetAttribute("id", channellist(counter).file)
                xmlitempath.SetAttribute("parentID", "0")
                Dim xmlname As XmlElement = resultdoc.CreateElement("upnp", "class", SOAPNSUPNP)
                xmlname.InnerText = "object.item.videoItem.movie"
                xmlitempath.AppendChild(xmlname)
                xmlname = resultdoc.CreateElement("dc", "date", SOAPNSDC)
                xmlname.InnerText = Now.ToString("o")
                xmlitempath.AppendChild(xmlname)
                xmlname = resultdoc.CreateElement("dc", "title", SOAPNSDC)
                xmlname.InnerText = channellist(counter).name
                xmlitempath.AppendChild(xmlname)
                xmlname = resultdoc.CreateElement("", "res", SOAPDIDL)
                xmlname.InnerText = "http://" & ssdpipaddress.ToString & ":" & Converter.ToString(ssdphttpport) & "/mm/file/" & channellist(counter).file & "/res"
                xmlname.SetAttribute("protocolInfo", "http-get:*:" & VIDEOMIME & ":" & "DLNA.ORG_PN=AVC_MP4_MP_SD_AAC_MULT5;" _
                 & "DLNA.ORG_OP=01;" _
                 & "DLNA.ORG_CI=0;" _
                 & "DLNA.ORG_FLAGS=" & flagstostring(protocolstreaming))
                xmlitempath.AppendChild(xmlname)
                resultdoc.DocumentElement.AppendChild(xmlitempath)
                matchestotal += 1
            Next
            ' The lock is held across the whole page, so the list cannot be swapped mid-loop.
            refreshhandle.Set()
        End If

        'create response xml
        Dim responsexml As String = resultdoc.OuterXml

        'add parameters
        result.Add("Result", responsexml)
        result.Add("NumberReturned", Converter.ToString(matchestotal))
        ' TotalMatches is the full channel count, not the page size, so a client can ask for
        ' further pages.
        result.Add("TotalMatches", Converter.ToString(channellist.Count))
        result.Add("UpdateID", "1")
    End Sub
    ''' <summary>
    ''' Builds a new key-to-channel map outside the lock and then swaps the list and the map
    ''' together. Each channel's key is the lowercase hex MD5 of the UTF-8 bytes of its name.
    ''' </summary>
    Private Sub refreshchannels(list As cDLNAChannelList)
        'rebuild channel dictionary
        Dim newmap As New Dictionary(Of String, cDLNAChannel)
        Dim md5 As New MD5CryptoServiceProvider

        'create map
        For i As Integer = 0 To list.Count - 1
            Dim md5bytes As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(list(i).name))
            Dim md5string As String = tohexstring(md5bytes)
            ' If two channels share a name, only the first one gets the key written to its file
            ' field and is put into the map.
            If Not newmap.ContainsKey(md5string) Then
                list(i).file = md5string
                newmap.Add(md5string, list(i))
            End If
        Next

        'clean
        md5.Clear()

        'update structures
        refreshhandle.WaitOne()
        channellist = list
        channelmap = newmap
        refreshhandle.Set()
    End Sub
    ''' <summary>
    ''' Writes each byte as two lowercase hex digits, so byte 10 becomes "0a". A 16-byte MD5 hash
    ''' gives 32 characters.
    ''' </summary>
    Private Function tohexstring(data As Byte()) As String
        Dim result As String = ""
        For i As Integer = 0 To UBound(data)
            result = result & data(i).ToString("x2")
        Next

        Return result
    End Function
End Class
