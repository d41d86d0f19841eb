' Runs a UPnP/DLNA media server that announces itself on the local network over SSDP multicast and
' answers control and media requests over HTTP. StartServer builds the HTTP listener, the list of
' advertised device and service types, the multicast socket, an asynchronous receive loop that
' answers M-SEARCH queries, and a timer that multicasts "alive" notifications. HTTP requests
' arrive through the HandleResource event. Descriptors and icons come from embedded resources,
' SOAP actions posted to "control" get a generated envelope, and "res" requests for a known
' channel are handed to the matrix object as a stream. The channel list and its hash-keyed map are
' swapped under refreshhandle, heartbeats are serialized against shutdown with timerhandle, and
' streamerhandle with dlnaclosed stops new streams from opening once StopServer has run.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports belnotec
Imports solrenor
Imports belsarel
Imports System.Threading
Imports privaza
Imports zalvatra
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Web.Services.Protocols
Imports System.Diagnostics
Imports priraren
Imports seltanex
Imports pelverex
Imports System.Data
Imports System.Data.SqlClient


Public Class DLNAServer

#Region " Constants "

    ''' <summary>
    ''' Heartbeat period: 1 * 60 * 1000 = 60000 ms. That is far shorter than the max-age=1200
    ''' seconds advertised in each notification, so clients refresh the entry long before it
    ''' expires.
    ''' </summary>
    Private Const SSDPINTERVAL As Integer = 1 * 60 * 1000
    ''' <summary>
    ''' Standard SSDP multicast group and port; NOTIFY packets go to this group, and search replies
    ''' go back to the sender.
    ''' </summary>
    Private Const SSDPADDRESS As String = "239.255.255.250"
    Private Const SSDPPORT As Integer = 1900
    ''' <summary>
    ''' One datagram is read at a time into a single buffer of this size, so an M-SEARCH must fit
    ''' within 4096 bytes to be parsed.
    ''' </summary>
    Private Const SSDPBUFFERSIZE As Integer = 4096
    Private Const SOAPENVELOPE As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const SOAPENCODING As String = "http://schemas.xmlsoap.org/soap/encoding/"
    Private Const SOAPNSDC As String = "http://purl.org/dc/elements/1.1/"
    Private Const SOAPNSSEC As String = "http://www.sec.co.kr/"
    Private Const SOAPDIDL As String = "urn:schemas-upnp-org:metadata-1-0/DIDL-Lite/"
    Private Const SOAPNSDLNA As String = "urn:schemas-dlna-org:metadata-1-0/"
    Private Const SOAPNSUPNP As String = "urn:schemas-upnp-org:metadata-1-0/upnp/"
    Private Const VIDEOMIME As String = "video/mp4"
    ''' <summary>
    ''' Page size used by Browse when RequestedCount is missing or zero.
    ''' </summary>
    Private Const DLNADEFAULTCOUNT As Integer = 1000

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Bit values for the DLNA.ORG_FLAGS field; they are ORed together and formatted by
    ''' flagstostring. The ULong base type lets SENDERPACED (&amp;H80000000) sit in the top bit
    ''' without becoming negative.
    ''' </summary>
    Private Enum DLNAFLAGS As ULong
        DLNAV15 = &H100000
        CONNECTIONSTALL = &H200000
        BACKGROUNDTRANSFERMODE = &H400000
        INTERACTIVETRANSFERMODE = &H800000
        STREAMINGTRANSFERMODE = &H1000000
        RTSPPAUSE = &H2000000
        SNINCREASE = &H4000000
        S0INCREASE = &H8000000
        PLAYCONTAINER = &H10000000
        BYTEBASEDSEEK = &H20000000
        TIMEBASEDSEEK = &H40000000
        SENDERPACED = &H80000000UL
    End Enum


#End Region

#Region " Private Classes "

    ''' <summary>
    ''' One advertised SSDP entry: the NT/ST type string, the descriptor URL, and the USN sent with
    ''' it.
    ''' </summary>
    Private Class DLNAUPNPDevice

        Public upnpuuid As Guid
        Public upnptype As String
        Public upnpdescriptor As Uri
        Public upnpaddress As IPAddress
        Public upnpusn As String

        Public Sub New(ByVal uuid As Guid, ByVal type As String, ByVal descriptor As Uri, ByVal address As IPAddress)
            upnpuuid = uuid
            upnptype = type
            upnpdescriptor = descriptor
            upnpaddress = address
            ' USN rule: the bare "uuid:<guid>" entry uses its type as the USN, while every other
            ' entry becomes "uuid:<guid>::<type>", e.g. "uuid:<guid>::upnp:rootdevice".
            If type.StartsWith("uuid:", System.StringComparison.Ordinal) = True Then
                upnpusn = type
            Else
                upnpusn = "uuid:" + uuid.ToString + "::" + type
            End If
        End Sub

    End Class


#End Region

#Region " Private Variables "

    ''' <summary>
    ''' &amp;H100000 Or &amp;H400000 Or &amp;H1000000 = &amp;H01500000. flagstostring turns this
    ''' into "01500000" followed by 24 zeros.
    ''' </summary>
    Private protocolstreaming As DLNAFLAGS = DLNAFLAGS.DLNAV15 Or DLNAFLAGS.BACKGROUNDTRANSFERMODE Or DLNAFLAGS.STREAMINGTRANSFERMODE
    ''' <summary>
    ''' Comma-joined output of getinfolines, returned as Source by GetProtocolInfo.
    ''' </summary>
    Private protocolinfo As String              ' the protocol info lines
    Private ssdpendpoint As IPEndPoint          ' the destination endpoint for ssdp heartbeats
    Private ssdpipaddress As IPAddress          ' the address we use for ssdp
    Private ssdphttpport As Integer
    Private ssdpsocket As Socket                ' the socket we use for ssdp multicast
    Private ssdptimer As Timer                  ' the timer to send heartbeats
    Private ssdpguid As Guid                    ' a GUID for this device
    Private ssdpoption As MulticastOption       ' the multicast configuration
    ''' <summary>
    ''' Only one BeginReceiveFrom is outstanding at a time, because the next one is posted at the
    ''' end of receivecallback after the data has been read. That is what lets this single buffer be
    ''' reused.
    ''' </summary>
    Private ssdpbuffer(SSDPBUFFERSIZE - 1) As Byte   ' the receive buffer
    Private upnplist As New List(Of DLNAUPNPDevice)
    ''' <summary>
    ''' Starts signaled and works as a lock, so a heartbeat callback and StopServer's byebye
    ''' sequence never run together.
    ''' </summary>
    Private timerhandle As New AutoResetEvent(True) ' a handle for the ssdp timer
    ''' <summary>
    ''' Guards channellist and channelmap, which refreshchannels swaps while HTTP handlers read
    ''' them.
    ''' </summary>
    Private refreshhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Guards dlnaclosed and the OpenDLNAStream call, so StopServer waits for an open in progress
    ''' and later requests see the closed flag.
    ''' </summary>
    Private streamerhandle As New AutoResetEvent(True)
    Private WithEvents httpserver As ATEASHTTPServer
    Private friendname As String
    Private manager As XmlNamespaceManager
    Private channellist As DLNAChannelList
    ''' <summary>
    ''' Keys are lowercase hex MD5 hashes of channel names (see refreshchannels); they are the same
    ''' strings used as item ids and in the res URLs.
    ''' </summary>
    Private channelmap As New Dictionary(Of String, DLNAChannel)
    Private dlnaclosed As Boolean
    Private servermatrix As cMatrix

#End Region

    ''' <summary>
    ''' The stored object opens streams in the "res" handler, so it must be set before a client
    ''' issues a GET for a channel.
    ''' </summary>
    Public Sub SetMatrix(matrix As cMatrix)
        servermatrix = matrix
    End Sub

    ''' <summary>
    ''' Replaces the channel set at runtime, using the same hashing and locked swap as StartServer.
    ''' </summary>
    Public Sub Import(list As DLNAChannelList)
        refreshchannels(list)
    End Sub

