''' <summary>
''' An annotation whose image link is a string; ToCoco copies its fields and swaps in a numeric
''' image id, sharing the same bbox array.
''' </summary>
Public Class RapidAnnotation
Inherits BaseAnnotation

    Public Property image_id As String

    Public Function ToCoco(ByVal newid As Long) As CocoAnnotation
        Dim ret As New CocoAnnotation
        ret.image_id = newid
        ret.id = Me.id
        ret.area = Me.area
        ret.category_id = Me.category_id
        ret.bbox = Me.bbox
        ret.iscrowd = Me.iscrowd
        Return ret
    End Function

End Class
