' Converts DateTime values to and from UTC tick counts and declares the per-row callback types
' passed down by SQLiteSplitData; each callback can write back a cancel flag.
Imports solrenor

Public Module mASQL

    Public Function DateToLong(mydate As DateTime) As Long
        Return mydate.ToUniversalTime.Ticks
    End Function

    Public Function LongToDate(value As Long) As DateTime
        ' New DateTime(value) has Kind Unspecified, which ToLocalTime treats as UTC, so this
        ' reverses DateToLong.
        Return New DateTime(value).ToLocalTime
    End Function

    Public Function StringToDate(value As String) As DateTime
        Return New DateTime(Converter.ToLong(value)).ToLocalTime
    End Function

    Public Delegate Sub TextDataCallback(row() As String, ByRef cancel As Boolean)
    Public Delegate Sub ItemDataCallback(row() As SQLiteItem, ByRef cancel As Boolean)
End Module
