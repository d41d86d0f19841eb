Option Explicit On
Option Strict On

Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.Encodings.Web
Imports System.Text.Unicode

Public Class CameraImage
    Public Property ServerID As Short
    Public Property ServerName As String
    Public Property DeviceID As Short
    Public Property DeviceName As String
    Public Property DateTime As String
    Public Property Note As String

    ''' <summary>
    ''' The private field is not serialized; its encoder leaves non-ASCII text unescaped in ToJSON
    ''' output.
    ''' </summary>
    Private options As New JsonSerializerOptions() With {
            .WriteIndented = True,
            .Encoder = JavaScriptEncoder.Create(UnicodeRanges.All)
        }


    Public Sub New()
        makenullsempty()
    End Sub

    Public Shared Function FromJSON(data As String) As CameraImage
        Dim r As CameraImage
        Try
            r = JsonSerializer.Deserialize(Of CameraImage)(data)
        Catch ex As Exception
            Return Nothing
        End Try
        If r Is Nothing Then Return Nothing
        ' IDs outside ServerID 0–9999 or DeviceID 0–999 reject the whole object, e.g. DeviceID
        ' 1000 returns Nothing.
        If r.ServerID < 0 OrElse r.ServerID > 9999 Then Return Nothing
        If r.DeviceID < 0 OrElse r.DeviceID > 999 Then Return Nothing
        ' JSON null values override the constructor's defaults, so the empty-string pass runs
        ' again after deserializing.
        r.makenullsempty()
        Return r
    End Function

    Public Function ToJSON() As String
        Return JsonSerializer.Serialize(Me, options)
    End Function

    Private Sub makenullsempty()
        ' Writes the auto-property backing fields directly, so the four strings are never Nothing
        ' afterwards.
        _ServerName = If(_ServerName, "")
        _DeviceName = If(_DeviceName, "")
        _DateTime = If(_DateTime, "")
        _Note = If(_Note, "")
    End Sub
End Class
