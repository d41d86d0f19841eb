' Holds the state of one HTTP connection in public fields: the socket and optional secure stream,
' receive buffers and parse flags, the parsed request, and the pieces of the response. Apart from
' the constructor setting isencrypted, the class has no behaviour, and callers read and write the
' fields directly.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports solrenor
Imports System.Net.Security

Public Class cHTTPRequest
    Public Const RECEIVEDATASIZE As Integer = 4096
    Public Const FILEBUFFERSIZE As Integer = 1024 * 100
    Public isencrypted As Boolean
    Public socket As Socket
    Public iswebsocket As Boolean
    Public isdlnastreamsocket As Boolean
    ''' <summary>
    ''' A VB array bound is the upper index, so RECEIVEDATASIZE - 1 gives exactly 4096 bytes.
    ''' </summary>
    Public receivedata(RECEIVEDATASIZE - 1) As Byte
    Public receiveheaderstring As String
    Public receivememorystream As New MemoryStream
    Public receiveheaderparsed As Boolean
    Public receivefinished As Boolean
    Public responsedata() As Byte
    Public responsedatasent As Integer
    ''' <summary>
    ''' The handle is created unsignalled.
    ''' </summary>
    Public confirmhandle As New ManualResetEvent(False)
    Public closecounter As Integer
    Public requestmethod As HTTPMETHOD
    Public requestpath As String
    Public requestquery As String
    Public requestquerydictionary As Dictionary(Of String, String)
    Public requesthost As String
    Public requestport As String
    Public requestuseragent As String
    Public requestrangestart As Long
    Public requestrangeend As Long
    Public requestpostoffset As Integer
    Public requestpostlength As Integer
    Public requestpostdata() As Byte
    Public responseresource As String
    Public responsestatus As HTTPSTATUS
    ''' <summary>
    ''' These fields start as empty strings, while the other String fields start as Nothing.
    ''' </summary>
    Public responselocation As String = ""
    Public responsecontenttype As String = ""
    Public responsecontentlength As String = ""
    Public responsestring As String
    Public responseextraheaders As Dictionary(Of String, String)
    Public activepage As Boolean
    Public activehypertext As String
    Public activedata() As Byte
    Public activedatasent As Integer
    Public filestream As FileStream
    Public filesize As Long
    Public fileoffset As Integer
    Public filedata() As Byte
    Public filedatasize As Integer
    Public filedatasent As Integer
    Public resourcesize As Long
    Public resourcedata() As Byte
    Public resourcedatasent As Integer
    Public resourceforcetype As String
    ''' <summary>
    ''' Starts at -1, while every other numeric field starts at 0.
    ''' </summary>
    Public prelanguageused As Integer = -1
    Public websocketorigin As String
    Public websocketkey As String
    Public socketstream As BaseSocketStream
    Public sslstream As SslStream
    ''' <summary>
    ''' Only isencrypted is set here; arrays, dictionaries and streams without initializers stay
    ''' Nothing.
    ''' </summary>
    Public Sub New(encrypted As Boolean)
        isencrypted = encrypted
    End Sub
End Class
