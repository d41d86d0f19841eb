' Forwards samples over one TCP connection through a sender that netmanager creates in Open. When
' that sender reports a disconnect, Disconnected is raised on a thread-pool thread with stream 0.
Imports System.Net.Sockets
Imports belnotec
Imports pelbera

Public Class UnicastMatrixStream : Inherits BaseMatrixStream

    Public Sub New(timer As dalbemex.MainTimer)

        MyBase.New(timer)

        streamtype = 1

    End Sub

    Public Sub Open(socket As Socket, id As Long)

        connectionid = id
        connected = True

        mediasender = netmanager.CreateTCPSender(socket, False, connectionid, AddressOf ondisconnectedhandler)

    End Sub

    Public Overrides Sub HandleSample(sample As MediaSample)

        If sample.mediatype = 0 Then
            If auditvideosample(sample.videosubtype) = False Then Exit Sub
        End If

        ' Only a failed mediatype 0 send sets keyframeflag.
        If mediasender.SendSample(sample) = False AndAlso sample.mediatype = 0 Then
            keyframeflag = True
        End If

    End Sub

    Public Overrides Sub Close()

        ' Closes only the sender; connected is left unchanged.
        mediasender.Close()

    End Sub

    Private Sub ondisconnectedhandler(sender As cMediaSender, connectionid As Long)

        firedisconnectedevent(0)

    End Sub

End Class
