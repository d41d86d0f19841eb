' Receives singlepart audio from a camera and repackages it as MediaSample objects.
' onresponseheaders picks the codec from the Content-Type. AAC types also carry config, sizeLength
' and bitrate parameters, which parseaaccontenttype validates. audiodatacallback then sends each
' incoming buffer either to fixed-size chunking for G.711/G.726 or to header-plus-payload framing
' for AAC. readtype, readoffset and the sample under construction persist between calls, because
' buffers can split a chunk or frame anywhere. An unrecognized type leaves the subtype at 0, and
' all data is then ignored.
Imports System.Net
Imports System.Threading
Imports belnotec.CommonShared
Imports belnotec
Imports solrenor
Imports dalbemex

Public Class cAxisAudioParser

	Inherits cAudioParser

	' private constants
	Private Const AUDIOPAGE As String = "/axis-cgi/audio/receive.cgi?httptype=singlepart"
	''' <summary>
	''' Each G.711/G.726 sample carries exactly this many payload bytes.
	''' </summary>
	Private Const AUDIOCHUNKSIZE As Integer = 240
	Private Const AUHEADERSIZE As Integer = 4
	''' <summary>
	''' Largest AAC payload accepted from a frame header. Anything outside 1..8191 is treated as a
	''' parse error.
	''' </summary>
	Private Const AACBUFFERSIZE As Integer = 8191

	' private variables
	Private audiosample As MediaSample
	Private audiosubtype As SAMPLEAUDIOSUBTYPE
	Private readoffset As Integer
	''' <summary>
	''' The two configuration bytes, copied at the front of every AAC sample payload.
	''' </summary>
	Private savedaudiotype() As Byte
	Private savedaudiotypesize As Integer
	''' <summary>
	''' Number of leading bits in header bytes 2–3 that give the payload length, taken from
	''' sizeLength.
	''' </summary>
	Private savedaudiosize As Integer
	''' <summary>
	''' 0 means the 4 header bytes are being collected, and 1 means the payload is being copied.
	''' </summary>
	Private readtype As Integer
	Private auheader(0 To AUHEADERSIZE - 1) As Byte
	Private audatasize As Integer

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal callback As DeviceCertificateCallback, ByVal timer As MainTimer)

		MyBase.New(address, username, password, timeout, usessl, False, deviceid, streamindex, callback, timer)

		parserfirstpage = AUDIOPAGE

	End Sub

	Protected Overrides Sub audiodatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

		' At the start of a new stream, any half-read header or chunk from the previous connection
		' is discarded.
		If parserstartflag Then
			parserstartflag = False
			readtype = 0
			readoffset = 0
		End If

		Select Case audiosubtype

			Case SAMPLEAUDIOSUBTYPE.G711_64, SAMPLEAUDIOSUBTYPE.G726_32, SAMPLEAUDIOSUBTYPE.G726_24
				audiodatacallbackG(data, datasize)

			Case SAMPLEAUDIOSUBTYPE.SAAC_8_8 To SAMPLEAUDIOSUBTYPE.SAAC_48_XXX
				audiodatacallbackAAC(data, datasize)

		End Select

	End Sub

	Protected Overrides Sub onresponseheaders(ByVal response As HttpWebResponse)

		Dim type As String

		Try
			type = response.ContentType
		Catch ex As Exception
			type = ""
		End Try

		' The subtype is cleared first so a previous connection's codec is not reused. 0 is also
		' the value that parseaaccontenttype treats as "no codec matched".
		audiosubtype = 0
		Select Case type
			Case "audio/basic"
				audiosubtype = SAMPLEAUDIOSUBTYPE.G711_64
			Case "audio/32KADPCM", "audio/G726-32"
				audiosubtype = SAMPLEAUDIOSUBTYPE.G726_32
			Case "audio/G723", "audio/G726-24"
				audiosubtype = SAMPLEAUDIOSUBTYPE.G726_24
			Case Else
				If type.StartsWith("audio/mpeg4-generic") Then
					parseaaccontenttype(type)
				End If
		End Select

	End Sub

	Private Sub audiodatacallbackG(ByVal data() As Byte, ByVal datasize As Integer)

		Dim i As Integer
		Dim n As Integer

		i = 0
		Do
			' Copies at most the room left in the current 240-byte sample. For example, with
			' readoffset 200 and a 100-byte buffer, 40 bytes complete and fire a sample. The other
			' 60 start a new one, and readoffset 60 carries over to the next call.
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

	Private Sub audiodatacallbackAAC(ByVal data() As Byte, ByVal datasize As Integer)

		Dim i As Integer
		Dim n As Integer

		i = 0
		Do
			Select Case readtype
				Case 0
					' Header bytes are collected into auheader across calls until all 4 are
					' present.
					n = AUHEADERSIZE - readoffset
					If (datasize - i) < n Then n = datasize - i
					Buffer.BlockCopy(data, i, auheader, readoffset, n)
					i += n
					readoffset += n
					If readoffset = AUHEADERSIZE Then
						' The first two header bytes must be 0 and 16. Otherwise the error flag is
						' set and the rest of this buffer is abandoned.
						If auheader(0) <> 0 OrElse auheader(1) <> 16 Then
							parseerrorflag = True
							Return
						End If
						' The payload length is the top sizeLength bits of bytes 2–3. With
						' sizeLength 13 and bytes 01 40, 320 >> 3 gives 40 bytes.
						audatasize = getbits16(auheader, 2, savedaudiosize)
						If audatasize < 1 OrElse audatasize > AACBUFFERSIZE Then
							parseerrorflag = True
							Return
						End If
						readtype = 1
						readoffset = 0
					End If
				Case 1
					n = audatasize - readoffset
					If (datasize - i) < n Then n = datasize - i
					If readoffset = 0 Then
						' The sample holds a length byte for the configuration, then the
						' configuration bytes, then the payload. For a 40-byte payload that is 40
						' + 2 + 1 = 43 bytes.
						audiosample = MediaSample.FromParams(SAMPLEMEDIATYPE.AUDIO, audiosubtype, parserdeviceid, audatasize + savedaudiotypesize + 1, globaltimer.GetAbsoluteTimeStamp, globaltimer.GetRelativeTimeStamp)
						audiosample.samplebuffer(MediaSample.HEADERSIZE) = CByte(savedaudiotypesize)
						Buffer.BlockCopy(savedaudiotype, 0, audiosample.samplebuffer, 29, savedaudiotypesize)
					End If
					Buffer.BlockCopy(data, i, audiosample.samplebuffer, readoffset + MediaSample.HEADERSIZE + savedaudiotypesize + 1, n)
					i += n
					readoffset += n
					' Once the whole payload has been copied, the sample is fired and the next
					' header is expected.
					If readoffset = audatasize Then
						firesample(parserdeviceid, parserstreamindex, audiosample)
						readtype = 0
						readoffset = 0
					End If
			End Select
		Loop Until i = datasize

	End Sub

	Private Sub parseaaccontenttype(ByVal contenttype As String)

		Dim config As String
		Dim sizelength As Short
		Dim bitrate As Integer

		config = extractmimeparameter(contenttype, "config")
		' The configuration must be exactly 4 hex digits, sizeLength must be 1–16, and bitrate
		' must parse. If any check fails, the subtype stays 0.
		If config.Length <> 4 OrElse Not IsHex(config) Then Return

		If Not ParseValue(extractmimeparameter(contenttype, "sizeLength"), sizelength) OrElse sizelength < 1 OrElse sizelength > 16 Then Return

		Dim andbitrate As String = extractmimeparameter(contenttype, "bitrate")
		If Not ParseValue(andbitrate, bitrate) Then Return

		' The subtype is chosen from the configuration and bitrate text. Bitrate is compared as
		' the raw parameter string, so only these exact spellings match. Any other combination
		' leaves the subtype at 0.
		Select Case config

			Case "1588"

				Select Case andbitrate
					Case "8000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_8_8
					Case "12000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_8_12
					Case "16000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_8_16
					Case "24000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_8_24
					Case "32000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_8_32
				End Select

			Case "1408"

				Select Case andbitrate
					Case "12000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_16_12
					Case "16000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_16_16
					Case "24000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_16_24
					Case "32000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_16_32
					Case "48000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_16_48
					Case "64000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_16_64
				End Select

			Case "1288"

				Select Case andbitrate
					Case "16000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_32_16
					Case "24000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_32_24
					Case "32000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_32_32
					Case "48000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_32_48
					Case "64000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_32_64
					Case "128000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_32_128
				End Select

			Case "1208", "1210"

				Select Case andbitrate
					Case "16000", "24000", "32000", "48000", "64000", "128000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_44_XXX
				End Select

			Case "1188", "1190"

				Select Case andbitrate
					Case "16000", "24000", "32000", "48000", "64000", "128000"
						audiosubtype = SAMPLEAUDIOSUBTYPE.SAAC_48_XXX
				End Select

		End Select

		' The configuration bytes and length width are stored only when a codec was matched.
		If audiosubtype <> 0 Then
			savedaudiotype = New Byte(1) {}
			savedaudiotype(0) = FromHex(config.Substring(0, 2), 0)
			savedaudiotype(1) = FromHex(config.Substring(2, 2), 0)
			savedaudiotypesize = 2
			savedaudiosize = sizelength
		End If

	End Sub

	Private Function extractmimeparameter(ByVal text As String, ByVal param As String) As String

		Dim i As Integer
		Dim e As Integer

		' Returns the text after "param=" up to the next ';' or the end. For example, "config" in
		' "...; config=1408; bitrate=32000" gives "1408". A missing parameter gives an empty
		' string.
		i = text.IndexOf(param & "=")
		If i = -1 Then
			Return ""
		End If

		e = text.IndexOf(";"c, i)
		If e = -1 Then e = text.Length

		i += param.Length + 1

		Return text.Substring(i, e - i)

	End Function

	Private Function getbits16(ByVal bytes() As Byte, ByVal startindex As Integer, ByVal bits As Integer) As Integer

		' Reads two bytes big-endian and keeps the top bits. With bytes 01 40 and bits 13, (256 +
		' 64) >> 3 = 40.
		Return (256 * bytes(startindex) + bytes(startindex + 1)) >> (16 - bits)

	End Function

End Class
