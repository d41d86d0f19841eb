Option Explicit On
Option Strict On

Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Security.Cryptography

Public Class CameraConfig
    Public Property Type As String
    Public Property Version As String
    Public Property FeatureLevel As String
    Public Property ServerData As String
    Public Property AdminData As String
    Public Property Signature As String

    Public Shared Function Recognize(data As String) As Boolean
        ' Searches for "CAMERA" only within the first 100 characters, capped at the string length,
        ' so a 40-character input is searched in full and a longer one only at its head.
        Return data.IndexOf("CAMERA", 0, Math.Min(data.Length, 100)) > -1
    End Function

    Public Shared Function FromJSON(data As String) As CameraConfig
        Try
            Return JsonSerializer.Deserialize(Of CameraConfig)(data)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks structure only, not the signature. In Visual Basic a Nothing string equals "", so
    ''' missing fields fail the same way as empty ones; FeatureLevel must also parse as an integer,
    ''' e.g. "3" passes and "3a" fails.
    ''' </summary>
    Public Function Verify() As Boolean
        If Type <> "CAMERA" Then
            Return False
        End If
        If Version = "" Then Return False
        If FeatureLevel = "" Then Return False
        Dim fl As Integer = 0
        If Not Integer.TryParse(FeatureLevel, fl) Then Return False
        If ServerData = "" Then Return False
        If AdminData = "" Then Return False
        Return True
    End Function

    Sub GenerateSignature()
        ' Fields are joined in a fixed order after a constant prefix, so changing that order or
        ' the prefix changes every signature.
        Dim s As String = "SIGNATURE_SECRET_PLACEHOLDER" + Type + Version + FeatureLevel + ServerData + AdminData
        Dim d As Byte() = hashdata(s)

        ' Generate base64 string
        Signature = Convert.ToBase64String(d)
    End Sub

    Function VerifySignature() As Boolean
        Dim oldsign As String = Me.Signature
        ' Overwrites Signature with the recomputed value; on a mismatch the stored value is put
        ' back, so a failed check leaves the object as it was.
        GenerateSignature()
        If Not fixedtimeequals(Me.Signature, oldsign) Then
            Me.Signature = oldsign
            Return False
        End If
        Return True
    End Function


    Public Function ToJSON() As String
        Return JsonSerializer.Serialize(Me)
    End Function

    Private Shared Function fixedtimeequals(a As String, b As String) As Boolean
        Dim x As Byte() = Encoding.UTF8.GetBytes(If(a, ""))
        Dim y As Byte() = Encoding.UTF8.GetBytes(If(b, ""))
        ' Starts from the length difference and ORs in each byte difference, walking all of x
        ' without stopping at the first mismatch; extra bytes in y are caught by the length term.
        Dim diff As Integer = x.Length Xor y.Length
        For i As Integer = 0 To x.Length - 1
            Dim yb As Integer = If(i < y.Length, CInt(y(i)), 0)
            diff = diff Or (CInt(x(i)) Xor yb)
        Next
        Return diff = 0
    End Function

    Private Function hashdata(input As String) As Byte()
        Dim sha1hash As New SHA1CryptoServiceProvider
        Dim md5hash As New MD5CryptoServiceProvider

        Dim b As Byte() = Encoding.UTF8.GetBytes(input)
        b = sha1hash.ComputeHash(b)
        b = md5hash.ComputeHash(b)

        sha1hash.Clear()
        md5hash.Clear()

        Return b
    End Function
End Class
