' Holds COCO-style images and annotations, writes them back as indented JSON, and builds lookups
' from file name to image and from image id to that image's annotations.
Imports System.Text.Json


Public Class CocoDataset
Inherits BaseDataset

    Public Property annotations As CocoAnnotation()
    Public Property images As CocoImage()

    Public Overloads Function ToJSON() As String
        Return JsonSerializer.Serialize(Of CocoDataset)(Me, Me.options)
    End Function

    Public Function GetFileMap() As SortedDictionary(Of String, CocoImage)
        Dim ret As New SortedDictionary(Of String, CocoImage)

        For Each img In images
            ' A repeated file name makes Add throw, so every name must be unique.
            ret.Add(img.file_name, img)
        Next

        Return ret
    End Function

    Public Function GetAnnotationMap() As SortedDictionary(Of Long, List(Of CocoAnnotation))
        Dim ret As New SortedDictionary(Of Long, List(Of CocoAnnotation))
        Dim retlist As List(Of CocoAnnotation) = Nothing

        For Each ann In annotations
            ' Example: annotations with image ids 5, 3, 5 give {3: [second], 5: [first, third]}.
            If Not ret.TryGetValue(ann.image_id, retlist) Then
                retlist = New List(Of CocoAnnotation)
                ret.Add(ann.image_id, retlist)
            End If
            retlist.Add(ann)
        Next

        Return ret
    End Function

End Class
