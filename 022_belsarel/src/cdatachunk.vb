''' <summary>
''' Holds a byte array together with a size and an offset. The Long constructor builds a 10-byte
''' buffer: bytes 0 and 1 stay zero, and the eight BitConverter bytes of the value fill indices 2 to
''' 9.
''' </summary>
Public Class cDataChunk


    Public data As Byte()
    Public offset As Integer
    Public size As Integer

    Public Sub New(data As Byte(), size As Integer, offset As Integer)
        Me.data = data
        Me.size = size
        Me.offset = offset
    End Sub

    Public Sub New(timeinterval As Long)

        data = New Byte(9) {}

        Dim arr() As Byte = BitConverter.GetBytes(timeinterval)
        Buffer.BlockCopy(arr, 0, data, 2, 8)

        size = 10
        offset = 0

    End Sub


End Class
