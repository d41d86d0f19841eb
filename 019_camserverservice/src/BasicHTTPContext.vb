Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' The settings the service's web server was started with: the plain and the TLS port, the
''' folder it serves and the path prefix that plain HTTP is redirected away from.
''' </summary>
Public Class BasicHTTPContext

    Public httpport As Integer
    Public httpsport As Integer
    Public rootpath As String
    Public sslpath As String
    Public certificate As X509Certificate2

    Public Sub New(ByVal localhttpport As Integer, ByVal localhttpsport As Integer, ByVal localrootpath As String, ByVal localsslpath As String, ByVal localcertificate As X509Certificate2)
        httpport = localhttpport
        httpsport = localhttpsport
        rootpath = localrootpath
        sslpath = localsslpath
        certificate = localcertificate
    End Sub

End Class
