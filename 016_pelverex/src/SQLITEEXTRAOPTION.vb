''' <summary>
''' Switches passed to SetExtraOption; SQLiteSplitData forwards FLOATTOHALF to each SQLiteData it
''' opens.
''' </summary>
Public Enum SQLITEEXTRAOPTION
    FLOATTOHALF = 0
End Enum
