''' <summary>
''' How SQLiteData.Open opens its file. ReadWrite (1) opens for reading and writing and creates the
''' file when it is missing, as sqlite3_open does; a value without it opens the file read-only.
''' </summary>
Public Enum SQLiteOpenFlags
    ReadWrite = 1
End Enum
