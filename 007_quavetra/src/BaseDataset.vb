' Base for the dataset classes: a shared category list, writer options that subclasses' ToJSON
' methods use, and a generic reader that returns Nothing on any parse failure.
Imports System.Text.Json
Imports System.Text.Encodings.Web


Public Class BaseDataset

    Public Property categories As CocoCategory()

    Protected options As JsonSerializerOptions = New JsonSerializerOptions With {.WriteIndented = True, .Encoder = JavaScriptEncoder.Create(Text.Unicode.UnicodeRanges.All)}

    Public Shared Function FromJson(Of t As BaseDataset)(ByVal data As String) As t
        Dim ret As t
        Try
            ' Passing Nothing makes the reader use default options.
            ret = JsonSerializer.Deserialize(Of t)(data, CType(Nothing, JsonSerializerOptions))
        Catch ex As Exception
            Return Nothing
        End Try
        Return ret
    End Function

End Class
