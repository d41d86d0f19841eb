''' <summary>
''' image_id is left to subclasses because its type differs per format.
''' </summary>
Public Class BaseAnnotation

    Public Property id As Long ' (required)
    Public Property area As Single ' = w * h
    Public Property category_id As Integer ' (required)
    Public Property bbox As Single() ' ( x, y, w, h )
    Public Property iscrowd As Integer ' (required)

End Class
