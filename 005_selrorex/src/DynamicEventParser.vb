' Keeps a catalogue of a device's event topics and turns incoming event messages into NotifyEvent
' raises. A thread-pool timer polls the device every 90 seconds with a SOAP GetEventInstances
' request, run as a chain of asynchronous callbacks (request stream, write, response, repeated
' reads); each step is guarded by a 30-second one-shot wait that aborts the request or closes the
' stream on timeout. The finished reply is parsed into DynamicEventSource objects that replace
' eventsourcelist. Separately, Subscribe opens an RTSP event stream for chosen topic namespaces,
' and textreceivedhandler raises NotifyEvent only for topics found in the latest catalogue.
' SetRTSP should precede Subscribe, and Detach stops both the stream and the timer.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports solrenor
Imports belnotec
Imports dalbemex

Public Class DynamicEventParser

  ''' <summary>
  ''' Carries one poll's request, streams, read buffer and decoded text through every callback of
  ''' the asynchronous chain as its AsyncState.
  ''' </summary>
  Private Class EventHTTPState

    Public request As HttpWebRequest

    Public requeststream As Stream

    Public response As HttpWebResponse

    Public responsestream As Stream

    ''' <summary>
    ''' Receives at most DATASIZE bytes per BeginRead, and is reused by each following read of the
    ''' same response.
    ''' </summary>
    Public data(DATASIZE - 1) As Byte

    ''' <summary>
    ''' Accumulates decoded text across reads; it is parsed only after a read returns 0 bytes.
    ''' </summary>
    Public textresponse As String = ""

    ''' <summary>
    ''' Keeps bytes of a character split across reads until the rest arrives.
    ''' </summary>
    Public textdecoder As Decoder = Encoding.UTF8.GetDecoder()

  End Class

  Public Event NotifyEvent(ByVal deviceid As Short, ByVal source As DynamicEventSource)

  ''' <summary>
  ''' Size in bytes of each read from the response stream.
  ''' </summary>
  Private Const DATASIZE As Integer = 20480

  ''' <summary>
  ''' Limit on accumulated response text, counted in characters rather than bytes; past it the read
  ''' is dropped and the previous catalogue is kept.
  ''' </summary>
  Private Const MAXRESPONSESIZE As Integer = 4194304

  ''' <summary>
  ''' Poll period in milliseconds, so 90000 gives one GetEventInstances request every 90 seconds.
  ''' </summary>
  Private Const GETEVENTSINTERVAL As Integer = 90000

  Private Const RTSPPORT As Integer = 554

  ''' <summary>
  ''' SOAP body for the poll, encoded to UTF-8 once in the constructor into postdata.
  ''' </summary>
  Private Const SOAPGETSOURCES As String = "<s:Envelope xmlns:s=""http://www.w3.org/2003/05/soap-envelope""><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><GetEventInstances xmlns=""http://www.axis.com/vapix/ws/event1""/></s:Body></s:Envelope>"

  ''' <summary>
  ''' Characters stripped from every parsed topic, nice and item name before it is stored or
  ''' compared.
  ''' </summary>
  Private avoidchars() As Char = New Char() {"|"c, "^"c, "="c, "-"c}

  Private parseraddress As String

  Private parserusername As String

  Private parserpassword As String

  Private parsertimeout As Integer

  ''' <summary>
  ''' Zero selects plain http on the address as given; any other value is used as the https port
  ''' (see composeurl).
  ''' </summary>
  Private parserusessl As Integer

  Private parserdeviceid As Short

  Private parsercertificatecallback As DeviceCertificateCallback

  ''' <summary>
  ''' Used as a lock: created signalled, so the first WaitOne passes, and each holder must call Set
  ''' to let the next one in. An AutoResetEvent is not reentrant, so code holding it must not wait
  ''' on it again.
  ''' </summary>
  Private eventsourcehandle As New AutoResetEvent(True)

  ''' <summary>
  ''' Replaced as a whole by readcallback rather than edited in place; readers copy its items while
  ''' holding eventsourcehandle.
  ''' </summary>
  Private eventsourcelist As New List(Of DynamicEventSource)

  Private globaltimer As MainTimer

  Private geteventstimer As Timer

  Private postdata As Byte()

  ''' <summary>
  ''' Topic namespaces of the current RTSP subscription; starting empty means a first Subscribe({})
  ''' changes nothing.
  ''' </summary>
  Private eventnamespaces() As String = New String() {}

  Private rtspbrandid As Integer

  Private rtspserverid As Short

  Private rtsprtptransport As RTPTransport

  Private rtsphttpsport As Integer

  Private eventrtspparser As BaseRTSPParser

  ''' <summary>
  ''' Only stores settings and starts polling; the timer first fires after 1 ms, so the first poll
  ''' can run before the constructor's caller continues. parsertimeout is 30000 ms for each
  ''' asynchronous step.
  ''' </summary>
  Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal timer As MainTimer)

    parseraddress = address

    parserusername = username

    parserpassword = password

    parsertimeout = 30000

    parserusessl = usessl

    parserdeviceid = deviceid

    parsercertificatecallback = callback

    globaltimer = timer

    postdata = Encoding.UTF8.GetBytes(SOAPGETSOURCES)

    geteventstimer = New Timer(New TimerCallback(AddressOf geteventstimercallback), Nothing, 1, GETEVENTSINTERVAL)

  End Sub

  ''' <summary>
  ''' Values are read only when Subscribe builds a new BaseRTSPParser, so calling this afterwards
  ''' has no effect until the namespaces change.
  ''' </summary>
  Public Sub SetRTSP(ByVal brandid As Integer, ByVal serverid As Short, ByVal transport As RTPTransport, ByVal httpsport As Integer)

    rtspbrandid = brandid

    rtspserverid = serverid

    rtsprtptransport = transport

    rtsphttpsport = httpsport

  End Sub

  ''' <summary>
  ''' Rebuilds the RTSP event stream only when the namespace array differs in length or in any
  ''' element by position; the same names in another order count as a change.
  ''' </summary>
  Public Sub Subscribe(ByVal namespaces() As String)

    Dim resubscribe As Boolean = False

    If eventnamespaces.Length <> namespaces.Length Then
      resubscribe = True
    Else
      For scan As Integer = 0 To eventnamespaces.Length - 1

        If eventnamespaces(scan) <> namespaces(scan) Then
          resubscribe = True
          Exit For
        End If
      Next
    End If

    If resubscribe Then

      eventnamespaces = namespaces

      ' The handler is removed before Detach so the old parser cannot deliver text into this
      ' object once it has been replaced.
      If eventrtspparser IsNot Nothing Then

        RemoveHandler eventrtspparser.TextReceived, AddressOf textreceivedhandler
        eventrtspparser.Detach(False)
        eventrtspparser = Nothing
      End If

      ' An empty array only tears down the stream, which is how Detach stops it.
      If eventnamespaces.Length <> 0 Then

        Dim host As String = ""

        Dim hostport As Integer = CommonShared.GetNetworkPort(parseraddress, host)

        host = "rtsp://" & host

        ' A returned port of 0 is replaced by 80 before it goes to the parser.
        If hostport = 0 Then
          hostport = 80
        End If

        Dim httpsport As Integer = rtsphttpsport

        Dim rtspaction As String = host & "/axis-media/media.amp?video=0&audio=0&event=on&eventtopic=" & gettopicparameters(eventnamespaces)

        ' The local port argument gives each device id its own block of 8 starting at 22200;
        ' device id 3 gives 22200 + 2 * 8 = 22216.
        eventrtspparser = New BaseRTSPParser(rtspbrandid, rtspserverid, parserdeviceid, 0, parseraddress, rtspaction, RTSPPORT, parserusername, parserpassword, rtsprtptransport, 22200 + ((parserdeviceid - 1) * 8), False, globaltimer, True, hostport, httpsport, "SET_PARAMETER", False, 2, parsercertificatecallback, False)

        AddHandler eventrtspparser.TextReceived, AddressOf textreceivedhandler

        eventrtspparser.Attach()
      End If
    End If

  End Sub

  ''' <summary>
  ''' Stops the RTSP stream first, then the poll timer. A poll already in flight still finishes its
  ''' callbacks and may replace eventsourcelist.
  ''' </summary>
  Public Sub Detach()

    Subscribe({})

    ' Change to Infinite stops further ticks before Dispose releases the timer; the field is left
    ' Nothing, so Detach cannot be called twice.
    geteventstimer.Change(Timeout.Infinite, Timeout.Infinite)

    geteventstimer.Dispose()

    geteventstimer = Nothing

  End Sub

  ''' <summary>
  ''' Returns a new list holding the same DynamicEventSource references, so callers can enumerate it
  ''' while polls swap in new catalogues.
  ''' </summary>
  Public Function GetDynamicSources() As List(Of DynamicEventSource)

    Dim results As New List(Of DynamicEventSource)

    eventsourcehandle.WaitOne()

    For scan As Integer = 0 To eventsourcelist.Count - 1
      results.Add(eventsourcelist.Item(scan))
    Next

    eventsourcehandle.Set()

    Return results

  End Function

  ''' <summary>
  ''' Starts one poll; each failure before the request exists just returns, and the next tick tries
  ''' again.
  ''' </summary>
  Private Sub geteventstimercallback(ByVal state As Object)

    Dim url As String = composeurl(parserusessl, parseraddress, "/vapix/services")

    Dim uri As Uri

    Try
      uri = New Uri(url)
    Catch ex As UriFormatException
      Exit Sub
    End Try

    Dim httprequest As HttpWebRequest

    Try
      httprequest = WebRequest.Create(uri)
    Catch ex As Exception
      Exit Sub
    End Try

    httprequest.KeepAlive = False

    httprequest.Method = "POST"

    httprequest.ContentType = "application/soap+xml;action=""http://www.axis.com/vapix/ws/event1/GetEventInstances"";charset=utf-8;"

    httprequest.ContentLength = postdata.Length

    httprequest.Headers.Add("Cache-Control", "no-cache")

    If parserusername <> "" Then
      httprequest.Credentials = New NetworkCredential(parserusername, parserpassword)
    End If

    ' ServicePoint is shared by requests to the same scheme, host and port within the process, so
    ' this limit also applies to other requests to this device.
    If httprequest.ServicePoint.ConnectionLimit <> 1000 Then
      httprequest.ServicePoint.ConnectionLimit = 1000
    End If

    ' Certificate checks are handed to the caller's callback together with this device id.
    httprequest.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslpolicyerrors As System.Net.Security.SslPolicyErrors) parsercertificatecallback(parserdeviceid, certificate, chain, sslpolicyerrors))

    Dim httpstate As New EventHTTPState

    httpstate.request = httprequest

    Dim asyncresult As IAsyncResult

    Try
      asyncresult = httprequest.BeginGetRequestStream(AddressOf requeststreamcallback, httpstate)
    Catch ex As Exception
      ' If the request stream cannot be started, a response is still requested, and that step's
      ' own error handling ends the chain.
      readresponseasync(httpstate)
      Exit Sub
    End Try

    ' Registered with executeOnlyOnce; if the wait handle is not signalled within parsertimeout,
    ' requesttimeoutcallback aborts the request.
    ThreadPool.RegisterWaitForSingleObject(asyncresult.AsyncWaitHandle, AddressOf requesttimeoutcallback, httpstate, parsertimeout, True)

  End Sub

  ''' <summary>
  ''' Second step: obtains the request stream and starts writing postdata. Every failure path either
  ''' closes what it opened or moves on to readresponseasync.
  ''' </summary>
  Private Sub requeststreamcallback(ByVal ar As IAsyncResult)

    Dim context As EventHTTPState = ar.AsyncState

    Dim asyncresult As IAsyncResult = Nothing

    Dim requeststream As Stream

    Try
      requeststream = context.request.EndGetRequestStream(ar)
    Catch ex As Exception
      readresponseasync(context)
      Exit Sub
    End Try

    context.requeststream = requeststream

    Dim haserror As Boolean

    Try
      asyncresult = requeststream.BeginWrite(postdata, 0, postdata.Length, AddressOf writecallback, context)
    Catch ex As Exception
      haserror = True
    End Try

    If haserror Then
      safestreamclose(requeststream)
      readresponseasync(context)
      Exit Sub
    End If

    ' The state here is the stream itself, so a timed-out write is ended by closing the stream
    ' rather than aborting the request.
    ThreadPool.RegisterWaitForSingleObject(asyncresult.AsyncWaitHandle, AddressOf streamtimeoutcallback, context.requeststream, parsertimeout, True)

  End Sub

  ''' <summary>
  ''' A failed EndWrite is ignored: the stream is still closed, which is needed before
  ''' HttpWebRequest will complete the request, and then the response is read.
  ''' </summary>
  Private Sub writecallback(ByVal ar As IAsyncResult)

    Dim context As EventHTTPState = ar.AsyncState

    Try
      context.requeststream.EndWrite(ar)
    Catch ex As Exception
    End Try

    safestreamclose(context.requeststream)

    readresponseasync(context)

  End Sub

  ''' <summary>
  ''' Starts the response step. A WebException that carries a response has that response closed, so
  ''' the connection is not left held.
  ''' </summary>
  Private Sub readresponseasync(ByVal httpstate As EventHTTPState)

    Dim asyncresult As IAsyncResult

    Try
      asyncresult = httpstate.request.BeginGetResponse(AddressOf responsecallback, httpstate)
    Catch ex As WebException

      If ex.Response IsNot Nothing Then
        saferesponseclose(ex.Response)
      End If

      Exit Sub
    Catch ex As Exception
      Exit Sub
    End Try

    ThreadPool.RegisterWaitForSingleObject(asyncresult.AsyncWaitHandle, AddressOf requesttimeoutcallback, httpstate, parsertimeout, True)

  End Sub

  ''' <summary>
  ''' Fourth step: on success it keeps the response and stream in the state and starts the first
  ''' read; on any error the response is closed and the poll ends with the catalogue unchanged.
  ''' </summary>
  Private Sub responsecallback(ByVal ar As IAsyncResult)

    Dim context As EventHTTPState = ar.AsyncState

    Dim response As HttpWebResponse = Nothing

    Dim haserror As Boolean

    Try
      response = context.request.EndGetResponse(ar)
    Catch ex As WebException

      If ex.Response IsNot Nothing Then
        saferesponseclose(ex.Response)
      End If

      haserror = True
    Catch ex As Exception
      haserror = True
    End Try

    ' An error has already closed any response carried by the exception, so nothing else needs
    ' releasing here.
    If haserror Then Exit Sub

    context.response = response

    Dim responsestream As Stream = Nothing

    Try
      responsestream = response.GetResponseStream()
    Catch ex As Exception
      saferesponseclose(response)
      Exit Sub
    End Try

    Dim asyncresult As IAsyncResult = Nothing

    context.responsestream = responsestream

    Try
      asyncresult = responsestream.BeginRead(context.data, 0, DATASIZE, AddressOf readcallback, context)
    Catch ex As Exception
      saferesponseclose(response)
      Exit Sub
    End Try

    ThreadPool.RegisterWaitForSingleObject(asyncresult.AsyncWaitHandle, AddressOf streamtimeoutcallback, context.responsestream, parsertimeout, True)

  End Sub

  ''' <summary>
  ''' Each completed read either appends text and starts another read, or, on 0 bytes, parses the
  ''' collected text and closes the stream. An EndRead exception leaves bytesread at 0, so a failed
  ''' read is handled like end of data.
  ''' </summary>
  Private Sub readcallback(ByVal ar As IAsyncResult)

    Dim context As EventHTTPState = ar.AsyncState

    Dim bytesread As Integer

    Try
      bytesread = context.responsestream.EndRead(ar)
    Catch ex As Exception
    End Try

    If bytesread > 0 Then

      ' The decoder holds back a trailing partial UTF-8 sequence until the next read, so a
      ' character split across two reads decodes correctly instead of becoming two replacement
      ' characters.
      Dim chars(context.textdecoder.GetCharCount(context.data, 0, bytesread)) As Char
      Dim charcount As Integer = context.textdecoder.GetChars(context.data, 0, bytesread, chars, 0)
      context.textresponse &= New String(chars, 0, charcount)

      ' Once over the limit the stream is closed and no further read is started, so the partial
      ' text is discarded without being parsed.
      If context.textresponse.Length > MAXRESPONSESIZE Then

        safestreamclose(context.responsestream)
        Exit Sub
      End If
    Else

      ' An empty reply leaves the old catalogue in place.
      If context.textresponse <> "" Then

        eventsourcehandle.WaitOne()
        Try
          Dim sourcelist As List(Of DynamicEventSource) = createeventsources(context.textresponse)

          ' A reply that parses but is not the expected shape returns Nothing and keeps the old
          ' list; a well-formed reply with no usable topics replaces it with an empty list.
          If sourcelist IsNot Nothing Then
            eventsourcelist = sourcelist
          End If
        Catch ex As Exception
        Finally
          ' Set in Finally so a parse exception cannot leave the lock held and block
          ' GetDynamicSources and textreceivedhandler for good.
          eventsourcehandle.Set()
        End Try
      End If

      safestreamclose(context.responsestream)

      Exit Sub
    End If

    Dim asyncresult As IAsyncResult = Nothing

    Dim haserror As Boolean

    Try
      ' Reads continue with the same buffer and state until the server ends the stream.
      asyncresult = context.responsestream.BeginRead(context.data, 0, DATASIZE, AddressOf readcallback, context)
    Catch ex As Exception
      haserror = True
    End Try

    If Not haserror Then
      ThreadPool.RegisterWaitForSingleObject(asyncresult.AsyncWaitHandle, AddressOf streamtimeoutcallback, context.responsestream, parsertimeout, True)
    End If

    If haserror Then
      safestreamclose(context.responsestream)
    End If

  End Sub

  ''' <summary>
  ''' Shared by the request-stream and response waits. When the operation completes in time,
  ''' timedout is False and nothing happens; otherwise Abort makes the pending End call throw, which
  ''' ends the chain.
  ''' </summary>
  Private Sub requesttimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

    If Not timedout Then Exit Sub

    Dim context As EventHTTPState = CType(state, EventHTTPState)

    Try
      context.request.Abort()
    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Closing the stream on timeout makes the pending EndWrite or EndRead fail, so the chain ends in
  ''' writecallback or readcallback.
  ''' </summary>
  Private Sub streamtimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

    If Not timedout Then Exit Sub

    Dim context As Stream = CType(state, Stream)

    safestreamclose(context)

  End Sub

  ''' <summary>
  ''' With https the port is dropped from address and usessl supplies it; with http the address is
  ''' used as given, port included.
  ''' </summary>
  Private Function composeurl(ByVal usessl As Integer, ByVal address As String, ByVal page As String) As String

    Dim pos As Integer

    Dim host As String = address

    pos = address.IndexOf(":"c)

    If pos > -1 Then
      host = address.Substring(0, pos)
    End If

    Dim url As String

    If usessl = 0 Then
      url = "http://" & address & page
    Else
      url = "https://" & host & ":" & solrenor.Converter.ToString(usessl) & page
    End If

    Return url

  End Function

  Private Sub saferesponseclose(ByVal response As WebResponse)

    Try
      response.Close()
    Catch ex As Exception
    End Try

  End Sub

  Private Sub safestreamclose(ByVal stream As Stream)

    Try
      stream.Close()
    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Walks a fixed path: the second document-level node (the first may be an XML declaration), its
  ''' first child, then GetEventInstancesResponse, then TopicSet. Any mismatch returns Nothing so
  ''' the caller keeps its previous list.
  ''' </summary>
  Private Function createeventsources(ByVal textresponse As String) As List(Of DynamicEventSource)

    Dim xmldocument As New XmlDocument

    Try
      xmldocument.LoadXml(textresponse)
    Catch ex As Exception
      Return Nothing
    End Try

    If Not xmldocument.HasChildNodes OrElse xmldocument.ChildNodes.Count < 2 Then
      Return Nothing
    End If

    Dim worknode As XmlNode = xmldocument.ChildNodes(1)

    If Not worknode.HasChildNodes Then
      Return Nothing
    End If

    worknode = worknode.ChildNodes(0)

    If Not worknode.HasChildNodes Then
      Return Nothing
    End If

    worknode = worknode.ChildNodes(0)

    If worknode.LocalName <> "GetEventInstancesResponse" Then
      Return Nothing
    End If

    If Not worknode.HasChildNodes Then
      Return Nothing
    End If

    worknode = worknode.ChildNodes(0)

    If worknode.LocalName <> "TopicSet" Then
      Return Nothing
    End If

    If Not worknode.HasChildNodes Then
      Return Nothing
    End If

    ' Each TopicSet child starts a fresh walk with empty paths.
    Dim results As New List(Of DynamicEventSource)

    For scan As Integer = 0 To worknode.ChildNodes.Count - 1
      extracttopicnodes(worknode.ChildNodes(scan), "", "", "", results)
    Next

    Return results

  End Function

  ''' <summary>
  ''' Builds three parallel paths while descending. Nodes without wstop:topic="true" act as folders
  ''' and add a separator: "\" to the real path, " - " to the nice path and "/" to the namespace
  ''' path. A topic node ends the path and, if it has children, becomes one DynamicEventSource. For
  ''' example, folder tns1:Device holding topic tns1:Trigger, with no nice names, gives
  ''' "Device\Trigger", "Device - Trigger" and "tns1:Device/tns1:Trigger".
  ''' </summary>
  Private Sub extracttopicnodes(ByVal worknode As XmlNode, ByVal realpath As String, ByVal nicepath As String, ByVal namespacepath As String, ByRef result As List(Of DynamicEventSource))

    If worknode Is Nothing Then Exit Sub

    Dim worknodename = worknode.LocalName

    Dim nicenode As XmlNode

    Dim worknicename As String = ""

    ' GetNamedItem matches the qualified name, so the attribute is found only when its prefix is
    ' written as aev in the reply.
    nicenode = worknode.Attributes.GetNamedItem("aev:NiceName")

    If nicenode IsNot Nothing AndAlso nicenode.Value <> "" Then
      worknicename = nicenode.Value
    End If

    worknodename = removecharacters(worknodename, avoidchars)

    worknicename = removecharacters(worknicename, avoidchars)

    ' A node whose name is empty after stripping is dropped with its whole subtree.
    If worknodename = "" Then Exit Sub

    If worknicename = "" Then
      worknicename = worknodename
    End If

    ' The prefix is kept in the namespace path, because textreceivedhandler compares that path
    ' with the incoming Topic text.
    Dim worknamespace = If(worknode.Prefix = "", "", worknode.Prefix & ":") & worknodename

    nicenode = worknode.Attributes.GetNamedItem("wstop:topic")

    If nicenode IsNot Nothing AndAlso nicenode.Value = "true" Then

      realpath &= worknodename
      nicepath &= worknicename
      namespacepath &= worknamespace

      ' A topic node with no children adds nothing to the result.
      If worknode.HasChildNodes Then

        Dim eventsource As New DynamicEventSource

        eventsource.realname = realpath
        eventsource.nicename = nicepath
        eventsource.namespacename = namespacepath

        ' Only the first child is read for SourceInstance and DataInstance; any later children are
        ' ignored.
        worknode = worknode.ChildNodes(0)

        If worknode.HasChildNodes Then

          For scan As Integer = 0 To worknode.ChildNodes.Count - 1

            Dim datatype As Integer = 0

            ' Datatype 1 stores items in sourcestore and 2 in datastore; any other element is
            ' skipped.
            If worknode.ChildNodes(scan).LocalName = "SourceInstance" Then
              datatype = 1
            End If

            If worknode.ChildNodes(scan).LocalName = "DataInstance" Then
              datatype = 2
            End If

            If datatype > 0 AndAlso worknode.ChildNodes(scan).HasChildNodes Then

              For pscan As Integer = 0 To worknode.ChildNodes(scan).ChildNodes.Count - 1

                Dim paramnode As XmlNode = worknode.ChildNodes(scan).ChildNodes(pscan)

                If paramnode.LocalName = "SimpleItemInstance" Then

                  Dim namenode As XmlNode = paramnode.Attributes.GetNamedItem("Name")
                  Dim valuenode As XmlNode = paramnode.Attributes.GetNamedItem("aev:NiceName")

                  If namenode IsNot Nothing Then

                    Dim paramname As String = removecharacters(namenode.Value, avoidchars)
                    Dim paraminfo As String = ""

                    If valuenode IsNot Nothing AndAlso valuenode.Value <> "" Then
                      paraminfo = removecharacters(valuenode.Value, avoidchars)
                    End If

                    If paramname <> "" Then
                      If paraminfo = "" Then
                        paraminfo = paramname
                      End If

                      If datatype = 1 Then

                        ' If a name repeats, the first entry is kept and later ones are ignored.
                        If Not eventsource.sourcestore.ContainsKey(paramname) Then
                          eventsource.sourcestore.Add(paramname, DynamicEventItem.FromNames(paramname, paraminfo))
                        End If
                      Else

                        If Not eventsource.datastore.ContainsKey(paramname) Then
                          eventsource.datastore.Add(paramname, DynamicEventItem.FromNames(paramname, paraminfo))
                        End If
                      End If
                    End If
                  End If
                End If
              Next
            End If
          Next
        End If

        ' Added only after all its items are collected. The paths passed in are ByVal, so sibling
        ' calls start from the parent's path again.
        result.Add(eventsource)
      End If
    Else

      ' Separators are added only after a folder segment, so a complete path never ends with one.
      realpath &= worknodename & "\"
      nicepath &= worknicename & " - "
      namespacepath &= worknamespace & "/"

      If worknode.HasChildNodes Then

        For scan As Integer = 0 To worknode.ChildNodes.Count - 1

          extracttopicnodes(worknode.ChildNodes(scan), realpath, nicepath, namespacepath, result)
        Next
      End If
    End If

  End Sub

  ''' <summary>
  ''' Removes each character in turn through SafeReplace; for example "a-b=c" with avoidchars gives
  ''' "abc".
  ''' </summary>
  Private Function removecharacters(ByVal source As String, ByVal chars() As Char) As String

    Dim result As String = source

    For scan As Integer = 0 To chars.Length - 1

      result = StringHelper.SafeReplace(result, CStr(chars(scan)), "", False, False)
    Next

    Return result

  End Function

  ''' <summary>
  ''' Joins the namespaces with "|", adding "//." to each after rewriting the tns1: and tnsaxis:
  ''' prefixes; {"tns1:A/B", "tns1:C"} gives "onvif:A/B//.|onvif:C//.".
  ''' </summary>
  Private Function gettopicparameters(ByVal namespaces() As String) As String

    Dim result As String = ""

    For scan As Integer = 0 To namespaces.Length - 1

      Dim namespac As String = namespaces(scan)

      namespac = StringHelper.SafeReplace(namespac, "tns1:", "onvif:", False, False)
      namespac = StringHelper.SafeReplace(namespac, "tnsaxis:", "axis:", False, False)

      result &= If(result = "", "", "|") & namespac & "//."
    Next

    Return result

  End Function

  ''' <summary>
  ''' Parses one XML text from the RTSP stream. Each child of the second document-level node is
  ''' handled as one notification: its first child is searched for a Topic and for Message Source
  ''' and Data items, whose Name and Value attributes become DynamicEventItem entries. Unparseable
  ''' text is dropped silently.
  ''' </summary>
  Private Sub textreceivedhandler(ByVal deviceid As Short, ByVal text As String)

    Dim xmldocument As New XmlDocument

    Try
      xmldocument.LoadXml(text)
    Catch ex As Exception
      Exit Sub
    End Try

    ' Fewer than two document-level nodes means there is no root after a declaration, and the text
    ' is ignored.
    If xmldocument.HasChildNodes AndAlso xmldocument.ChildNodes.Count >= 2 Then

      Dim innerbody As XmlNode = xmldocument.ChildNodes(1)

      If innerbody.HasChildNodes Then

        Dim paramnode, parameternode, messagenode, datasourcenode As XmlNode

        For scan As Integer = 0 To innerbody.ChildNodes.Count - 1

          Dim source As XmlNode = innerbody.ChildNodes(scan)

          If source.HasChildNodes Then

            Dim paramsource As XmlNode = source.ChildNodes(0)

            If paramsource.HasChildNodes Then

              Dim result As New DynamicEventSource

              Dim paramname As String = ""

              For pscan As Integer = 0 To paramsource.ChildNodes.Count - 1

                paramnode = paramsource.ChildNodes(pscan)

                ' If several Topic elements appear, the last one wins.
                If paramnode.LocalName = "Topic" Then

                  paramname = paramnode.InnerText

                ElseIf paramnode.LocalName = "Message" Then

                  If paramnode.HasChildNodes Then

                    ' Only the first child of Message is searched for Source and Data elements.
                    messagenode = paramnode.ChildNodes(0)

                    For mscan As Integer = 0 To messagenode.ChildNodes.Count - 1

                      If messagenode.ChildNodes(mscan).HasChildNodes Then

                        If messagenode.ChildNodes(mscan).LocalName = "Source" Then

                          datasourcenode = messagenode.ChildNodes(mscan)

                          For sscan As Integer = 0 To datasourcenode.ChildNodes.Count - 1

                            parameternode = datasourcenode.ChildNodes(sscan)

                            If parameternode.LocalName = "SimpleItem" Then

                              Dim itemname As String = ""
                              Dim iteminfo As String = ""

                              For itemscan As Integer = 0 To parameternode.Attributes.Count - 1

                                If parameternode.Attributes(itemscan).LocalName = "Name" Then
                                  itemname = parameternode.Attributes(itemscan).Value
                                End If

                                If parameternode.Attributes(itemscan).LocalName = "Value" Then
                                  iteminfo = parameternode.Attributes(itemscan).Value
                                End If
                              Next

                              If itemname Is Nothing Then
                                itemname = ""
                              Else
                                itemname = itemname.Trim
                              End If

                              If iteminfo Is Nothing Then
                                iteminfo = ""
                              Else
                                iteminfo = iteminfo.Trim
                              End If

                              ' The name is trimmed and stripped just like parsed catalogue names,
                              ' so keys look the same in both; the value is only trimmed.
                              itemname = removecharacters(itemname, avoidchars)

                              If itemname <> "" Then

                                If Not result.sourcestore.ContainsKey(itemname) Then
                                  result.sourcestore.Add(itemname, DynamicEventItem.FromNames(itemname, itemname, iteminfo))
                                End If
                              End If

                            End If
                          Next

                        ElseIf messagenode.ChildNodes(mscan).LocalName = "Data" Then

                          datasourcenode = messagenode.ChildNodes(mscan)

                          For sscan As Integer = 0 To datasourcenode.ChildNodes.Count - 1

                            parameternode = datasourcenode.ChildNodes(sscan)

                            If parameternode.LocalName = "SimpleItem" Then

                              Dim itemname As String = ""
                              Dim iteminfo As String = ""

                              For itemscan As Integer = 0 To parameternode.Attributes.Count - 1

                                If parameternode.Attributes(itemscan).LocalName = "Name" Then
                                  itemname = parameternode.Attributes(itemscan).Value
                                End If

                                If parameternode.Attributes(itemscan).LocalName = "Value" Then
                                  iteminfo = parameternode.Attributes(itemscan).Value
                                End If
                              Next

                              If itemname Is Nothing Then
                                itemname = ""
                              Else
                                itemname = itemname.Trim
                              End If

                              If iteminfo Is Nothing Then
                                iteminfo = ""
                              Else
                                iteminfo = iteminfo.Trim
                              End If

                              itemname = removecharacters(itemname, avoidchars)

                              If itemname <> "" Then

                                If Not result.datastore.ContainsKey(itemname) Then
                                  result.datastore.Add(itemname, DynamicEventItem.FromNames(itemname, itemname, iteminfo))
                                End If
                              End If

                            End If
                          Next

                        End If
                      End If

                    Next
                  End If
                End If
              Next

              ' A notification without a Topic is discarded even if it carried items.
              If paramname <> "" Then

                paramname = removecharacters(paramname, avoidchars)

                Dim found As Boolean = False

                ' Only topics present in the latest polled catalogue are reported, so
                ' notifications that arrive before the first successful poll are dropped.
                eventsourcehandle.WaitOne()

                For efind As Integer = 0 To eventsourcelist.Count - 1
                  If eventsourcelist(efind).namespacename = paramname Then
                    found = True
                    Exit For
                  End If
                Next

                ' The lock is released before RaiseEvent, so handlers can call GetDynamicSources
                ' on this thread without waiting on the non-reentrant AutoResetEvent they would
                ' otherwise hold.
                eventsourcehandle.Set()

                ' The reported source carries only namespacename and the items of this message;
                ' realname and nicename stay unset.
                If found Then
                  result.namespacename = paramname
                  RaiseEvent NotifyEvent(deviceid, result)
                End If

              End If

            End If

          End If

        Next

      End If

    End If

  End Sub

End Class
