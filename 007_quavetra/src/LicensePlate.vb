''' <summary>
''' Holds raw and formatted plate text along with its country and direction.
''' </summary>
Public Class LicensePlate

    Public Property RawText() As String
    Public Property NiceText() As String
    Public Property Country() As String
    Public Property Direction() As String

End Class
