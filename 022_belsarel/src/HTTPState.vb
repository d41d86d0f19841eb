Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports solrenor

''' <summary>
''' state of one client connection: request, response, file streaming and websocket or
''' event-stream fields
''' </summary>
Public Class HTTPState
	'handles HTTP requests
	Public Const RECEIVEDATASIZE As Integer = 4096
	''' <summary>
	''' 4096 * 25 = 102400 bytes, 25 times the receive buffer.
	''' </summary>
	Public Const FILEBUFFERSIZE As Integer = 4096 * 25
	Public isencrypted As Boolean 'if true, socket.Receive() will use TLS
	Public socket As Socket 'for TLS, socket will always be null, otherwise socket will be non-null
	Public iswebsocket As Boolean 'if true, a specific websocket will handle future communications
	Public isdlnastreamsocket As Boolean 'subset of websocket, obsolete, goes the main-duplex-websocket route now
	Public iseventstream As Boolean 'alternative to websocket

	'*******************
	'***** RECEIVE *****

	Public receivedata() As Byte = New Byte(RECEIVEDATASIZE - 1) {} 'buffer used to copy from socket buffers
	Public receiveheaderstring As String 'raw string containing entire http request header
	Public receivememorystream As New MemoryStream 'huge byte[] containing entire http payload (buffers continuously copied from byte[] receivedata)
	Public receiveheaderparsed As Boolean 'chunk: if true, all request header values should be parsed and this counter should be free of the header (note: request data contains both header and payload)
	Public receivefinished As Boolean 'chunk: if true, everything fully received

	'*******************
	'***** CONFIRM *****

	Public confirmhandle As New Threading.ManualResetEvent(False)
	Public closecounter As Integer

	'*******************
	'***** REQUEST *****

	Public requestmethod As HTTPMETHOD
	Public requestpath As String
	Public requestquery As String
	''' <summary>
	''' query names are case-insensitive too, so "ID" and "id" share one key
	''' </summary>
	Public requestqueries As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' keys compare with OrdinalIgnoreCase, so "Content-Type" and "content-type" land on the
	''' same entry
	''' </summary>
	Public requestheaderdictionary As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
	Public requesthost As String
	Public requestport As String
	Public requestuseragent As String
	''' <summary>
	''' Long so byte offsets beyond Integer.MaxValue (about 2 GB) still fit, matching filesize
	''' and fileoffset.
	''' </summary>
	Public requestrangestart As Long
	Public requestrangeend As Long
	Public requestpostoffset As Integer
	Public requestpostlength As Integer
	Public requestpostdata() As Byte
	Public requestpostdatatext As String


	'********************
	'***** RESPONSE *****

	Public responseresource As String
	Public responsestatus As HTTPSTATUS
	''' <summary>
	''' these start as "" rather than Nothing, so length checks and concatenation work on them
	''' until something assigns Nothing
	''' </summary>
	Public responseclose As String = ""
	Public responselocation As String = ""
	Public responsecontenttype As String = ""
	Public responsecontentlength As String = ""
	Public responsecontentdisposition As String = ""
	Public responsestring As String
	''' <summary>
	''' No initializer, so this stays Nothing until assigned, unlike the header strings above
	''' it.
	''' </summary>
	Public responseextraheaders As Dictionary(Of String, String)
	Public responsedata() As Byte
	Public responsedatasent As Integer 'current position until which data has been sent via socket.Send() 

	Public activepage As Boolean 'if true, insert activehypertext after </body>
	Public activehypertext As String
	Public activedata() As Byte
	Public activedatasent As Integer

	'***********************
	'***** FILE STREAM *****

	Public filestream As FileStream
	Public filesize As Long
	Public fileoffset As Long
	Public filedata() As Byte
	Public filedatasize As Integer
	Public filedatasent As Integer


	'*************************
	'***** RESOURCE CLASS *****

	Public resourcesize As Long
	Public resourcedata() As Byte
	Public resourcedatasent As Integer
	Public resourceforcetype As String


	'***********************
	'***** INTERNATION *****

	Public prelanguageused As Integer = -1


	'************************
	'***** WEBSOCKET DATA ***

	Public websocketorigin As String 'used to identify the origin template (to detect connection properties to that particular ExternalConnectionProvider)
	Public websocketkey As String 'used to identify each websocket


	'*********************************
	'***** WEBSOCKET TRANSLATION *****

	Public socketstream As BaseSocketStream
	Public sslstream As Net.Security.SslStream

	Public asyncid As Long
	Public asynccompletehandle As Threading.ManualResetEvent

	'***************************
	'***** PARTICIPANT MAIN *****

	Public sseid As Long 'id of the event source
	Public ssesocketsender As BaseSocketSender
	Public ssestreamsender As BaseStreamSender

	''' <summary>
	''' only the encryption flag and the header string are set here, every other field keeps its
	''' declared initializer or type default
	''' </summary>
	Public Sub New(ByVal encrypted As Boolean)
		Me.isencrypted = encrypted
		' starts as "" rather than Nothing, so String members such as Length work on it before
		' any request data arrives
		receiveheaderstring = ""
	End Sub
End Class
