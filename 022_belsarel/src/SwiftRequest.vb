Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' state of one Swift client connection: receive buffer, parser state, the request being read,
''' its chunked upload and the response. The connection is kept alive, so ResetState makes it
''' ready for the next request.
''' </summary>
Public Class SwiftRequest
    ''' <summary>
    ''' size of one socket receive
    ''' </summary>
    Public Const RECEIVEDATASIZE As Integer = 204800
    ''' <summary>
    ''' the header is read at most 4 bytes at a time, so no read goes past its closing CRLFCRLF
    ''' </summary>
    Private Const HEADERREADSIZE As Integer = 4

    Public id As Long
    Public socket As Socket
    Public activitytimestamp As Long 'globaltimer.GetRelativeTimeStamp of the last receive
    Public receivedata() As Byte = New Byte(RECEIVEDATASIZE - 1) {}
    Public closecounter As Integer

    '*****************
    '***** PARSER ****

    ''' <summary>
    ''' 0 header text, 1 POST body, 2 chunk-size line, 3 chunk data plus its CRLF
    ''' </summary>
    Public parserstate As Integer
    Public parserbuffer() As Byte 'exactly parsercount bytes long
    Public parsercount As Integer 'bytes the current state wants
    Public parseroffset As Integer 'bytes the current state has so far

    '*******************
    '***** REQUEST *****

    Public receiveheaderstring As String = ""
    Public requestmethod As HTTPMETHOD
    Public requestheaders As Dictionary(Of String, String)
    Public requestqueries As Dictionary(Of String, String)
    Public requestpath As String
    Public requestquery As String
    Public requesthost As String
    Public requestport As String
    Public requestuseragent As String
    Public requestrangestart As Long
    Public requestrangeend As Long
    Public requestpostlength As Integer
    Public requestpostdata() As Byte

    '*****************
    '***** CHUNK *****

    Public chunkedtext As String = ""
    Public chunkedsize As Integer
    Public chunkedtotal As Long 'payload bytes of all chunks so far
    Public chunkcompleted As Boolean 'the zero-size last chunk has arrived

    '******************
    '***** UPLOAD *****

    Public uploadstream As FileStream
    Public uploadpath As String = ""
    Public uploadconsumed As Boolean 'the chunks are written to uploadstream

    '*****************
    '***** SWIFT *****

    Public swiftparts() As String
    Public swiftmaincontainer As String
    Public swiftsubcontainer As String
    Public swiftextension As String

    '********************
    '***** RESPONSE *****

    Public responsestatus As HTTPSTATUS
    Public responseclose As Boolean
    Public responsecontenttype As String = ""
    Public responsebody As String = ""
    Public responsebodydata() As Byte
    Public responsestring As String = ""
    Public responsedata() As Byte
    Public responseextraheaders As New Dictionary(Of String, String)

    ''' <summary>
    ''' a new connection starts by reading a request header
    ''' </summary>
    Public Sub New()
        NextState(0, HEADERREADSIZE)
    End Sub

    ''' <summary>
    ''' switches to state and waits for count more bytes in a parserbuffer of exactly count bytes
    ''' </summary>
    Public Sub NextState(state As Integer, count As Integer)
        parserstate = state
        parsercount = count
        parseroffset = 0
        If parserbuffer Is Nothing OrElse parserbuffer.Length <> count Then parserbuffer = New Byte(count - 1) {}
    End Sub

    ''' <summary>
    ''' ready for the next request on the same connection: request, chunk, upload and response
    ''' state are cleared and a new header is read
    ''' </summary>
    Public Sub ResetState()
        receiveheaderstring = ""
        requestpostlength = 0
        requestpostdata = Nothing
        ResetChunk()
        chunkedtotal = 0
        chunkcompleted = False
        uploadstream = Nothing
        uploadpath = ""
        uploadconsumed = False
        ResetResponse()
        NextState(0, HEADERREADSIZE)
    End Sub

    ''' <summary>
    ''' ready for the next chunk-size line
    ''' </summary>
    Public Sub ResetChunk()
        chunkedtext = ""
        chunkedsize = 0
    End Sub

    Public Sub ResetResponse()
        responsestatus = HTTPSTATUS.EMPTY
        responseclose = False
        responsecontenttype = ""
        responsebody = ""
        responsebodydata = Nothing
        responsestring = ""
        responsedata = Nothing
        responseextraheaders = New Dictionary(Of String, String)
    End Sub
End Class
