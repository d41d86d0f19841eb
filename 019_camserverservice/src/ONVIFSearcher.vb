Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml

''' <summary>
''' Finds ONVIF network video transmitters with WS-Discovery: a Probe for NetworkVideoTransmitter is
''' multicast to 239.255.255.250:3702 every minute and each ProbeMatch (endpoint uuid, name scope,
''' service addresses) is kept as one entry for callers to poll, like DNSSearcher.
''' </summary>
Public Class ONVIFSearcher

    Private Const DISCOVERYADDRESS As String = "239.255.255.250"
    Private Const DISCOVERYPORT As Integer = 3702
    Private Const PROBEINTERVAL As Integer = 60000

    Private discoveryhandle As New AutoResetEvent(True)
    Private discoverydictionary As New Dictionary(Of String, CommonSearchEntry)
    Private discoveryclient As UdpClient
    Private probetimer As Timer

    Public Sub Attach()
        Try
            discoveryclient = New UdpClient(New IPEndPoint(IPAddress.Any, 0))
            discoveryclient.BeginReceive(AddressOf receivecallback, discoveryclient)
        Catch e As Exception
            discoveryclient = Nothing
            Return
        End Try
        probetimer = New Timer(AddressOf probetimercallback, Nothing, 0, PROBEINTERVAL)
    End Sub

    Public Sub Detach()
        probetimer?.Change(Timeout.Infinite, Timeout.Infinite)
        probetimer?.Dispose()
        probetimer = Nothing
        Try
            discoveryclient?.Close()
        Catch e As Exception
        End Try
        discoveryclient = Nothing
    End Sub

    ''' <summary>
    ''' Returns a copy taken under the lock.
    ''' </summary>
    Public Function GetSearchDictionary() As Dictionary(Of String, CommonSearchEntry)
        Dim searchdictionary As New Dictionary(Of String, CommonSearchEntry)
        discoveryhandle.WaitOne()
        For Each entry As KeyValuePair(Of String, CommonSearchEntry) In discoverydictionary
            searchdictionary.Add(entry.Key, New CommonSearchEntry With {.uuid = entry.Key, .name = entry.Value.name, .addresslist = entry.Value.addresslist, .entrytime = entry.Value.entrytime, .entrycounter = entry.Value.entrycounter})
        Next
        discoveryhandle.Set()
        Return searchdictionary
    End Function

    Private Sub probetimercallback(ByVal state As Object)
        Dim probe As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<e:Envelope xmlns:e=""http://www.w3.org/2003/05/soap-envelope"" xmlns:w=""http://schemas.xmlsoap.org/ws/2004/08/addressing"" xmlns:d=""http://schemas.xmlsoap.org/ws/2005/04/discovery"" xmlns:dn=""http://www.onvif.org/ver10/network/wsdl"">" &
            "<e:Header><w:MessageID>uuid:" & Guid.NewGuid().ToString() & "</w:MessageID><w:To e:mustUnderstand=""true"">urn:schemas-xmlsoap-org:ws:2005:04:discovery</w:To>" &
            "<w:Action e:mustUnderstand=""true"">http://schemas.xmlsoap.org/ws/2005/04/discovery/Probe</w:Action></e:Header>" &
            "<e:Body><d:Probe><d:Types>dn:NetworkVideoTransmitter</d:Types></d:Probe></e:Body></e:Envelope>"
        Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(probe)
        Try
            discoveryclient?.Send(data, data.Length, New IPEndPoint(IPAddress.Parse(DISCOVERYADDRESS), DISCOVERYPORT))
        Catch e As Exception
        End Try
        ' Entries count the probes they were not seen in; five silent minutes remove them.
        discoveryhandle.WaitOne()
        Dim stale As New List(Of String)
        For Each entry As KeyValuePair(Of String, CommonSearchEntry) In discoverydictionary
            entry.Value.entrycounter += 1
            If entry.Value.entrycounter > 5 Then stale.Add(entry.Key)
        Next
        For Each key As String In stale
            discoverydictionary.Remove(key)
        Next
        discoveryhandle.Set()
    End Sub

    Private Sub receivecallback(ByVal result As IAsyncResult)
        Dim client As UdpClient = result.AsyncState
        Dim remote As New IPEndPoint(IPAddress.Any, 0)
        Dim data() As Byte
        Try
            data = client.EndReceive(result, remote)
        Catch e As ObjectDisposedException
            Return
        Catch e As Exception
            data = Nothing
        End Try
        If data IsNot Nothing Then parseprobematch(data)
        Try
            client.BeginReceive(AddressOf receivecallback, client)
        Catch e As Exception
        End Try
    End Sub

    Private Sub parseprobematch(ByVal data() As Byte)
        Dim document As New XmlDocument
        Try
            document.LoadXml(System.Text.Encoding.UTF8.GetString(data))
        Catch e As Exception
            Return
        End Try
        For Each match As XmlNode In document.GetElementsByTagName("ProbeMatch", "http://schemas.xmlsoap.org/ws/2005/04/discovery")
            Dim uuid As String = ""
            Dim name As String = ""
            Dim addresslist As New List(Of String)
            For Each node As XmlNode In match.SelectNodes(".//*")
                Select Case node.LocalName
                    Case "Address"
                        uuid = node.InnerText.Trim()
                    Case "Scopes"
                        For Each scope As String In node.InnerText.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                            If scope.StartsWith("onvif://www.onvif.org/name/", StringComparison.OrdinalIgnoreCase) Then name = Uri.UnescapeDataString(scope.Substring(27))
                        Next
                    Case "XAddrs"
                        For Each xaddr As String In node.InnerText.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                            Dim uri As Uri = Nothing
                            If System.Uri.TryCreate(xaddr, UriKind.Absolute, uri) AndAlso Not uri.Host.StartsWith("169.254.") Then
                                Dim hostport As String = If(uri.IsDefaultPort, uri.Host, uri.Host & ":" & solrenor.Converter.ToString(uri.Port))
                                If Not addresslist.Contains(hostport) Then addresslist.Add(hostport)
                            End If
                        Next
                End Select
            Next
            If uuid = "" OrElse addresslist.Count = 0 Then Continue For
            If name = "" Then name = addresslist(0)
            discoveryhandle.WaitOne()
            Dim entry As CommonSearchEntry = Nothing
            If Not discoverydictionary.TryGetValue(uuid, entry) Then
                entry = New CommonSearchEntry With {.uuid = uuid}
                discoverydictionary.Add(uuid, entry)
            End If
            entry.name = name
            entry.addresslist = addresslist
            entry.entrytime = DateTime.UtcNow.ToFileTimeUtc()
            entry.entrycounter = 0
            discoveryhandle.Set()
        Next
    End Sub

End Class
