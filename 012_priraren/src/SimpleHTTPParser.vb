' Wraps HTTPParser so callers get request results and response data as events instead of
' overriding its callbacks. The constructors forward their arguments to the base constructor,
' using HTTPCACHESIZE unless a cache size is given. The other base arguments are fixed: the two
' False flags and, where absent, an empty address and credentials, timeout 0 and usessl 0. GetURL
' and PostURL pass requests to the base executeget and executepost. The base then calls
' onexecuteresult and executedatacallback, which raise the matching events.
Imports belnotec
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Net

Public Class SimpleHTTPParser
    Inherits HTTPParser

    Public Event PageResult(ByVal clientcontext As Short, ByVal command As String, ByVal result As Integer, ByVal userdata As Object)
    Public Event PageResultHeaders(ByVal clientcontext As Short, ByVal command As String, ByVal result As Integer, ByVal userdata As Object, ByVal headers As WebHeaderCollection)
    Public Event PageData(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    Const HTTPCACHESIZE = 4096

    Public Sub New(ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback)
        ' The address, credentials and timeout are left empty or zero, so this parser is meant for
        ' the GetURL and PostURL overloads that supply a full page and credentials.
        MyBase.New("", "", "", 0, HTTPCACHESIZE, False, 0, False, deviceid, callback)
    End Sub

    Public Sub New(ByVal deviceid As Short, ByVal timeout As Integer, ByVal callback As DeviceCertificateCallback)
        MyBase.New("", "", "", timeout, HTTPCACHESIZE, False, 0, False, deviceid, callback)
    End Sub

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback)
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False, deviceid, callback)
    End Sub

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal cachesize As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback)
        MyBase.New(address, username, password, timeout, cachesize, False, usessl, False, deviceid, callback)
    End Sub

    ''' <summary>
    ''' Uses the fixed client context -2 with an empty command and no userdata, so event handlers
    ''' can tell these calls apart from context-based requests.
    ''' </summary>
    Public Sub GetURL(ByVal page As String, ByVal username As String, ByVal password As String, ByVal canzerodeviceid As Boolean)
        executeget(-2, page, "", False, Nothing, Nothing, canzerodeviceid, username, password)
    End Sub

    Public Sub GetURL(ByVal clientcontext As Short, ByVal page As String, ByVal command As String, ByVal waitfordata As Boolean, ByVal userdata As Object, ByVal canzerodeviceid As Boolean)
        executeget(clientcontext, page, command, waitfordata, userdata, Nothing, canzerodeviceid, "", "")
    End Sub

    Public Sub PostURL(ByVal page As String, ByVal username As String, ByVal password As String, ByVal postdata As String, ByVal canzerodeviceid As Boolean)
        executepost(-2, page, "", postdata, canzerodeviceid, username, password)
    End Sub

    ''' <summary>
    ''' Overridden with an empty body, so this class reports no data for this base callback.
    ''' </summary>
    Protected Overrides Sub attachdatacallback(ByVal [state] As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
    End Sub

    ''' <summary>
    ''' PageResult is raised before PageResultHeaders. The headers are Nothing when the base passes
    ''' no response.
    ''' </summary>
    Protected Overrides Sub onexecuteresult(ByVal clientcontext As Short, ByVal command As String, ByVal result As Integer, ByVal userdata As Object, ByVal httpstatus As Integer, ByVal response As System.Net.HttpWebResponse)
        RaiseEvent PageResult(clientcontext, command, result, userdata)
        RaiseEvent PageResultHeaders(clientcontext, command, result, userdata, If(response IsNot Nothing, response.Headers, Nothing))
    End Sub

    Protected Overrides Sub executedatacallback(ByVal [state] As HTTPParserState, ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        RaiseEvent PageData(clientcontext, command, data, datasize, userdata)
    End Sub
End Class
