Imports System.Xml

''' <summary>
''' Finds ONVIF network video transmitters with WS-Discovery: a Probe for NetworkVideoTransmitter is
''' multicast to 239.255.255.250:3702 every minute and each ProbeMatch (endpoint uuid, name scope,
''' service addresses) is kept as one entry.
''' </summary>
Public Class ONVIFSearcher
    Inherits MulticastSearcher

    Public Sub New()
        ' The base class sends each request to the multicast group on this port and receives the
        ' answers on its own socket.
        MyBase.New(3702)
    End Sub

    Protected Overrides Function createrequest() As Byte()
        ' A fresh Guid gives every minute's Probe its own MessageID.
        Dim probe As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<e:Envelope xmlns:e=""http://www.w3.org/2003/05/soap-envelope"" xmlns:w=""http://schemas.xmlsoap.org/ws/2004/08/addressing"" xmlns:d=""http://schemas.xmlsoap.org/ws/2005/04/discovery"" xmlns:dn=""http://www.onvif.org/ver10/network/wsdl"">" &
            "<e:Header><w:MessageID>uuid:" & Guid.NewGuid().ToString() & "</w:MessageID><w:To e:mustUnderstand=""true"">urn:schemas-xmlsoap-org:ws:2005:04:discovery</w:To>" &
            "<w:Action e:mustUnderstand=""true"">http://schemas.xmlsoap.org/ws/2005/04/discovery/Probe</w:Action></e:Header>" &
            "<e:Body><d:Probe><d:Types>dn:NetworkVideoTransmitter</d:Types></d:Probe></e:Body></e:Envelope>"
        Return System.Text.Encoding.UTF8.GetBytes(probe)
    End Function

    Protected Overrides Sub parseanswer(ByVal data() As Byte)
        Dim document As New XmlDocument
        Try
            ' A datagram that is not well-formed XML in UTF-8 is dropped without touching any
            ' entry.
            document.LoadXml(System.Text.Encoding.UTF8.GetString(data))
        Catch e As Exception
            Return
        End Try
        ' The lookup matches on namespace URI and local name, so any prefix the device chooses for
        ' the discovery namespace is accepted.
        For Each match As XmlNode In document.GetElementsByTagName("ProbeMatch", "http://schemas.xmlsoap.org/ws/2005/04/discovery")
            Dim uuid As String = ""
            Dim name As String = ""
            Dim addresslist As New List(Of String)
            ' All descendants are walked, so when Address, Scopes or XAddrs appear more than once,
            ' the last name and uuid found win and the addresses accumulate.
            For Each node As XmlNode In match.SelectNodes(".//*")
                Select Case node.LocalName
                    Case "Address"
                        uuid = node.InnerText.Trim()
                    Case "Scopes"
                        For Each scope As String In node.InnerText.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                            ' Substring(27) removes exactly the name-scope prefix, and the rest is
                            ' percent-decoded.
                            If scope.StartsWith("onvif://www.onvif.org/name/", StringComparison.OrdinalIgnoreCase) Then name = Uri.UnescapeDataString(scope.Substring(27))
                        Next
                    Case "XAddrs"
                        For Each xaddr As String In node.InnerText.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                            Dim uri As Uri = Nothing
                            ' Relative URIs and link-local hosts are skipped.
                            If System.Uri.TryCreate(xaddr, UriKind.Absolute, uri) AndAlso Not uri.Host.StartsWith("169.254.") Then
                                Dim hostport As String = If(uri.IsDefaultPort, uri.Host, uri.Host & ":" & solrenor.Converter.ToString(uri.Port))
                                If Not addresslist.Contains(hostport) Then addresslist.Add(hostport)
                            End If
                        Next
                End Select
            Next
            ' A match with no uuid or no usable address is ignored.
            If uuid = "" OrElse addresslist.Count = 0 Then Continue For
            If name = "" Then name = addresslist(0)
            discoveryhandle.WaitOne()
            Dim entry As CommonSearchEntry = Nothing
            If Not discoverydictionary.TryGetValue(uuid, entry) Then
                entry = New CommonSearchEntry With {.uuid = uuid}
                discoverydictionary.Add(uuid, entry)
            End If
            entry.name = name
            ' The address list is replaced, not merged, so addresses missing from the latest
            ' answer disappear.
            entry.addresslist = addresslist
            entry.entrytime = DateTime.UtcNow.ToFileTimeUtc()
            ' Resetting the counter restarts the count of silent requests that searchtimercallback
            ' uses to remove stale entries.
            entry.entrycounter = 0
            discoveryhandle.Set()
        Next
    End Sub

End Class
