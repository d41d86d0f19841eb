' Discovers a device's ONVIF event topics and then receives its events by polling a pull-point
' subscription, all through asynchronous SOAP calls that two one-shot timers start. Attach arms
' the discovery timer. Its callback asks for the event properties, turns the returned topic tree
' into DynamicEventSource entries, re-arms itself every ten minutes and, on the first non-empty
' list, arms the subscription timer. The subscription callback stores the pull-point's relative
' endpoint and reference parameters and starts a loop: each successful pull reports a notification
' whose topic matches a discovered source, then pulls again until Detach sets detachedflag.
' timerhandle guards the timers and detachedflag, eventsourcehandle guards eventsourcelist, and
' failed discovery, subscription or pull steps re-arm their timer with STANDARDRECONNECTINTERVAL.
Imports System.Threading
Imports System.Web.Services.Protocols
Imports System.Xml
Imports solrenor
Imports belnotec

Public Class ONVIFEventParser
    Inherits EventParser

    ''' <summary>
    ''' Characters stripped from topic names, item names and incoming topics, so that stored
    ''' realnames and received topics are cleaned the same way and can be compared directly.
    ''' </summary>
    Private avoidchars As Char() = New Char() {"|"c, "^"c, "="c, "-"c}
    ''' <summary>
    ''' Path suffix appended to the device address when setupsoapclient gets no per-call address; a
    ''' leading ":" means the suffix carries its own port.
    ''' </summary>
    Private basedynamicaddress As String
    ''' <summary>
    ''' Passed to authenticateprotocol: 1 adds a plain-text username token, 2 a hashed one, and any
    ''' other value adds no credentials.
    ''' </summary>
    Private baseauthtype As Integer
    ''' <summary>
    ''' Both timers are created disabled and set to Nothing by Detach, after which registergetevents
    ''' and registersubscription do nothing.
    ''' </summary>
    Private geteventstimer As System.Threading.Timer
    Private subscriptiontimer As System.Threading.Timer
    ''' <summary>
    ''' Starts signaled so the first WaitOne passes; each WaitOne/Set pair acts as a
    ''' mutual-exclusion lock around timer changes and detachedflag.
    ''' </summary>
    Private timerhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Same lock pattern, guarding eventsourcelist against being replaced while it is copied or
    ''' searched.
    ''' </summary>
    Private eventsourcehandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Replaced as a whole on each discovery rather than edited in place.
    ''' </summary>
    Private eventsourcelist As New Generic.List(Of DynamicEventSource)
    ''' <summary>
    ''' Relative address of the current pull-point subscription, used by pullmessage and unsubscribe
    ''' together with the reference parameters in eventany, which go out as SOAP headers.
    ''' </summary>
    Private eventendpoint As String
    Private eventany As System.Xml.XmlElement()
    ''' <summary>
    ''' Set once the first non-empty discovery starts a subscription, and not reset here, so later
    ''' rediscoveries never start a second subscription.
    ''' </summary>
    Private eventsubscriptionflag As Boolean
    Private detachedflag As Boolean
    ''' <summary>
    ''' Becomes True once a subscription endpoint is stored; Detach uses it to decide whether to
    ''' send an unsubscribe.
    ''' </summary>
    Private unsubscribeflag As Boolean
    ''' <summary>
    ''' False for the first client set up after construction and True for every later one, because
    ''' setupsoapclient sets it after reading it.
    ''' </summary>
    Private allowpreauthenticate As Boolean

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal deviceport As Integer, ByVal dynamicaddress As String, ByVal authtype As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, callback, deviceport)

        basedynamicaddress = dynamicaddress
        baseauthtype = authtype
        ' A due time and period of -1 keep both timers idle until registergetevents or
        ' registersubscription gives them a due time.
        geteventstimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf geteventstimercallback), Nothing, -1, -1)
        subscriptiontimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf subscriptiontimercallback), Nothing, -1, -1)
    End Sub
    Public Overrides Sub Attach()
        ' Only discovery is started here; the subscription is armed later, from the discovery
        ' result.
        registergetevents(1)
    End Sub
    Public Overrides Sub Detach()
        ' Disposing the timers while holding timerhandle prevents register calls from changing a
        ' timer mid-disposal; afterwards they see Nothing and skip.
        timerhandle.WaitOne()
        If (Not geteventstimer Is Nothing) Then
            geteventstimer.Change(-1, -1)
            geteventstimer.Dispose()
            geteventstimer = Nothing
        End If
        If (Not subscriptiontimer Is Nothing) Then
            subscriptiontimer.Change(-1, -1)
            subscriptiontimer.Dispose()
            subscriptiontimer = Nothing
        End If
        ' Set under the same lock that the pull handler reads it under, so the running pull loop
        ' stops at its next completion and unsubscribes.
        detachedflag = True
        timerhandle.Set()
        If (unsubscribeflag) Then unsubscribe()
    End Sub
    Public Overrides Function GetDynamicSources() As System.Collections.Generic.List(Of DynamicEventSource)
        Dim result As New Generic.List(Of DynamicEventSource)
        Dim upperbound As Integer

        ' Returns a new list filled under the lock, so callers can enumerate it while discovery
        ' swaps eventsourcelist.
        eventsourcehandle.WaitOne()

        upperbound = eventsourcelist.Count - 1
        For i As Integer = 0 To upperbound
            result.Add(eventsourcelist(i))
        Next

        eventsourcehandle.Set()

        Return result
    End Function

    Private Sub geteventstimercallback(ByVal state As Object)
        ' A new binding is built for every call and disposed in the completion handler.
        Dim binding As New OnvifEvent.EventBinding(parserdeviceid, parsercertificatecallback)
        setupsoapclient(binding)
        AddHandler binding.GetEventPropertiesCompleted, AddressOf geteventpropertiescompletedhandler
        Try
            binding.GetEventPropertiesAsync()
        Catch ex As Exception
            Dim args As New OnvifEvent.GetEventPropertiesCompletedEventArgs(Nothing, Nothing, True, Nothing)
            geteventpropertiescompletedhandler(binding, args)
        End Try
    End Sub
    Private Sub geteventpropertiescompletedhandler(ByVal sender As System.Object, ByVal e As OnvifEvent.GetEventPropertiesCompletedEventArgs)
        Dim binding As OnvifEvent.EventBinding
        Dim list As Generic.List(Of DynamicEventSource)
        Dim listcount As Integer

        binding = DirectCast(sender, OnvifEvent.EventBinding)
        ' The handler is detached before the binding is disposed, so each binding serves exactly
        ' one request.
        RemoveHandler binding.GetEventPropertiesCompleted, AddressOf geteventpropertiescompletedhandler
        binding.Dispose()

        If (e.Cancelled OrElse e.Error IsNot Nothing) Then
            registergetevents(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If

        ' Reading TopicSet is guarded; any exception, like a missing topic set, takes the retry
        ' path.
        Try
            If (e.TopicSet Is Nothing) Then
                registergetevents(STANDARDRECONNECTINTERVAL)
                Exit Sub
            End If
        Catch ex As Exception
            registergetevents(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End Try

        ' createeventsources runs while the lock is held, so readers see either the old list or
        ' the complete new one.
        eventsourcehandle.WaitOne()
        eventsourcelist = createeventsources(e.TopicSet)
        listcount = eventsourcelist.Count
        eventsourcehandle.Set()

        ' Only the first discovery that yields at least one source arms the subscription, 1 ms
        ' later.
        If (listcount > 0 AndAlso eventsubscriptionflag = False) Then
            eventsubscriptionflag = True
            registersubscription(1)
        End If

        ' Rediscovery repeats every 600000 ms (ten minutes), whether or not a subscription is
        ' running.
        registergetevents(600000)
    End Sub
    Private Function createeventsources(ByVal topicset As OnvifEvent.TopicSetType) As Generic.List(Of DynamicEventSource)
        Dim result As New Generic.List(Of DynamicEventSource)
        Dim upperbound As Integer
        Dim topicnode As System.Xml.XmlElement

        ' With no topic elements the result is empty, which also keeps the subscription from being
        ' started.
        If (topicset.Any Is Nothing) Then Return result

        upperbound = topicset.Any.Length - 1
        For i As Integer = 0 To upperbound
            topicnode = topicset.Any(i)
            ' Each top-level topic element starts with an empty path.
            extracttopicnodes(topicnode, "", result)
        Next

        Return result
    End Function
    ''' <summary>
    ''' Recursive walk that joins the cleaned local names of branch nodes with backslashes; for
    ''' example RuleEngine &gt; CellMotionDetector &gt; Motion, where Motion has a
    ''' MessageDescription child, gives realname "RuleEngine\CellMotionDetector\Motion" and nicename
    ''' "RuleEngine - CellMotionDetector - Motion".
    ''' </summary>
    Private Sub extracttopicnodes(ByVal worknode As System.Xml.XmlNode, ByVal path As String, ByRef result As Generic.List(Of DynamicEventSource))
        Dim leafnode As Boolean
        Dim nodeindex As Integer
        Dim localname As String
        Dim dynevent As DynamicEventSource
        Dim upperbound As Integer

        If (worknode Is Nothing) Then Exit Sub

        leafnode = False
        nodeindex = -1

        'let's figuare out if this is a leaf node so look at the children to see
        'if there is a messagedescription node.  If all the child nodes are messagedescriptions, it's a leaf
        If (worknode.HasChildNodes = False) Then
            ' A childless node also counts as a leaf, but the HasChildNodes check below then adds
            ' nothing, so it only ends the recursion.
            leafnode = True
        Else
            leafnode = False
            upperbound = worknode.ChildNodes.Count - 1
            For i As Integer = 0 To upperbound
                ' Only the first MessageDescription child is used; nodeindex records where it is.
                If (worknode.ChildNodes(i).LocalName = "MessageDescription") Then
                    leafnode = True
                    nodeindex = i
                    Exit For
                End If
            Next
        End If

        If (leafnode = True) Then   'leaf node
            localname = worknode.LocalName
            localname = removecharacters(localname, avoidchars)
            ' A leaf whose name is empty after cleaning is dropped entirely.
            If (localname = "") Then Exit Sub

            path &= localname

            If (worknode.HasChildNodes = True) Then
                dynevent = New DynamicEventSource
                dynevent.realname = path
                dynevent.nicename = path.Replace("\", " - ")  'path, backslash based, is used as realname so it's better used as a friendly name
                dynevent.namespacename = ""

                ' From here worknode is the MessageDescription, whose Source and Data children
                ' describe the event's items.
                worknode = worknode.ChildNodes(nodeindex)

                If (worknode.HasChildNodes) Then
                    '0 - no item type, 1 - source item, 2 - data item
                    Dim itemtype As Integer
                    Dim itemname As String

                    upperbound = worknode.ChildNodes.Count - 1
                    For i As Integer = 0 To upperbound
                        ' Source children feed sourcestore and Data children feed datastore;
                        ' children with any other name are ignored.
                        itemtype = 0

                        If (worknode.ChildNodes(i).LocalName = "Source") Then itemtype = 1
                        If (worknode.ChildNodes(i).LocalName = "Data") Then itemtype = 2

                        If (itemtype > 0 AndAlso worknode.ChildNodes(i).HasChildNodes) Then

                            For j As Integer = 0 To worknode.ChildNodes(i).ChildNodes.Count - 1
                                Dim smple As System.Xml.XmlNode

                                smple = worknode.ChildNodes(i).ChildNodes(j)
                                If (smple.LocalName = "SimpleItemDescription") Then
                                    ' Only the Name attribute is read; when a name repeats, the
                                    ' first entry is kept.
                                    For k As Integer = 0 To smple.Attributes.Count - 1
                                        If (smple.Attributes(k).LocalName = "Name") Then
                                            itemname = smple.Attributes(k).Value
                                            itemname = removecharacters(itemname, avoidchars)
                                            If (itemname <> "") Then
                                                'have a valid item - real and nice are the same and namespace is empty
                                                If (itemtype = 1) Then   'source item
                                                    If (dynevent.sourcestore.ContainsKey(itemname) = False) Then _
                                                        dynevent.sourcestore.Add(itemname, DynamicEventItem.FromNames(itemname, itemname))
                                                Else    'data item
                                                    If (dynevent.datastore.ContainsKey(itemname) = False) Then _
                                                        dynevent.datastore.Add(itemname, DynamicEventItem.FromNames(itemname, itemname))
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If

                result.Add(dynevent)
            End If
        Else    'just another namespace - keep searching

            localname = worknode.LocalName
            localname = removecharacters(localname, avoidchars)
            ' A branch whose cleaned name is empty adds no path segment, but its children are
            ' still searched with the path unchanged.
            If (localname <> "") Then path &= localname & "\"

            If (worknode.HasChildNodes = True) Then
                upperbound = worknode.ChildNodes.Count - 1
                For i As Integer = 0 To upperbound
                    extracttopicnodes(worknode.ChildNodes(i), path, result)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The period of -1 makes each arming fire once; the callbacks re-arm themselves through this
    ''' method.
    ''' </summary>
    Private Sub registergetevents(ByVal interval As Integer)
        timerhandle.WaitOne()
        If (Not geteventstimer Is Nothing) Then geteventstimer.Change(interval, -1)
        timerhandle.Set()
    End Sub
    Private Sub registersubscription(ByVal interval As Integer)
        timerhandle.WaitOne()
        If (Not subscriptiontimer Is Nothing) Then subscriptiontimer.Change(interval, -1)
        timerhandle.Set()
    End Sub
    Private Sub setupsoapclient(ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, Optional ByVal dynamicaddress As String = "", Optional ByVal any As XmlElement() = Nothing)
        Dim actualdynamic As String
        Dim port As String

        If (dynamicaddress = "") Then
            actualdynamic = basedynamicaddress
        Else
            actualdynamic = dynamicaddress
        End If

        port = ""
        ' port starts empty and is handed with parseraddress to CommonShared.GetNetworkPort; its
        ' resulting value, not parseraddress, becomes the host part in three of the four URL
        ' forms.
        CommonShared.GetNetworkPort(parseraddress, port)

        If (parserusessl = 0) Then
            If (actualdynamic.StartsWith(":") = False) Then
                protocol.Url = "http://" & parseraddress & actualdynamic
            Else
                protocol.Url = "http://" & port & actualdynamic
            End If
        Else
            'overriding the ssl to forced user settings
            If (actualdynamic.StartsWith(":") = False) Then
                protocol.Url = "https://" & port & ":" & Converter.ToString(parserusessl) & actualdynamic
            Else
                protocol.Url = "https://" & port & actualdynamic
            End If
        End If

        ' Uses the value from before the assignment below, so only the first client skips
        ' pre-authentication.
        protocol.PreAuthenticate = allowpreauthenticate
        protocol.Proxy = Nothing
        protocol.Timeout = parsertimeout

        allowpreauthenticate = True

        ' Each client gets a fresh policy: WS-Addressing is always added, and a header assertion
        ' only when reference parameters are passed, as they are for pull and unsubscribe calls.
        Dim policy As New Microsoft.Web.Services3.Design.Policy(New Microsoft.Web.Services3.Design.PolicyAssertion() {})

        policy.Assertions.Add(New AddressingAssertion)
        If (any IsNot Nothing) Then policy.Assertions.Add(New HeaderAssertion(any))    'add header assertions if necessary

        ' Credentials are attached only when both the username and the password are non-empty.
        If (parserusername <> "" AndAlso parserpassword <> "") Then
            authenticateprotocol(policy, protocol, parserusername, parserpassword, baseauthtype)
        End If

        ' Applied again here because authenticateprotocol is skipped when there are no
        ' credentials.
        protocol.SetPolicy(policy)
    End Sub
    ''' <summary>
    ''' Type 1 sends the password in plain text, type 2 as a WS-Security hashed digest, and any
    ''' other type returns without touching the policy or the credentials.
    ''' </summary>
    Private Sub authenticateprotocol(ByVal policy As Microsoft.Web.Services3.Design.Policy, ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)
        Dim userToken As Microsoft.Web.Services3.Security.Tokens.UsernameToken

        Select Case type
            Case 1
                userToken = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendPlainText)
            Case 2
                userToken = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendHashed)
            Case Else
                Exit Sub
        End Select

        Dim sa As New SecurityAssertion(userToken)
        policy.Assertions.Add(sa)
        ' HTTP-level credentials are set alongside the SOAP token.
        Dim cred As New System.Net.NetworkCredential(username, password)
        protocol.Credentials = cred

        protocol.SetPolicy(policy)
    End Sub

    Private Sub subscriptiontimercallback(ByVal state As Object)
        Dim binding As New OnvifEvent.EventBinding(parserdeviceid, parsercertificatecallback)
        setupsoapclient(binding)
        AddHandler binding.CreatePullPointSubscriptionCompleted, AddressOf createpullpointsubscriptioncompletedhandler
        Try
            ' Every argument of the subscription request is passed as Nothing.
            binding.CreatePullPointSubscriptionAsync(Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            Dim args As New OnvifEvent.CreatePullPointSubscriptionCompletedEventArgs(Nothing, Nothing, True, Nothing)
            createpullpointsubscriptioncompletedhandler(binding, args)
        End Try
    End Sub
    Private Sub createpullpointsubscriptioncompletedhandler(ByVal sender As System.Object, ByVal e As OnvifEvent.CreatePullPointSubscriptionCompletedEventArgs)
        Dim binding As OnvifEvent.EventBinding
        Dim address As String
        Dim any As System.Xml.XmlElement()

        binding = DirectCast(sender, OnvifEvent.EventBinding)
        RemoveHandler binding.CreatePullPointSubscriptionCompleted, AddressOf createpullpointsubscriptioncompletedhandler
        binding.Dispose()

        If (e.Cancelled OrElse e.Error IsNot Nothing) Then
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If

        Try
            If (e.Result Is Nothing) Then
                registersubscription(STANDARDRECONNECTINTERVAL)
                Exit Sub
            End If
        Catch ex As Exception
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End Try

        ' The endpoint address is trimmed; an empty one, or one getrelativeaddress cannot convert,
        ' schedules another subscription attempt.
        address = ""
        If (e.Result.Address IsNot Nothing) Then
            address = e.Result.Address.Value
            If (address Is Nothing) Then
                address = ""
            Else
                address = address.Trim()
            End If
        End If

        any = Nothing
        ' Reference parameters are kept only when there is at least one element, so eventany is
        ' Nothing otherwise.
        If (e.Result.ReferenceParameters IsNot Nothing AndAlso e.Result.ReferenceParameters.Any IsNot Nothing) Then
            If (e.Result.ReferenceParameters.Any.Length > 0) Then
                any = e.Result.ReferenceParameters.Any
            End If
        End If

        If (address = "") Then
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If

        address = getrelativeaddress(address)
        If (address = "") Then
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If

        ' These stored values are what pullmessage and unsubscribe address, and unsubscribeflag
        ' lets Detach unsubscribe from this endpoint.
        eventendpoint = address
        eventany = any
        unsubscribeflag = True
        ' The pull loop starts directly on this thread, without going through a timer.
        pullmessage()
    End Sub
    ''' <summary>
    ''' Turns the subscription address into the suffix form setupsoapclient expects: relative
    ''' addresses come back trimmed, and absolute ones give ":port" (omitted only for 80) plus path
    ''' and query. For example, port 8080 with path "/sub?x=1" gives ":8080/sub?x=1" and port 80
    ''' gives "/sub?x=1".
    ''' </summary>
    Private Function getrelativeaddress(ByVal address As String) As String
        Dim parseduri As Uri
        Dim protocol As Integer
        Dim result As String
        Dim actual As Boolean

        parseduri = Nothing
        If (Uri.TryCreate(address, UriKind.RelativeOrAbsolute, parseduri) = False) Then Return ""

        actual = parseduri.IsAbsoluteUri
        If (actual = True) Then
            ' An absolute address whose scheme has no known default port and no explicit port
            ' gives -1 and is rejected.
            If (parseduri.Port = -1) Then Return ""
            protocol = parseduri.Port
        Else
            protocol = 80
        End If

        result = ""
        If (protocol <> 80) Then result = ":" & Converter.ToString(protocol)

        If (actual = False) Then   'path relative address
            Return address.Trim()
        Else    'full address
            If (parseduri.PathAndQuery Is Nothing) Then   'checking for nulls is different in framework 2.0
                Return result
            ElseIf (parseduri.PathAndQuery = "" OrElse parseduri.PathAndQuery = "/") Then
                ' An empty or "/" path returns only the port part, which is "" on port 80; the
                ' caller treats that as a failure.
                Return result
            Else
                If (parseduri.PathAndQuery.StartsWith("/") = False) Then result &= "/"
                result &= parseduri.PathAndQuery

                Return result
            End If
        End If
    End Function
    Private Sub pullmessage()
        Dim binding As New OnvifEvent.PullPointSubscriptionBinding(parserdeviceid, parsercertificatecallback)
        setupsoapclient(binding, eventendpoint, eventany)
        AddHandler binding.PullMessagesCompleted, AddressOf pullmessagescompletedhandler
        Try
            ' "PT10S" is an ISO 8601 duration of ten seconds for the pull wait, and the limit of 1
            ' message is why extractmessage reads only the first notification.
            binding.PullMessagesAsync("PT10S", 1, Nothing)
        Catch ex As Exception
            Dim args As New OnvifEvent.PullMessagesCompletedEventArgs(Nothing, Nothing, True, Nothing)
            pullmessagescompletedhandler(binding, args)
        End Try
    End Sub
    Private Sub pullmessagescompletedhandler(ByVal sender As System.Object, ByVal e As OnvifEvent.PullMessagesCompletedEventArgs)
        Dim binding As OnvifEvent.PullPointSubscriptionBinding
        Dim [resume] As Boolean

        binding = DirectCast(sender, OnvifEvent.PullPointSubscriptionBinding)
        RemoveHandler binding.PullMessagesCompleted, AddressOf pullmessagescompletedhandler
        binding.Dispose()

        ' On failure the old subscription is unsubscribed and a new one is scheduled, which
        ' replaces eventendpoint when it succeeds.
        If (e.Cancelled OrElse e.Error IsNot Nothing) Then
            unsubscribe()
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If

        ' The message is handled before detachedflag is checked, so one already received is still
        ' delivered after Detach.
        extractmessage(e.NotificationMessage)

        timerhandle.WaitOne()
        [resume] = detachedflag = False
        timerhandle.Set()

        If ([resume] = True) Then
            pullmessage()
        Else
            unsubscribe()
        End If
    End Sub

    ''' <summary>
    ''' Addresses the stored endpoint; the result is ignored, since the completion handler only
    ''' disposes the binding, and unsubscribeflag stays set.
    ''' </summary>
    Private Sub unsubscribe()
        Dim binding As New OnvifEvent.SubscriptionManagerBinding(parserdeviceid, parsercertificatecallback)
        Dim request As OnvifEvent.Unsubscribe

        setupsoapclient(binding, eventendpoint, eventany)

        AddHandler binding.UnsubscribeCompleted, AddressOf unsubscribecompletedhandler

        request = New OnvifEvent.Unsubscribe
        Try
            binding.UnsubscribeAsync(request)
        Catch ex As Exception
            Dim args As New OnvifEvent.UnsubscribeCompletedEventArgs(Nothing, Nothing, True, Nothing)
            unsubscribecompletedhandler(binding, args)
        End Try
    End Sub
    Private Sub unsubscribecompletedhandler(ByVal sender As System.Object, ByVal e As OnvifEvent.UnsubscribeCompletedEventArgs)
        Dim binding As OnvifEvent.SubscriptionManagerBinding

        binding = DirectCast(sender, OnvifEvent.SubscriptionManagerBinding)
        RemoveHandler binding.UnsubscribeCompleted, AddressOf unsubscribecompletedhandler
        binding.Dispose()
    End Sub

    Private Sub extractmessage(ByVal message As OnvifEvent.NotificationMessageHolderType())
        Dim topic As String
        Dim hasmatch As Boolean

        ' Only the first notification and its first topic element are used; any missing part ends
        ' the call silently.
        If (message Is Nothing OrElse message.Length = 0 OrElse message(0).Topic Is Nothing OrElse message(0).Topic.Any Is Nothing OrElse message(0).Topic.Any.Length = 0) Then Exit Sub

        topic = message(0).Topic.Any(0).InnerText
        If (topic = "") Then Exit Sub

        ' Turns text such as "tns1:RuleEngine/CellMotionDetector/Motion" into
        ' "RuleEngine\CellMotionDetector\Motion", the same form extracttopicnodes stores as
        ' realname.
        topic = removenamespaces(topic)
        topic = removecharacters(topic, avoidchars)

        ' The lookup holds the lock only for the search; the event itself is built outside it.
        eventsourcehandle.WaitOne()

        For i As Integer = 0 To eventsourcelist.Count - 1
            If (eventsourcelist(i).realname = topic) Then
                hasmatch = True
                Exit For
            End If
        Next

        eventsourcehandle.Set()

        If (hasmatch = True) Then
            ' The reported event holds only the items present in this message, each with its Value
            ' attribute as the default.
            Dim dynevent As New DynamicEventSource
            dynevent.realname = topic

            If (message(0).Message IsNot Nothing AndAlso message(0).Message.HasChildNodes) Then

                For i As Integer = 0 To message(0).Message.ChildNodes.Count - 1
                    If (message(0).Message.ChildNodes(i).HasChildNodes) Then
                        If (message(0).Message.ChildNodes(i).LocalName = "Source") Then
                            For j As Integer = 0 To message(0).Message.ChildNodes(i).ChildNodes.Count - 1
                                Dim smple As System.Xml.XmlNode
                                Dim itemname As String
                                Dim itemdefault As String

                                smple = message(0).Message.ChildNodes(i).ChildNodes(j)
                                If (smple.LocalName = "SimpleItem") Then
                                    itemname = ""
                                    itemdefault = ""

                                    For k As Integer = 0 To smple.Attributes.Count - 1
                                        If (smple.Attributes(k).LocalName = "Name") Then
                                            itemname = smple.Attributes(k).Value
                                        End If
                                        If (smple.Attributes(k).LocalName = "Value") Then
                                            itemdefault = smple.Attributes(k).Value
                                        End If
                                    Next

                                    ' A missing attribute leaves the empty start value; present
                                    ' ones are trimmed before cleaning.
                                    If (itemname Is Nothing) Then itemname = "" Else itemname = itemname.Trim()
                                    If (itemdefault Is Nothing) Then itemdefault = "" Else itemdefault = itemdefault.Trim()

                                    itemname = removecharacters(itemname, avoidchars)
                                    If (itemname = "") Then Continue For

                                    If (dynevent.sourcestore.ContainsKey(itemname) = False) Then _
                                        dynevent.sourcestore.Add(itemname, DynamicEventItem.FromNames(itemname, itemname, itemdefault))
                                End If
                            Next
                        ElseIf (message(0).Message.ChildNodes(i).LocalName = "Data") Then
                            For j As Integer = 0 To message(0).Message.ChildNodes(i).ChildNodes.Count - 1
                                Dim smple As System.Xml.XmlNode
                                Dim itemname As String
                                Dim itemdefault As String

                                smple = message(0).Message.ChildNodes(i).ChildNodes(j)
                                If (smple.LocalName = "SimpleItem") Then
                                    itemname = ""
                                    itemdefault = ""

                                    For k As Integer = 0 To smple.Attributes.Count - 1
                                        If (smple.Attributes(k).LocalName = "Name") Then
                                            itemname = smple.Attributes(k).Value
                                        End If
                                        If (smple.Attributes(k).LocalName = "Value") Then
                                            itemdefault = smple.Attributes(k).Value
                                        End If
                                    Next

                                    If (itemname Is Nothing) Then itemname = "" Else itemname = itemname.Trim()
                                    If (itemdefault Is Nothing) Then itemdefault = "" Else itemdefault = itemdefault.Trim()

                                    itemname = removecharacters(itemname, avoidchars)
                                    If (itemname = "") Then Continue For

                                    If (dynevent.datastore.ContainsKey(itemname) = False) Then _
                                        dynevent.datastore.Add(itemname, DynamicEventItem.FromNames(itemname, itemname, itemdefault))
                                End If
                            Next
                        End If
                    End If

                Next
            End If

            ' Reached only when the topic matched a discovered source; unmatched topics are
            ' dropped.
            firenotifyevent(parserdeviceid, dynevent)
        End If
    End Sub

    ''' <summary>
    ''' Splits on "/" and drops empty segments, then removes everything up to the first ":" of each
    ''' segment, trimming only those segments, and joins the non-empty results with "\"; for example
    ''' "tns1:VideoSource/MotionAlarm" becomes "VideoSource\MotionAlarm".
    ''' </summary>
    Private Function removenamespaces(ByVal topic As String) As String
        Dim parts As String()

        parts = topic.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)

        Dim build As String = ""
        Dim pos As Integer

        For i As Integer = 0 To parts.Length - 1
            pos = parts(i).IndexOf(":"c)
            If (pos > -1) Then parts(i) = parts(i).Substring(pos + 1).Trim()

            If (parts(i) = "") Then Continue For

            build &= parts(i) & "\"
        Next

        Return build.TrimEnd(New Char() {"\"c})
    End Function
    ''' <summary>
    ''' Calls StringHelper.SafeReplace once per character with an empty replacement, passing the two
    ''' False flags unchanged.
    ''' </summary>
    Private Function removecharacters(ByVal source As String, ByVal chars As Char()) As String
        Dim work As String = source
        For i As Integer = 0 To chars.Length - 1
            work = StringHelper.SafeReplace(work, CStr(chars(i)), "", False, False)
        Next

        Return work
    End Function
End Class
