''' <summary>
''' One column of a row read by SQLiteData.RunResultItem. Every column gets an item: a blob column
''' fills rawdata, any other column fills textdata, and a SQL NULL leaves both Nothing.
''' </summary>
Public Class SQLiteItem
    Public isblob As Boolean
    Public textdata As String
    Public rawdata() As Byte
    Public Sub New(blob As Boolean)
        isblob = blob
    End Sub
End Class
