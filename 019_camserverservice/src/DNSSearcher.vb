' Keeps a live table of DNS-SD endpoints found on the local network through a Windows
' DeviceWatcher, keyed by host name plus any non-default port. Attach builds the query and starts
' the watcher. The watcher's Added, Updated and Removed events run watcheradded, watcherupdated
' and watcherremoved, and each turns the raw property bag into a key and an address list through
' parseproperties. GetSearchDictionary gives callers a snapshot copy of the table. The watcher
' callbacks and callers share the table and the device-id map, so every access to them is
' bracketed by discoveryhandle.
Imports System.Threading
Imports Windows.Devices.Enumeration
Imports Windows.Foundation

Imports solrenor
Imports belnotec

Public Class DNSSearcher

    ''' <summary>
    ''' These prefixes are joined with one of the discovery fragments below to form an Advanced
    ''' Query Syntax filter; Attach uses only the AepService prefix with the mdns fragment.
    ''' </summary>
    Private protocolaep As String = "System.Devices.Aep.ProtocolId:="
    Private protocolaeps As String = "System.Devices.AepService.ProtocolId:="

    Private discoveryupnp As String = "{0e261de4-12f0-46e6-91ba-428607ccef64}"
    Private discoverywebservice As String = "{782232aa-a2f9-4993-971b-aedc551346b0}"
    ''' <summary>
    ''' Besides the protocol id, this restricts results to services in the local domain that
    ''' advertise _http._tcp.
    ''' </summary>
    Private discoverymdns As String = "{4526e8c1-8aac-4153-9b16-55e86ada0e54} AND System.Devices.Dnssd.Domain:=" + ControlChars.Quote + "local" + ControlChars.Quote + " AND System.Devices.Dnssd.ServiceName:=" + ControlChars.Quote + "_http._tcp" + ControlChars.Quote
    Private discoverynetworkcamera As String = "{b8238652-b500-41eb-b4f3-4234f7f5ae99}"

    ''' <summary>
    ''' Created signalled so the first WaitOne passes; it works as a lock, since WaitOne takes it
    ''' and Set releases it, so one thread at a time touches dnsdictionary or idtohost.
    ''' </summary>
    Private discoveryhandle As New AutoResetEvent(True)
    Private dnswatcher As DeviceWatcher
    Private dnsdictionary As Dictionary(Of String, CommonSearchEntry)
    ''' <summary>
    ''' Maps the watcher's device id to the key stored in dnsdictionary, so a removal whose
    ''' properties lack a host name can still find its entry.
    ''' </summary>
    Private idtohost As New Dictionary(Of String, String)

    Sub New()
        dnsdictionary = New Dictionary(Of String, CommonSearchEntry)
    End Sub

    Public Sub Attach()
        Dim query As String = protocolaeps + discoverymdns

        ' These names must match the keys parseproperties reads, because only requested properties
        ' appear in the watcher's property bags.
        Dim props() As String = {"System.Devices.Dnssd.HostName", "System.Devices.IpAddress", "System.Devices.Dnssd.PortNumber", "System.Devices.Dnssd.InstanceName"}

        Try
            dnswatcher = DeviceInformation.CreateWatcher(query, props, DeviceInformationKind.AssociationEndpointService)
        Catch e As Exception
            ' If the watcher cannot be created, Attach returns with dnswatcher left Nothing and no
            ' events wired, and Detach then does nothing.
            Return
        End Try
        AddHandler dnswatcher.Added, AddressOf watcheradded
        AddHandler dnswatcher.Updated, AddressOf watcherupdated
        AddHandler dnswatcher.Removed, AddressOf watcherremoved

        Try
            dnswatcher.Start()
        Catch e As Exception
        End Try

    End Sub


    Public Sub Detach()
        Try
            dnswatcher?.Stop()
        Catch e As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Builds new entry objects in a new dictionary, so callers can iterate the result while
    ''' callbacks keep changing the live table; each copy's addresslist is the same list object as
    ''' the live entry's, which the callbacks replace rather than edit.
    ''' </summary>
    Public Function GetSearchDictionary() As Dictionary(Of String, CommonSearchEntry)

        Dim searchdictionary As New Dictionary(Of String, CommonSearchEntry)

        discoveryhandle.WaitOne()

        For Each entry As KeyValuePair(Of String, CommonSearchEntry) In dnsdictionary
            Dim cpy As New CommonSearchEntry With {
                .uuid = entry.Key,
                .name = entry.Value.name,
                .addresslist = entry.Value.addresslist,
                .entrytime = entry.Value.entrytime,
                .entrycounter = entry.Value.entrycounter
            }
            searchdictionary.Add(cpy.uuid, cpy)
        Next

        discoveryhandle.Set()

        Return searchdictionary

    End Function


    ''' <summary>
    ''' The key is the value parseproperties writes into uuid, i.e. the host name, possibly with a
    ''' port; name starts as the display name and takes the InstanceName property only when the
    ''' display name is empty.
    ''' </summary>
    Private Sub watcheradded(watcher As DeviceWatcher, info As DeviceInformation)

        Dim name = info.Name
        Dim uuid = ""
        Dim addresslist As New List(Of String)

        If parseproperties(info.Properties, name, uuid, addresslist) Then
            ' Endpoints with no name, or with no usable address (for example only 169.254 ones),
            ' are ignored.
            If (name = "") OrElse (addresslist.Count = 0) Then Return
            discoveryhandle.WaitOne()

            Dim entry As CommonSearchEntry = Nothing
            If Not dnsdictionary.TryGetValue(uuid, entry) Then
                entry = New CommonSearchEntry
                dnsdictionary.Add(uuid, entry)
            End If
            ' A re-added endpoint reuses its existing entry object, but its time and counter are
            ' reset to zero.
            entry.uuid = uuid
            entry.name = name
            entry.addresslist = addresslist
            entry.entrytime = 0
            entry.entrycounter = 0
            idtohost(info.Id) = uuid

            discoveryhandle.Set()

        End If

    End Sub

    Private Sub watcherupdated(watcher As DeviceWatcher, update As DeviceInformationUpdate)

        Dim uuid As String = ""
        Dim addresslist As New List(Of String)

        ' The empty literal means no instance name is taken from the update; only the key and
        ' addresses matter, and updates for keys not already in the table are dropped.
        If parseproperties(update.Properties, "", uuid, addresslist) Then
            If (addresslist.Count = 0) Then Return
            discoveryhandle.WaitOne()
            Dim entry As CommonSearchEntry = Nothing
            If dnsdictionary.TryGetValue(uuid, entry) Then
                entry.addresslist = addresslist
            End If
            discoveryhandle.Set()
        End If

    End Sub

    ''' <summary>
    ''' The key is rebuilt from the removal's own properties. If they lack HostName, the key recorded
    ''' for the device id when it was added is used instead.
    ''' </summary>
    Private Sub watcherremoved(watcher As DeviceWatcher, update As DeviceInformationUpdate)

        Dim instancename As String = ""
        Dim hostname As String = ""
        Dim addresslist As New List(Of String)

        Dim parsed = parseproperties(update.Properties, instancename, hostname, addresslist)

        discoveryhandle.WaitOne()

        If parsed OrElse idtohost.TryGetValue(update.Id, hostname) Then
            dnsdictionary.Remove(hostname)
        End If
        ' The id mapping is dropped even when no key could be found for the removal.
        idtohost.Remove(update.Id)

        discoveryhandle.Set()

    End Sub

    ''' <summary>
    ''' Returns False, with hostname and addresslist untouched, when the bag is empty, HostName is
    ''' missing, empty or not a string, IpAddress is not a string array, or PortNumber is not a
    ''' UInt16.
    ''' </summary>
    Private Function parseproperties(store As IReadOnlyDictionary(Of String, Object), ByRef instancename As String, ByRef hostname As String, addresslist As List(Of String)) As Boolean

        If (store Is Nothing) OrElse (store.Count = 0) Then Return False

        If instancename = "" Then
            Dim value As Object = Nothing
            If store.TryGetValue("System.Devices.Dnssd.InstanceName", value) Then
                If TypeOf value Is String Then
                    If CType(value, String) <> "" Then
                        instancename = value
                    End If
                End If
            End If
        End If

        Dim hostnamevalue As Object = Nothing
        Dim addresslistvalue As Object = Nothing
        Dim portvalue As Object = Nothing

        If Not (store.TryGetValue("System.Devices.Dnssd.HostName", hostnamevalue) AndAlso (TypeOf hostnamevalue Is String) AndAlso
        (CType(hostnamevalue, String) <> "")) Then
            Return False
        End If

        If store.TryGetValue("System.Devices.IpAddress", addresslistvalue) AndAlso (Not (TypeOf addresslistvalue Is String())) Then
            Return False
        End If

        If store.TryGetValue("System.Devices.Dnssd.PortNumber", portvalue) Then
            If Not (TypeOf portvalue Is UInt16) Then
                Return False
            End If
        End If

        If Not addresslistvalue Is Nothing Then
            Dim actuallist = CType(addresslistvalue, String())
            For i = 0 To actuallist.Length - 1
                ' Link-local addresses starting with 169.254. are dropped.
                If Not actuallist(i).StartsWith("169.254.") Then
                    addresslist.Add(actuallist(i))
                End If
            Next
            addresslist.Sort(AddressOf addresscomparison)
        End If

        hostname = CType(hostnamevalue, String)
        ' A missing port counts as 80, and port 80 leaves host and addresses bare; any other port
        ' is appended as ":port", so port 8080 turns a plain host name into name:8080, and a value
        ' containing a colon (IPv6) is first bracketed, giving [value]:8080.
        Dim port As Integer = If(portvalue Is Nothing, 80, CType(portvalue, UInt16))
        If port <> 80 Then
            If hostname.Contains(":") AndAlso Not hostname.StartsWith("[") AndAlso Not hostname.EndsWith("]") Then
                hostname = "[" + hostname + "]"
            End If
            hostname += ":" + Converter.ToString(port)
            For i = 0 To addresslist.Count - 1
                If addresslist(i).Contains(":") AndAlso Not addresslist(i).StartsWith("[") AndAlso Not addresslist(i).EndsWith("]") Then
                    addresslist(i) = "[" + addresslist(i) + "]"
                End If
                addresslist(i) += ":" + Converter.ToString(port)
            Next
        End If

        Return True

    End Function

    ''' <summary>
    ''' Puts any value containing a dot (treated as IPv4) before values without one, and orders
    ''' values within a group with String.CompareTo; a dotted address against a colon-only one
    ''' returns -1.
    ''' </summary>
    Private Function addresscomparison(a As String, b As String) As Integer

        Dim ipv4a = a.IndexOf(".") > -1
        Dim ipv4b = b.IndexOf(".") > -1

        If ipv4a <> ipv4b Then
            Return If(ipv4a, -1, 1)
        Else
            Return a.CompareTo(b)
        End If

    End Function

End Class
