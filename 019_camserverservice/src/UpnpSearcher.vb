Imports System.Net
Imports System.Threading
Imports System.Xml

''' <summary>
''' Finds UPnP devices with SSDP: an M-SEARCH for upnp:rootdevice is multicast to
''' 239.255.255.250:1900 every minute; each answer's USN gives the uuid and its LOCATION the address.
''' The friendly name is read from the device description at LOCATION.
''' </summary>
Public Class UpnpSearcher
    Inherits MulticastSearcher

    Public Sub New()
        MyBase.New(1900)
    End Sub

    ''' <summary>
    ''' SSDP request: MAN "ssdp:discover" marks a search, MX 3 lets devices spread their answers
    ''' over up to three seconds, and ST upnp:rootdevice asks only for root devices. The closing
    ''' blank line (two CRLFs) ends the header block.
    ''' </summary>
    Protected Overrides Function createrequest() As Byte()
        Return System.Text.Encoding.ASCII.GetBytes("M-SEARCH * HTTP/1.1" & vbCrLf & "HOST: 239.255.255.250:1900" & vbCrLf & "MAN: ""ssdp:discover""" & vbCrLf & "MX: 3" & vbCrLf & "ST: upnp:rootdevice" & vbCrLf & vbCrLf)
    End Function

    Protected Overrides Sub parseanswer(ByVal data() As Byte)
        Dim response As String = System.Text.Encoding.ASCII.GetString(data)
        Dim usn As String = ""
        Dim location As String = ""
        For Each line As String In response.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim colon As Integer = line.IndexOf(":"c)
            ' The status line "HTTP/1.1 200 OK" has no colon and is skipped here, as is a line
            ' that starts with one.
            If colon <= 0 Then Continue For
            Dim header As String = line.Substring(0, colon).Trim().ToUpperInvariant()
            Dim value As String = line.Substring(colon + 1).Trim()
            If header = "USN" Then usn = value
            If header = "LOCATION" Then location = value
        Next
        Dim uri As Uri = Nothing
        ' An answer is dropped when it has no USN, when LOCATION is not an absolute URI, or when
        ' its host is an IPv4 link-local 169.254 address. A repeated header keeps its last value.
        If usn = "" OrElse Not System.Uri.TryCreate(location, UriKind.Absolute, uri) OrElse uri.Host.StartsWith("169.254.") Then Return
        ' "uuid:xxxx::upnp:rootdevice" is keyed by "uuid:xxxx".
        Dim separator As Integer = usn.IndexOf("::", StringComparison.Ordinal)
        ' If the USN has no "::" or starts with it, the whole USN becomes the key.
        Dim uuid As String = If(separator > 0, usn.Substring(0, separator), usn)
        Dim hostport As String = If(uri.IsDefaultPort, uri.Host, uri.Host & ":" & solrenor.Converter.ToString(uri.Port))

        Dim isnew As Boolean
        ' discoveryhandle is taken and released around every read or write of discoverydictionary,
        ' here and in readfriendlyname.
        discoveryhandle.WaitOne()
        Dim entry As CommonSearchEntry = Nothing
        If Not discoverydictionary.TryGetValue(uuid, entry) Then
            entry = New CommonSearchEntry With {.uuid = uuid, .name = hostport}
            discoverydictionary.Add(uuid, entry)
            isnew = True
        End If
        ' Every answer, whether new or known, replaces the address list with the latest address,
        ' stamps entrytime in UTC file time and zeroes entrycounter.
        entry.addresslist = New List(Of String) From {hostport}
        entry.entrytime = DateTime.UtcNow.ToFileTimeUtc()
        entry.entrycounter = 0
        discoveryhandle.Set()

        ' The description is fetched only for a new uuid. It is fetched on the thread pool after
        ' the handle is released, so the download never holds it. The state array carries the uuid
        ' and then the location.
        If isnew Then ThreadPool.QueueUserWorkItem(AddressOf readfriendlyname, New String() {uuid, location})
    End Sub

    ''' <summary>
    ''' If the download or XML parse fails, the entry keeps the host:port name it was created with.
    ''' </summary>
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
        ' Only friendlyName elements in the UPnP device namespace match, and the first one is
        ' taken. A blank name is ignored.
        Dim names As XmlNodeList = document.GetElementsByTagName("friendlyName", "urn:schemas-upnp-org:device-1-0")
        If names.Count = 0 OrElse names(0).InnerText.Trim() = "" Then Return
        discoveryhandle.WaitOne()
        Dim entry As CommonSearchEntry = Nothing
        ' The entry may have left the dictionary meanwhile; then nothing is written.
        If discoverydictionary.TryGetValue(values(0), entry) Then entry.name = names(0).InnerText.Trim()
        discoveryhandle.Set()
    End Sub

End Class
