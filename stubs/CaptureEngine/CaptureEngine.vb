' Stand-in for the native engine of the local capture cards (brand 200), which no package serves and
' whose hardware this machine lacks. It finds no capture card, so it refuses every channel a
' CaptureParser asks for and no frame ever arrives. It holds only what sServer and CaptureParser call:
' Status (handed to every capture parser) and Close.
Public Class CaptureEngine

    Public ReadOnly Status As New CaptureStatus

    Public Sub Close()
        Status.Close()
    End Sub

End Class

' The engine's shared state: the cards it found and the channels parsers registered on them. The
' engine hands each registered channel its encoded frames as (sample subtype, data).
Public Class CaptureStatus

    Public Delegate Sub FrameHandler(mediasubtype As Short, data() As Byte)

    Private cardcount As Integer                                    'capture cards found (none here)
    Private handlers As New Dictionary(Of Integer, FrameHandler)    'card * 256 + channel
    Private closed As Boolean

    Public Function Register(cardid As Integer, channelindex As Integer, gpuindex As Integer, framerate As Integer, bitrate As Integer, handler As FrameHandler) As Boolean
        SyncLock handlers
            If closed OrElse cardid >= cardcount Then Return False
            handlers(cardid * 256 + channelindex) = handler
        End SyncLock
        Return True
    End Function

    Public Sub Unregister(cardid As Integer, channelindex As Integer)
        SyncLock handlers
            handlers.Remove(cardid * 256 + channelindex)
        End SyncLock
    End Sub

    Friend Sub Close()
        SyncLock handlers
            closed = True
            handlers.Clear()
        End SyncLock
    End Sub

End Class
