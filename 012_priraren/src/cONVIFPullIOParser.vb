' Drives the relay outputs of an ONVIF device over SOAP and reads no inputs. A one-shot timer
' fetches the device's relay list and stores each relay's token. It refetches every ten minutes
' after a success and after STANDARDRECONNECTINTERVAL after a failure. Activate and Deactivate
' look up the token for a 1-based output number and start an asynchronous SetRelayOutputState
' request. They can also queue a thread-pool wait that reverses the change after a pulse time, and
' per-output session counters let a newer call make an older queued reversal stale.
Imports System.Threading
Imports System.Threading.Timer
Imports System.Web.Services.Protocols
Imports Microsoft.Web.Services3


Imports belnotec.atsioport
Imports belnotec
Imports System.ComponentModel
Imports solrenor
Imports Microsoft.Web.Services3.Security.Tokens

Public Class cONVIFPullIOParser
    Inherits cPullIOParser

    Private basedynamicaddress As String
    Private baseauthtype As Integer

    Private outputcount As Integer
    Private outputtokens() As String
    Private outputtimer As System.Threading.Timer

    ''' <summary>
    ''' Each handle starts signalled and works as a lock: WaitOne takes it and Set gives it back.
    ''' sessionhandle guards the session counters and the requests sent with them. outputhandle
    ''' guards outputcount and outputtokens. timerhandle keeps registeroutputs from touching the
    ''' timer while Detach disposes it.
    ''' </summary>
    Private sessionhandle As New AutoResetEvent(True)
    Private outputhandle As New AutoResetEvent(True)
    Private timerhandle As New AutoResetEvent(True)

    ''' <summary>
    ''' One counter per output, indices 0 to 7 at first and grown to the device's relay count, so
    ''' outputs run from 1 upward. Each Activate or
    ''' Deactivate bumps its counter, and that makes any pulse still pending for the same output
    ''' stale.
    ''' </summary>
    Private activatesessions(7) As Long
    ''' <summary>
    ''' Only activateoutputcallback checks this counter. A queued reversal goes stale only through a
    ''' later call of the same kind. Example: Activate(2, 500) raises activatesessions(1) to 1 and
    ''' queues a deactivation tagged 1. An Activate(2, 1000) 200 ms later raises it to 2, so the
    ''' first reversal finds 1 ≠ 2 and does nothing, and only the second one deactivates.
    ''' </summary>
    Private deactivatesessions(7) As Long

    ''' <summary>
    ''' Starts False, so the first request this parser sets up goes out without preauthentication.
    ''' setupsoapclient then sets it True, and every later request sends credentials on its first
    ''' attempt.
    ''' </summary>
    Private allowpreauthenticate As Boolean

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal dynamicaddress As String, ByVal authtype As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, 0)

        basedynamicaddress = dynamicaddress
        baseauthtype = authtype

        ' Due in 100 ms with an infinite period, so the first relay fetch runs once;
        ' registeroutputs re-arms the timer after each result.
        outputtimer = New System.Threading.Timer(AddressOf outputtimercallback, Nothing, 100, System.Threading.Timeout.Infinite)

    End Sub

    Public Overrides Sub Detach()

        ' Holding timerhandle while disposing keeps a concurrent registeroutputs from calling
        ' Change on a disposed timer. Setting the field to Nothing makes later registeroutputs
        ' calls do nothing.
        timerhandle.WaitOne()
        outputtimer.Change(Timeout.Infinite, Timeout.Infinite)
        outputtimer.Dispose()
        outputtimer = Nothing
        timerhandle.Set()

        MyBase.Detach()

    End Sub

    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim token As String = Nothing
        Dim item As cOutputState

        ' Until the first relay list arrives, outputcount is 0, so every output is skipped. Output
        ' n uses token index n - 1.
        outputhandle.WaitOne()
        If output <= outputcount Then
            token = outputtokens(output - 1)
        End If
        outputhandle.Set()

        ' In Visual Basic, Nothing compared to "" is True. So an output past outputcount and a
        ' relay whose list entry was Nothing both end the call here.
        If token = "" Then Exit Sub

        ' sessionhandle is taken only after outputhandle is given back, so the two are never held
        ' together. The request starts and the counter is bumped under one lock, so a queued
        ' reversal cannot run between them.
        sessionhandle.WaitOne()

        activateoutputcore(token)

        activatesessions(output - 1) += 1

        ' Integer.MaxValue, the default, means no pulse. Any smaller pulse1 is the delay in
        ' milliseconds before the opposite state is sent, tagged with the counter value just set.
        If (pulse1 < Integer.MaxValue) Then
            item = New cOutputState
            item.output = output
            item.token = token
            item.sessionid = activatesessions(output - 1)
            schedulepulse(item, AddressOf deactivateoutputcallback, pulse1)

        End If

        sessionhandle.Set()

    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim token As String = Nothing
        Dim item As cOutputState

        outputhandle.WaitOne()
        If output <= outputcount Then
            token = outputtokens(output - 1)
        End If
        outputhandle.Set()

        If token = "" Then Exit Sub

        sessionhandle.WaitOne()

        deactivateoutputcore(token)

        deactivatesessions(output - 1) += 1

        If (pulse1 < Integer.MaxValue) Then
            item = New cOutputState
            item.output = output
            item.token = token
            item.sessionid = deactivatesessions(output - 1)
            ' Mirror of Activate: a timed deactivation queues a re-activation that is checked
            ' against deactivatesessions.
            schedulepulse(item, AddressOf activateoutputcallback, pulse1)

        End If

        sessionhandle.Set()

    End Sub

    ''' <summary>
    ''' Wraps a one-shot thread-pool wait on an event that is never set, so the wait always ends by
    ''' timing out after the pulse time. Run unregisters the wait and closes the event before
    ''' calling the stored callback.
    ''' </summary>
    Private Class cPulseWait
        Public callback As WaitOrTimerCallback
        Public singlehandle As ManualResetEvent
        Public registered As RegisteredWaitHandle

        Public Sub Run(ByVal state As Object, ByVal timedOut As Boolean)
            ' Pairs with the SyncLock in schedulepulse. If a short pulse times out before
            ' RegisterWaitForSingleObject returns, Run blocks here until registered has been
            ' assigned.
            SyncLock Me
                registered.Unregister(Nothing)
            End SyncLock
            singlehandle.Close()
            callback(state, timedOut)
        End Sub
    End Class

    Private Sub schedulepulse(ByVal item As cOutputState, ByVal callback As WaitOrTimerCallback, ByVal pulse1 As Integer)
        Dim wait As New cPulseWait
        wait.callback = callback
        wait.singlehandle = New System.Threading.ManualResetEvent(False)
        SyncLock wait
            wait.registered = ThreadPool.RegisterWaitForSingleObject(wait.singlehandle, New WaitOrTimerCallback(AddressOf wait.Run), item, pulse1, True)
        End SyncLock
    End Sub

    Public Overrides Sub Check(ByVal clientcontext As Short, ByVal inputs() As Integer)


    End Sub

    ''' <summary>
    ''' Returning False makes cPullIOParser.executedatacallback skip re-arming the pull timer.
    ''' </summary>
    Protected Overrides Function inputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean

        Return False

    End Function

    Private Sub activateoutputcore(ByVal token As String)

        ' Each request gets its own client, and the completion handler removes itself and disposes
        ' that client.
        Dim client As New OnvifProfileS.DeviceBinding

        setupsoapclient(client)

        AddHandler client.SetRelayOutputStateCompleted, AddressOf setrelayoutputstatecompletedhandler

        Try
            client.SetRelayOutputStateAsync(token, OnvifProfileS.RelayLogicalState.active)

        Catch ex As Exception
            ' If starting the call throws, the handler is called directly with cancelled
            ' arguments, so the client is still unhooked and disposed.
            Dim args As New AsyncCompletedEventArgs(Nothing, True, Nothing)
            setrelayoutputstatecompletedhandler(client, args)

        End Try

    End Sub

    Private Sub deactivateoutputcore(ByVal token As String)

        Dim client As New OnvifProfileS.DeviceBinding

        setupsoapclient(client)

        AddHandler client.SetRelayOutputStateCompleted, AddressOf setrelayoutputstatecompletedhandler

        Try
            client.SetRelayOutputStateAsync(token, OnvifProfileS.RelayLogicalState.inactive)

        Catch ex As Exception
            Dim args As New AsyncCompletedEventArgs(Nothing, True, Nothing)
            setrelayoutputstatecompletedhandler(client, args)

        End Try

    End Sub

    Private Sub outputtimercallback(ByVal state As Object)

        Dim client As New OnvifProfileS.DeviceBinding

        setupsoapclient(client)

        AddHandler client.GetRelayOutputsCompleted, AddressOf getrelayoutputscompletedhandler

        Try
            client.GetRelayOutputsAsync()

        Catch ex As Exception
            ' A failure to start the fetch is passed on as a cancelled result.
            ' getrelayoutputscompletedhandler answers that by retrying after
            ' STANDARDRECONNECTINTERVAL.
            Dim args As New OnvifProfileS.GetRelayOutputsCompletedEventArgs(Nothing, Nothing, True, Nothing)
            getrelayoutputscompletedhandler(client, args)

        End Try

    End Sub

    Private Sub setupsoapclient(ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol)


        Dim port As String = ""

        belnotec.cCommon.GetNetworkPort(parseraddress, port)

        ' A parserusessl of 0 selects http; any other value selects https. In the https case,
        ' unless the dynamic address begins with a colon, the parserusessl value is written after
        ' a colon in the port position. A dynamic address that begins with a colon is appended as
        ' it is, so it supplies its own port.
        If parserusessl = 0 Then
            If Not basedynamicaddress.StartsWith(":") Then
                protocol.Url = "http://" + parseraddress + Me.basedynamicaddress
            Else
                protocol.Url = "http://" + port + Me.basedynamicaddress
            End If
        Else
            If Not basedynamicaddress.StartsWith(":") Then
                protocol.Url = "https://" + port + ":" + solrenor.cConvert.ToString(parserusessl) + Me.basedynamicaddress
            Else
                protocol.Url = "https://" + port + Me.basedynamicaddress
            End If
        End If

        protocol.PreAuthenticate = Me.allowpreauthenticate

        ' No proxy, so requests go straight to the device.
        protocol.Proxy = Nothing

        protocol.Timeout = parsertimeout

        Me.allowpreauthenticate = True

        ' Credentials and the WS-Security policy are set only when both username and password are
        ' non-empty.
        If parserusername <> "" Then
            If parserpassword <> "" Then
                authenticateprotocol(protocol, parserusername, parserpassword, baseauthtype)

            End If
        End If

    End Sub

    Private Sub getrelayoutputscompletedhandler(ByVal sender As Object, ByVal e As OnvifProfileS.GetRelayOutputsCompletedEventArgs)

        Dim port As OnvifProfileS.DeviceBinding

        port = DirectCast(sender, OnvifProfileS.DeviceBinding)

        ' The client serves one request, so it is unhooked and disposed before the result is read.
        RemoveHandler port.GetRelayOutputsCompleted, AddressOf getrelayoutputscompletedhandler
        port.Dispose()

        If e.Cancelled Or Not e.Error Is Nothing Then
            registeroutputs(STANDARDRECONNECTINTERVAL)
            Exit Sub

        End If

        ' Reading Result can throw when the call failed, so the read is guarded and a throw is
        ' treated like any other failure.
        Try
            If e.Result Is Nothing Then
                registeroutputs(STANDARDRECONNECTINTERVAL)
                Exit Sub
            End If

        Catch ex As Exception
            registeroutputs(STANDARDRECONNECTINTERVAL)
            Exit Sub

        End Try

        sessionhandle.WaitOne()
        ' The counters grow to the relay count but never shrink, and ReDim Preserve keeps their
        ' values. Queued pulses therefore still compare against the right counts. Example: ten
        ' relays give UBound 9 > 7, so both arrays get indices 0 to 9.
        If UBound(e.Result) > UBound(activatesessions) Then
            ReDim Preserve activatesessions(UBound(e.Result))
            ReDim Preserve deactivatesessions(UBound(e.Result))
        End If
        sessionhandle.Set()

        outputhandle.WaitOne()

        outputcount = UBound(e.Result) + 1

        ' The token list is rebuilt without Preserve. A relay whose entry is Nothing keeps a
        ' Nothing token, and Activate skips it.
        ReDim outputtokens(outputcount - 1)

        For index = 0 To UBound(e.Result)
            If Not e.Result(index) Is Nothing Then
                outputtokens(index) = CType(e.Result(index), OnvifProfileS.DeviceEntity).token
            End If
        Next


        outputhandle.Set()

        ' After a successful fetch the relay list is refreshed again in 600000 ms, which is ten
        ' minutes.
        registeroutputs(600000)

    End Sub

    Private Sub registeroutputs(ByVal interval As Integer)

        timerhandle.WaitOne()
        If Not outputtimer Is Nothing Then
            outputtimer.Change(interval, Timeout.Infinite)
        End If
        timerhandle.Set()

    End Sub

    ''' <summary>
    ''' Only cleans up; the outcome of the state change is not acted on.
    ''' </summary>
    Private Sub setrelayoutputstatecompletedhandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        Dim port As OnvifProfileS.DeviceBinding

        port = DirectCast(sender, OnvifProfileS.DeviceBinding)

        RemoveHandler port.SetRelayOutputStateCompleted, AddressOf setrelayoutputstatecompletedhandler
        port.Dispose()

        If Not e.Cancelled AndAlso Not e.Error Is Nothing Then
            Exit Sub

        End If

    End Sub

    Private Sub authenticateprotocol(ByVal protocol As Microsoft.Web.Services3.WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)

        Dim assertion As cSecurityAssertion
        Dim nativepolicy As Microsoft.Web.Services3.Design.Policy
        Dim token As UsernameToken

        ' Type 1 sends the UsernameToken password as plain text and type 2 sends it hashed. Any
        ' other type leaves the client without credentials or policy.
        Select Case type
            Case 1
                token = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendPlainText)

            Case 2
                token = New Microsoft.Web.Services3.Security.Tokens.UsernameToken(username, password, Microsoft.Web.Services3.Security.Tokens.PasswordOption.SendHashed)

            Case Else
                Exit Sub

        End Select

        assertion = New cSecurityAssertion(token)

        nativepolicy = New Microsoft.Web.Services3.Design.Policy

        nativepolicy.Assertions.Add(New cAddressingAssertion())

        ' The same username and password are also set as HTTP credentials, next to the SOAP header
        ' token.
        protocol.Credentials = New System.Net.NetworkCredential(username, password)

        nativepolicy.Assertions.Add(assertion)

        protocol.SetPolicy(nativepolicy)

    End Sub

    Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

        Dim item As cOutputState
        Dim token As String
        Dim output As Integer

        item = DirectCast(state, cOutputState)
        output = item.output
        token = item.token

        sessionhandle.WaitOne()

        ' Sends only if no Activate for this output has run since this pulse was queued. Checking
        ' and sending under sessionhandle keeps a new Activate from slipping in between.
        If item.sessionid = activatesessions(output - 1) Then
            deactivateoutputcore(token)
        End If

        sessionhandle.Set()

    End Sub

    Private Sub activateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

        Dim item As cOutputState
        Dim token As String
        Dim output As Integer

        item = DirectCast(state, cOutputState)
        output = item.output
        token = item.token

        sessionhandle.WaitOne()

        ' Re-activates only if no Deactivate for this output followed the one that queued this
        ' pulse.
        If item.sessionid = deactivatesessions(output - 1) Then
            activateoutputcore(token)
        End If

        sessionhandle.Set()

    End Sub

End Class
