''' <summary>
''' Reads the first two bytes of a WebSocket frame header. It returns Nothing for frames that are
''' unmasked, and for control frames that are not final or carry more than 125 payload bytes.
''' </summary>
Public Class cWebSocketHeader

    Public isfinal As Boolean
    Public isrsvset As Boolean
    Public opcode As WEBSOCKETOPCODE
    Public ismasked As Boolean
    Public payloadsize As Integer
    Public iscontrol As Boolean

    Public Shared Function FromBytes(data As Byte()) As cWebSocketHeader

        Dim o As New cWebSocketHeader

        o.isfinal = (data(0) >> 7) = 1
        ' Masking off the FIN bit makes this true when any of the three RSV bits is set.
        o.isrsvset = ((data(0) And 127) >> 4) > 0
        o.opcode = CByte(data(0) And 15)
        o.ismasked = (data(1) >> 7) = 1
        ' Holds only the 7-bit length field, so the values 126 and 127 are kept as read.
        o.payloadsize = data(1) And 127

        o.iscontrol = o.opcode >= &H8 And o.opcode <= &HF

        If Not o.ismasked Then Return Nothing

        If o.iscontrol Then
            If Not o.isfinal Then Return Nothing
            If o.payloadsize > 125 Then Return Nothing
        End If

        Return o

    End Function


End Class
