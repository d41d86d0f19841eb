' Factory that creates TCP and UDP senders and receivers only between Open and Close; outside that
' window every Create call returns Nothing. Open stores a timer that is passed only to UDP
' receivers. Close just clears the flag and leaves connections already created untouched.
Imports System.Net.Sockets
Imports System.Net
Imports solrenor
Imports dalbemex

Public Class cNetManager
    'enables classes of a project to create and destroy their own connections
    'derived classes should remain internal to the project
    Public Sub Open(timer As MainTimer)
        globaltimer = timer
        initialized = True
    End Sub

    Public Sub Close()
        initialized = False
    End Sub

    Public Function CreateTCPSender(sendsocket As Socket, synchronous As Boolean, connectionid As Long,
                                    ondisconnected As System.Action(Of cMediaSender, Long)) As cMediaSender
        If initialized = False Then Return Nothing
        ' The sender is returned as the cMediaSender base type, so callers reach it only through
        ' the base members.
        Return New cTCPSender(sendsocket, synchronous, connectionid, ondisconnected)
    End Function

    Public Function CreateTCPReceiver(address As IPAddress, port As Integer, cloudserverid As Short) As cMediaReceiver
        If initialized = False Then Return Nothing
        Return New cTCPReceiver(address, port, cloudserverid)
    End Function

    Public Function CreateUDPSender(sendsocket As Socket) As cMediaSender
        If initialized = False Then Return Nothing
        Return New cUDPSender(sendsocket)
    End Function

    Public Function CreateUDPReceiver(localendpoint As IPEndPoint, remoteendpoint As IPEndPoint) As cMediaReceiver
        If initialized = False Then Return Nothing
        Return New cUDPReceiver(localendpoint, remoteendpoint, globaltimer)
    End Function

    ''' <summary>
    ''' Read without locking by every Create call.
    ''' </summary>
    Private initialized As Boolean
    Private globaltimer As MainTimer

End Class
