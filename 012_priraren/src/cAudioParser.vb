' Base class for HTTP audio stream parsers. Bytes arriving on the attached stream are passed
' straight to audiodatacallback, which each subclass implements to cut the stream into MediaSample
' objects. Finished samples are published through firesample as SampleReceived events, tagged with
' the device id and stream index. Command replies are ignored.
Imports belnotec
Imports dalbemex

Public MustInherit Class cAudioParser

	Inherits HTTPParser

	' events
	Public Event SampleReceived(ByVal deviceid As Short, ByVal streamindex As Integer, ByVal sample As MediaSample)

	' private constants
	Private Const HTTPCACHESIZE As Integer = 1024

	' protected variables
	Protected parserstreamindex As Integer
	''' <summary>
	''' Supplies the absolute and relative timestamps that subclasses stamp on each sample when they
	''' create it.
	''' </summary>
	Protected globaltimer As MainTimer

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal forcereconnect As Boolean, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As DeviceCertificateCallback, ByVal timer As MainTimer)
		MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, forcereconnect, deviceid, callback)

		' initialize variables
		parserstreamindex = streamindex
		globaltimer = timer

	End Sub

	''' <summary>
	''' Every byte of the stream takes this route. State and size are passed through unchanged.
	''' </summary>
	Protected Overrides Sub attachdatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

		audiodatacallback(state, data, datasize)

	End Sub

	Protected MustOverride Sub audiodatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

	' this method exists only to satisfy the class requirements
	Protected Overrides Sub executedatacallback(ByVal state As HTTPParserState, ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
	End Sub

	''' <summary>
	''' Subclasses cannot raise the base class event directly, so they call this once per completed
	''' sample.
	''' </summary>
	Protected Sub firesample(ByVal deviceid As Short, ByVal streamindex As Integer, ByVal sample As MediaSample)

		RaiseEvent SampleReceived(deviceid, streamindex, sample)

	End Sub

End Class
