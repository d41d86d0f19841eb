''' <summary>
''' An image record with a numeric id, the target of RapidImage.ToCoco.
''' </summary>
Public Class CocoImage
Inherits BaseImage

    Public Property id As Long

End Class
