Public Class CaptureHelper
    ''' <summary>
    ''' Upper bound is inclusive, so each index may run from 0 to 16.
    ''' </summary>
    Const MAXADDRESSBYTE As Integer = 16

    Public Shared Function ParseAddress(
            ByVal address As String,
            ByRef cardid As Integer,
            ByRef channelindex As Integer,
            ByRef gpuindex As Integer) As Boolean
        ' capt://0:0:4
        If Not address.StartsWith("capt://", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        ' Drops the seven-character prefix that was matched case-insensitively above.
        address = address.Substring(7)
        If address = "" Then
            Return False
        End If
        Dim components As String() = address.Split(New Char() {":"})
        If components.Length < 2 OrElse components.Length > 3 Then
            Return False
        End If
        ' Rejects empty parts such as "1::2", which still split into three items.
        For index = 0 To components.Length - 1
            If components(index) = String.Empty Then
                Return False
            End If
        Next

        If Not Integer.TryParse(components(0), cardid) Then
            Return False
        End If
        If cardid < 0 OrElse cardid > MAXADDRESSBYTE Then
            Return False
        End If
        If Not Integer.TryParse(components(1), channelindex) Then
            Return False
        End If
        If channelindex < 0 OrElse channelindex > MAXADDRESSBYTE Then
            Return False
        End If
        gpuindex = 0
        If components.Length = 3 Then
            If Not Integer.TryParse(components(2), gpuindex) Then
                Return False
            End If
            If gpuindex < 0 OrElse gpuindex > MAXADDRESSBYTE Then
                Return False
            End If
        End If
        Return True
    End Function
End Class
