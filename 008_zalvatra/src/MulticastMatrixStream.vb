' Forwards samples over UDP through a sender that netmanager creates in Open, so netmanager must
' be assigned before Open; Close closes that sender.
Imports System.Net.Sockets
Imports belnotec

Public Class MulticastMatrixStream : Inherits BaseMatrixStream

    Public Sub New(timer As dalbemex.MainTimer)

        MyBase.New(timer)

        streamtype = 1

    End Sub

    Public Sub Open(socket As Socket)

        connectionid = 0
        connected = True

        mediasender = netmanager.CreateUDPSender(socket)

    End Sub

    Public Overrides Sub Close()

        mediasender.Close()
        connected = False

    End Sub

    Public Overrides Sub HandleSample(sample As MediaSample)

        If sample.mediatype <> 0 Then
        Else
            If auditvideosample(sample.videosubtype) = False Then Exit Sub
        End If

        ' Only a failed mediatype 0 send sets keyframeflag, and the audit then refuses dependents
        ' until a starting subtype arrives.
        If mediasender.SendSample(sample) = False AndAlso sample.mediatype = 0 Then
            keyframeflag = True
        End If

    End Sub

End Class
