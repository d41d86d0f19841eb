' Reads a bare JSON array of annotations into a dataset and groups the annotations by their string
' image id.
Imports System.Text.Json

Public Class FridaDataset

    Public Property annotations As RapidAnnotation()

    Public Shared Function FromJson(ByVal data As String) As FridaDataset
        Dim ret As New FridaDataset
        Try
            ' The text must be a top-level array, not an object; any failure returns Nothing.
            ret.annotations = JsonSerializer.Deserialize(Of RapidAnnotation())(data, CType(Nothing, JsonSerializerOptions))
        Catch ex As Exception
            Return Nothing
        End Try
        Return ret
    End Function

    Public Function GetAnnotationMap() As SortedDictionary(Of String, List(Of RapidAnnotation))
        Dim ret As New SortedDictionary(Of String, List(Of RapidAnnotation))
        Dim retlist As List(Of RapidAnnotation) = Nothing

        For Each ann In annotations
            ' Keys sort by the default string comparer, and each list keeps the order of the
            ' array.
            If Not ret.TryGetValue(ann.image_id, retlist) Then
                retlist = New List(Of RapidAnnotation)
                ret.Add(ann.image_id, retlist)
            End If
            retlist.Add(ann)
        Next

        Return ret
    End Function

End Class
