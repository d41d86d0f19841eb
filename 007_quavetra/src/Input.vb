''' <summary>
''' Carries one integer, Number, with no behavior of its own.
''' </summary>
Public Class Input

    Public Property Number() As Integer

End Class
