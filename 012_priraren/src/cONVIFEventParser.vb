' Discovers the event topics an ONVIF device advertises, then receives its events through a
' pull-point subscription and passes each matched notification to firenotifyonvif. Two one-shot
' timers drive the work. The first fetches event properties and rebuilds the topic catalogue. On
' its first non-empty result it starts the second, which creates a subscription whose address
' feeds a loop of PullMessages calls that runs until detach. Every SOAP call is asynchronous, and
' its completion handler disposes the binding and, on failure, rearms the relevant timer instead
' of retrying inline. Two AutoResetEvents act as locks, one over the timers and the detach flag,
' one over the topic catalogue, and topic names are normalised the same way on both sides so
' incoming topics can be matched.
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports System.Xml
Imports Microsoft.Web.Services3.Security.Tokens
Imports System.Web.Services.Protocols
Imports System.Web.Services
Imports System.Net

Public Class cONVIFEventParser
    Inherits cEventParser

    'ONVIF Event Parameters
    Private Const MAXPARAMETERS As Integer = 1

    ''' <summary>
    ''' Characters stripped by removecharacters from every topic segment, parameter name and
    ''' parameter value, both when building the catalogue and when reading notifications, so the two
    ''' sides compare equal.
    ''' </summary>
    Private avoidchars() As Char = {"="c, "|"c, "-"c}

    'object globals
    Private basedynamicaddress As String
    ''' <summary>
    ''' Auth type handed to authenticateprotocol for every client built by setupsoapclient.
    ''' </summary>
    Private baseauthtype As Integer
    ''' <summary>
    ''' Both timers are one-shot: they start disabled and every Change passes an infinite period, so
    ''' each firing happens only when a handler rearms it.
    ''' </summary>
    Private geteventstimer As System.Threading.Timer
    Private subscriptiontimer As System.Threading.Timer
    ''' <summary>
    ''' Used as a lock rather than a signal: created signalled so the first WaitOne passes, WaitOne
    ''' takes it and Set releases it. It guards both timer references and detachedflag, so a
    ''' completion racing Detach either rearms a live timer or sees Nothing.
    ''' </summary>
    Private timerhandle As New System.Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Same lock pattern, guarding eventsources, which the properties handler replaces wholesale
    ''' while GetDynamicSources and extractmessage read it from other threads.
    ''' </summary>
    Private eventsourcehandle As New System.Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Topic catalogue built by createeventsources; realname is the backslash-joined topic path
    ''' that incoming notifications are matched against.
    ''' </summary>
    Private eventsources As New List(Of belnotec.DynamicEventSource)
    ''' <summary>
    ''' Subscription address and reference parameters returned by CreatePullPointSubscription;
    ''' pullmessage and unsubscribe pass them to setupsoapclient so those calls reach the
    ''' subscription rather than the base event service.
    ''' </summary>
    Private eventendpoint As String
    Private eventany() As XmlElement
    ''' <summary>
    ''' Set once the first non-empty catalogue starts the subscription and never cleared, so later
    ''' property refreshes do not start a second subscription chain.
    ''' </summary>
    Private eventsubscriptionflag As Boolean 'if the system is already subscribed, then this should be true
    Private detachedflag As Boolean 'if the system is being told to detach from the unit
    Private unsubscribeflag As Boolean 'if the system has subscribed and not unsubscribed
    ''' <summary>
    ''' False until setupsoapclient has configured its first client, so only that first request goes
    ''' out without PreAuthenticate.
    ''' </summary>
    Private allowpreauthenticate As Boolean

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, _
                   ByVal deviceid As Short, ByVal deviceport As Integer, ByVal dynamicaddress As String, ByVal authtype As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport)

        basedynamicaddress = dynamicaddress
        baseauthtype = authtype

        ' Created disabled; Attach arms the first timer and the properties handler arms the
        ' second.
        geteventstimer = New System.Threading.Timer(AddressOf geteventstimercallback, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        subscriptiontimer = New System.Threading.Timer(AddressOf subscriptiontimercallback, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    End Sub
    Public Overrides Sub Attach()
        ' A 1 ms due time fires the properties fetch almost at once on a thread-pool thread.
        registergetevents(1)
    End Sub
    Public Overrides Sub Detach()
        ' Timers are stopped, disposed and cleared inside the timer lock, so registergetevents and
        ' registersubscription, which check for Nothing under the same lock, cannot rearm them
        ' afterwards.
        timerhandle.WaitOne()
        If geteventstimer IsNot Nothing Then
            geteventstimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            geteventstimer.Dispose()
            geteventstimer = Nothing
        End If
        If subscriptiontimer IsNot Nothing Then
            subscriptiontimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            subscriptiontimer.Dispose()
            subscriptiontimer = Nothing
        End If
        ' Checked by the pull loop after each message; the in-flight pull finishes, and then the
        ' loop unsubscribes.
        detachedflag = True
        timerhandle.Set()

        ' Sends Unsubscribe only once a subscription has been created and recorded in
        ' eventendpoint.
        If unsubscribeflag = True Then
            unsubscribe()
        End If
    End Sub
    ''' <summary>
    ''' Returns a new list holding the current catalogue entries, filled under eventsourcehandle so
    ''' the caller never reads a list the properties handler is part-way through replacing.
    ''' </summary>
    Public Overrides Function GetDynamicSources() As System.Collections.Generic.List(Of belnotec.DynamicEventSource)
        Dim results As New List(Of belnotec.DynamicEventSource)
        Dim i As Integer

        eventsourcehandle.WaitOne()
        For i = 0 To eventsources.Count - 1
            results.Add(eventsources(i))
        Next
        eventsourcehandle.Set()
        Return results
    End Function
    Protected Overrides Sub parseeventdata()

    End Sub

#Region "Get Events Section"
    ''' <summary>
    ''' Timer callback for the topic fetch. If GetEventPropertiesAsync throws before starting, a
    ''' cancelled args object is passed straight to the handler, so disposal and rescheduling follow
    ''' the same path as an asynchronous failure.
    ''' </summary>
    Private Sub geteventstimercallback(ByVal state As Object)
        Dim binding As New OnvifProfileS.EventBinding
        Dim args As OnvifProfileS.GetEventPropertiesCompletedEventArgs

        setupsoapclient(binding)
        AddHandler binding.GetEventPropertiesCompleted, AddressOf geteventpropertiescompletedhandler
        Try
            binding.GetEventPropertiesAsync()
        Catch ex As Exception
            args = New OnvifProfileS.GetEventPropertiesCompletedEventArgs(Nothing, Nothing, True, Nothing)
            geteventpropertiescompletedhandler(binding, args)
        End Try
    End Sub
    Private Sub geteventpropertiescompletedhandler(ByVal sender As Object, ByVal e As OnvifProfileS.GetEventPropertiesCompletedEventArgs)
        Dim binding As OnvifProfileS.EventBinding = sender
        ' The handler is removed and the binding disposed first, since each fetch uses a fresh
        ' binding and every exit below returns without touching it again.
        RemoveHandler binding.GetEventPropertiesCompleted, AddressOf geteventpropertiescompletedhandler
        binding.Dispose()

        ' Failed or cancelled calls, including the synthetic one from the callback, retry after
        ' STANDARDRECONNECTINTERVAL.
        If e.Cancelled = True OrElse e.Error IsNot Nothing Then
            registergetevents(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If

        ' Reading the result of a completed call can throw, so the access is guarded; any
        ' exception or a missing topic set schedules a retry.
        Try
            If e.TopicSet Is Nothing Then
                registergetevents(STANDARDRECONNECTINTERVAL)
                Exit Sub
            End If
        Catch ex As Exception
            registergetevents(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End Try

        Dim count As Integer
        eventsourcehandle.WaitOne()
        ' The whole catalogue is replaced, so topics the device no longer lists disappear.
        eventsources = createeventsources(e.TopicSet)
        count = eventsources.Count
        eventsourcehandle.Set()

        ' Only the first non-empty catalogue starts the subscription, 1 ms later; an empty one
        ' leaves events unsubscribed until a refresh finds topics.
        If count > 0 AndAlso eventsubscriptionflag = False Then
            eventsubscriptionflag = True
            registersubscription(1)
        End If

        ' On success the catalogue is refreshed again after 600000 ms, which is ten minutes.
        registergetevents(600000)
    End Sub
    ''' <summary>
    ''' Each root element of the topic set is walked with an empty starting path; a null Any yields
    ''' an empty list.
    ''' </summary>
    Private Function createeventsources(ByVal topicset As OnvifProfileS.TopicSetType) As List(Of belnotec.DynamicEventSource)
        Dim worknode As XmlElement
        Dim results As New List(Of belnotec.DynamicEventSource)
        Dim index As Integer

        If topicset.Any Is Nothing Then
            Return results
        End If

        For index = 0 To UBound(topicset.Any)
            worknode = topicset.Any(index)
            extracttopicnodes(worknode, "", results)
        Next
        Return results
    End Function
    ''' <summary>
    ''' Recursive walk of one topic element. Inner elements add their cleaned local name plus a
    ''' backslash to path. An element counts as a topic when its first child is MessageDescription,
    ''' and its cleaned name then ends the path. Example: VideoSource containing MotionAlarm with a
    ''' MessageDescription gives realname VideoSource\MotionAlarm and nicename VideoSource -
    ''' MotionAlarm. Because path is ByVal, each sibling starts from its parent's path.
    ''' </summary>
    Private Sub extracttopicnodes(ByVal worknode As XmlNode, ByVal path As String, ByRef result As List(Of belnotec.DynamicEventSource))
        Dim elementisleaf As Boolean
        Dim newentry As belnotec.DynamicEventSource
        Dim parameterindex As Integer
        Dim namevalue As String
        Dim childindex As Integer
        Dim targetnode As XmlNode
        Dim attributeindex As Integer
        Dim updatedpath As String
        Dim workvalue As String
        Dim itemtype As Integer

        If worknode Is Nothing Then Exit Sub

        elementisleaf = False
        ' A childless node, including a text node, is treated as a leaf but then leaves at the
        ' HasChildNodes check below, so it never becomes an entry.
        If worknode.HasChildNodes = False Then
            elementisleaf = True
        Else
            elementisleaf = False
            If worknode.ChildNodes(0).LocalName = "MessageDescription" Then
                elementisleaf = True
            End If
        End If

        If elementisleaf = True Then
            workvalue = worknode.LocalName
            workvalue = removecharacters(workvalue, avoidchars)
            ' A name made up only of stripped characters drops the node entirely.
            If workvalue = "" Then Exit Sub

            path = path & workvalue

            If worknode.HasChildNodes = False Then Exit Sub

            newentry = New belnotec.DynamicEventSource
            newentry.realname = path
            newentry.nicename = path.Replace("\", " - ")
            newentry.namespacename = ""

            ' From here worknode is the MessageDescription element; its Source and Data children
            ' list the parameters a notification of this topic carries.
            worknode = worknode.ChildNodes(0)
            If worknode.HasChildNodes = True Then
                For parameterindex = 0 To worknode.ChildNodes.Count - 1
                    itemtype = 0
                    If worknode.ChildNodes(parameterindex).LocalName = "Source" Then
                        itemtype = 1
                    End If

                    If worknode.ChildNodes(parameterindex).LocalName = "Data" Then
                        itemtype = 2
                    End If

                    ' Only SimpleItemDescription children with a Name attribute count; other
                    ' elements and attributes are ignored.
                    If itemtype > 0 AndAlso worknode.ChildNodes(parameterindex).HasChildNodes = True Then
                        For childindex = 0 To worknode.ChildNodes(parameterindex).ChildNodes.Count - 1
                            targetnode = worknode.ChildNodes(parameterindex).ChildNodes(childindex)
                            If targetnode.LocalName = "SimpleItemDescription" Then
                                For attributeindex = 0 To targetnode.Attributes.Count - 1
                                    If targetnode.Attributes(attributeindex).LocalName = "Name" Then
                                        namevalue = targetnode.Attributes(attributeindex).Value
                                        namevalue = removecharacters(namevalue, avoidchars)
                                        If namevalue = "" Then
                                            ' Continue For here moves to the next attribute, the
                                            ' innermost loop.
                                            Continue For
                                        End If

                                        If itemtype = 1 Then 'check appropriate source
                                            ' MAXPARAMETERS is 1, so each entry keeps at most the
                                            ' first usable source name and the first usable data
                                            ' name; later or duplicate names are dropped.
                                            If newentry.sourceparameters.Count < MAXPARAMETERS Then
                                                If newentry.sourceparameters.ContainsKey(namevalue) = False Then
                                                    ' FromNames receives the cleaned name for both of
                                                    ' its name arguments.
                                                    newentry.sourceparameters.Add(namevalue, belnotec.DynamicEventItem.FromNames(namevalue, namevalue))
                                                End If
                                            End If
                                        Else 'check data
                                            If newentry.dataparameters.Count < MAXPARAMETERS Then
                                                If newentry.dataparameters.ContainsKey(namevalue) = False Then
                                                    newentry.dataparameters.Add(namevalue, belnotec.DynamicEventItem.FromNames(namevalue, namevalue))
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If

            result.Add(newentry)
        Else 'recursively descend into this node
            ' An inner element whose cleaned name is empty adds no segment, so its children
            ' continue the parent's path.
            updatedpath = worknode.LocalName

            updatedpath = removecharacters(updatedpath, avoidchars)
            If updatedpath <> "" Then
                path = path & updatedpath & "\"
            End If

            If worknode.HasChildNodes = True Then
                For childindex = 0 To worknode.ChildNodes.Count - 1
                    extracttopicnodes(worknode.ChildNodes(childindex), path, result)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rearms the properties timer for one firing after interval ms; does nothing once Detach has
    ''' cleared the timer.
    ''' </summary>
    Private Sub registergetevents(ByVal interval As Integer)
        timerhandle.WaitOne()
        If geteventstimer IsNot Nothing Then
            geteventstimer.Change(interval, System.Threading.Timeout.Infinite)
        End If
        timerhandle.Set()
    End Sub
#End Region

#Region "CreatePullPoint"
    ''' <summary>
    ''' Same as registergetevents, for the subscription timer.
    ''' </summary>
    Private Sub registersubscription(ByVal interval As Integer)
        timerhandle.WaitOne()
        If subscriptiontimer IsNot Nothing Then
            subscriptiontimer.Change(interval, System.Threading.Timeout.Infinite)
        End If
        timerhandle.Set()
    End Sub
    ''' <summary>
    ''' Points a binding at the device and attaches the WS policy. dynamicaddress defaults to
    ''' basedynamicaddress, and any carries subscription reference parameters. The address is either
    ''' a rooted path such as /onvif/events, appended to the configured host, or a port-prefixed
    ''' path such as :8080/onvif/pull from getrelativeaddress, appended to the server host filled by
    ''' GetNetworkPort.
    ''' </summary>
    Private Sub setupsoapclient(ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, Optional ByVal dynamicaddress As String = "", Optional ByVal any() As XmlElement = Nothing)
        Dim serveraddress As String = ""
        Dim activeaddress As String
        Dim policy As Microsoft.Web.Services3.Design.Policy
        Dim addressingtoken As cAddressingAssertion

        If dynamicaddress = "" Then
            activeaddress = basedynamicaddress
        Else
            activeaddress = dynamicaddress
        End If

        belnotec.cCommon.GetNetworkPort(parseraddress, serveraddress)

        If parserusessl = 0 Then
            If activeaddress.StartsWith(":") = False Then
                protocol.Url = "http://" + parseraddress + activeaddress
            Else
                protocol.Url = "http://" + serveraddress + activeaddress
            End If
        Else
            If activeaddress.StartsWith(":") = False Then
                protocol.Url = "https://" + serveraddress + ":" + solrenor.cConvert.ToString(parserusessl) + activeaddress
            Else
                protocol.Url = "https://" + serveraddress + activeaddress
            End If
        End If

        ' Pre-authentication takes the flag's previous value, and the flag is then set, so only
        ' the first configured client skips it.
        protocol.PreAuthenticate = allowpreauthenticate

        protocol.Proxy = Nothing
        protocol.Timeout = parsertimeout
        allowpreauthenticate = True

        ' Every call carries the addressing assertion. The header assertion is added only when
        ' reference parameters were supplied, so calls to the pull point and subscription manager
        ' echo them back.
        policy = New Microsoft.Web.Services3.Design.Policy()
        addressingtoken = New cAddressingAssertion()
        policy.Assertions.Add(addressingtoken)

        If any IsNot Nothing Then
            policy.Assertions.Add(New cHeaderAssertion(any))
        End If

        ' Credentials are added only when both username and password are non-empty; otherwise the
        ' calls go out unauthenticated.
        If parserusername <> "" AndAlso parserpassword <> "" Then
            authenticateprotocol(policy, protocol, parserusername, parserpassword, baseauthtype)
        End If
        protocol.SetPolicy(policy)
    End Sub
    ''' <summary>
    ''' Adds a WS-Security UsernameToken assertion and matching credentials. Auth type 1 sends the
    ''' password in plain text and 2 sends it hashed; any other type returns before touching the
    ''' policy or binding.
    ''' </summary>
    Private Sub authenticateprotocol(ByVal policy As Microsoft.Web.Services3.Design.Policy, ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)
        Dim securitytoken As UsernameToken
        Dim securityassertion As cSecurityAssertion

        Select Case type
            Case 1 'clear
                securitytoken = New UsernameToken(username, password, PasswordOption.SendPlainText)
            Case 2 'digest
                securitytoken = New UsernameToken(username, password, PasswordOption.SendHashed)
            Case Else
                Exit Sub
        End Select

        securityassertion = New cSecurityAssertion(securitytoken)
        ' The same username and password are also set as HTTP credentials, alongside the SOAP
        ' header token.
        protocol.Credentials = New NetworkCredential(username, password)

        policy.Assertions.Add(securityassertion)

        ' The policy built in setupsoapclient, with its addressing and header assertions, is
        ' also applied by setupsoapclient, so it takes effect when credentials are empty or
        ' the auth type is not 1 or 2.
        protocol.SetPolicy(policy)
    End Sub
    ''' <summary>
    ''' Creates the pull-point subscription with every optional request value left as Nothing. A
    ''' synchronous throw is routed to the handler as a cancelled result, as in
    ''' geteventstimercallback.
    ''' </summary>
    Private Sub subscriptiontimercallback(ByVal state As Object)
        Dim binding As New OnvifProfileS.EventBinding
        Dim args As OnvifProfileS.CreatePullPointSubscriptionCompletedEventArgs

        setupsoapclient(binding)
        AddHandler binding.CreatePullPointSubscriptionCompleted, AddressOf createpullpointsubscriptioncompletedhandler
        Try
            binding.CreatePullPointSubscriptionAsync(Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            args = New OnvifProfileS.CreatePullPointSubscriptionCompletedEventArgs(Nothing, Nothing, True, Nothing)
            createpullpointsubscriptioncompletedhandler(binding, args)
        End Try
    End Sub
    Private Sub createpullpointsubscriptioncompletedhandler(ByVal sender As Object, ByVal e As OnvifProfileS.CreatePullPointSubscriptionCompletedEventArgs)
        Dim binding As OnvifProfileS.EventBinding = sender
        Dim targetaddress As String
        Dim any() As XmlElement
        Dim terminationtime As String
        RemoveHandler binding.CreatePullPointSubscriptionCompleted, AddressOf createpullpointsubscriptioncompletedhandler
        binding.Dispose()

        ' Any failure retries the whole subscription after STANDARDRECONNECTINTERVAL, and the pull
        ' loop is not started.
        If e.Cancelled = True OrElse e.Error IsNot Nothing Then
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If

        Try
            If e.Result Is Nothing Then
                registersubscription(STANDARDRECONNECTINTERVAL)
                Exit Sub
            End If
        Catch ex As Exception
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End Try

        'extract the address, termination time, and any
        targetaddress = ""
        terminationtime = ""
        ' A missing Address or Value becomes an empty string, which is treated as a failure below.
        If e.Result.Address IsNot Nothing Then
            targetaddress = If(e.Result.Address.Value Is Nothing, "", e.Result.Address.Value)
            targetaddress = targetaddress.Trim()
        End If

        any = Nothing
        ' Reference parameters are kept only when at least one element is present; otherwise later
        ' calls carry no header assertion.
        If e.Result.ReferenceParameters IsNot Nothing AndAlso e.Result.ReferenceParameters.Any IsNot Nothing AndAlso _
            UBound(e.Result.ReferenceParameters.Any) > -1 Then

            any = e.Result.ReferenceParameters.Any
        End If

        If targetaddress = "" Then
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        Else
            ' Converts the subscription address into the port-prefixed or rooted path form that
            ' setupsoapclient expects; an empty result means the address could not be used.
            targetaddress = getrelativeaddress(targetaddress)
            If targetaddress = "" Then
                registersubscription(STANDARDRECONNECTINTERVAL)
                Exit Sub
            End If
        End If

        'extract the termination time and the address values
        eventendpoint = targetaddress
        ' Stored before the pull loop starts, because pullmessage and unsubscribe read these
        ' fields rather than taking parameters.
        eventany = any

        ' From now on Detach will send Unsubscribe.
        unsubscribeflag = True

        pullmessage()
    End Sub
    Private Function getrelativeaddress(ByVal address As String) As String
        Dim targeturi As Uri = Nothing
        Dim port As Integer
        Dim serveraddress As String

        If System.Uri.TryCreate(address, System.UriKind.RelativeOrAbsolute, targeturi) = False Then
            Return ""
        End If

        If targeturi.IsAbsoluteUri = True Then
            If targeturi.Port = -1 Then
                Return ""
            Else
                port = targeturi.Port
            End If
        Else
            ' Relative addresses skip the port prefix and are returned unchanged below.
            port = 80
        End If

        If port <> 80 Then
            serveraddress = ":" + solrenor.cConvert.ToString(port)
        Else
            serveraddress = ""
        End If

        If targeturi.IsAbsoluteUri = False Then
            Return address.Trim()
        End If

        If targeturi.PathAndQuery Is Nothing Then Return serveraddress
        ' With no path, the result is only the port prefix, which is empty on port 80 and is then
        ' rejected by the caller.
        If targeturi.PathAndQuery = "" OrElse targeturi.PathAndQuery = "/" Then Return serveraddress

        If targeturi.PathAndQuery.StartsWith("/") = False Then
            serveraddress = serveraddress + "/"
        End If

        serveraddress = serveraddress + targeturi.PathAndQuery

        Return serveraddress
    End Function
#End Region

#Region "PullPoint Monitoring"
    ''' <summary>
    ''' Requests at most one message from the subscription endpoint with its reference parameters,
    ''' waiting up to PT10S, an ISO 8601 duration of ten seconds. A synchronous throw goes to the
    ''' handler as a cancelled result.
    ''' </summary>
    Private Sub pullmessage()
        Dim binding As New OnvifProfileS.PullPointSubscriptionBinding
        Dim args As OnvifProfileS.PullMessagesCompletedEventArgs

        setupsoapclient(binding, eventendpoint, eventany)
        AddHandler binding.PullMessagesCompleted, AddressOf pullmessagescompletedhandler
        Try
            binding.PullMessagesAsync("PT10S", 1, Nothing)
        Catch ex As Exception
            args = New OnvifProfileS.PullMessagesCompletedEventArgs(Nothing, Nothing, True, Nothing)
            pullmessagescompletedhandler(binding, args)
        End Try
    End Sub
    Private Sub pullmessagescompletedhandler(ByVal sender As Object, ByVal e As OnvifProfileS.PullMessagesCompletedEventArgs)
        Dim binding As OnvifProfileS.PullPointSubscriptionBinding = sender
        Dim pullflag As Boolean
        RemoveHandler binding.PullMessagesCompleted, AddressOf pullmessagescompletedhandler
        binding.Dispose()

        ' A failed pull ends this subscription: an Unsubscribe is attempted and a fresh
        ' subscription is scheduled, which starts the pull loop again on success.
        If e.Cancelled = True OrElse e.Error IsNot Nothing Then
            'fatal error.. try to unsubscribe.. and set a re-subscription event
            unsubscribe()
            registersubscription(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If

        ' A successful pull with no message still reaches here; extractmessage ignores a null or
        ' empty array, and the loop continues.
        extractmessage(e.NotificationMessage)

        ' detachedflag is read under the timer lock, matching Detach, which sets it under the same
        ' lock.
        timerhandle.WaitOne()
        pullflag = Not detachedflag
        timerhandle.Set()

        'now that the message has been extracted.. determine if detached flag was set
        If pullflag = True Then
            ' The next pull starts from this completion handler, so pulls run back to back with
            ' one call in flight at a time.
            pullmessage()
        Else
            unsubscribe()
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Sends Unsubscribe to the stored subscription endpoint with its reference parameters; errors
    ''' are not retried.
    ''' </summary>
    Private Sub unsubscribe()
        Dim binding As New OnvifProfileS.SubscriptionManagerBinding
        Dim message As New OnvifProfileS.Unsubscribe
        Dim args As OnvifProfileS.UnsubscribeCompletedEventArgs

        setupsoapclient(binding, eventendpoint, eventany)
        AddHandler binding.UnsubscribeCompleted, AddressOf unsubscribecompletedhandler

        Try
            binding.UnsubscribeAsync(message)
        Catch ex As Exception
            args = New OnvifProfileS.UnsubscribeCompletedEventArgs(Nothing, Nothing, True, Nothing)
            unsubscribecompletedhandler(binding, args)
        End Try
    End Sub
    ''' <summary>
    ''' Only detaches the handler and disposes the binding; neither success nor error triggers
    ''' anything further.
    ''' </summary>
    Private Sub unsubscribecompletedhandler(ByVal sender As Object, ByVal e As OnvifProfileS.UnsubscribeCompletedEventArgs)
        Dim binding As OnvifProfileS.SubscriptionManagerBinding = sender
        RemoveHandler binding.UnsubscribeCompleted, AddressOf unsubscribecompletedhandler
        binding.Dispose()

        If e.Cancelled = False AndAlso e.Error IsNot Nothing Then
            'ignore error on unsubscribe complete as this is likely not to work in many cases
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Turns the first notification into an event; any further messages in the array are not read.
    ''' The topic text, for example tns1:VideoSource/tns1:MotionAlarm, becomes
    ''' VideoSource\MotionAlarm after removenamespaces and removecharacters, the same form as
    ''' realname in the catalogue. Topics not in the catalogue are dropped.
    ''' </summary>
    Private Sub extractmessage(ByVal message() As OnvifProfileS.NotificationMessageHolderType)
        Dim newevent As belnotec.DynamicEventSource
        Dim worknode As XmlNode
        Dim targetnode As XmlNode
        Dim namevalue As String
        Dim namedvalue As String
        Dim sourceindex As Integer
        Dim dataindex As Integer
        Dim foundflag As Boolean

        If message IsNot Nothing Then
            If UBound(message) = -1 Then Exit Sub

            If message(0).Topic IsNot Nothing Then
                If message(0).Topic.Any Is Nothing Then Exit Sub
                If UBound(message(0).Topic.Any) = -1 Then Exit Sub

                Dim eventname As String
                Dim eventsourceindex As Integer
                Dim parameterindex As Integer

                eventname = message(0).Topic.Any(0).InnerText
                If eventname = "" Then Exit Sub

                'the event names from the device have namespaces. Given that the namespace could arbitrary.. it has been removed
                'so to match the stored event names.. it must be removed
                eventname = removenamespaces(eventname)
                eventname = removecharacters(eventname, avoidchars) 'clean up the event

                'check the event name against the list of valid entries
                eventsourcehandle.WaitOne()
                ' The lookup is a linear scan under eventsourcehandle, and the lock is released
                ' before the event is built.
                For eventsourceindex = 0 To eventsources.Count - 1
                    If eventsources(eventsourceindex).realname = eventname Then
                        foundflag = True
                        Exit For
                    End If
                Next
                eventsourcehandle.Set()

                If foundflag = False Then
                    Exit Sub
                End If

                'when here.. start to create the event that will be sent to the system
                newevent = New belnotec.DynamicEventSource
                ' Only realname is set; nicename is not filled for incoming events.
                newevent.realname = eventname

                ' Each Source or Data child contributes the Name and Value attributes of its first
                ' child, if that child is SimpleItem. Items without a usable name are skipped, and
                ' a repeated name keeps its first value. Unlike the catalogue, no MAXPARAMETERS
                ' limit applies here.
                If message(0).Message IsNot Nothing AndAlso message(0).Message.HasChildNodes = True Then
                    For parameterindex = 0 To message(0).Message.ChildNodes.Count - 1
                        If message(0).Message.ChildNodes(parameterindex).HasChildNodes = False Then
                            Continue For
                        End If

                        If message(0).Message.ChildNodes(parameterindex).LocalName = "Source" Then
                            worknode = message(0).Message.ChildNodes(parameterindex).ChildNodes(0)
                            If worknode.LocalName = "SimpleItem" Then
                                namedvalue = ""
                                namevalue = ""
                                For sourceindex = 0 To worknode.Attributes.Count - 1
                                    targetnode = worknode.Attributes(sourceindex)
                                    If targetnode.LocalName = "Name" Then
                                        namedvalue = targetnode.Value
                                    End If
                                    If targetnode.LocalName = "Value" Then
                                        namevalue = targetnode.Value
                                    End If
                                Next

                                If namevalue Is Nothing Then
                                    namevalue = ""
                                End If

                                namedvalue = removecharacters(namedvalue, avoidchars)
                                If namedvalue <> "" Then
                                    namevalue = removecharacters(namevalue, avoidchars)
                                    If newevent.sourceparameters.ContainsKey(namedvalue) = False Then
                                        newevent.sourceparameters.Add(namedvalue, belnotec.DynamicEventItem.FromNames(namedvalue, namedvalue, namevalue))
                                    End If
                                End If
                            End If
                        ElseIf message(0).Message.ChildNodes(parameterindex).LocalName = "Data" Then
                            worknode = message(0).Message.ChildNodes(parameterindex).ChildNodes(0)
                            If worknode.LocalName = "SimpleItem" Then
                                namedvalue = ""
                                namevalue = ""
                                For dataindex = 0 To worknode.Attributes.Count - 1
                                    targetnode = worknode.Attributes(dataindex)
                                    If targetnode.LocalName = "Name" Then
                                        namedvalue = targetnode.Value
                                    End If
                                    If targetnode.LocalName = "Value" Then
                                        namevalue = targetnode.Value
                                    End If
                                Next

                                If namevalue Is Nothing Then
                                    namevalue = ""
                                End If

                                namedvalue = removecharacters(namedvalue, avoidchars)
                                If namedvalue <> "" Then
                                    namevalue = removecharacters(namevalue, avoidchars)
                                    If newevent.dataparameters.ContainsKey(namedvalue) = False Then
                                        newevent.dataparameters.Add(namedvalue, belnotec.DynamicEventItem.FromNames(namedvalue, namedvalue, namevalue))
                                    End If
                                End If
                            End If
                        End If
                    Next parameterindex
                End If

                ' The event is passed on with deviceid even when no parameters were found.
                firenotifyonvif(deviceid, newevent)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Example: tns1:VideoSource/tns1:MotionAlarm splits into two segments, each loses everything
    ''' up to its first colon, and they rejoin as VideoSource\MotionAlarm. Segments without a colon
    ''' are kept whole, and empty ones are skipped, including those from leading or doubled slashes.
    ''' </summary>
    Private Function removenamespaces(ByVal topic As String) As String
        'examines the topic and removes any namespace entries that look tok:topic
        'it is possible the topic looks like
        '/tns1:VideoSource/tns1:Analytics/tns1:MotionDetector/tns1:Motion/tns1:State
        'needs to remove the tns1: entries

        Dim workvalue() As String
        Dim bound As Integer
        Dim splitindex As Integer
        Dim results As String = ""

        workvalue = topic.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)
        For splitindex = 0 To UBound(workvalue)
            bound = workvalue(splitindex).IndexOf(":"c)
            If bound > -1 Then
                workvalue(splitindex) = workvalue(splitindex).Substring(bound + 1).Trim
            End If
            If workvalue(splitindex) <> "" Then
                results = results + workvalue(splitindex) + "\"
            End If
        Next
        ' The trailing backslash from the join is trimmed; an input of only slashes returns an
        ' empty string.
        Return results.TrimEnd("\"c)
    End Function
    ''' <summary>
    ''' Passes each listed character in turn to SafeReplace with an empty replacement, feeding each
    ''' result into the next call.
    ''' </summary>
    Private Function removecharacters(ByVal source As String, ByVal chars() As Char) As String
        Dim result As String = source
        Dim index As Integer

        For index = 0 To UBound(chars)
            result = solrenor.StringHelper.SafeReplace(result, CStr(chars(index)), "", False, False)
        Next
        Return result
    End Function
#End Region
End Class
