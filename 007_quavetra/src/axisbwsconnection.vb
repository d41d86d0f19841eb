Option Explicit On
Option Strict On

Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' Plain settings holder whose only behavior is ToJSON, which writes every public property.
''' </summary>
Public Class AxisBWSConnection
    Public Property ConnectionFileVersion As String
    Public Property SiteName As String
    Public Property ApplicationName As String
    Public Property ApplicationVersion As String
    Public Property AuthenticationTokenURI As String()
    Public Property BlobAPI As String
    Public Property BlobAPIKey As String
    Public Property BlobAPIUserName As String
    Public Property ContainerType As String
    Public Property WantEncryption As Boolean
    Public Property PublicKey As String
    Public Property PublicKeyId As String
    Public Property FullStoreAndReadSupport As Boolean

    Public Function ToJSON() As String
        ' Default options keep nulls, so unset strings are written as null, and
        ' AuthenticationTokenURI becomes a JSON array or null; output is indented.
        Return JsonSerializer.Serialize(Me, New JsonSerializerOptions() With {.WriteIndented = True})
    End Function
End Class
