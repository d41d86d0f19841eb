Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Base of the searchers that multicast a request to 239.255.255.250 on their port every minute
''' from one UDP socket and keep each answer as one entry for callers to poll, like DNSSearcher.
''' Entries count the requests they were not seen in; five silent minutes remove them.
''' </summary>
Public MustInherit Class MulticastSearcher

    Private Const DISCOVERYADDRESS As String = "239.255.255.250"
    Private Const SEARCHINTERVAL As Integer = 60000

    Protected discoveryhandle As New AutoResetEvent(True)
    Protected discoverydictionary As New Dictionary(Of String, CommonSearchEntry)
    Private ReadOnly discoveryport As Integer
    Private discoveryclient As UdpClient
    Private searchtimer As Timer

    Protected Sub New(ByVal port As Integer)
        discoveryport = port
    End Sub

    ''' <summary>
    ''' The request multicast every minute.
    ''' </summary>
    Protected MustOverride Function createrequest() As Byte()

    ''' <summary>
    ''' Keeps the entries of one received answer.
    ''' </summary>
    Protected MustOverride Sub parseanswer(ByVal data() As Byte)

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

    Private Sub searchtimercallback(ByVal state As Object)
        Dim data() As Byte = createrequest()
        Try
            discoveryclient?.Send(data, data.Length, New IPEndPoint(IPAddress.Parse(DISCOVERYADDRESS), discoveryport))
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
        If data IsNot Nothing Then parseanswer(data)
        Try
            client.BeginReceive(AddressOf receivecallback, client)
        Catch e As Exception
        End Try
    End Sub

End Class
