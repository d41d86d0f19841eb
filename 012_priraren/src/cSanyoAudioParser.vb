' Reads a camera's audio over HTTP in two steps. First, the Set-Cookie header of the first page
' yields a NOBSESS value. Then the first data callback reconnects to the audio page carrying that
' cookie. The audio is parsed chunk by chunk: a 46-byte master header picks the PCM subtype, and
' each packet is a 20-byte header followed by a payload that is copied into a MediaSample and
' fired. readheader, packetreadheader and readoffset keep the parse position between calls, so any
' header or payload may be split across chunks.
Imports System
Imports System.Net
Imports priraren.HTTPParser

Imports belnotec
Imports dalbemex
Imports solrenor

Public Class cSanyoAudioParser
	Inherits cAudioParser

	''' <summary>
	''' The master header is read once per connection, and byte 15 names the codec.
	''' </summary>
	Private Const MASTERHEADERSIZE As Integer = 46
	''' <summary>
	''' Bytes 18 and 19 of each packet header give that packet's payload size.
	''' </summary>
	Private Const PACKETHEADERSIZE As Integer = 20

	Private nobsessvalue As String

	Private header(MASTERHEADERSIZE - 1) As Byte
	Private headeraudiocodec As Short

	''' <summary>
	''' Counts the bytes gathered so far for the current stage (master header, packet header or
	''' payload). It is reset to 0 at every stage change.
	''' </summary>
	Private readoffset As Integer
	Private readheader As Boolean

	Private audiosample As MediaSample
	Private audiosubtype As SAMPLEAUDIOSUBTYPE

	Private packetheader(PACKETHEADERSIZE - 1) As Byte
	Private packetreadheader As Boolean
	Private packetdatasize As Integer
	
	Public Sub New( _
		ByVal address As String, _
		ByVal username As String, _
		ByVal password As String, _
		ByVal timeout As Integer, _
		ByVal usessl As Integer, _
		ByVal deviceid As Short, _
		ByVal streamindex As Integer, _
		ByVal callback As DeviceCertificateCallback, _
		ByVal timer As MainTimer _
	)
		MyBase.New( _
			address, _
			username, _
			password, _
			timeout, _
			usessl, _
			True, _
			deviceid, _
			streamindex, _
			callback, _
			timer _
		)
		
		parserfirstpage = "/index.html"
		parsernextpage = "/cgi-bin/get_audio.cgi"
		
		readheader = True
		packetreadheader = True
	End Sub
	
	Protected Overrides Sub onresponseheaders(ByVal response As HttpWebResponse)

		' Only the reply to the first page is inspected, so later pages leave nobsessvalue as it
		' is.
		If parserpagestatus > 0 Then
			Return
		End If

		' The value is cleared first so that a reply without a usable cookie leaves it empty.
		nobsessvalue = ""
		Dim setcookieheader As String = Nothing
		Try
		setcookieheader = response.Headers( "Set-Cookie" )
		Catch e As Exception
			Return
		End Try
		If setcookieheader Is Nothing Then
			Return
		End If
		setcookieheader = setcookieheader.Trim()

		If Not setcookieheader.StartsWith( "NOBSESS=", StringComparison.OrdinalIgnoreCase ) Then
			Return
		End If
		
		Dim pos As Integer = setcookieheader.IndexOf( ";"c )
		If pos = -1 Then
			Return
		End If
		
		' Skips the 8 characters of "NOBSESS=" and stops at the first semicolon: "NOBSESS=ab12;
		' path=/" yields "ab12".
		setcookieheader = setcookieheader.Substring( 8, pos - 8 ).Trim()
		If setcookieheader <> "" Then
			nobsessvalue = setcookieheader
		End If
	End Sub

	Protected Overrides Sub audiodatacallback( ByVal state As HTTPParser.HTTPParserState, ByVal data As Byte(), ByVal datasize As Integer )
	
		' The body of the first page is not audio; it only triggers the switch to the audio page
		' with the cookie. Without a cookie, the data is dropped and this method requests no
		' reconnect.
		If parserpagestatus = 0 Then
			Dim customheaders As WebHeaderCollection = New WebHeaderCollection()
			If nobsessvalue <> "" Then
				customheaders.Add( HttpRequestHeader.Cookie, "NOBSESS=" & nobsessvalue & ";" )
				internalreconnect( state, 1, parsernextpage, customheaders )
			End If
			
			Return
		End If
	
		' A new connection restarts parsing at the master header.
		If parserstartflag Then
			parserstartflag = False
			readheader = True
			packetreadheader = True
			readoffset = 0
			packetdatasize = 0
		End If
		
		Dim dataoffset As Integer
		Dim readbytes As Integer
		Dim remaining As Integer
		Dim pts1 As Integer
		
		' Each pass feeds one stage, and Continue Do re-tests the loop condition, so the loop ends
		' once the chunk is used up, even partway through a stage.
		Do

			If readheader Then
			
				readbytes = ( MASTERHEADERSIZE - readoffset )
				remaining = ( datasize - dataoffset )
				If readbytes > remaining Then
					readbytes = remaining
				End If
				Buffer.BlockCopy( data, dataoffset, header, readoffset, readbytes )
				dataoffset += readbytes
				readoffset += readbytes
				
				If readoffset <> MASTERHEADERSIZE Then 
					Continue Do
				End If
				
				' done sourcing the header
				headeraudiocodec = header( 15 )
				
				audiosubtype = 0
				' Codecs other than 6 and 8 leave audiosubtype at 0. The check below then drops
				' this chunk and every later one until a restart.
				Select Case headeraudiocodec
				Case 6
					audiosubtype = SAMPLEAUDIOSUBTYPE.AUDIOSUBTYPE_PCMPOS16
				Case 8
					audiosubtype = SAMPLEAUDIOSUBTYPE.AUDIOSUBTYPE_PCMNEG16
				End Select
				
				readoffset = 0
				readheader = False
				
				Continue Do
			End If
			
			If audiosubtype = 0 Then
				Return
			End If
			
			If packetreadheader Then
						
				readbytes = ( PACKETHEADERSIZE - readoffset )
				remaining = ( datasize - dataoffset )
				If readbytes > remaining Then
					readbytes = remaining
				End If
				Buffer.BlockCopy( data, dataoffset, packetheader, readoffset, readbytes )
				dataoffset += readbytes
				readoffset += readbytes
				
				If readoffset <> PACKETHEADERSIZE Then
					Continue Do
				End If
				
				' done sourcing the packet header
				pts1 = 256 * packetheader( 18 ) + packetheader( 19 )
				
				Select Case audiosubtype
				Case SAMPLEAUDIOSUBTYPE.AUDIOSUBTYPE_PCMNEG16, SAMPLEAUDIOSUBTYPE.AUDIOSUBTYPE_PCMPOS16
					' The first packet fixes the payload size. A later packet announcing a
					' different size stops parsing with parseerrorflag.
					If packetdatasize = 0 Then
						packetdatasize = pts1
					End If
					If packetdatasize <> pts1 Then
						parseerrorflag = True
						Return
					End If
				End Select
				
				' Timestamps are taken when the packet header completes, not when the payload
				' does.
				audiosample = MediaSample.FromParams( _
					SAMPLEMEDIATYPE.AUDIO, _
					CShort( audiosubtype ), _
					parserdeviceid, _
					packetdatasize, _
					globaltimer.GetAbsoluteTimeStamp(), _
					globaltimer.GetRelativeTimeStamp() _
				)
				
				readoffset = 0
				packetreadheader = False

				Continue Do
			End If
			
			readbytes = ( packetdatasize - readoffset )
			remaining = ( datasize - dataoffset )
			If readbytes > remaining Then
				readbytes = remaining
			End If	
			' The payload lands after the sample's header area, at MediaSample.HEADERSIZE +
			' readoffset.
			Buffer.BlockCopy( data, dataoffset, audiosample.samplebuffer, MediaSample.HEADERSIZE + readoffset, readbytes )
			dataoffset += readbytes
			readoffset += readbytes
	
			If readoffset <> packetdatasize Then 
				Continue Do
			End If
	
			' done sourcing audio sample data
	
			firesample( _
				parserdeviceid, _
				parserstreamindex, _
				audiosample _
			)
			
			readoffset = 0
			' Parsing goes back to the next packet header; the master header is not expected
			' again.
			packetreadheader = True

		Loop While dataoffset <> datasize
	End Sub
End Class
