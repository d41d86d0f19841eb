' Cuts 8 kHz 16-bit mono PCM into 512-byte MediaSample objects and fires each one when full. Bytes
' can come from the inherited HTTP stream path or from a cTCPServerReceiver's SampleData event.
' The receiver must be supplied through SetReceiver before Attach. Attach subscribes to it, and
' Detach unsubscribes and closes it. readoffset carries a partly filled sample from one call to
' the next.
Imports belnotec
Imports solrenor.Converter
Imports dalbemex
Imports pelbera

Public Class cNORTEVIOAudioParser

	Inherits cAudioParser

	' private constants
	Private Const AUDIOCHUNKSIZE As Integer = 512

	' private variables
	Private audiosample As MediaSample
	Private audiosubtype As SAMPLEAUDIOSUBTYPE
	Private readoffset As Integer
	Private serverreceiver As cTCPServerReceiver

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As DeviceCertificateCallback, ByVal timer As MainTimer)
		MyBase.New(address, username, password, timeout, usessl, False, deviceid, streamindex, callback, timer)

		' initialize variables
		audiosubtype = SAMPLEAUDIOSUBTYPE.SAMPLEAUDIOSUBTYPE_PCM_MONO_8KHZ16BITS

	End Sub

	''' <summary>
	''' Must be called before Attach. Otherwise no handler is registered for the receiver.
	''' </summary>
	Public Sub SetReceiver(ByVal receiver As cTCPServerReceiver)

		serverreceiver = receiver

	End Sub

	Public Overrides Sub Attach()

		parserstartflag = True

		If serverreceiver IsNot Nothing Then AddHandler serverreceiver.SampleData, AddressOf receiversampledatahandler

	End Sub

	Public Overrides Sub Detach()

		If serverreceiver IsNot Nothing Then
			' The handler is removed before Close, so nothing the receiver raises afterwards
			' reaches this parser.
			RemoveHandler serverreceiver.SampleData, AddressOf receiversampledatahandler
			serverreceiver.Close()
		End If

	End Sub

	Protected Overrides Sub audiodatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

		Dim i As Integer
		Dim n As Integer

		i = 0
		Do
			' Fills at most the space left in the current 512-byte sample. For example, with
			' readoffset 500 and 30 bytes, 12 bytes complete a sample and 18 bytes start the next
			' one.
			n = AUDIOCHUNKSIZE - readoffset
			If (datasize - i) < n Then n = datasize - i
			If readoffset = 0 Then audiosample = MediaSample.FromParams(SAMPLEMEDIATYPE.AUDIO, audiosubtype, parserdeviceid, AUDIOCHUNKSIZE, globaltimer.GetAbsoluteTimeStamp, globaltimer.GetRelativeTimeStamp)
			Buffer.BlockCopy(data, i, audiosample.samplebuffer, MediaSample.HEADERSIZE + readoffset, n)
			i += n
			readoffset += n
			If readoffset = AUDIOCHUNKSIZE Then
				firesample(parserdeviceid, parserstreamindex, audiosample)
				readoffset = 0
			End If
		Loop Until i = datasize

	End Sub

	Private Sub receiversampledatahandler(ByVal context As Integer, ByVal data() As Byte, ByVal datasize As Integer)

		' State is passed as Nothing because this audiodatacallback never reads it. The receiver's
		' context value is not used.
		audiodatacallback(Nothing, data, datasize)

	End Sub

End Class
