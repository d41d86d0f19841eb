''' <summary>
''' Plain data holder for a UUID, a Name and a Group, all kept as strings.
''' </summary>
Public Class Face

    Public Property UUID() As String
    Public Property Name() As String
    Public Property Group() As String

End Class
