''' <summary>
''' The MySQL option values
''' </summary>
Friend Enum MySQLOptions
    ''' <summary>
    ''' Zero is the enum default, so an unassigned option value means no options.
    ''' </summary>
    CONone = 0
    ''' <summary>
    ''' Report the number of rows affected rather than the number of rows matched (more likely to be expected by end user)
    ''' </summary>
    COCalculateRows = 1
    ''' <summary>
    ''' Distinct rows cannot be return especially if blobs are involved
    ''' </summary>
    CODistinctRows = 2
End Enum
