' Maintains a TCP client connection that feeds received bytes into the inherited transaction
' parser. Open creates the socket and queues opencore, which either parses the name as an IP
' address or resolves it by asynchronous DNS, then connects asynchronously. After connecting,
' receives chain one after another, and each passes its bytes to handleincomingdata. Any failure
' calls schedulereconnect, and 30 seconds later reconnectcallback closes the socket, builds a new
' one and runs opencore again. The reconnecthandle guards reconnecttimer among these methods and
' Close; once Close sets the timer to Nothing, no further reconnect runs.
Imports System.Net.Sockets

Namespace seltanex
Public Class cTCPConnector
    Inherits cNetworkConnector

    '*** DATA 

    Private tcpsocket As Socket
    ''' <summary>
    ''' Single receive buffer reused by every receive; only one receive is pending at a time because
    ''' each callback starts the next.
    ''' </summary>
    Private data(DATASIZE - 1) As Byte
    Private keepalivetimer As Threading.Timer
    Private reconnecttimer As Threading.Timer
    ''' <summary>
    ''' Used as a lock: created signaled so the first WaitOne passes, and every WaitOne is paired
    ''' with a Set.
    ''' </summary>
    Private reconnecthandle As New Threading.AutoResetEvent(True)

    '*** INITIALIZE CONNECTOR CLASS

    Public Sub New(deviceid As Int16, settings As cTransactionSettings)
        MyBase.New(deviceid, settings)
        ' Both timers start disarmed (Infinite due time); Open arms the keepalive and
        ' schedulereconnect arms the reconnect timer.
        keepalivetimer = New Threading.Timer(New Threading.TimerCallback(AddressOf keepalivetimercallback), Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        reconnecttimer = New Threading.Timer(New Threading.TimerCallback(AddressOf reconnectcallback), Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
    End Sub

    '*** OPEN A DEVICE HANDLE AND CONNECT TO SERVER

    Public Overrides Sub Open(name As String, port As Int32)
        MyBase.Open(name, port)

        tcpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf opencore))

        ' The first keepalive fires after 30000 ms and then repeats every 30000 ms.
        keepalivetimer.Change(RECONNECTINTERVAL, RECONNECTINTERVAL)
    End Sub

    '*** CLOSE THE DEVICE HANDLE AND ALL SUBTHREADS

    Public Overrides Sub Close()
        keepalivetimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        keepalivetimer.Dispose()

        '*** STOP RECONNECT TIMER 
        
        reconnecthandle.WaitOne()
        ' Clearing reconnecttimer while holding the handle means a schedulereconnect or
        ' reconnectcallback that acquires the handle later finds Nothing and does nothing.
        reconnecttimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        reconnecttimer.Dispose()
        reconnecttimer = Nothing
        reconnecthandle.Set()

        closecore()
    End Sub

    '*** CONNECT TO SERVER, HANDLE HOSTNAME AND IP ADDRESS CASE

    Private Sub opencore(status As Object)
        Dim server As Net.IPAddress = Nothing

        ' A literal address skips DNS; anything that fails to parse is treated as a hostname.
        If Net.IPAddress.TryParse(networkname, server) Then
            '*** JUST IP ADDRESS
            connectcore(server)
        Else
            '*** HOSTNAME, DO ASYNCHRONOUS RESOLVING
            Try
                Net.Dns.BeginGetHostEntry(networkname, New AsyncCallback(AddressOf dnsrequestcallback), Nothing)
            Catch Ex As Exception
                '*** RESOLVE FAILED CALL - NO USEFULL RECOVERY POSSIBLE
                schedulereconnect()
            End Try
        End If
    End Sub

    Private Sub closecore()
        If tcpsocket Is Nothing Then Exit Sub
        Try
            tcpsocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
            '*** IGNORE EXCEPTIONS
        End Try
        tcpsocket.Close()
    End Sub

    Private Sub dnsrequestcallback(ar As IAsyncResult)
        Dim entry As Net.IPHostEntry

        Try
            entry = Net.Dns.EndGetHostEntry(ar)
        Catch ex As Exception
            '*** RESOLVE FAILED CALL - NO USEFULL RECOVERY POSSIBLE
            schedulereconnect()
            Exit Sub
        End Try

        If (entry.AddressList IsNot Nothing) AndAlso (UBound(entry.AddressList) > -1) Then
            For Each address As Net.IPAddress In entry.AddressList
                ' Only IPv4 addresses are used, because the socket was created for InterNetwork;
                ' the first one found is tried.
                If address.AddressFamily = AddressFamily.InterNetwork Then
                    connectcore(address)
                    Exit Sub
                End If
            Next
            schedulereconnect()
        End If
    End Sub

    Private Sub connectcore(address As Net.IPAddress)
        Try
            Dim endpoint As New Net.IPEndPoint(address, networkport)
            tcpsocket.BeginConnect(endpoint, New AsyncCallback(AddressOf connectcallback), Nothing)
        Catch ex As Exception
            schedulereconnect()
        End Try
    End Sub

    Private Sub connectcallback(ar As IAsyncResult)
        Try
            tcpsocket.EndConnect(ar)
        Catch ex As Exception
            schedulereconnect()
            Exit Sub
        End Try

        Try
            '*** START FIRST RECEIVE
            tcpsocket.BeginReceive(data, 0, DATASIZE, SocketFlags.None, New AsyncCallback(AddressOf receivecallback), Nothing)
        Catch ex As Exception
            schedulereconnect()
        End Try
    End Sub

    '*** EVERY SUCCESSFULLY RECEIVED PACKET WILL CHAIN A NEW READ 

    Private Sub receivecallback(ar As IAsyncResult)
        Dim count As Integer

        Try
            ' A failed EndReceive is treated the same as a zero-byte read. Both lead to a
            ' reconnect.
            count = tcpsocket.EndReceive(ar)
        Catch ex As Exception
            count = 0
        End Try

        If count = 0 Then
            '*** READ ERROR - PERFORM SOCKET RESET AND RECONNECT
            schedulereconnect()
            Exit Sub
        End If

        '*** SIGNAL HANDLING OF INCOMING DATA

        handleincomingdata(data, count)

        Try
            '*** AND START NEXT RECEIVE IN ASYNC MODE

            tcpsocket.BeginReceive(data, 0, DATASIZE, SocketFlags.None, New AsyncCallback(AddressOf receivecallback), Nothing)
        Catch ex As Exception
            schedulereconnect()
        End Try
    End Sub

    '*** SEND KEEP ALIVE PACKETS SO CONNECTION CAN BE MONITORED

    Private Sub keepalivetimercallback(state As Object)
        Dim ex As Exception

        Try
            ' Sends a single zero byte to exercise the connection; any send error is swallowed
            ' here.
            tcpsocket.Send(New Byte() {0})
        Catch ex
        End Try
    End Sub

    '*** THE DEFERRED RECONNECT CALL 

    Private Sub schedulereconnect()
        reconnecthandle.WaitOne()
        If reconnecttimer IsNot Nothing Then
            ' One-shot: period Infinite. A repeated call restarts the 30000 ms countdown, so
            ' several failures close together lead to a single reconnect.
            reconnecttimer.Change(RECONNECTINTERVAL, Threading.Timeout.Infinite)
        End If
        reconnecthandle.Set()
    End Sub

    Private Sub reconnectcallback(state As Object)
        reconnecthandle.WaitOne()
        If reconnecttimer Is Nothing Then
            reconnecthandle.Set()
            Exit Sub
        End If

        ' The old socket is shut down and replaced while the handle is held, so Close cannot
        ' dispose the timer in the middle of this.
        closecore()
        '*** RESET THE TCP/IP CONNECTION
        tcpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' Released before opencore because its failure paths call schedulereconnect, which waits
        ' on this same non-reentrant handle and would block forever.
        reconnecthandle.Set()

        opencore(Nothing)
    End Sub
End Class
End Namespace
