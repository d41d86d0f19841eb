''' <summary>
''' id is left to subclasses because its type differs per format.
''' </summary>
Public Class BaseImage

    Public Property file_name As String
    Public Property height As Integer
    Public Property width As Integer

End Class
