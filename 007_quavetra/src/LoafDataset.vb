' Has the same shape as the COCO dataset but holds annotations with extra box fields; it writes
' indented JSON and maps file names to images and image ids to annotation lists.
Imports System.Text.Json


Public Class LoafDataset
Inherits BaseDataset

    Public Property annotations As LoafAnnotation()
    Public Property images As CocoImage()

    Public Overloads Function ToJSON() As String
        Return JsonSerializer.Serialize(Of LoafDataset)(Me, Me.options)
    End Function

    Public Function GetFileMap() As SortedDictionary(Of String, CocoImage)
        Dim ret As New SortedDictionary(Of String, CocoImage)

        For Each img In images
            ' A duplicate file name makes Add throw.
            ret.Add(img.file_name, img)
        Next

        Return ret
    End Function

    Public Function GetAnnotationMap() As SortedDictionary(Of Long, List(Of LoafAnnotation))
        Dim ret As New SortedDictionary(Of Long, List(Of LoafAnnotation))
        Dim retlist As List(Of LoafAnnotation) = Nothing

        For Each ann In annotations
            ' The first time an id appears, its list is created; later annotations for that id are
            ' appended in array order.
            If Not ret.TryGetValue(ann.image_id, retlist) Then
                retlist = New List(Of LoafAnnotation)
                ret.Add(ann.image_id, retlist)
            End If
            retlist.Add(ann)
        Next

        Return ret
    End Function

End Class
