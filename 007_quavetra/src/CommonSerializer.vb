' Turns an ObjectData value into indented JSON, building fresh options with default escaping on
' each call.
Imports System.Text.Json
Imports belnotec

Public Module CommonSerializer


    Public Function SerializeObjectData(data As ObjectData) As String
        Dim options As JsonSerializerOptions = New JsonSerializerOptions With {.WriteIndented = True}
        Return JsonSerializer.Serialize(Of ObjectData)(data, options)
    End Function


End Module
