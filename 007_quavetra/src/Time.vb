''' <summary>
''' Pairs a numeric timestamp with its local text form.
''' </summary>
Public Class Time

    Public Property Timestamp() As Long
    Public Property LocalValue() As String

End Class
