''' <summary>
''' An image with a string id; ToCoco copies its name and size into a CocoImage under a new numeric
''' id.
''' </summary>
Public Class RapidImage
Inherits BaseImage

    Public Property id As String

    Public Function ToCoco(newid As Long) As CocoImage
        Dim ret As New CocoImage
        ret.file_name = Me.file_name
        ret.height = Me.height
        ret.width = Me.width
        ret.id = newid
        Return ret
    End Function

End Class
