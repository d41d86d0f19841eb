''' <summary>
''' Decodes the first two bytes of a WebSocket frame header into flags, opcode and the seven-bit
''' length field. It returns Nothing for unmasked frames and for control frames that are fragmented
''' or claim more than 125 bytes.
''' </summary>
Public Class cWebSocketHeader
    Public isfinal As Boolean
    Public isrsvset As Boolean
    Public opcode As WEBSOCKETOPCODE
    Public ismasked As Boolean
    Public payloadsize As Integer
    Public iscontrol As Boolean

    Public Shared Function FromBytes(ByVal data As Byte()) As cWebSocketHeader
        Dim newheader As New cWebSocketHeader

        newheader.isfinal = (data(0) >> 7) = 1
        newheader.isrsvset = (data(0) And &H7F) >> 4 > 0
        newheader.opcode = CByte(data(0) And &HF)

        newheader.ismasked = (data(1) >> 7) = 1
        ' Holds only the seven-bit field, so 126 and 127 are kept as they are. Bytes 81 85 hex
        ' decode as final, opcode 1, masked, length 5.
        newheader.payloadsize = (data(1) And &H7F)

        newheader.iscontrol = (newheader.opcode >= 8 And newheader.opcode <= 15)

        'Test for unsupported message structures and return null to indicate non-support
        If (Not newheader.ismasked) Then Return Nothing

        If (newheader.iscontrol) Then
            If (Not newheader.isfinal Or newheader.payloadsize > 125) Then Return Nothing
        End If

        Return newheader

    End Function

End Class
