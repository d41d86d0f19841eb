' Reads a camera's multipart JPEG stream over HTTP. The Set-Cookie header of the first page yields
' a NOBSESS value, and the first data callback reconnects to the live-image page with that cookie.
' The stream is then parsed by a state machine held in readtype. It matches the fixed boundary
' text, reads the decimal Content-Length, matches the blank line, copies that many JPEG bytes into
' a MediaSample and fires it, then skips line breaks before the next boundary. State survives
' between calls, so any part may be split across chunks. Any mismatch sets parseerrorflag and
' stops parsing.
Imports System
Imports System.Net
Imports System.Text
Imports priraren.HTTPParser

Imports belnotec
Imports dalbemex
Imports solrenor

Public Class cSanyoMJPEGParser
	Inherits cMJPEGParser
	
	Private Const MAXTEXTLENGTH As Integer = 12
	
	Private newsample As MediaSample
	''' <summary>
	''' headerbytes(0) is the fixed text up to the length digits, and headerbytes(1) is the CRLF
	''' CRLF after them. headerindex selects which of the two is being matched.
	''' </summary>
	Private headerlines As String(), headerbytes As Byte()(), headerindex As Integer
	''' <summary>
	''' The states are: 0 matches fixed text, 1 reads the length, 2 copies JPEG data, and 3 skips
	''' line breaks.
	''' </summary>
	Private readtype as Integer
	Private readoffset As Integer
	''' <summary>
	''' extractedtext gathers length digits across chunks. extractedvalue is the parsed length and
	''' the byte count for state 2.
	''' </summary>
	Private extractedtext As String, extractedvalue As Integer
	Private nobsessvalue As String
	
	Public Sub New( _
		address As String, _
		username As String, _
		password As String, _
		timeout As Integer, _
		usessl As Integer, _
		deviceid As Short, _
		streamindex As Integer, _
		callback As DeviceCertificateCallback, _
		timer As MainTimer, _
		deviceport As Integer, _
		virtualport As Integer _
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
			timer, _
			deviceport, _
			virtualport _
		)
		
		ReDim headerlines( 1 )
		ReDim Me.headerbytes( 1 )
		
		' The stream must use exactly this boundary and header order; any other byte stops
		' parsing.
		headerlines( 0 ) = "--myboundary" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: "
		headerbytes( 0 ) = Encoding.ASCII.GetBytes( headerlines( 0 ) )
		headerlines( 1 ) = vbCrLf & vbCrLf
		headerbytes( 1 ) = Encoding.ASCII.GetBytes( headerlines( 1 ) )
	End Sub
	
	Public Overrides Sub InjectCustomParams( ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer )
		
		parserfirstpage = "/index.html"
		parsernextpage = "/liveimg.cgi?serverpush=1"
		
		' A frame rate is added only when positive: 5 gives
		' "/liveimg.cgi?serverpush=1&framerate=5". The other arguments are not used.
		If framerate > 0 Then
			Dim param = "&framerate=" & solrenor.Converter.ToString( framerate )
			parsernextpage += param
		End If
	End Sub
	
	Protected Overrides Sub onresponseheaders(ByVal response As HttpWebResponse)

		' Only the first page's reply is inspected. nobsessvalue is cleared and then set only from
		' a well-formed "NOBSESS=value;" header.
		If parserpagestatus > 0 Then
			Return
		End If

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
		
		' "NOBSESS=ab12; path=/" yields "ab12".
		setcookieheader = setcookieheader.Substring( 8, pos - 8 ).Trim()
		If setcookieheader <> "" Then
			nobsessvalue = setcookieheader
		End If
	End Sub
	
	Protected Overrides Sub mjpegdatacallback( ByVal state As HTTPParser.HTTPParserState, ByVal data As Byte(), ByVal datasize As Integer )
	
		' The body of the first page is not video; it only triggers the reconnect to
		' parsernextpage with the cookie. Without a cookie, the data is dropped and this method
		' requests no reconnect.
		If parserpagestatus = 0 Then
			Dim customheaders As WebHeaderCollection = New WebHeaderCollection()
			If nobsessvalue <> "" Then
				customheaders.Add( HttpRequestHeader.Cookie, "NOBSESS=" & nobsessvalue & ";" )
				internalreconnect( state, 1, parsernextpage, customheaders )
			End If
			
			Return
		End If
	
		If parserstartflag Then
			parserstartflag = False
			headerindex = 0
			readtype = 0
			readoffset = 0
			extractedtext = ""
		End If

		Dim dataoffset As Integer	
		Dim readbytes As Integer, remaining As Integer
		
		Do
			Select Case readtype
			
			Case 0 ' read mjpeg header
			
				' Only the bytes available now are compared, and readoffset remembers how far into
				' the fixed text an earlier chunk got.
				readbytes = ( headerbytes( headerindex ).Length - readoffset )
				remaining = ( datasize - dataoffset )
				If readbytes > remaining Then
					readbytes = remaining
				End If
			
				For i As Integer = 0 To ( readbytes - 1 )
					If data( dataoffset + i ) <> headerbytes( headerindex )( readoffset + i ) Then
						parseerrorflag = True
						Return
					End If
				Next i
				
				dataoffset += readbytes
				readoffset += readbytes
			
				If readoffset <> headerbytes( headerindex ).Length Then
					' Reaching this point means the chunk is used up, so the partial match
					' continues in the next call.
					Exit Select
				End If
			
				' done reading header

				If headerindex = 0 Then
					readoffset = 0
					readtype = 1
				End If
			
				If headerindex = 1 Then
					readoffset = 0
					readtype = 2
				End If
			
			Case 1 ' read mjpeg length
			
				readbytes = ( datasize - dataoffset )

				For i As Integer = 0 To ( readbytes - 1 )			
					Dim c As Char = Chr( data( dataoffset ) )
					readoffset += 1
					dataoffset += 1
				
					' readoffset counts characters including the CR, so at most 12 characters may
					' come before it. Example: "15320" followed by CR ends with readoffset 6.
					If readoffset = 13 And c <> vbCr Then
						parseerrorflag = True
						Return
					End If

					If c = vbCr Then				
						If Not CommonShared.ParseValue( extractedtext.Trim(), extractedvalue ) Then
							parseerrorflag = True
							Return
						End If
						
						extractedtext = ""
						
						' Lengths from 1 byte up to 20 MiB (20971520) are accepted.
						If extractedvalue < 1 OrElse extractedvalue > 20 * 1024 * 1024 Then
							parseerrorflag = True
							Return
						End If
						
						newsample = MediaSample.FromParams( SAMPLEMEDIATYPE.VIDEO, 1, parserdeviceid, extractedvalue, globaltimer.GetAbsoluteTimeStamp(), globaltimer.GetRelativeTimeStamp() )
						
						readoffset = 0

						readtype = 0
						headerindex = 1
						' Steps back onto the CR so that state 0, with headerindex 1, matches it
						' as the first byte of CRLF CRLF.
						dataoffset -= 1
					Exit For
					End If
				
					' If the chunk ends before the CR, the digits read so far stay in
					' extractedtext for the next call.
					extractedtext += c
				Next i
			
			Case 2 ' read mjpeg data
		
				readbytes = extractedvalue - readoffset
				remaining = datasize - dataoffset
				If readbytes > remaining Then
					readbytes = remaining
				End If
				
				' The JPEG bytes go after the sample's header area.
				Buffer.BlockCopy( data, dataoffset, newsample.samplebuffer, readoffset + MediaSample.HEADERSIZE, readbytes )
				readoffset += readbytes
				dataoffset += readbytes
				
				If readoffset <> extractedvalue Then		
					Exit Select
				End If
					
				' done reading data
			
				firesample( _
					parserdeviceid, _
					parserstreamindex, _
					newsample _
				)
				
				readoffset = 0
					
				readtype = 3

			Case 3 ' skip trailing bytes
			
				Dim i As Integer, c As Byte
				readbytes = datasize - dataoffset

				For i = 0 To ( readbytes - 1 )			
					c = data( dataoffset )
				
					' CR and LF bytes are consumed. The first other byte is left unconsumed, and
					' state 0 matches it against the start of the boundary text.
					If c = 10 OrElse c = 13 Then
						dataoffset += 1
						Continue For
					End If
											
					readoffset = 0
					readtype = 0
					headerindex = 0
					Exit For
				Next i	
			End Select
		
		Loop While dataoffset <> datasize
	End Sub
End Class
