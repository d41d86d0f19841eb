''' <summary>
''' Plain data holder pairing a Short ID with a Name string, without logic.
''' </summary>
Public Class Device

    Public Property ID() As Short
    Public Property Name() As String

End Class
