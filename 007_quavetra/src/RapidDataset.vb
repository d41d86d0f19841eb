' Holds images and annotations that link by string ids, writes them as indented JSON, and indexes
' images by file name and annotations by their string image id.
Imports System.Text.Json


Public Class RapidDataset
Inherits BaseDataset

    Public Property annotations As RapidAnnotation()
    Public Property images As RapidImage()

    Public Overloads Function ToJSON() As String
        Return JsonSerializer.Serialize(Of RapidDataset)(Me, Me.options)
    End Function

    Public Function GetFileMap() As SortedDictionary(Of String, RapidImage)
        Dim ret As New SortedDictionary(Of String, RapidImage)

        For Each img In images
            ' Each file name must be unique, or Add throws.
            ret.Add(img.file_name, img)
        Next

        Return ret
    End Function

    Public Function GetAnnotationMap() As SortedDictionary(Of String, List(Of RapidAnnotation))
        Dim ret As New SortedDictionary(Of String, List(Of RapidAnnotation))
        Dim retlist As List(Of RapidAnnotation) = Nothing

        For Each ann In annotations
            ' String keys sort by the default comparer, and each key's list keeps the order of the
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
