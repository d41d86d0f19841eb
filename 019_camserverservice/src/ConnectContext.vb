''' <summary>
''' One subscription of a desktop client: the commander context of its connection and the
''' connection id the client gave the subscription. Two of them are equal when both match, so
''' a HashSet holds a subscription once.
''' </summary>
Public Class ConnectContext

    Public context As Short
    Public connection As Long

    Public Sub New()
    End Sub

    Public Sub New(ByVal context As Short, ByVal connection As Long)
        Me.context = context
        Me.connection = connection
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As ConnectContext = TryCast(obj, ConnectContext)
        Return other IsNot Nothing AndAlso other.context = context AndAlso other.connection = connection
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (CInt(context) << 16) Xor connection.GetHashCode
    End Function

End Class
