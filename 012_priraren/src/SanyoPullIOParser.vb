' Drives a camera's digital inputs and outputs over HTTP, with each poll and output command
' carrying a NOBSESS session cookie. A timer fetches /index.html soon after construction and every
' five minutes after that; onexecuteresult takes the cookie from that reply's Set-Cookie header,
' and getcustomheaders turns it into a Cookie header. Check requests the input status page, and
' inputdatacallback either decodes the reply's input bits or brings the next cookie fetch forward.
' Activate and Deactivate send on and off commands and can schedule a timed revert, which
' per-output counters cancel when a newer command arrives. Three AutoResetEvents, created
' signaled, act as locks around the session counters, the cookie and the timer.
Imports System
Imports System.Net
Imports System.Threading
Imports priraren.HTTPParser

Imports belnotec
Imports solrenor

Public Class SanyoPullIOParser
	Inherits BasePullIOParser
	
	Private Const CMDNOBSESS As String = "/index.html"
	Private Const CMDCHECKINPUT As String = "/liveimg.cgi?pol=1"
	''' <summary>
	''' The zero-based port number is appended, so output 1 becomes "...&amp;port=0".
	''' </summary>
	Private Const CMDACTIONOUTPUTOFF As String = "/cgi-bin/opecmd.cgi?ope=53&num=0&port="
	Private Const CMDACTIONOUTPUTON As String = "/cgi-bin/opecmd.cgi?ope=53&num=1&port="
	
	''' <summary>
	''' The first cookie fetch comes 100 ms after construction, then one every 300000 ms (five
	''' minutes).
	''' </summary>
	Private Const NOBSESSGETINTERVAL1 As Integer = 100
	Private Const NOBSESSGETINTERVAL2 As Integer = 300000
	Private Const FOOTERSIZE as Integer = 48

	''' <summary>
	''' Because the event starts signaled, the first WaitOne passes at once, and each WaitOne/Set
	''' pair then works as a lock. This one guards the session counters and the output commands sent
	''' under them.
	''' </summary>
	Private sessionhandle As AutoResetEvent = New AutoResetEvent( True )
	Private nobsesshandle As AutoResetEvent = New AutoResetEvent( True )
	Private nobsesstimerhandle As AutoResetEvent = New AutoResetEvent( True )
	''' <summary>
	''' There is one counter per output, indexed by output - 1, so outputs 1 to 8 fit. A pending
	''' revert carries the counter value it was scheduled with.
	''' </summary>
	Private activatesessions(7) As Long
	Private deactivatesessions(7) As Long
	Private nobsessvalue As String
	''' <summary>
	''' The timer is created disabled (due time and period -1), and the constructor starts it.
	''' </summary>
	Private nobsesstimer As Timer = New Timer( AddressOf nobsesstimercallback, Nothing, -1, -1 )
	Private maxinputs As Integer
	Private pollurl As String
	Private pollingsize As Integer
	
	Public Sub New( _
		address As String, _
		username As String, _
		password As String, _
		timeout As Integer, _
		usessl As Integer, _
		deviceid As Short, _
		callback As DeviceCertificateCallback, _
		inputs As Integer, _
		pullinterval as Integer _
	)
	
		MyBase.New( _
			address, _
			username, _
			password, _
			timeout, _
			usessl, _
			deviceid, _
			callback , _
			pullinterval _
		)
		
		maxinputs = inputs
		pollurl = CMDCHECKINPUT
		pollingsize = FOOTERSIZE
		
		nobsesstimer.Change( NOBSESSGETINTERVAL1, NOBSESSGETINTERVAL2 )
	End Sub
	
	Public Overrides Sub Detach()
	
		' The handle is taken before the timer stops so that inputdatacallback cannot reschedule a
		' timer that is being disposed. Setting the field to Nothing makes its Nothing check skip
		' the reschedule afterwards.
		nobsesstimerhandle.WaitOne()
		nobsesstimer.Change( -1, -1 )
		nobsesstimer.Dispose()
		nobsesstimer = Nothing
		nobsesstimerhandle.Set()
		
		MyBase.Detach()
	End Sub
	
	Public Overrides Sub Check( ByVal inputs As Integer() )
	
		Dim customheaders As WebHeaderCollection = getcustomheaders()
		' Until the first cookie has been parsed, the poll is skipped without notice.
		If customheaders Is Nothing Then
			Return
		End If
		Dim url As String = pollurl
		
		executeget( _
			-2, _
			url, _
			"CMDCHECKINPUT", _
			True, _
			Nothing, _
			customheaders, _
			False, "", "" _
		)
	End Sub
	
	''' <summary>
	''' A pulse (pulse1 below Integer.MaxValue) schedules deactivateoutputcallback with the new
	''' counter value. Example: Activate(2, 1000), then Activate(2, 1000) again 400 ms later, leaves
	''' the counter at 2. The first revert carries 1, so it does nothing, and the output stays on
	''' until the second revert.
	''' </summary>
	Public Overrides Sub Activate( ByVal output As Integer, Optional pulse1 As Integer = Integer.MaxValue )

		Dim customheaders As WebHeaderCollection = getcustomheaders()
		If customheaders Is Nothing Then
			Return
		End If
	
		' The lock is held across the command and the counter bump so that a revert callback never
		' compares against a half-updated counter.
		sessionhandle.WaitOne()
		
		activateoutputcore( customheaders, output, pulse1 )		
		activatesessions( output - 1 ) += 1
		
		If pulse1 < Integer.MaxValue Then
			Dim state As BaseOutputState = New BaseOutputState()
			state.output = output
			state.sessionid = activatesessions( output - 1 )
			schedulerevert( state, pulse1, AddressOf deactivateoutputcallback )
		End If
		sessionhandle.Set()
	End Sub

	''' <summary>
	''' This mirrors Activate, using deactivatesessions and activateoutputcallback. It leaves
	''' activatesessions alone, so a revert already pending from Activate still sends its off
	''' command.
	''' </summary>
	Public Overrides Sub Deactivate( ByVal output As Integer, Optional pulse1 As Integer = Integer.MaxValue )
	
		Dim customheaders As WebHeaderCollection = getcustomheaders()
		If customheaders Is Nothing Then
			Return
		End If
	
		sessionhandle.WaitOne()
	
		deactivateoutputcore( customheaders, output )		
		deactivatesessions( output - 1 ) += 1
		
		If pulse1 < Integer.MaxValue Then
			Dim state As BaseOutputState = New BaseOutputState()
			state.output = output
			state.sessionid = deactivatesessions( output - 1 )
			schedulerevert( state, pulse1, AddressOf activateoutputcallback )
		End If
		sessionhandle.Set()
	End Sub
	
	Protected Overrides Sub onexecuteresult( _
		clientcontext As Short, _
		command As String, _
		result As Integer, _
		userdata As Object, _
		httpstatus As Integer, _
		response As HttpWebResponse _
	)
			
		If command = "CMDACTIONNOBSESS" Then
		
			If Not ( response Is Nothing ) Then
				
				Dim setcookieheader As String = Nothing
				Try
					setcookieheader = response.Headers( "Set-Cookie" )
				Catch e As Exception
					Return
				End Try
				If Not ( setcookieheader Is Nothing ) Then
					setcookieheader = setcookieheader.Trim()
					
					If setcookieheader.StartsWith( "NOBSESS=", StringComparison.OrdinalIgnoreCase ) Then
						Dim pos As Integer = setcookieheader.IndexOf( ";"c )
						If pos <> -1 Then
							' "NOBSESS=" is 8 characters, so this keeps the text up to the first
							' semicolon: "NOBSESS=ab12; path=/" yields "ab12". With no semicolon
							' or an empty value, the previous cookie stays.
							setcookieheader = setcookieheader.Substring( 8, pos - 8 ).Trim()
							If setcookieheader <> "" Then
								nobsesshandle.WaitOne()
								nobsessvalue = setcookieheader
								nobsesshandle.Set()
							End If
						End If
					End If
				End If
			End If
		End If
	End Sub
	
	Protected Overrides Sub mapdatacallback( ByVal state As HTTPParserState, data As Byte(), datasize As Integer, userdata As Object )
	End Sub
	
	Protected Overrides Sub inputdatacallback( ByVal state As HTTPParserState, ByVal data As Byte(), datasize As Integer, userdata As Object )

		' A reply of any size other than 48 bytes is taken as a lost session. The cookie is
		' refetched in 500 ms and the 5-minute period restarts. The status byte below is then not
		' read.
		If datasize <> pollingsize Then
			nobsesstimerhandle.WaitOne()
			If nobsesstimer IsNot Nothing Then
				nobsesstimer.Change( 500, NOBSESSGETINTERVAL2 )
			End If
			nobsesstimerhandle.Set()
			Return
		End If
	
		Dim items As MetaItemList = new MetaItemList()
		' Byte 33 of the 48-byte reply holds one bit per input, and the least significant bit is
		' input 1. Example: 0x05 with maxinputs 4 reports inputs 1 and 3 as 1, and inputs 2 and 4
		' as 0.
		Dim statusbits As Byte = data( 33 )
		For i As Integer = 0 To ( maxinputs - 1 )
			Dim input As InputItem = MetaItem.FromInputData( i + 1, If( isbitset( statusbits, i ), 1, 0 ) )
			items.Add( input )
		Next i
		If items.Count > 0 Then
			metadatacallback( CShort( -2 ), parserdeviceid, items )
		End If
	End Sub
	
	Private Sub activateoutputcore( ByVal customheaders As WebHeaderCollection, ByVal output As Integer, Optional pulse1 As Integer = Integer.MaxValue )
	
		Dim url As String = CMDACTIONOUTPUTON
		url += solrenor.Converter.ToString( output - 1 )
	
		executeget( _
			-2, _
			url, _
			"CMDACTIONOUTPUT", _
			False, _
			Nothing, _
			customheaders, _
			False, "", "" _
		)
	End Sub

	Private Sub deactivateoutputcore( ByVal customheaders As WebHeaderCollection, ByVal output As Integer )
	
		Dim url As String = CMDACTIONOUTPUTOFF
		url += solrenor.Converter.ToString( output - 1 )

		executeget( _
			-2, _
			url, _
			"CMDACTIONOUTPUT", _
			False, _
			Nothing, _
			customheaders, _
			False, "", "" _
		)
	End Sub

	Private Sub deactivateoutputcallback( ByVal state As Object, ByVal timedout As Boolean )
	
		Dim customheaders As WebHeaderCollection = getcustomheaders()
		If customheaders Is Nothing Then
			Return
		End If
		
		Dim outputstate As BaseOutputState = CType( state, BaseOutputState )
		Dim output As Integer = outputstate.output
		
		sessionhandle.WaitOne()
		' The off command goes out only if no Activate on this output came after the one that
		' scheduled this revert.
		If outputstate.sessionid = activatesessions( output - 1 ) Then
			deactivateoutputcore( customheaders, output )
		End If
		sessionhandle.Set()
	End Sub
	
	Private Sub activateoutputcallback( ByVal state As Object, ByVal timedout As Boolean )
	
		Dim customheaders As WebHeaderCollection = getcustomheaders()
		If customheaders Is Nothing Then
			Return
		End If
		
		Dim outputstate As BaseOutputState = CType( state, BaseOutputState )
		Dim output As Integer = outputstate.output
	
		sessionhandle.WaitOne()
		If outputstate.sessionid = deactivatesessions( output - 1 ) Then
			activateoutputcore( customheaders, output, Integer.MaxValue )
		End If
		sessionhandle.Set()
	End Sub
	
	''' <summary>
	''' Returns Nothing while no cookie is known, and every caller then returns without sending.
	''' Otherwise it returns a new collection holding "Cookie: NOBSESS=value;".
	''' </summary>
	Private Function getcustomheaders() As WebHeaderCollection
	
		Dim customheaders As WebHeaderCollection = Nothing
		
		nobsesshandle.WaitOne()
		If nobsessvalue <> "" Then
			customheaders = New WebHeaderCollection()
			customheaders.Add( HttpRequestHeader.Cookie, "NOBSESS=" & nobsessvalue & ";" )
		End If
		nobsesshandle.Set()
		
		return customheaders
	End Function

	Private Sub nobsesstimercallback( ByVal state As Object  )
	
		' No custom headers are sent, because this request obtains the cookie rather than carrying
		' one.
		executeget( _
			-2, _
			CMDNOBSESS, _
			"CMDACTIONNOBSESS", _
			False, _
			Nothing, _
			Nothing, _
			False, "", "" _
		)
	End Sub
	
	Private Function isbitset( ByVal b As Byte, ByVal bit As Integer ) As Boolean
	
   		' The bit index is masked to 0..7, so index 8 reads bit 0 again.
   		Return _
   			( ( b >> ( bit And 7 ) ) And 1 ) = 1
	End Function
End Class
