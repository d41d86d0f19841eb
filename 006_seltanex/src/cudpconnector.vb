Imports System.Net.Sockets

Namespace seltanex
''' <summary>
''' Listens for datagrams from any sender on the given port. The name is stored but not used for
''' binding.
''' </summary>
Public Class cUDPConnector
    Inherits cNetworkConnector

    '*** DATA 

    Private udpsocket As Socket
    Private data(DATASIZE - 1) As Byte

    '*** INITIALIZE CONNECTOR CLASS

    Public Sub New(deviceid As Int16, settings As cTransactionSettings)
        MyBase.New(deviceid, settings)
    End Sub

    '*** LISTEN ON PORT

    Public Overrides Sub Open(name As String, port As Int32)
        MyBase.Open(name, port)

        udpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

        Try
            udpsocket.Bind(New Net.IPEndPoint(Net.IPAddress.Any, port))
        Catch Ex As Exception
            ' If Bind fails, the socket is closed and the error is passed on to the caller.
            udpsocket.Close()
            Throw
        End Try

        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf opencore))
    End Sub

    Public Overrides Sub Close()
        udpsocket.Close()
    End Sub

    Private Sub opencore(state As Object)
        Try
            udpsocket.BeginReceive(data, 0, DATASIZE, SocketFlags.None, New AsyncCallback(AddressOf receivecallback), Nothing)
        Catch ex As Exception
        End Try
    End Sub

    '*** EVERY SUCCESSFULLY RECEIVED PACKET WILL CHAIN A NEW READ 

    Private Sub receivecallback(ar As IAsyncResult)
        Dim count As Integer

        Try
            count = udpsocket.EndReceive(ar)
        Catch ex As Exception
        End Try

        ' A failed or empty receive is skipped, and the next BeginReceive still starts, so one bad
        ' datagram does not end listening.
        If count > 0 Then
            '*** SIGNAL HANDLING OF INCOMING DATA

            handleincomingdata(data, count)
        End If

        ' After Close, BeginReceive throws and the error is swallowed, which ends the receive
        ' chain.
        Try
            '*** AND START NEXT RECEIVE IN ASYNC MODE

            udpsocket.BeginReceive(data, 0, DATASIZE, SocketFlags.None, New AsyncCallback(AddressOf receivecallback), Nothing)
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
