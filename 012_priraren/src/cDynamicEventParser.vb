Imports belnotec.mLogging
Imports belnotec.DynamicEventSource
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Xml
Imports belnotec.cCommon

Imports solrenor.cConvert
Imports solrenor.StringHelper

Imports dalbemex
Imports selrorex

Public Class cDynamicEventParser
	'This class handles the sending and receiving of the GetEventInstances request.
	'It also subscribes for and parses events

	'Constants

	Private Const DATASIZE = 20 * 1024
	Private Const MAXRESPONSESIZE = 4 * 1024 * 1024
	Private Const GETEVENTSINTERVAL As Integer = 1000 * 90 '90 seconds
	Private Const MAXPARAMETERS As Integer = 1

	Private Const RTSPPORT As Integer = 554
	Private Const STARTRTPPORT As Integer = 22200

	Private Const SOAPGETSOURCES As String = "<s:Envelope xmlns:s=""http://www.w3.org/2003/05/soap-envelope""><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><GetEventInstances xmlns=""http://www.axis.com/vapix/ws/event1""/></s:Body></s:Envelope>"
	Private avoidchars() As Char = {"="c, "|"c, "-"c}

	'Private variables
	Private address As String
	Private username As String
	Private password As String
	Private timeout As Integer
	Private usessl As Integer
	Private deviceid As Short

	''' <summary>
	''' Created signalled so the first WaitOne passes; it serves as a lock around eventsources, and
	''' every WaitOne must be followed by Set on all paths, or every later reader blocks for good.
	''' </summary>
	Private eventsourcehandle As New System.Threading.AutoResetEvent(True)
	Private eventsources As New Generic.List(Of belnotec.DynamicEventSource)

	Private maintimer As cTimer

	Private geteventstimer As Threading.Timer

	'These variables are used for the GetEventInstances request and the subscription
	Private postdata() As Byte
	Private eventnamespaces() As String = New String() {}

	'rtsp parser
	Private rtspbrandid As Integer
	Private rtspserverid As Short
	Private rtsprtptransport As RTPTransport
	Private rtsphttpsport As Integer
	Private eventrtspparser As cRTSPParser

	'Events
	Public Delegate Sub NotifyDynamicEventHandler(ByVal deviceid As Short, ByVal source As belnotec.DynamicEventSource)
	Public Event NotifyDynamic As NotifyDynamicEventHandler


	''' <summary>
	''' One instance is made per poll and carried through all of that poll's async callbacks.
	''' </summary>
	Private Class cHTTPState

		Public request As HttpWebRequest
		Public requeststream As Stream
		Public response As HttpWebResponse
		Public responsestream As Stream
		Public data(DATASIZE - 1) As Byte
		Public textresponse As String = ""
		Public decoder As Decoder = Encoding.UTF8.GetDecoder()
	End Class

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal usessl As Integer, ByVal deviceid As Short, ByVal timer As cTimer)
		Me.address = address
		Me.username = username
		Me.password = password
		' The timeout applies to each async stage separately.
		Me.timeout = 30 * 1000 'default timeout = 30 seconds
		Me.usessl = usessl
		Me.deviceid = deviceid
		Me.maintimer = timer

		'convert the soap body to bytes
		postdata = Encoding.UTF8.GetBytes(SOAPGETSOURCES)

		'start a geteventsources timer that will call us every once in a while
		geteventstimer = New Threading.Timer(AddressOf geteventstimercallback, Nothing, 1, GETEVENTSINTERVAL)

	End Sub

	Public Sub SetRTSP(ByVal brandid As Integer, ByVal serverid As Short, ByVal transport As RTPTransport, ByVal httpsport As Integer)
		rtspbrandid = brandid
		rtspserverid = serverid
		rtsprtptransport = transport
		rtsphttpsport = httpsport
	End Sub

	Public Sub Subscribe(ByVal namespaces() As String)
		'See if the namespaces have changed
		Dim changed As Boolean = False
		' An empty array has UBound -1, which is why eventnamespaces starts as an empty array.
		' namespaces must not be Nothing, because UBound throws on it.
		If UBound(eventnamespaces) <> UBound(namespaces) Then
			changed = True
		Else
			For i = 0 To UBound(eventnamespaces)
				If eventnamespaces(i) <> namespaces(i) Then
					changed = True
					Exit For
				End If
			Next
		End If
		If changed = False Then Exit Sub
		eventnamespaces = namespaces
		If eventrtspparser IsNot Nothing Then
			RemoveHandler eventrtspparser.TextDocument, AddressOf textdocumenthandler
			eventrtspparser.Detach(True)
			eventrtspparser = Nothing
		End If

		' With an empty list, the old parser has already been detached and no new one is made;
		' Detach relies on this to unsubscribe.
		If UBound(eventnamespaces) = -1 Then Exit Sub

		Dim port As Integer
		Dim host = ""
		port = GetNetworkPort(address, host)
		host = "rtsp://" & host
		' A port of 0 from GetNetworkPort means none was given, so the HTTP default is used.
		If port = 0 Then port = 80

		Dim httpsport = rtsphttpsport

		'get the topic parameters to subscribe to
		host += "/axis-media/media.amp?video=0&audio=0&event=on&eventtopic=" & gettopicparameters(eventnamespaces)

		eventrtspparser = New cRTSPParser(rtspbrandid, rtspserverid, deviceid, _
																		host, _
																		RTSPPORT, _
																		username, password, rtsprtptransport, _
																		STARTRTPPORT + (deviceid - 1) * 2 * 3, False, _
																		maintimer, _
																		True, _
																		port, httpsport, _
																		"SET_PARAMETER", "", False, False, 0, MAXPARAMETERS, False)
		AddHandler eventrtspparser.TextDocument, AddressOf textdocumenthandler
		eventrtspparser.Attach()

	End Sub

	Public Sub Detach()
		'first, remove all subscriptions
		Subscribe(New String() {})
		'then, its ok to detach this RtspParser
		'stop the geteventsource timer
		geteventstimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
		' A callback that is already running can still finish after Dispose and replace
		' eventsources.
		geteventstimer.Dispose()
		geteventstimer = Nothing
	End Sub

	Public Function GetDynamicSources() As Generic.List(Of belnotec.DynamicEventSource)
		Dim res As New Generic.List(Of belnotec.DynamicEventSource)
		eventsourcehandle.WaitOne()
		' The copy is taken under the lock, so callers can enumerate it while a poll replaces
		' eventsources.
		For i = 0 To eventsources.Count - 1
			res.Add(eventsources(i))
		Next
		eventsourcehandle.Set()
		Return res
	End Function

	'The timer is using the async functions to make an http-post request

	Private Sub geteventstimercallback(ByVal state As Object)

		Dim posturl As String = composeurl(usessl, address, "/vapix/services")

		'create the Uri that we will call
		Dim requesturi As Uri
		Try
			requesturi = New Uri(posturl)
		Catch ex As UriFormatException
			Exit Sub
		End Try

		'Create new HttpRequest object
		Dim request As HttpWebRequest
		Try
			request = HttpWebRequest.Create(requesturi)
		Catch ex As Exception
			Exit Sub
		End Try

		request.KeepAlive = False   'was true, however during high load, this may be problematic

		'Request Type : POST
		request.Method = "POST"
		'Set the ContentType property of the WebRequest.
		request.ContentType = "application/soap+xml;action=""http://www.axis.com/vapix/ws/event1/GetEventInstances"";charset=utf-8;"
		'Set the ContentLength property of the WebRequest.
		request.ContentLength = postdata.Length

		request.Headers.Add("Cache-Control", "no-cache")

		'Setting UserName and Password of Remote Server (if present)
		If username <> "" Then
			Dim mycache As New NetworkCredential(username, password)
			request.Credentials = mycache
		End If

		' The ServicePoint is shared by every request to this host, so this limit applies to all
		' of them, not only to this one.
		If request.ServicePoint.ConnectionLimit <> 1000 Then
			request.ServicePoint.ConnectionLimit = 1000
		End If

		Dim httpstate As New cHTTPState
		httpstate.request = request

		'start the async request
		Dim iar As IAsyncResult
		Try
			iar = request.BeginGetRequestStream(AddressOf requeststreamcallback, httpstate)
		Catch excgrs As Exception
			'try to open response. will return an exception or null
			readresponseasync(httpstate)
			Exit Sub
		End Try

		'register timeout callback
		Threading.ThreadPool.RegisterWaitForSingleObject(iar.AsyncWaitHandle, New Threading.WaitOrTimerCallback(AddressOf requesttimeoutcallback), httpstate, timeout, True)

	End Sub

	Private Sub requeststreamcallback(ByVal ar As IAsyncResult)

		Dim iar As IAsyncResult = Nothing

		'get stream
		Dim httpstate As cHTTPState = ar.AsyncState
		Dim reqstream As Stream
		Try
			reqstream = httpstate.request.EndGetRequestStream(ar)
		Catch ex As Exception
			'try to open response. will return an exception or null
			readresponseasync(httpstate)
			Exit Sub
		End Try

		'pass stream into httpstate
		httpstate.requeststream = reqstream

		'write to stream
		Dim exc As Boolean
		Try
			iar = reqstream.BeginWrite(postdata, 0, postdata.Length, AddressOf writecallback, httpstate)
		Catch ex As Exception
			exc = True
		End Try

		If exc Then
			safestreamclose(reqstream)
			'try to open response. will return an exception or null
			readresponseasync(httpstate)
		Else
			' A timed-out write closes the request stream, and writecallback then goes on to read
			' the response.
			Threading.ThreadPool.RegisterWaitForSingleObject(iar.AsyncWaitHandle, New Threading.WaitOrTimerCallback(AddressOf streamtimeoutcallback), httpstate.requeststream, timeout, True)
		End If

	End Sub

	Private Sub writecallback(ByVal ar As IAsyncResult)

		Dim httpstate As cHTTPState = ar.AsyncState
		Dim exc As Boolean
		Try
			httpstate.requeststream.EndWrite(ar)
		Catch ex As Exception
			exc = True
		End Try

		' The stream is closed and the response is read whether or not the write succeeded.
		safestreamclose(httpstate.requeststream)

		readresponseasync(httpstate)

	End Sub

	Private Sub readresponseasync(ByVal httpstate As cHTTPState)

		Dim iar As IAsyncResult
		Try
			iar = httpstate.request.BeginGetResponse(AddressOf responsecallback, httpstate)
		Catch ex As WebException
			'There was an error connecting to the server. This is probably a 
			'"404 page not found" or a "405 method not allowed" error.
			If ex.Response IsNot Nothing Then
				saferesponseclose(ex.Response)
			End If
			Exit Sub
		Catch ex As Exception
			Exit Sub
		End Try

		'register timeout callback
		Threading.ThreadPool.RegisterWaitForSingleObject(iar.AsyncWaitHandle, New Threading.WaitOrTimerCallback(AddressOf requesttimeoutcallback), httpstate, timeout, True)

	End Sub

	Private Sub responsecallback(ByVal ar As IAsyncResult)

		Dim httpstate As cHTTPState = ar.AsyncState
		Dim exc As Boolean
		Dim response As HttpWebResponse = Nothing

		Try
			response = httpstate.request.EndGetResponse(ar)
		Catch ex As WebException
			'There was an error connecting to the server. This is probably a 
			'"404 page not found" or a "405 method not allowed" error.
			If ex.Response IsNot Nothing Then
				saferesponseclose(ex.Response)
			End If
			exc = True
		Catch ex As Exception
			exc = True
		End Try

		If exc Then Exit Sub

		httpstate.response = response

		'get response stream from response
		Dim respstream As Stream = Nothing
		Dim exc1 As Boolean
		Try
			respstream = response.GetResponseStream()
		Catch ex As Exception
			exc1 = True
		End Try
		If exc1 Then
			exc = True
			GoTo endofroutine
		End If

		Dim exc2 As Boolean
		Dim iar As IAsyncResult = Nothing

		'read stream
		httpstate.responsestream = respstream
		Try
			iar = respstream.BeginRead(httpstate.data, 0, DATASIZE, AddressOf readcallback, httpstate)
		Catch ex As Exception
			exc2 = True
		End Try

		If exc2 Then
			exc = True
		Else
			Threading.ThreadPool.RegisterWaitForSingleObject(iar.AsyncWaitHandle, New Threading.WaitOrTimerCallback(AddressOf streamtimeoutcallback), httpstate.responsestream, timeout, True)
		End If

		endofroutine:
		' On success the response is left open; readcallback closes the response stream when the
		' read finishes.
		If exc1 OrElse exc2 Then saferesponseclose(response)

	End Sub

	Private Sub readcallback(ByVal ar As IAsyncResult)

		Dim iar As IAsyncResult

		Dim httpstate As cHTTPState = ar.AsyncState
		Dim read As Integer
		Dim exc As Boolean
		Dim rexc As Exception

		Try
			read = httpstate.responsestream.EndRead(ar)
		Catch ex As Exception
			rexc = ex
		End Try
		' A failed EndRead leaves read at 0, so it is handled like end of stream. Whatever text
		' has been gathered is parsed; if that text is not valid XML, createeventsources returns
		' Nothing and the old list stays.
		If read > 0 Then

			Dim chars(httpstate.decoder.GetCharCount(httpstate.data, 0, read) - 1) As Char
			Dim charcount As Integer = httpstate.decoder.GetChars(httpstate.data, 0, read, chars, 0)
			httpstate.textresponse &= New String(chars, 0, charcount)

			' The limit counts decoded characters, not bytes (4,194,304). Once it is exceeded, the
			' stream is closed and the stored list is left unchanged.
			If httpstate.textresponse.Length > MAXRESPONSESIZE Then
				safestreamclose(httpstate.responsestream)
				Exit Sub
			End If

		Else

			If httpstate.textresponse <> "" Then

				'parse response
				eventsourcehandle.WaitOne()
				Try
					Dim res = createeventsources(httpstate.textresponse)
					' The list is replaced, never changed in place. Callers of GetDynamicSources keep
					' their own copy of the list, but the items in it are shared.
					If res IsNot Nothing Then eventsources = res
				Catch ex As Exception
				Finally
					eventsourcehandle.Set()
				End Try

			End If

			safestreamclose(httpstate.responsestream)
			Exit Sub

		End If
		iar = Nothing

		Try
			iar = httpstate.responsestream.BeginRead(httpstate.data, 0, DATASIZE, AddressOf readcallback, httpstate)
		Catch ex As Exception
			rexc = ex
			exc = True
		End Try
		If exc = False Then
			Threading.ThreadPool.RegisterWaitForSingleObject(iar.AsyncWaitHandle, New Threading.WaitOrTimerCallback(AddressOf streamtimeoutcallback), httpstate.responsestream, timeout, True)
		End If
		If exc Then safestreamclose(httpstate.responsestream)

	End Sub

	Private Sub requesttimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
		'the state contains the cHttpState class
		If timedout Then
			Dim httpstate = CType(state, cHTTPState)
			Try
				httpstate.request.Abort()
			Catch ex As Exception
			End Try
		End If
	End Sub

	Private Sub streamtimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
		'the state contains the stream to time out on
		If timedout Then
			Dim timedoutstream = CType(state, Stream)
			safestreamclose(timedoutstream)
		End If
	End Sub

	Private Function composeurl(ByVal usessl As Integer, ByVal address As String, ByVal page As String) As String
		Dim host As String = address
		Dim p As Integer = address.IndexOf(":"c)
		If p > -1 Then host = address.Substring(0, p)
		If usessl = 0 Then
			Return "http://" & address & page
		Else
			Return "https://" & host & ":" & solrenor.cConvert.ToString(usessl) & page
		End If
	End Function

	Private Sub saferesponseclose(ByVal response As WebResponse)
		Try
			response.Close()
		Catch ex As Exception
		End Try

	End Sub

	Private Sub safestreamclose(ByVal targetstream As Stream)
		Try
			targetstream.Close()
		Catch ex As Exception
		End Try
	End Sub

	Private Function createeventsources(ByVal textresponse As String) As Generic.List(Of belnotec.DynamicEventSource)
		'Returns nothing if parsing did not go well
		Dim doc As New XmlDocument
		' No resolver is set, so external DTDs and entities are not fetched while loading.
		doc.XmlResolver = Nothing
		Try
			doc.LoadXml(textresponse)
		Catch ex As Exception
			Return Nothing
		End Try
		If doc.HasChildNodes = False OrElse doc.ChildNodes.Count < 2 Then Return Nothing
		' Positions are fixed: the second top-level node, then its first child, then that node's
		' first child. A reply with no leading XML declaration, or with a Header element before
		' the Body, returns Nothing, and the previous list is kept.
		Dim worknode = doc.ChildNodes(1) 'this must be the main Body node
		If worknode.HasChildNodes = False Then Return Nothing
		worknode = worknode.ChildNodes(0)
		If worknode.HasChildNodes = False Then Return Nothing
		worknode = worknode.ChildNodes(0) 'this must be the "GetEventInstancesResponse" node
		If worknode.LocalName <> "GetEventInstancesResponse" Then Return Nothing
		If worknode.HasChildNodes = False Then Return Nothing
		worknode = worknode.ChildNodes(0) 'this must be the "TopicSet" node
		If worknode.LocalName <> "TopicSet" Then Return Nothing
		If worknode.HasChildNodes = False Then Return Nothing
		Dim eventsources As New Generic.List(Of belnotec.DynamicEventSource)
		For i = 0 To worknode.ChildNodes.Count - 1
			extracttopicnodes(worknode.ChildNodes(i), "", "", "", eventsources)
		Next
		Return eventsources
	End Function


	Private Sub extracttopicnodes(ByVal worknode As XmlNode, ByVal realpath As String, ByVal nicepath As String, ByVal namespacepath As String, ByRef result As Generic.List(Of belnotec.DynamicEventSource))
		'this function will extract all valid topics with their parameters
		'and return them in the "result" list
		If worknode Is Nothing Then Exit Sub
		Dim realname As String = worknode.LocalName
		Dim nicename As String = ""
		' GetNamedItem matches the qualified name as written. A NiceName attribute with a
		' different prefix bound to the same namespace is not found.
		Dim nice As XmlNode = worknode.Attributes.GetNamedItem("aev:NiceName")
		If nice IsNot Nothing AndAlso nice.Value <> "" Then nicename = nice.Value
		realname = removecharacters(realname, avoidchars)
		nicename = removecharacters(nicename, avoidchars)

		If realname = "" Then Exit Sub 'not a valid event source
		If nicename = "" Then nicename = realname

		Dim nspath = IIf(worknode.Prefix = "", "", worknode.Prefix & ":") & realname
		nice = worknode.Attributes.GetNamedItem("wstop:topic")
		If nice IsNot Nothing AndAlso nice.Value = "true" Then
			'this is a genuine topic
			'add this part to the path
			realpath &= realname
			nicepath &= nicename
			namespacepath &= nspath 'note that here, the removecharacters has not been used
			' A topic with no child nodes is not added to the list at all.
			If worknode.HasChildNodes = False Then Exit Sub
			'parse parameters
			Dim ES As New belnotec.DynamicEventSource
			ES.realname = realpath
			ES.nicename = nicepath
			ES.namespacename = namespacepath
			' Only the first child of the topic is searched for SourceInstance and DataInstance.
			worknode = worknode.ChildNodes(0) 'get the next child that contains the DynamicEventSource
			If worknode.HasChildNodes Then
				For i = 0 To worknode.ChildNodes.Count - 1
					Dim sourcetype As Integer = 0 '1=source, 2=data
					If worknode.ChildNodes(i).LocalName = "SourceInstance" Then sourcetype = 1
					If worknode.ChildNodes(i).LocalName = "DataInstance" Then sourcetype = 2
					If sourcetype > 0 AndAlso worknode.ChildNodes(i).HasChildNodes Then
						For j = 0 To worknode.ChildNodes(i).ChildNodes.Count - 1
							Dim itemnode = worknode.ChildNodes(i).ChildNodes(j)
							If itemnode.LocalName = "SimpleItemInstance" Then
								Dim nodename = itemnode.Attributes.GetNamedItem("Name")
								Dim nodenicename = itemnode.Attributes.GetNamedItem("aev:NiceName")
								If nodename IsNot Nothing Then
									'this node *must* have a name attribute
									Dim actualname As String = removecharacters(nodename.Value, avoidchars) 'then remove those pesky chars
									Dim actualnicename As String = ""
									If nodenicename IsNot Nothing AndAlso nodenicename.Value <> "" Then actualnicename = removecharacters(nodenicename.Value, avoidchars)
									If actualname <> "" Then
										If actualnicename = "" Then actualnicename = actualname
										If sourcetype = 1 Then
											'source parameter
											'check if there are less than the maximum and check if the name does not yet exist
											If ES.sourceparameters.Count < MAXPARAMETERS AndAlso ES.sourceparameters.ContainsKey(actualname) = False Then
												'ok, continue and add this parameter
												ES.sourceparameters.Add(actualname, belnotec.DynamicEventItem.FromNames(actualname, actualnicename))
											End If
										Else
											'data parameter
											If ES.dataparameters.Count < MAXPARAMETERS AndAlso ES.dataparameters.ContainsKey(actualname) = False Then
												'ok, continue and add this parameter
												ES.dataparameters.Add(actualname, belnotec.DynamicEventItem.FromNames(actualname, actualnicename))
											End If
										End If
									End If
								End If
							End If
						Next
					End If
				Next
			End If
			'add the event source to the list
			result.Add(ES)
		Else
			'this is not a 'true' topic, but only a 'folder'
			'build the search path
			realpath &= realname & "\"
			' The three paths use different separators: "\" for realname, " - " for nicename and
			' "/" for namespacename. For example, folder tns1:VideoSource holding topic
			' tns1:MotionAlarm gives namespacename "tns1:VideoSource/tns1:MotionAlarm". The "-" is
			' stripped from names, so " - " only ever marks a level.
			nicepath &= nicename & " - "
			namespacepath &= nspath & "/"
			If worknode.HasChildNodes Then
				For i = 0 To worknode.ChildNodes.Count - 1
					extracttopicnodes(worknode.ChildNodes(i), realpath, nicepath, namespacepath, result) 'when we come back, go on searching
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Example: "Motion-Alarm|1" becomes "MotionAlarm1".
	''' </summary>
	Private Function removecharacters(ByVal source As String, ByVal chars() As Char) As String
		'replaces all chars with the empty string
		Dim res As String = source
		For i = 0 To UBound(chars)
			res = SafeReplace(res, chars(i), "", False, False)
		Next
		Return res
	End Function

	Private Function gettopicparameters(ByVal namespaces() As String) As String
		Dim part As String
		Dim res = ""
		For i = 0 To UBound(namespaces)
			part = namespaces(i)
			part = SafeReplace(part, "tns1:", "onvif:", False, False)
			part = SafeReplace(part, "tnsaxis:", "axis:", False, False)
			res &= IIf(res = "", "", "|") & part & "//."
		Next
		Return res
	End Function

	Private Sub textdocumenthandler(ByVal deviceid As Short, ByVal xmltext As String)
		Dim doc As New XmlDocument
		doc.XmlResolver = Nothing
		Try
			doc.LoadXml(xmltext)
		Catch ex As Exception
			Exit Sub
		End Try
		If doc.HasChildNodes Then
			If doc.ChildNodes.Count < 2 Then Exit Sub
			Dim worknode As XmlNode
			Dim bodynode = doc.ChildNodes(1)
			If bodynode.HasChildNodes = False Then Exit Sub
			For i = 0 To bodynode.ChildNodes.Count - 1
				'this would be the event node, containing only 1 node
				worknode = bodynode.ChildNodes(i)
				If worknode.HasChildNodes = False Then Continue For
				worknode = worknode.ChildNodes(0) 'this is the Notification node 
				If worknode.HasChildNodes = False Then Continue For
				'here, parse to build a class
				Dim ES As New belnotec.DynamicEventSource
				Dim topic As String = ""
				For k = 0 To worknode.ChildNodes.Count - 1
					Dim subnode = worknode.ChildNodes(k)
					If subnode.LocalName = "Topic" Then
						topic = subnode.InnerText
					ElseIf subnode.LocalName = "Message" AndAlso subnode.HasChildNodes Then
						'this is the message node: it will hold the source and data nodes
						Dim messagenode = subnode.ChildNodes(0)
						For j = 0 To messagenode.ChildNodes.Count - 1
							If messagenode.ChildNodes(j).HasChildNodes = False Then Continue For
							If messagenode.ChildNodes(j).LocalName = "Source" Then
								'its a source
								Dim simpleitem = messagenode.ChildNodes(j).ChildNodes(0)
								If simpleitem.LocalName = "SimpleItem" Then
									Dim nodename As String = ""
									Dim realnodename As String = ""
									Dim nodevalue As String = ""
									Dim realnodevalue As String = ""
									For l = 0 To simpleitem.Attributes.Count - 1
										If simpleitem.Attributes(l).LocalName = "Name" Then
											nodename = simpleitem.Attributes(l).Value
										End If
										If simpleitem.Attributes(l).LocalName = "Value" Then
											nodevalue = simpleitem.Attributes(l).Value
										End If
									Next
									If nodevalue Is Nothing Then nodevalue = ""
									realnodename = removecharacters(nodename, avoidchars)
									If realnodename <> "" Then
										realnodevalue = removecharacters(nodevalue, avoidchars)
										If ES.sourceparameters.ContainsKey(realnodename) = False Then
											ES.sourceparameters.Add(realnodename, belnotec.DynamicEventItem.FromNames(realnodename, realnodename, realnodevalue))
										End If
									End If
								End If
							ElseIf messagenode.ChildNodes(j).LocalName = "Data" Then
								'its data
								Dim simpleitem = messagenode.ChildNodes(j).ChildNodes(0)
								If simpleitem.LocalName = "SimpleItem" Then
									Dim nodename As String = ""
									Dim realnodename As String = ""
									Dim nodevalue As String = ""
									Dim realnodevalue As String = ""
									For l = 0 To simpleitem.Attributes.Count - 1
										If simpleitem.Attributes(l).LocalName = "Name" Then
											nodename = simpleitem.Attributes(l).Value
										End If
										If simpleitem.Attributes(l).LocalName = "Value" Then
											nodevalue = simpleitem.Attributes(l).Value
										End If
									Next
									If nodevalue Is Nothing Then nodevalue = ""
									realnodename = removecharacters(nodename, avoidchars)
									If realnodename <> "" Then
										realnodevalue = removecharacters(nodevalue, avoidchars)
										If ES.dataparameters.ContainsKey(realnodename) = False Then
											ES.dataparameters.Add(realnodename, belnotec.DynamicEventItem.FromNames(realnodename, realnodename, realnodevalue))
										End If
									End If
								End If
							End If
						Next
					End If
				Next
				If topic = "" Then Continue For 'no topic, continue for
				' The topic is compared exactly and case-sensitively with namespacename, so it
				' must use the same prefixes and "/" separators as those built in
				' extracttopicnodes.
				topic = removecharacters(topic, avoidchars)

				'only handle topics that are known event sources
				Dim subscribed As Boolean = False
				' The lock is held only for the lookup; NotifyDynamic handlers run after it is
				' released.
				eventsourcehandle.WaitOne()
				For sources = 0 To eventsources.Count - 1
					If eventsources(sources).namespacename = topic Then
						subscribed = True
						Exit For
					End If
				Next
				eventsourcehandle.Set()
				If subscribed = False Then Continue For

				ES.namespacename = topic
				RaiseEvent NotifyDynamic(deviceid, ES)

			Next
		End If
	End Sub

End Class
