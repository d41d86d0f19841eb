''' <summary>
''' A base annotation tied to its image by a numeric id.
''' </summary>
Public Class CocoAnnotation
Inherits BaseAnnotation

    Public Property image_id As Long

End Class
