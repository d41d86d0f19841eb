''' <summary>
''' Holds one object-source entry identified by sourceid. ObjectSourceList looks up and removes
''' entries by that id, and removal matches every entry, since the list can hold the same id more
''' than once.
''' </summary>
Public Class BaseObjectSource
    Public sourceid As Integer
    Public eventdata As String
    Public eventuuid As String
    Public forcenew As Boolean
    Public timestamp As Long
    Public removeflag As Boolean
End Class

Public Class ObjectSourceList
    Inherits List(Of BaseObjectSource)

    Public Function ContainsSource(ByVal id As Integer) As Boolean
        For Each sourceobject As BaseObjectSource In Me
            If sourceobject.sourceid = id Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub RemoveAllSources(ByVal sourceid As Integer)
        RemoveAll(Function(item) item.sourceid = sourceid)
    End Sub

End Class
