''' <summary>
''' Holds two strings: a detail text and an image value.
''' </summary>
Public Class Image

    Public Property Detail As String
    Public Property Image As String

End Class
