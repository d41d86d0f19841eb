''' <summary>
''' One entry of a COCO "categories" list; BaseAnnotation.category_id refers to id.
''' </summary>
Public Class CocoCategory

    Public Property id As Integer
    Public Property name As String
    Public Property supercategory As String

End Class
