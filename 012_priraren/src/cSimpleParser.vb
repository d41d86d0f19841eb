''' <summary>
''' Makes generic page fetching available as events on top of the inherited HTTP machinery. GetURL
''' starts a GET through executeget, and the base class's result and data callbacks are passed on
''' unchanged as the PageResult and PageData events. Data from the attached stream is discarded, so
''' only explicitly requested pages reach subscribers. The constructors differ only in the address,
''' credentials, timeout and buffer size they hand to the base class. The parameterless one uses an
''' empty address and empty credentials with the 25-second timeout.
''' </summary>
Public Class cSimpleParser
    Inherits cHTTPParser

    Public Event PageResult(ByVal clientcontext As Int16, ByVal command As String, ByVal result As Integer, ByVal userdata As Object)
    Public Event PageData(ByVal clientcontext As Int16, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    Const HTTPTIMEOUT As Integer = 25000 'is also used as socket polling and connection attempt timeout & timeout to download a page (also see read/write timeout)
    Const HTTPCACHESIZE As Integer = 1024 'buffers 1024 bytes of page data

    Public Sub New()
        'used by clientcontext to generate web requests (but does not auto-start monitoring)
        MyBase.New("", "", "", HTTPTIMEOUT, HTTPCACHESIZE, False, 0, False)
    End Sub

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer)
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False)
    End Sub

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal cachesize As Integer, ByVal usessl As Integer)
        MyBase.New(address, username, password, timeout, cachesize, False, usessl, False)
    End Sub

    ''' <summary>
    ''' Unlike the other overload, this one takes credentials per call and fixes the clientcontext
    ''' at -2, with an empty command and no userdata.
    ''' </summary>
    Public Sub GetURL(ByVal page As String, ByVal username As String, ByVal password As String)
        executeget(-2, page, "", False, Nothing, Nothing, username, password)
    End Sub

    ''' <summary>
    ''' Passes no custom headers and empty credentials; waitfordata and userdata go straight to
    ''' executeget.
    ''' </summary>
    Public Sub GetURL(ByVal clientcontext As Int16, ByVal page As String, ByVal command As String, ByVal waitfordata As Boolean, ByVal userdata As Object)
        executeget(clientcontext, page, command, waitfordata, userdata, Nothing, "", "")
    End Sub

    Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        'ignore attached data
    End Sub

    Protected Overrides Sub onexecuteresult(ByVal clientcontext As Int16, ByVal command As String, ByVal result As Integer, ByVal userdata As Object, ByVal httpstatus As Integer, ByVal response As System.Net.HttpWebResponse)
        RaiseEvent PageResult(clientcontext, command, result, userdata)
    End Sub

    Protected Overrides Sub executedatacallback(ByVal clientcontext As Int16, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        RaiseEvent PageData(clientcontext, command, data, datasize, userdata)
    End Sub
End Class
