''' <summary>
''' Wraps a byte buffer with an offset and size. It either references received data directly or
''' builds a message in which bytes 2 to 9 hold a time interval and the rest copy a config array.
''' </summary>
Public Class WebDataChunk
    Public chunkdata() As Byte
    Public chunkoffset As Int32
    Public chunksize As Int32

    '-- Constructor for network stream
    Public Sub New(ByVal data() As Byte, ByVal size As Int32, ByVal offset As Int32)
        chunkdata = data
        chunksize = size
        chunkoffset = offset
    End Sub

    Public Sub New(ByVal timeinterval As Int64, ByVal config() As Byte)
        ' The upper bound 9 + length gives 10 + config length bytes, and bytes 0 and 1 stay zero.
        ReDim chunkdata(9 + config.Length)
        Buffer.BlockCopy(BitConverter.GetBytes(timeinterval), 0, chunkdata, 2, 8)
        For index As Int32 = 0 To config.Length - 1
            chunkdata(10 + index) = config(index)
        Next
        chunksize = chunkdata.Length
        chunkoffset = 0
    End Sub

End Class
