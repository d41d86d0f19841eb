''' <summary>
''' Translates between short network model codes, their bit positions in a type mask and numeric
''' text ids, and holds shared lookup tables between data and global indexes.
''' </summary>
Public Class NeuralHelper
    Public Const NETWORKTYPECOUNT As Integer = 7
    Public Const DATACOUNT As Integer = 4

    Private networkmodels As String() = New String(NETWORKTYPECOUNT - 1) {"SD", "PR", "VR", "FD", "FR", "WD", "CD"}
    Private networkindexes As Integer() = New Integer(NETWORKTYPECOUNT - 1) {0, 3, 6, 1, 2, 4, 5}
    Private networkusertexts As Integer() = New Integer(NETWORKTYPECOUNT - 1) {10, 13, 16, 11, 12, 14, 15}
    ''' <summary>
    ''' networkdatatoglobalmap and networkglobaltodatamap invert each other: data index 2 maps to
    ''' global 4 and back to 2, while globals 2 and 3 have no data index (-1).
    ''' </summary>
    Public Shared networkdatatoglobalmap As Integer() = {0, 1, 4, 5}
    Public Shared networkglobaltodatamap As Integer() = {0, 1, -1, -1, 2, 3}
    Public Shared networkdepends As Boolean() = {False, False, True, True, False, False, True, True}

    Public Function GetTypeText(type As Integer) As String
        Dim text As String = ""
        For n = 0 To networkmodels.Length - 1
            ' Each code is listed when its bit is set, in networkmodels order; a mask of 9 (bits 0
            ' and 3) yields "SD PR".
            If ((type >> networkindexes(n)) And 1) = 1 Then
                text += networkmodels(n) + " "
            End If
        Next
        Return text.TrimEnd()
    End Function

    Public Function GetText(model As String) As Integer
        ' An unknown model gives -1 from IndexOf, and indexing with it throws.
        Dim index = Array.IndexOf(networkmodels, model)
        Return networkusertexts(index)
    End Function

    Public Function CanBenchmark(typetext As String) As Boolean
        Dim piccount As Integer
        Dim singles = typetext.Split(Chr(32))
        For n = 0 To singles.Length - 1
            If singles(n).EndsWith("D") Then piccount += 1
        Next
        ' True only when exactly one space-separated token ends in "D": "SD PR" counts one and
        ' passes, while "SD FD" counts two and fails.
        Return (piccount = 1)
    End Function

End Class
