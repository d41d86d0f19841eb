Option Explicit On
Option Strict On

Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Class AxisBWSStoreAndRead
    Public Property StoreBookmarks As Boolean
    Public Property StoreReadSystemID As Boolean
    Public Property StoreUserIDKey As Boolean
End Class


Public Class AxisBWSCaps
    Public Property StoreAndRead As AxisBWSStoreAndRead

    Sub New()
        ' Creating the nested object here means a fresh instance serializes StoreAndRead as an
        ' object holding three false flags, not as null.
        Me.StoreAndRead = New AxisBWSStoreAndRead()
    End Sub

    Public Function ToJSON() As String
        ' Output is indented, and new options are built on each call.
        Return JsonSerializer.Serialize(Me, New JsonSerializerOptions With {.WriteIndented = True})
    End Function
End Class
