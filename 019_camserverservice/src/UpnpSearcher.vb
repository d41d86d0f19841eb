Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml

''' <summary>
''' Finds UPnP devices with SSDP: an M-SEARCH for upnp:rootdevice is multicast to
''' 239.255.255.250:1900 every minute; each answer's USN gives the uuid and its LOCATION the address.
''' The friendly name is read from the device description at LOCATION. Entries are kept for callers
''' to poll, like DNSSearcher.
''' </summary>
Public Class UpnpSearcher

    Private Const DISCOVERYADDRESS As String = "239.255.255.250"
    Private Const DISCOVERYPORT As Integer = 1900
    Private Const SEARCHINTERVAL As Integer = 60000

    Private discoveryhandle As New AutoResetEvent(True)
    Private discoverydictionary As New Dictionary(Of String, CommonSearchEntry)
    Private discoveryclient As UdpClient
    Private searchtimer As Timer

    Public Sub Attach()
        Try
            discoveryclient = New UdpClient(New IPEndPoint(IPAddress.Any, 0))
            discoveryclient.BeginReceive(AddressOf receivecallback, discoveryclient)
        Catch e As Exception
            discoveryclient = Nothing
            Return
        End Try
        searchtimer = New Timer(AddressOf searchtimercallback, Nothing, 0, SEARCHINTERVAL)
    End Sub

    Public Sub Detach()
        searchtimer?.Change(Timeout.Infinite, Timeout.Infinite)
        searchtimer?.Dispose()
        searchtimer = Nothing
        Try
            discoveryclient?.Close()
        Catch e As Exception
        End Try
        discoveryclient = Nothing
    End Sub

    Public Function GetSearchDictionary() As Dictionary(Of String, CommonSearchEntry)
        Dim searchdictionary As New Dictionary(Of String, CommonSearchEntry)
        discoveryhandle.WaitOne()
        For Each entry As KeyValuePair(Of String, CommonSearchEntry) In discoverydictionary
            searchdictionary.Add(entry.Key, New CommonSearchEntry With {.uuid = entry.Key, .name = entry.Value.name, .addresslist = entry.Value.addresslist, .entrytime = entry.Value.entrytime, .entrycounter = entry.Value.entrycounter})
        Next
        discoveryhandle.Set()
        Return searchdictionary
    End Function

    Private Sub searchtimercallback(ByVal state As Object)
        Dim search As String = "M-SEARCH * HTTP/1.1" & vbCrLf & "HOST: 239.255.255.250:1900" & vbCrLf & "MAN: ""ssdp:discover""" & vbCrLf & "MX: 3" & vbCrLf & "ST: upnp:rootdevice" & vbCrLf & vbCrLf
        Dim data() As Byte = System.Text.Encoding.ASCII.GetBytes(search)
        Try
            discoveryclient?.Send(data, data.Length, New IPEndPoint(IPAddress.Parse(DISCOVERYADDRESS), DISCOVERYPORT))
        Catch e As Exception
        End Try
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
        If data IsNot Nothing Then parseresponse(System.Text.Encoding.ASCII.GetString(data))
        Try
            client.BeginReceive(AddressOf receivecallback, client)
        Catch e As Exception
        End Try
    End Sub

    Private Sub parseresponse(ByVal response As String)
        Dim usn As String = ""
        Dim location As String = ""
        For Each line As String In response.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim colon As Integer = line.IndexOf(":"c)
            If colon <= 0 Then Continue For
            Dim header As String = line.Substring(0, colon).Trim().ToUpperInvariant()
            Dim value As String = line.Substring(colon + 1).Trim()
            If header = "USN" Then usn = value
            If header = "LOCATION" Then location = value
        Next
        Dim uri As Uri = Nothing
        If usn = "" OrElse Not System.Uri.TryCreate(location, UriKind.Absolute, uri) OrElse uri.Host.StartsWith("169.254.") Then Return
        ' "uuid:xxxx::upnp:rootdevice" is keyed by "uuid:xxxx".
        Dim separator As Integer = usn.IndexOf("::", StringComparison.Ordinal)
        Dim uuid As String = If(separator > 0, usn.Substring(0, separator), usn)
        Dim hostport As String = If(uri.IsDefaultPort, uri.Host, uri.Host & ":" & solrenor.Converter.ToString(uri.Port))

        Dim isnew As Boolean
        discoveryhandle.WaitOne()
        Dim entry As CommonSearchEntry = Nothing
        If Not discoverydictionary.TryGetValue(uuid, entry) Then
            entry = New CommonSearchEntry With {.uuid = uuid, .name = hostport}
            discoverydictionary.Add(uuid, entry)
            isnew = True
        End If
        entry.addresslist = New List(Of String) From {hostport}
        entry.entrytime = DateTime.UtcNow.ToFileTimeUtc()
        entry.entrycounter = 0
        discoveryhandle.Set()

        If isnew Then ThreadPool.QueueUserWorkItem(AddressOf readfriendlyname, New String() {uuid, location})
    End Sub

    Private Sub readfriendlyname(ByVal state As Object)
        Dim values() As String = state
        Dim document As New XmlDocument
        Try
            Using client As New WebClient
                document.LoadXml(client.DownloadString(values(1)))
            End Using
        Catch e As Exception
            Return
        End Try
        Dim names As XmlNodeList = document.GetElementsByTagName("friendlyName", "urn:schemas-upnp-org:device-1-0")
        If names.Count = 0 OrElse names(0).InnerText.Trim() = "" Then Return
        discoveryhandle.WaitOne()
        Dim entry As CommonSearchEntry = Nothing
        If discoverydictionary.TryGetValue(values(0), entry) Then entry.name = names(0).InnerText.Trim()
        discoveryhandle.Set()
    End Sub

End Class
