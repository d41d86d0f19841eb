''' <summary>
''' Reads and writes integers of 2, 3, 4 and 8 bytes in big-endian order, most significant byte
''' first, at a given offset in a byte array. The 2, 4 and 8 byte writers reverse their matching
''' readers. Nothing checks bounds, so startindex plus the width must fit in the array.
''' </summary>
Public Class BitHelper

    ''' <summary>
    ''' Keeps only the low 16 bits: 0x12345 is written as 0x23, 0x45.
    ''' </summary>
    Public Shared Sub ConvertBack2(ByVal data() As Byte, ByVal startindex As Integer, ByVal value As Integer)
        Dim value1 As Byte = value And &HFF
        Dim value2 As Byte = (value >> 8) And &HFF
        data(startindex) = value2
        data(startindex + 1) = value1
    End Sub

    ''' <summary>
    ''' Example: bytes 0x12 and 0x34 give 0x1234 (4660); the result is always 0 to 65535.
    ''' </summary>
    Public Shared Function Convert2(ByVal data() As Byte, ByVal startindex As Integer) As Integer
        Dim oct1 As Integer = data(startindex)
        Dim oct2 As Integer = data(startindex + 1)
        Dim value As Integer = (oct1 << 8) Or oct2
        Return value
    End Function

    Public Shared Sub ConvertBack4(ByVal data() As Byte, ByVal startindex As Integer, ByVal value As UInt32)
        Dim value1 As Byte = value And &HFF
        Dim value2 As Byte = (value >> 8) And &HFF
        Dim value3 As Byte = (value >> 16) And &HFF
        Dim value4 As Byte = (value >> 24) And &HFF
        data(startindex) = value4
        data(startindex + 1) = value3
        data(startindex + 2) = value2
        data(startindex + 3) = value1
    End Sub

    ''' <summary>
    ''' The bytes are widened to UInt32 before shifting, so moving the top byte left by 24 cannot
    ''' overflow.
    ''' </summary>
    Public Shared Function Convert4(ByVal data() As Byte, ByVal startindex As Integer) As UInt32
        Dim oct1 As UInt32 = data(startindex)
        Dim oct2 As UInt32 = data(startindex + 1)
        Dim oct3 As UInt32 = data(startindex + 2)
        Dim oct4 As UInt32 = data(startindex + 3)
        Dim value As UInt32 = (oct1 << 24) Or (oct2 << 16) Or (oct3 << 8) Or oct4
        Return value
    End Function

    ''' <summary>
    ''' The result is signed, so a first byte of 0x80 or more gives a negative number; ConvertU8
    ''' reads the same bytes as unsigned.
    ''' </summary>
    Public Shared Function Convert8(ByVal data() As Byte, ByVal startindex As Integer) As Int64
        Dim oct1 As UInt64 = data(startindex)
        Dim oct2 As Int64 = data(startindex + 1)
        Dim oct3 As Int64 = data(startindex + 2)
        Dim oct4 As Int64 = data(startindex + 3)
        Dim oct5 As Int64 = data(startindex + 4)
        Dim oct6 As Int64 = data(startindex + 5)
        Dim oct7 As Int64 = data(startindex + 6)
        Dim oct8 As Int64 = data(startindex + 7)
        Dim value As Int64 = (CLng(oct1) << 56) Or (oct2 << 48) Or (oct3 << 40) Or (oct4 << 32) Or (oct5 << 24) Or (oct6 << 16) Or (oct7 << 8) Or oct8
        Return value
    End Function

    ''' <summary>
    ''' Writes the two's-complement bytes, so -1 becomes eight 0xFF bytes.
    ''' </summary>
    Public Shared Sub ConvertBack8(ByVal data() As Byte, ByVal startindex As Integer, ByVal value As Int64)
        Dim value1 As Byte = value And &HFF
        Dim value2 As Byte = (value >> 8) And &HFF
        Dim value3 As Byte = (value >> 16) And &HFF
        Dim value4 As Byte = (value >> 24) And &HFF
        Dim value5 As Byte = (value >> 32) And &HFF
        Dim value6 As Byte = (value >> 40) And &HFF
        Dim value7 As Byte = (value >> 48) And &HFF
        Dim value8 As Byte = (value >> 56) And &HFF
        data(startindex) = value8
        data(startindex + 1) = value7
        data(startindex + 2) = value6
        data(startindex + 3) = value5
        data(startindex + 4) = value4
        data(startindex + 5) = value3
        data(startindex + 6) = value2
        data(startindex + 7) = value1
    End Sub

    Public Shared Function ConvertU8(ByVal data() As Byte, ByVal startindex As Integer) As UInt64
        Dim oct1 As UInt64 = data(startindex)
        Dim oct2 As UInt64 = data(startindex + 1)
        Dim oct3 As UInt64 = data(startindex + 2)
        Dim oct4 As UInt64 = data(startindex + 3)
        Dim oct5 As UInt64 = data(startindex + 4)
        Dim oct6 As UInt64 = data(startindex + 5)
        Dim oct7 As UInt64 = data(startindex + 6)
        Dim oct8 As UInt64 = data(startindex + 7)
        Dim value As UInt64 = (oct1 << 56) Or (oct2 << 48) Or (oct3 << 40) Or (oct4 << 32) Or (oct5 << 24) Or (oct6 << 16) Or (oct7 << 8) Or oct8
        Return value
    End Function

    ''' <summary>
    ''' Writes only the low 24 bits; no 3-byte reader exists in this class.
    ''' </summary>
    Public Shared Sub ConvertBack3(ByVal data() As Byte, ByVal startindex As Integer, ByVal value As Integer)
        Dim value1 As Byte = value And &HFF
        Dim value2 As Byte = (value >> 8) And &HFF
        Dim value3 As Byte = (value >> 16) And &HFF
        data(startindex) = value3
        data(startindex + 1) = value2
        data(startindex + 2) = value1
    End Sub
End Class
