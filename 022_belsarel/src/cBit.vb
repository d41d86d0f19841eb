Option Explicit On
Option Strict On

''' <summary>
''' Big-endian integer helpers: the byte at startindex is always the most significant. Each caller
''' must give an array with enough bytes from startindex, or indexing throws.
''' </summary>
Public Class cBit
    ' <summary>
    ' converts bytearray data to 2bytes big endian integer
    ' </summary>
    ' <param name="data">bytearray with atleast 2 bytes long</param>
    ' <param name="startindex">begining position</param>
    ' <returns>2 bytes long integer</returns>
    Public Shared Function Convert2(data As Byte(), startindex As Integer) As Integer
        Dim val As Integer = CInt(data(startindex))
        Dim val2 As Integer = CInt(data(startindex + 1))
        ' Result is 0 to 65535 and never negative. Example: bytes 12 34 (hex) give &H1234 = 4660.
        Return (val << 8) Or val2
    End Function
    ''' <summary>
    ''' Only the low 16 bits of value are written; higher bits are dropped. Example: &amp;H1234
    ''' stores 12 then 34 (hex).
    ''' </summary>
    Public Shared Sub ConvertBack2(data As Byte(), startindex As Integer, value As Integer)
        Dim val As Byte = CByte(value And &HFF)
        Dim val2 As Byte = CByte((value >> 8) And &HFF)
        data(startindex) = val2
        data(startindex + 1) = val
    End Sub
    ' <summary>
    ' converts bytearray data to 4bytes big endian integer
    ' </summary>
    ' <param name="data">bytearray with atleast 4 bytes long</param>
    ' <param name="startindex">begining position</param>
    ' <returns>4 bytes long integer</returns>
    Public Shared Function Convert4(data As Byte(), startindex As Integer) As UInteger
        Dim val As UInteger = CUInt(data(startindex))
        Dim val2 As UInteger = data(startindex + 1)
        Dim val3 As UInteger = data(startindex + 2)
        Dim val4 As UInteger = data(startindex + 3)
        ' Shifts are done on UInteger so a first byte of 80 (hex) or more stays positive, up to
        ' 4294967295.
        Return (val << 24) Or (val2 << 16) Or (val3 << 8) Or val4
    End Function
    Public Shared Sub ConvertBack4(data As Byte(), startindex As Integer, value As UInteger)
        Dim val As Byte = CByte(value And &HFF)
        Dim val2 As Byte = CByte((value >> 8) And &HFF)
        Dim val3 As Byte = CByte((value >> 16) And &HFF)
        Dim val4 As Byte = CByte((value >> 24) And &HFF)
        data(startindex) = val4
        data(startindex + 1) = val3
        data(startindex + 2) = val2
        data(startindex + 3) = val
    End Sub
    ' <summary>
    ' converts bytearray data to 8bytes big endian integer
    ' </summary>
    ' <param name="data">bytearray with atleast 8 bytes long</param>
    ' <param name="startindex">begining position</param>
    ' <returns>8 bytes long integer</returns>
    Public Shared Function Convert8(data As Byte(), startindex As Integer) As Long
        ' A first byte of 80 (hex) or more makes the result negative. ConvertBack8 writes the same
        ' bit pattern back.
        Dim val As Long = CUInt(data(startindex))
        Dim val2 As Long = data(startindex + 1)
        Dim val3 As Long = data(startindex + 2)
        Dim val4 As Long = data(startindex + 3)
        Dim val5 As Long = data(startindex + 4)
        Dim val6 As Long = data(startindex + 5)
        Dim val7 As Long = data(startindex + 6)
        Dim val8 As Long = data(startindex + 7)
        Return (val << 56) Or (val2 << 48) Or (val3 << 40) Or (val4 << 32) Or (val5 << 24) Or (val6 << 16) Or (val7 << 8) Or val8
    End Function
    Public Shared Sub ConvertBack8(data As Byte(), startindex As Integer, value As Long)
        Dim val As Byte = CByte(value And &HFF)
        Dim val2 As Byte = CByte((value >> 8) And &HFF)
        Dim val3 As Byte = CByte((value >> 16) And &HFF)
        Dim val4 As Byte = CByte((value >> 24) And &HFF)
        Dim val5 As Byte = CByte((value >> 32) And &HFF)
        Dim val6 As Byte = CByte((value >> 40) And &HFF)
        Dim val7 As Byte = CByte((value >> 48) And &HFF)
        Dim val8 As Byte = CByte((value >> 56) And &HFF)
        data(startindex) = val8
        data(startindex + 1) = val7
        data(startindex + 2) = val6
        data(startindex + 3) = val5
        data(startindex + 4) = val4
        data(startindex + 5) = val3
        data(startindex + 6) = val2
        data(startindex + 7) = val
    End Sub
End Class