#Region " Server Control "

    ''' <summary>
    ''' Brings the server up in order: SOAP namespace and protocol info, HTTP listener, identity,
    ''' channels, multicast socket, advertised entries, receive loop, and finally the heartbeat
    ''' timer (first fire after 1.5 s, then every SSDPINTERVAL).
    ''' </summary>
    Public Sub StartServer(ByVal address As IPAddress, ByVal port As Integer, name As String, ByVal list As DLNAChannelList)

        Dim sourcelines As List(Of String)
        Dim i As Integer
        Dim upname As String

        ' create a namespace manager
        manager = New XmlNamespaceManager(New NameTable())
        ' The "soap" prefix is what the //soap:Body XPath in the control handler resolves through
        ' this manager.
        manager.AddNamespace("soap", SOAPENVELOPE)

        ' get the protocolinfo lines
        sourcelines = getinfolines()
        protocolinfo = String.Join(",", sourcelines)

        ' start the http server
        httpserver = New ATEASHTTPServer(port, 0, "\", Nothing, "", True, SslProtocols.None, 10240)
        httpserver.Listen()

        ' get our endpoint address for notifications
        ssdpendpoint = New IPEndPoint(IPAddress.Parse(SSDPADDRESS), SSDPPORT)
        ssdpipaddress = address
        ssdphttpport = port

        ' generate a uuid
        ssdpguid = Guid.NewGuid
        friendname = name

        ' import the channels
        refreshchannels(list)

        ' build the list of device types we support
        Dim upnpstrings() As String = {"upnp:rootdevice", _
                                       "urn:schemas-upnp-org:device:MediaServer:1", _
                                       "urn:schemas-upnp-org:service:ContentDirectory:1", _
                                       "urn:schemas-upnp-org:service:ConnectionManager:1", _
                                       "urn:schemas-upnp-org:service:X_MS_MediaReceiverRegistrar:1", _
                                       "uuid:" + ssdpguid.ToString}

        ' bind the multicast ip
        ssdpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        ' Binding to the given local address on port 1900 makes searches arrive on this socket,
        ' and replies and notifications leave from the SSDP port.
        Dim epsender As New IPEndPoint(address, SSDPPORT)
        Dim epmulticast As New IPEndPoint(IPAddress.Parse(SSDPADDRESS), SSDPPORT)

        ' create the multicast option
        ssdpoption = New MulticastOption(epmulticast.Address, epsender.Address)
        ' Failures of each socket option, of the bind, and of the membership are swallowed, so
        ' startup continues even if multicast could not be set up.
        Try
            ssdpsocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
        Catch ex As Exception
        End Try
        Try
            ssdpsocket.Bind(epsender)
        Catch ex As Exception
        End Try
        Try
            ssdpsocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, ssdpoption)
        Catch ex As Exception
        End Try

        ' build the device array
        Dim descriptoruri As New Uri("http://" + ssdpipaddress.ToString + ":" + Converter.ToString(port) + "/mm/description.xml")
        ' Each of the six type strings becomes one entry with the same descriptor URL, so a
        ' heartbeat or byebye sends six NOTIFY packets.
        For i = 0 To upnpstrings.Length - 1
            upname = upnpstrings(i)
            upnplist.Add(New DLNAUPNPDevice(ssdpguid, upname, descriptoruri, ssdpipaddress))
        Next

        ' start the receive callback
        Dim samplereceiveendpoint As EndPoint = New IPEndPoint(IPAddress.Any, SSDPPORT)
        ' The any-address endpoint is only a placeholder; EndReceiveFrom replaces it with the real
        ' sender.
        Try
            ssdpsocket.BeginReceiveFrom(ssdpbuffer, 0, SSDPBUFFERSIZE, SocketFlags.None, samplereceiveendpoint, New AsyncCallback(AddressOf receivecallback), Nothing)
        Catch ex As Exception
        End Try

        ' start the timer that sends notification heartbeats
        ssdptimer = New Timer(AddressOf ssdptimercallback, Nothing, 1500, SSDPINTERVAL)

    End Sub

    ''' <summary>
    ''' Shuts down in a fixed order. The HTTP listener closes first. Byebye is sent while holding
    ''' timerhandle so no "alive" can interleave. The timer is disposed, multicast is dropped, and
    ''' the socket closes. dlnaclosed is set only after any OpenDLNAStream already under
    ''' streamerhandle has returned.
    ''' </summary>
    Public Sub StopServer()

        ' terminate the http server
        httpserver.Close()

        ' now tell all clients that we are gone
        timerhandle.WaitOne()
        ' Every advertised entry gets a byebye, mirroring the set announced by each heartbeat.
        For i = 0 To upnplist.Count - 1
            notifydevice(upnplist(i), "byebye")
        Next

        ' terminate the timer
        ssdptimer.Dispose()
        ' Clearing the field while holding timerhandle makes a callback already queued by the
        ' timer see Nothing and skip sending.
        ssdptimer = Nothing
        timerhandle.Set()

        ' drop the multicast membership
        Try
            ssdpsocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.DropMembership, ssdpoption)
        Catch ex As Exception
        End Try

        ' terminate the socket
        ssdpsocket.Close()

        ' wait for consumers to exit
        streamerhandle.WaitOne()
        dlnaclosed = True
        streamerhandle.Set()

    End Sub

    ''' <summary>
    ''' Timer callback; it sends "alive" for each entry only while ssdptimer is still set, and holds
    ''' timerhandle so it never overlaps StopServer.
    ''' </summary>
    Private Sub ssdptimercallback(ByVal state As Object)

        timerhandle.WaitOne()

        ' return if the timer is nothing
        If ssdptimer IsNot Nothing = True Then

            ' enum the device list and heartbeat the devices
            For i = 0 To upnplist.Count - 1
                notifydevice(upnplist(i), "alive")
            Next

        End If

        timerhandle.Set()

    End Sub

    ''' <summary>
    ''' Builds an SSDP NOTIFY whose NTS is "ssdp:" plus message ("alive" or "byebye"). For the root
    ''' entry, NT is "upnp:rootdevice" and USN is "uuid:&lt;guid&gt;::upnp:rootdevice". The packet
    ''' is sent asynchronously to the multicast group, and send errors are ignored.
    ''' </summary>
    Private Sub notifydevice(ByVal device As DLNAUPNPDevice, ByVal message As String)

        Dim sockbuffer() As Byte
        Dim rtsp As String
        Dim headers As String

        ' build our ssdp NOTIFY headers
        headers = "Host: 239.255.255.250:" + Converter.ToString(SSDPPORT) + vbCrLf + _
                  "Cache-Control: max-age=1200" + vbCrLf + _
                  "Location: " + device.upnpdescriptor.ToString + vbCrLf + _
                  "NTS: ssdp:" + message + vbCrLf + _
                  "NT: " + device.upnptype + vbCrLf + _
                  "USN: " + device.upnpusn + vbCrLf + _
                  "Server: NORTEVIO DLNA Server" + vbCrLf
        ' The trailing empty line (a second CRLF) ends the header block, as HTTP-over-UDP framing
        ' requires.
        rtsp = "NOTIFY * HTTP/1.1" + vbCrLf + headers + vbCrLf
        sockbuffer = System.Text.Encoding.ASCII.GetBytes(rtsp)

        Try
            ssdpsocket.BeginSendTo(sockbuffer, 0, sockbuffer.Length, SocketFlags.None, ssdpendpoint, New AsyncCallback(AddressOf sendcallback), Nothing)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Completes the asynchronous sends for both NOTIFY and search replies; errors such as a closed
    ''' socket are swallowed.
    ''' </summary>
    Private Sub sendcallback(ByVal ar As IAsyncResult)
        Try
            ssdpsocket.EndSendTo(ar)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles one received datagram. Only M-SEARCH requests are acted on. Headers are scanned
    ''' until the ST header or the end of the header block, and a match triggers a reply to the
    ''' sender. A new receive is always posted afterwards, so the loop runs until the socket closes
    ''' and that BeginReceiveFrom throws.
    ''' </summary>
    Private Sub receivecallback(ByVal ar As IAsyncResult)

        Dim count As Integer
        Dim buf As MemoryStream
        Dim sr As StreamReader
        Dim line As String
        Dim splitup() As String
        Dim stvalue As String
        Dim endpoint As EndPoint = New IPEndPoint(IPAddress.Any, SSDPPORT)

        ' figure out who sent this
        Try
            ' If the socket was closed or the receive failed, count stays 0 and parsing is
            ' skipped.
            count = ssdpsocket.EndReceiveFrom(ar, endpoint)
        Catch ex As Exception
        End Try

        ' do we have data?
        If count > 0 = True Then

            ' yes, create a stream reader
            buf = New MemoryStream(ssdpbuffer, 0, count)
            sr = New StreamReader(buf, Encoding.ASCII)

            ' process the command
            line = sr.ReadLine
            If line <> "" = True Then

                ' get the ssdp command
                If line.Split({" "c}, 2)(0).Trim.ToLowerInvariant = "m-search" = True Then

                    ' read until we get the ST header
                    Do
                        ' At the end of the data ReadLine returns Nothing, which VB compares equal
                        ' to "", so a missing ST header also ends the loop.
                        line = sr.ReadLine
                        If line = "" = True Then Exit Do
                        ' Splitting on the first colon only keeps values such as
                        ' "urn:schemas-upnp-org:device:MediaServer:1" whole.
                        splitup = line.Split({":"c}, 2)
                    Loop Until UBound(splitup) = 1 AndAlso splitup(0).Trim.ToLowerInvariant = "st" = True

                    ' only respond if the ST header was found
                    If line <> "" = True Then
                        ' E.g. "ST: ssdp:all" gives "ssdp:all".
                        stvalue = splitup(1).Trim

                        ' respond
                        respondtosearch(endpoint, stvalue)
                    End If

                End If

            End If

            ' clean up
            sr.Close()
            buf.Close()

        End If

        ' start it off again
        endpoint = New IPEndPoint(IPAddress.Any, SSDPPORT)
        Try
            ssdpsocket.BeginReceiveFrom(ssdpbuffer, 0, SSDPBUFFERSIZE, SocketFlags.None, endpoint, New AsyncCallback(AddressOf receivecallback), Nothing)
        Catch ex As Exception
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Sends one unicast "HTTP/1.1 200 OK" reply per matching entry. "ssdp:all" (any case) is
    ''' turned into "" so every entry matches. Any other value must equal an entry's type exactly
    ''' and case-sensitively. For example, "urn:schemas-upnp-org:device:MediaServer:1" yields one
    ''' reply, and an unknown type yields none.
    ''' </summary>
    Private Sub respondtosearch(ByVal endpoint As IPEndPoint, ByVal stvalue As String)

        Dim sockbuffer() As Byte
        Dim rtsp As String
        Dim headers As String

        ' account for weird searches
        If stvalue.ToLowerInvariant = "ssdp:all" = True Then
            stvalue = ""
        End If

        ' respond to all that match st
        For i = 0 To upnplist.Count - 1

            ' does this comply?
            If stvalue = "" = True OrElse stvalue = upnplist(i).upnptype = True Then

                ' build our ssdp search headers
                headers = "Cache-Control: max-age=1200" + vbCrLf + _
                          "Ext: " + vbCrLf + _
                          "Location: " + upnplist(i).upnpdescriptor.ToString + vbCrLf + _
                          "ST: " + upnplist(i).upnptype + vbCrLf + _
                          "USN: " + upnplist(i).upnpusn + vbCrLf + _
                          "Date: " + DateTime.UtcNow.ToString("R") + vbCrLf + _
                          "Server: NORTEVIO DLNA Server" + vbCrLf
                rtsp = "HTTP/1.1 200 OK" + vbCrLf + headers + vbCrLf
                sockbuffer = System.Text.Encoding.ASCII.GetBytes(rtsp)

                ' respond to this sender
                Try
                    ssdpsocket.BeginSendTo(sockbuffer, 0, sockbuffer.Length, SocketFlags.None, endpoint, New AsyncCallback(AddressOf sendcallback), Nothing)
                Catch ex As Exception
                End Try

            End If

        Next

    End Sub

    ''' <summary>
    ''' Dispatches on the last backslash-separated segment of the requested resource; e.g.
    ''' "\mm\description.xml" selects "description.xml". Any case that returns without setting data
    ''' leaves the zero size in place.
    ''' </summary>
    Private Sub httpserver_HandleResource(ByVal request As HTTPState) Handles httpserver.HandleResource

        ' set the length to indicate no data
        request.resourcesize = 0

        ' see if this is a static resource
        Dim findresource As Integer = request.responseresource.LastIndexOf("\")
        ' With no backslash, the whole resource name is used as the key.
        Dim getresource As String = If(findresource = -1, request.responseresource, request.responseresource.Substring(findresource + 1))

        Select Case getresource
            Case "description.xml"
                Dim descriptor As String = My.Resources.dlna_description
                ' Fills the template's placeholders with the UDN "uuid:<guid>", which matches the
                ' SSDP USNs, and with the friendly name passed to StartServer.
                descriptor = StringHelper.SafeReplace(descriptor, "#ateasreplaceudn", "uuid:" + ssdpguid.ToString, True, False)
                descriptor = StringHelper.SafeReplace(descriptor, "#ateasreplacefriend", friendname, True, False)
                Dim resourcedata() As Byte = System.Text.Encoding.UTF8.GetBytes(descriptor)
                request.resourcedata = resourcedata
                request.resourcesize = resourcedata.Length
                Exit Sub

            Case "ateassmall.png"
                request.resourcedata = My.Resources.dlna_ateassmallpng
                request.resourcesize = request.resourcedata.Length
                Exit Sub

            Case "ateassmall.jpg"
                request.resourcedata = My.Resources.dlna_ateassmalljpg
                request.resourcesize = request.resourcedata.Length
                Exit Sub

            Case "ateaslarge.png"
                request.resourcedata = My.Resources.dlna_ateaslargepng
                request.resourcesize = request.resourcedata.Length
                Exit Sub

            Case "ateaslarge.jpg"
                request.resourcedata = My.Resources.dlna_ateaslargejpg
                request.resourcesize = request.resourcedata.Length
                Exit Sub

            Case "contentdirectory.xml"
                Dim descriptor As String = My.Resources.dlna_contentdirectory
                Dim resourcedata() As Byte = System.Text.Encoding.UTF8.GetBytes(descriptor)
                request.resourcedata = resourcedata
                request.resourcesize = resourcedata.Length
                Exit Sub

            Case "connectionmanager.xml"
                Dim descriptor As String = My.Resources.dlna_connectionmanager
                Dim resourcedata() As Byte = System.Text.Encoding.UTF8.GetBytes(descriptor)
                request.resourcedata = resourcedata
                request.resourcesize = resourcedata.Length
                Exit Sub

            Case "msmediareceiverregistrar.xml"
                Dim descriptor As String = My.Resources.dlna_msmediareceiverregistrar
                Dim resourcedata() As Byte = System.Text.Encoding.UTF8.GetBytes(descriptor)
                request.resourcedata = resourcedata
                request.resourcesize = resourcedata.Length
                Exit Sub

            ' SOAP control: the first child of Body is the action, and its child elements are the
            ' arguments. Malformed XML, a missing Body, or an unnamespaced action leaves the
            ' response empty.
            Case "control"

                ' is there any data ?
                If request.requestpostdata Is Nothing = True Then Exit Sub
                Dim doc As New XmlDocument
                Dim soapparams As New Dictionary(Of String, String)

                ' try to load them
                Try
                    doc.LoadXml(request.requestpostdatatext)
                Catch ex As Exception
                    Exit Sub
                End Try

                ' look for a body node
                Dim bodynode As XmlNode = doc.SelectSingleNode("//soap:Body", manager)
                If bodynode Is Nothing OrElse bodynode.HasChildNodes = False Then Exit Sub

                ' parse out the action
                Dim actionnode As XmlNode = bodynode.FirstChild
                ' The action's namespace is required because createsoapresponse reuses it for the
                ' response element.
                If actionnode.LocalName = "" OrElse actionnode.NamespaceURI = "" Then Exit Sub
                Dim soapmethod As String = actionnode.LocalName

                ' enumerate it's children
                For Each sourcenode As XmlNode In actionnode.ChildNodes
                    ' When an argument name repeats, only the first occurrence is kept; values are
                    ' trimmed.
                    If sourcenode.LocalName = "" = True Then Continue For
                    If sourcenode.InnerText Is Nothing = True Then Continue For
                    If soapparams.ContainsKey(sourcenode.LocalName) = False Then
                        soapparams.Add(sourcenode.LocalName, sourcenode.InnerText.Trim)
                    End If
                Next

                ' prepare the result
                soapparams = preparesoapresponse(soapmethod, soapparams)
                ' Unknown actions return Nothing, so the request ends with no body.
                If soapparams Is Nothing = True Then Exit Sub

                ' create the soap response
                Dim soapresponse As String = createsoapresponse(actionnode, soapparams)
                Dim resourcedata() As Byte = System.Text.Encoding.UTF8.GetBytes(soapresponse)
                request.resourcedata = resourcedata
                request.resourcesize = resourcedata.Length
                ' Marks the body as XML and adds an empty EXT header alongside the SOAP response.
                request.resourceforcetype = "xml"
                request.responseextraheaders = New Dictionary(Of String, String)
                request.responseextraheaders.Add("EXT", "")

            ' Channel media: the resource ends in "\res", and removing those 4 characters leaves
            ' the channel key as the last segment; e.g. "\mm\file\<hash>\res" gives "<hash>".
            Case "res"

                ' see if this is a channel that we know
                Dim channeldata As String = request.responseresource.Substring(0, request.responseresource.Length - 4)
                findresource = channeldata.LastIndexOf("\")
                If findresource > -1 = True Then
                    Dim resourcechannel As String = channeldata.Substring(findresource + 1)
                    If resourcechannel <> "" = True Then

                        ' this is in the form of an mp4
                        Dim requestchannel As DLNAChannel = Nothing
                        ' The lookup runs under refreshhandle because refreshchannels may be
                        ' replacing channelmap at the same moment.
                        refreshhandle.WaitOne()
                        channelmap.TryGetValue(resourcechannel, requestchannel)
                        refreshhandle.Set()
                        If requestchannel Is Nothing = False Then

                            ' are we requesting this as a head ?
                            If request.requestmethod = HTTPMETHOD.HEAD Then

                                ' yes, check
                                Dim modified As DateTime = Now
                                request.resourcesize = 999999999999999
                                request.resourceforcetype = "mp4"
                                request.responseextraheaders = New Dictionary(Of String, String)
                                request.responseextraheaders.Add("Last-Modified", modified.ToUniversalTime.ToString("R"))
                                request.responseextraheaders.Add("contentFeatures.dlna.org", "DLNA.ORG_PN=AVC_MP4_MP_SD_AAC_MULT5;DLNA.ORG_OP=01;DLNA.ORG_CI=0;DLNA.ORG_FLAGS=" + flagstostring(protocolstreaming))
                                request.responseextraheaders.Add("transferMode.dlna.org", "Streaming")

                            Else

                                ' no, stream it
                                streamerhandle.WaitOne()

                                ' the media system has terminated
                                If dlnaclosed = True Then
                                    streamerhandle.Set()
                                    Exit Sub
                                End If

                                ' is this the main stream ?
                                request.isdlnastreamsocket = True
                                Dim result As Boolean = False
                                Try
                                    result = servermatrix.OpenDLNAStream(requestchannel.deviceid, 0, request.socket)
                                Finally
                                    streamerhandle.Set()
                                End Try

                                ' do we have a stream ?
                                If result = False Then

                                    ' no, abort the connection
                                    Try
                                        ' When no stream could be opened, the client's socket is
                                        ' shut down and closed here.
                                        request.socket.Shutdown(SocketShutdown.Both)
                                    Catch ex As Exception
                                    End Try
                                    request.socket.Close()

                                End If

                            End If

                        End If

                    End If

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Maps the action name, case-insensitively, to its output arguments. Most actions return fixed
    ''' values. Browse is filled by handlebrowse. X_SetBookmark returns an empty dictionary, which
    ''' produces a response with no arguments. Any other action returns Nothing so no response is
    ''' sent.
    ''' </summary>
    Private Function preparesoapresponse(ByVal soapmethod As String, ByVal soapparams As Dictionary(Of String, String)) As Dictionary(Of String, String)

        Dim modresult As New Dictionary(Of String, String)
        Dim method As String = soapmethod.ToLowerInvariant
        Select Case method
            Case "getsortcapabilities"
                modresult.Add("SortCaps", "")            ' no sorting implement

            Case "getsearchcapabilities"
                modresult.Add("SearchCaps", "")            ' no searching implemented

            Case "getsystemupdateid"
                modresult.Add("Id", "1")            ' no updating implemented

            Case "isauthorized", "isvalidated"        ' requested by some clients and by xbox
                modresult.Add("Result", "1")

            Case "registerdevice"
                modresult.Add("RegistrationRespMsg", "")                ' not used by xbox

            Case "getcurrentconnectionids"
                modresult.Add("ConnectionIDs", "0")            ' we only do 0

            Case "getprotocolinfo"
                ' E.g. "http-get:*:video/mp4:DLNA.ORG_OP=01;DLNA.ORG_CI=0;DLNA.ORG_FLAGS=01500000"
                ' followed by 24 zeros.
                modresult.Add("Source", protocolinfo)           ' our protocol list
                modresult.Add("Sink", "")                     ' not allowed

            Case "getcurrentconnectioninfo"            ' we don't connect on-the-fly, single connid 0
                modresult.Add("RcsID", "-1")        ' no AV transport on this connection
                modresult.Add("AVTransportID", "-1")        ' currently not connected to av transport
                modresult.Add("ProtocolInfo", "")        ' empty at the moment
                modresult.Add("PeerConnectionmanager", "")        ' mp4 server is an anchor
                modresult.Add("PeerConnectionID", "0")        ' our connection 0
                modresult.Add("Direction", "Output")            ' this is an input (on the client end it is output)
                modresult.Add("Status", "OK")        ' status is alway OK

            Case "x_getfeaturelist"
                modresult.Add("FeatureList", My.Resources.dlna_x_featurelist)

            Case "x_setbookmark"

            Case "browse"
                handlebrowse(soapparams, modresult)

            Case Else
                Return Nothing

        End Select

        Return modresult

    End Function

    ''' <summary>
    ''' Builds a SOAP envelope whose body holds "u:&lt;Action&gt;Response" in the request action's
    ''' namespace. Each argument becomes an unqualified child element in dictionary order. Values go
    ''' in through InnerText, so the DIDL XML in Browse's Result is escaped as text.
    ''' </summary>
    Private Function createsoapresponse(ByVal soapmethodnode As XmlNode, ByVal soapparams As Dictionary(Of String, String)) As String

        Dim responsedoc As New XmlDocument
        responsedoc.AppendChild(responsedoc.CreateXmlDeclaration("1.0", "utf-8", ""))
        Dim envelope As XmlElement = responsedoc.CreateElement("SOAP-ENV", "Envelope", SOAPENVELOPE)
        responsedoc.AppendChild(envelope)
        envelope.SetAttribute("encodingStyle", SOAPENVELOPE, SOAPENCODING)
        ' The qualified name is split into the SOAP-ENV prefix and the Body local name in the
        ' envelope namespace.
        Dim body As XmlElement = responsedoc.CreateElement("SOAP-ENV:Body", SOAPENVELOPE)
        responsedoc.DocumentElement.AppendChild(body)
        Dim action As XmlElement = responsedoc.CreateElement("u:" + soapmethodnode.LocalName + "Response", soapmethodnode.NamespaceURI)
        body.AppendChild(action)

        ' add the params
        For Each kvp As KeyValuePair(Of String, String) In soapparams
            Dim arg As XmlElement = responsedoc.CreateElement(kvp.Key)
            arg.InnerText = kvp.Value
            action.AppendChild(arg)
        Next

        Return responsedoc.OuterXml

    End Function

    ''' <summary>
    ''' Produces the protocol-info entries; there is one video/mp4 http-get line using the current
    ''' streaming flags.
    ''' </summary>
    Private Function getinfolines() As List(Of String)

        Dim result As New List(Of String)
        Dim flags As String = flagstostring(protocolstreaming)

        ' build the support info
        result.Add("http-get:*:" + VIDEOMIME + ":DLNA.ORG_OP=01;DLNA.ORG_CI=0;DLNA.ORG_FLAGS=" + flags)

        ' return the list
        Return result

    End Function

    Private Function flagstostring(ByVal flags As DLNAFLAGS) As String
        ' X8 gives the flag word as eight hex digits, and D24 of 0 appends 24 zeros, for 32
        ' characters; e.g. &H01500000 gives "01500000000000000000000000000000".
        Return String.Format("{0:X8}{1:D24}", CULng(flags), 0)
    End Function

    ''' <summary>
    ''' BrowseMetadata returns one root container whose childCount is the channel count. Any other
    ''' flag returns a page of video items from channellist. The DIDL-Lite text goes into Result
    ''' with NumberReturned, TotalMatches and UpdateID.
    ''' </summary>
    Private Sub handlebrowse(ByVal params As Dictionary(Of String, String), ByRef result As Dictionary(Of String, String))

        Dim objectid As String = Nothing
        Dim browseflag As String = Nothing
        params.TryGetValue("ObjectID", objectid)
        params.TryGetValue("BrowseFlag", browseflag)

        ' get the counts and offsets, if given
        Dim startindex As Integer = 0
        Dim requestedcount As Integer = DLNADEFAULTCOUNT
        Dim totalmatches As Integer = 0
        Dim numberreturned As Integer = 0
        Dim readinteger As Integer
        Dim textvalue As String = Nothing
        If params.TryGetValue("StartingIndex", textvalue) = True Then
            ' A negative or unparsable StartingIndex stays 0. RequestedCount accepts any parsed
            ' value, and zero is then replaced by the default.
            If CommonShared.ParseValue(textvalue, readinteger) = True AndAlso readinteger >= 0 Then
                startindex = readinteger
            End If
        End If
        If params.TryGetValue("RequestedCount", textvalue) = True Then
            If CommonShared.ParseValue(textvalue, readinteger) = True Then
                requestedcount = readinteger
            End If
        End If
        If requestedcount = 0 Then requestedcount = DLNADEFAULTCOUNT

        ' start to build the response didl
        Dim responsedoc As New XmlDocument
        Dim responsedidl As XmlElement = responsedoc.CreateElement("", "DIDL-Lite", SOAPDIDL)
        responsedidl.SetAttribute("xmlns:dc", SOAPNSDC)
        responsedidl.SetAttribute("xmlns:dlna", SOAPNSDLNA)
        responsedidl.SetAttribute("xmlns:upnp", SOAPNSUPNP)
        responsedidl.SetAttribute("xmlns:sec", SOAPNSSEC)
        responsedoc.AppendChild(responsedidl)
        Dim responsenode, metadatanode As XmlElement

        ' what type of browse is this ?
        If browseflag.ToLowerInvariant = "browsemetadata" = True Then

            ' open a new scope
            refreshhandle.WaitOne()
            Dim channelcount As Integer = channellist.Count
            refreshhandle.Set()

            ' this is metadata, create the container element
            Dim containernode As XmlElement = responsedoc.CreateElement("", "container", SOAPDIDL)
            containernode.SetAttribute("restricted", "0")
            containernode.SetAttribute("childCount", Converter.ToString(channelcount))
            containernode.SetAttribute("id", "0")
            containernode.SetAttribute("parentID", "0")
            metadatanode = responsedoc.CreateElement("upnp", "class", SOAPNSUPNP)
            metadatanode.InnerText = "object.container"
            containernode.AppendChild(metadatanode)
            metadatanode = responsedoc.CreateElement("dc", "date", SOAPNSDC)
            metadatanode.InnerText = Now.ToString("o")
            containernode.AppendChild(metadatanode)
            metadatanode = responsedoc.CreateElement("dc", "title", SOAPNSDC)
            metadatanode.InnerText = "media"
            containernode.AppendChild(metadatanode)
            responsedoc.DocumentElement.AppendChild(containernode)
            numberreturned = 1

        Else

            ' open a new scope
            refreshhandle.WaitOne()
            Try

            ' Computed in Long so start plus count cannot overflow Int32. E.g. start 990 and count
            ' 1000 with 1000 channels gives 1989, clamped to 999, so 10 items. An empty list gives
            ' -1, and the loop never runs.
            Dim lastindex As Long = CLng(startindex) + CLng(requestedcount) - 1
            If lastindex > channellist.Count - 1 Then lastindex = channellist.Count - 1

            For channelindex As Integer = startindex To CInt(lastindex)

                ' break out if we are done
                If channelindex >= channellist.Count Then Exit For

                ' add the item node for this item
                Dim itemnode As XmlElement = responsedoc.CreateElement("", "item", SOAPDIDL)
                itemnode.SetAttribute("restricted", "1")
                ' The id is the MD5 hex key that refreshchannels stored in the channel's file
                ' field.
                itemnode.SetAttribute("id", channellist.Item(channelindex).file)
                itemnode.SetAttribute("parentID", "0")
                metadatanode = responsedoc.CreateElement("upnp", "class", SOAPNSUPNP)
                metadatanode.InnerText = "object.item.videoItem.movie"
                itemnode.AppendChild(metadatanode)
                metadatanode = responsedoc.CreateElement("dc", "date", SOAPNSDC)
                metadatanode.InnerText = Now.ToString("o")
                itemnode.AppendChild(metadatanode)
                metadatanode = responsedoc.CreateElement("dc", "title", SOAPNSDC)
                metadatanode.InnerText = channellist.Item(channelindex).name
                itemnode.AppendChild(metadatanode)
                responsenode = responsedoc.CreateElement("", "res", SOAPDIDL)
                responsenode.InnerText = "http://" + ssdpipaddress.ToString + ":" + Converter.ToString(ssdphttpport) + "/mm/file/" + channellist.Item(channelindex).file + "/res"
                responsenode.SetAttribute("protocolInfo", "http-get:*:" + VIDEOMIME + ":DLNA.ORG_PN=AVC_MP4_MP_SD_AAC_MULT5;DLNA.ORG_OP=01;DLNA.ORG_CI=0;DLNA.ORG_FLAGS=" + flagstostring(protocolstreaming))
                itemnode.AppendChild(responsenode)
                responsedoc.DocumentElement.AppendChild(itemnode)
                numberreturned += 1

            Next

            Finally
                ' close the scope
                refreshhandle.Set()
            End Try

        End If

        ' move the result to string
        textvalue = responsedoc.OuterXml

        ' build the params for didl
        result.Add("Result", textvalue)
        result.Add("NumberReturned", Converter.ToString(numberreturned))
        ' TotalMatches is the full channel count regardless of paging, so clients can request
        ' further pages with StartingIndex.
        result.Add("TotalMatches", Converter.ToString(channellist.Count))
        result.Add("UpdateID", "1")

    End Sub

    ''' <summary>
    ''' Keys each channel by the 32-character lowercase hex MD5 of its UTF-8 name and writes that
    ''' key into the channel's file field. A later channel with an already-seen name is left out of
    ''' the map and keeps its file unchanged. The list and map are swapped together under
    ''' refreshhandle, so readers see either the old pair or the new one.
    ''' </summary>
    Private Sub refreshchannels(ByVal list As DLNAChannelList)

        ' take the passed list of channels and index for lookup
        Dim tempmap As New Dictionary(Of String, DLNAChannel)
        Dim tempmd5 As New MD5CryptoServiceProvider
        For i = 0 To list.Count - 1
            Dim tempusk() As Byte = tempmd5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(list.Item(i).name))
            Dim textusk As String = tohexstring(tempusk)
            If tempmap.ContainsKey(textusk) = False Then
                list.Item(i).file = textusk
                tempmap.Add(textusk, list.Item(i))
            End If
        Next
        tempmd5.Clear()

        ' now copy the data
        refreshhandle.WaitOne()
        channellist = list
        channelmap = tempmap
        refreshhandle.Set()

    End Sub

    ''' <summary>
    ''' Two lowercase hex digits per byte; an empty array gives "".
    ''' </summary>
    Private Function tohexstring(ByVal data() As Byte) As String

        Dim result As String = ""
        For i = 0 To UBound(data)
            result += data(i).ToString("x2")
        Next
        Return result

    End Function

End Class
