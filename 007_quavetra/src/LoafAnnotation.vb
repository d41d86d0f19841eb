''' <summary>
''' Extends a COCO annotation with an ignore flag and two extra box arrays.
''' </summary>
Public Class LoafAnnotation
Inherits CocoAnnotation

    Public Property ignore As Integer
    Public Property ritbox As Single()
    Public Property rotated_box As Single()

End Class
