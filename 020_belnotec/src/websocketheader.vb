''' <summary>
''' Parses the first two bytes of a WebSocket frame into its flags, opcode and 7-bit length field.
''' It returns Nothing for unmasked frames and for control frames that are fragmented or longer than
''' 125 bytes.
''' </summary>
Public Class WebSocketHeader
    Public isfinal As Boolean
    Public isrsvset As Boolean
    Public opcode As WEBSOCKETOPCODE
    Public ismasked As Boolean
    Public payloadsize As Int32
    Public iscontrol As Boolean

    Public Shared Function FromBytes(ByVal data() As Byte) As WebSocketHeader
        ' payloadsize holds only the 7-bit field, so the values 126 and 127 mean an extended
        ' length follows, which is not read here. isrsvset is true when any of the three RSV bits
        ' is set.
        Dim header As New WebSocketHeader With {.isfinal = (data(0) >> 7) = &H1, .isrsvset = ((data(0) And &H7F) >> 4) > 0,
                                                .opcode = CType(data(0) And &HF, WEBSOCKETOPCODE), .ismasked = (data(1) >> 7) = &H1,
                                                .payloadsize = data(1) And &H7F}
        header.iscontrol = header.opcode >= 8 AndAlso header.opcode <= 15

        '-- We do support masked data
        If header.ismasked = False Then
            Return Nothing
        End If

        '-- Control messages cannot be fragmented, and payload cannot be greater than 125 bytes
        If header.iscontrol = True AndAlso (header.isfinal = False OrElse header.payloadsize > 125) Then
            Return Nothing
        End If

        Return header
    End Function

End Class
