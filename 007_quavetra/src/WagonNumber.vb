''' <summary>
''' Holds raw and formatted wagon number text, a direction and a checksum.
''' </summary>
Public Class WagonNumber

    Public Property RawText() As String
    Public Property NiceText() As String
    Public Property Direction() As String
    Public Property CheckSum() As Integer

End Class
