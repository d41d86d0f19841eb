Imports System.ComponentModel
Imports System.Web.Services
Imports System.Timers
Imports solrenor.Converter
Imports belnotec.CommonShared
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security.Tokens
Imports System.Net
Imports System.Threading

''' <summary>
''' Drives ONVIF relay outputs through WSE SOAP calls. A one-shot timer polls GetRelayOutputs to
''' learn the relay tokens. Activate and Deactivate send SetRelayOutputState for a token. Timed
''' pulses are reverted through schedulerevert unless a newer command on the same output came in
''' first.
''' </summary>
Public Class ONVIFPullIOParser
    Inherits BasePullIOParser

    ''' <summary>
    ''' Path appended to the endpoint URL; when it begins with ":" setupsoapclient puts it right
    ''' after the port string instead of after the address.
    ''' </summary>
    Private basedynamicaddress As String
    ''' <summary>
    ''' Selects WS-Security in authenticateprotocol: 1 sends the password as plain text, 2 hashed,
    ''' and any other value adds no credentials.
    ''' </summary>
    Private baseauthtype As Integer
    Private outputcount As Integer
    ''' <summary>
    ''' Relay tokens from the last successful GetRelayOutputs, indexed by output number minus one;
    ''' read and replaced only while holding outputhandle.
    ''' </summary>
    Private outputtokens() As String
    Private outputtimer As Threading.Timer
    ''' <summary>
    ''' The three AutoResetEvents start signaled and serve as locks, where WaitOne takes the lock
    ''' and Set gives it back; sessionhandle serializes relay commands with the session counters,
    ''' outputhandle guards the token list and timerhandle guards outputtimer.
    ''' </summary>
    Private ReadOnly sessionhandle As New AutoResetEvent(True)
    Private ReadOnly outputhandle As New AutoResetEvent(True)
    Private ReadOnly timerhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Per-output counters (eight entries, index output minus one) raised on each Activate; a
    ''' scheduled revert records the value at scheduling time and only acts if it still matches.
    ''' deactivatesessions does the same for Deactivate.
    ''' </summary>
    Private ReadOnly activatesessions(7) As Long
    Private ReadOnly deactivatesessions(7) As Long
    ''' <summary>
    ''' False until the first SOAP client is set up, so only the first request built by this
    ''' instance goes out without PreAuthenticate.
    ''' </summary>
    Private allowpreauthenticate As Boolean

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As belnotec.DeviceCertificateCallback, ByVal dynamicaddress As String, ByVal authtype As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, callback, 0)
        basedynamicaddress = dynamicaddress
        baseauthtype = authtype
        ' One-shot timer (period -1): the first relay poll runs after 100 ms and later polls are
        ' rescheduled by registeroutputs.
        outputtimer = New Threading.Timer(AddressOf outputtimercallback, Nothing, 100, -1)
    End Sub

    Public Overrides Sub Detach()
        ' Taking timerhandle first means a completion handler calling registeroutputs cannot rearm
        ' the timer while it is being disposed; once it is Nothing, registeroutputs does nothing.
        timerhandle.WaitOne()
        outputtimer.Change(-1, -1)
        outputtimer.Dispose()
        outputtimer = Nothing
        timerhandle.Set()
        MyBase.Detach()
    End Sub

    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        ' Query output specific information

        Dim token As String = Nothing

        outputhandle.WaitOne()
        ' Outputs are numbered from 1. Before the first poll succeeds outputcount is 0, so token
        ' stays Nothing, which compares equal to "" below, and the call is ignored.
        If (output <= outputcount) Then token = outputtokens(output - 1)
        outputhandle.Set()

        ' Ignore bad output

        If (token = "") Then Exit Sub

        ' Activate relay output and increment session counter

        sessionhandle.WaitOne()
        ' The relay command and the counter increment happen under sessionhandle, so a revert
        ' callback never sees the counter between the two.
        Try
        activateoutputcore(token)
        activatesessions(output - 1) += 1

        ' Handle relay activation pulse

        If (pulse1 < Integer.MaxValue) Then
            ' Integer.MaxValue means no pulse. Example: Activate(2, 500) raises
            ' activatesessions(1) from 3 to 4 and schedules a revert tagged 4; a second
            ' Activate(2, 500) within 500 ms raises it to 5, so the first revert finds 4 <> 5 and
            ' the relay stays on until the second revert.
            Dim basestate As New BaseOutputState() With {
                .output = output,
                .token = token,
                .sessionid = activatesessions(output - 1)
            }
            schedulerevert(basestate, pulse1, AddressOf deactivateoutputcallback)
        End If

        Finally
        sessionhandle.Set()
        End Try

    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        ' Query output specific information

        Dim token As String = Nothing

        outputhandle.WaitOne()
        If (output <= outputcount) Then token = outputtokens(output - 1)
        outputhandle.Set()

        ' Ignore bad output

        If (token = "") Then Exit Sub

        ' Deactivate relay output and increment session counter

        sessionhandle.WaitOne()
        ' Mirror of Activate using deactivatesessions; a pulse schedules activateoutputcallback to
        ' switch the relay back on.
        Try
        deactivateoutputcore(token)
        deactivatesessions(output - 1) += 1

        ' Handle relay deactivation pulse

        If (pulse1 < Integer.MaxValue) Then
            Dim basestate As New BaseOutputState() With {
                .output = output,
                .token = token,
                .sessionid = deactivatesessions(output - 1)
            }
            schedulerevert(basestate, pulse1, AddressOf activateoutputcallback)
        End If

        Finally
        sessionhandle.Set()
        End Try

    End Sub

    Public Overrides Sub Check(inputs() As Integer)

    End Sub

    Protected Overrides Sub mapdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub

    Protected Overrides Sub inputdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub

    Private Sub activateoutputcore(ByVal token As String)

        ' A new binding per request; the completion handler removes its event handler and disposes
        ' it.
        Dim soapbinding As New OnvifDevice.DeviceBinding(parserdeviceid, parsercertificatecallback)

        setupsoapclient(soapbinding)
        AddHandler soapbinding.SetRelayOutputStateCompleted, AddressOf setrelayoutputstatecompletedhandler

        Try
            soapbinding.SetRelayOutputStateAsync(token, OnvifDevice.RelayLogicalState.active)
        Catch ex As Exception
            ' If the asynchronous start throws, the handler runs directly with a cancelled result,
            ' so cleanup happens on both paths.
            setrelayoutputstatecompletedhandler(soapbinding, New AsyncCompletedEventArgs(Nothing, True, Nothing))
        End Try

    End Sub

    Private Sub deactivateoutputcore(ByVal token As String)

        Dim soapbinding As New OnvifDevice.DeviceBinding(parserdeviceid, parsercertificatecallback)

        setupsoapclient(soapbinding)
        AddHandler soapbinding.SetRelayOutputStateCompleted, AddressOf setrelayoutputstatecompletedhandler

        Try
            soapbinding.SetRelayOutputStateAsync(token, OnvifDevice.RelayLogicalState.inactive)
        Catch ex As Exception
            setrelayoutputstatecompletedhandler(soapbinding, New AsyncCompletedEventArgs(Nothing, True, Nothing))
        End Try

    End Sub

    Private Sub outputtimercallback(ByVal state As Object)

        Dim soapbinding As New OnvifDevice.DeviceBinding(parserdeviceid, parsercertificatecallback)

        setupsoapclient(soapbinding)
        AddHandler soapbinding.GetRelayOutputsCompleted, AddressOf getrelayoutputscompletedhandler

        Try
            ' The result arrives in getrelayoutputscompletedhandler, which schedules the next
            ' poll; that is what keeps polling going.
            soapbinding.GetRelayOutputsAsync()
        Catch ex As Exception
            getrelayoutputscompletedhandler(soapbinding, New OnvifDevice.GetRelayOutputsCompletedEventArgs(Nothing, Nothing, True, Nothing))
        End Try

    End Sub

    Private Sub setupsoapclient(ByVal protocol As WebServicesClientProtocol)

        ' Filled by GetNetworkPort from the configured address; it is used in place of the address
        ' in three of the four URL forms below.
        Dim port As String = ""

        ' Query network port

        GetNetworkPort(parseraddress, port)

        ' Initialize SOAP client

        If (parserusessl = 0) Then
            If Not basedynamicaddress.StartsWith(":") Then
                protocol.Url = "http://" & parseraddress & basedynamicaddress
            Else
                protocol.Url = "http://" & port & basedynamicaddress
            End If
        Else
            If Not basedynamicaddress.StartsWith(":") Then
                protocol.Url = "https://" & port & ":" & solrenor.Converter.ToString(parserusessl) & basedynamicaddress
            Else
                protocol.Url = "https://" & port & basedynamicaddress
            End If
        End If

        protocol.PreAuthenticate = allowpreauthenticate
        protocol.Proxy = Nothing
        protocol.Timeout = parsertimeout
        ' Set after the assignment above, so every later client pre-authenticates. Credentials are
        ' then attached only when both username and password are non-empty.
        allowpreauthenticate = True

        ' Authenticate

        If (parserusername <> "" AndAlso parserpassword <> "") Then authenticateprotocol(protocol, parserusername, parserpassword, baseauthtype)

    End Sub

    Private Sub getrelayoutputscompletedhandler(sender As Object, e As OnvifDevice.GetRelayOutputsCompletedEventArgs)

        ' Deregister event handler and release resources

        Dim soapbinding As OnvifDevice.DeviceBinding = CType(sender, OnvifDevice.DeviceBinding)
        RemoveHandler soapbinding.GetRelayOutputsCompleted, AddressOf getrelayoutputscompletedhandler
        soapbinding.Dispose()

        ' Check error

        If (e.Cancelled OrElse e.Error IsNot Nothing) Then
            ' Failed, cancelled or empty answers retry after STANDARDRECONNECTINTERVAL instead of
            ' waiting for the normal ten-minute poll.
            registeroutputs(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End If

        ' Reading e.Result rethrows the operation's error, hence the Try around it.
        Try
            If (e.Result Is Nothing) Then
                registeroutputs(STANDARDRECONNECTINTERVAL)
                Exit Sub
            End If
        Catch ex As Exception
            registeroutputs(STANDARDRECONNECTINTERVAL)
            Exit Sub
        End Try

        ' Update output list

        outputhandle.WaitOne()
        outputcount = e.Result.Length
        ' An empty result gives outputcount 0 and a ReDim to upper bound -1, an empty array.
        ' Entries that are Nothing leave their token Nothing, so Activate and Deactivate ignore
        ' that output.
        ReDim outputtokens(outputcount - 1)
        For i As Integer = 0 To e.Result.Length - 1
            If (e.Result(i) IsNot Nothing) Then outputtokens(i) = CType(e.Result(i), OnvifDevice.DeviceEntity).token
        Next
        ' After the list is replaced, the next poll is due in 600000 ms, ten minutes.
        outputhandle.Set()

        ' Schedule next output polling

        registeroutputs(600000)

    End Sub

    Private Sub registeroutputs(ByVal interval As Integer)

        timerhandle.WaitOne()
        ' outputtimer is Nothing after Detach; checking it under timerhandle stops a late
        ' completion from touching the disposed timer.
        If (outputtimer IsNot Nothing) Then outputtimer.Change(interval, -1)
        timerhandle.Set()

    End Sub

    Private Sub setrelayoutputstatecompletedhandler(sender As Object, e As AsyncCompletedEventArgs)

        ' Deregister event handler and release resources

        Dim soapbinding As OnvifDevice.DeviceBinding = CType(sender, OnvifDevice.DeviceBinding)

        RemoveHandler soapbinding.SetRelayOutputStateCompleted, AddressOf setrelayoutputstatecompletedhandler

        soapbinding.Dispose()

        ' Query execution error

        If (e.Cancelled) Then
            ' Cancelled or failed commands, including a failed start, end here after cleanup;
            ' nothing is retried or reported.
            Exit Sub
        End If

        If (e.Error IsNot Nothing) Then
            Exit Sub
        End If

    End Sub

    Private Sub authenticateprotocol(ByVal protocol As WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)

        Dim token As UsernameToken
        Dim policy As Policy
        Dim assertion As SecurityAssertion

        ' Allocate security, addressing and policy assertions

        Select Case (type)
            ' SendPlainText puts the password itself in the WSE UsernameToken, SendHashed sends a
            ' digest instead.
            Case 1 : token = New UsernameToken(username, password, PasswordOption.SendPlainText)
            Case 2 : token = New UsernameToken(username, password, PasswordOption.SendHashed)
            Case Else : Exit Sub
        End Select

        ' The policy starts from an empty assertion array, and the WS-Addressing assertion is
        ' added before the security assertion.
        policy = New Policy(New PolicyAssertion(-1) {})
        assertion = New SecurityAssertion(token)
        policy.Assertions.Add(New AddressingAssertion())
        policy.Assertions.Add(assertion)

        ' Configure protocol with credentials and policies

        protocol.Credentials = New NetworkCredential(username, password)
        ' HTTP NetworkCredential is set alongside the WS-Security token, so both kinds of
        ' authentication are offered.
        protocol.SetPolicy(policy)

    End Sub

    ''' <summary>
    ''' Run by schedulerevert after an Activate pulse; timedOut is not used.
    ''' </summary>
    Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

        ' Query activation output state information

        Dim basestate As BaseOutputState = CType(state, BaseOutputState)
        Dim output As Integer = basestate.output
        Dim token As String = basestate.token

        ' Deactivate relay output on match

        sessionhandle.WaitOne()
        ' Deactivates only if no Activate on this output happened since scheduling, so a fresh
        ' pulse is not cut short by an older one.
        If (basestate.sessionid = activatesessions(output - 1)) Then deactivateoutputcore(token)
        sessionhandle.Set()

    End Sub

    Private Sub activateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

        ' Query deactivation output state information

        Dim basestate As BaseOutputState = CType(state, BaseOutputState)
        Dim output As Integer = basestate.output
        Dim token As String = basestate.token

        ' Activate relay output on match

        sessionhandle.WaitOne()
        ' Re-activates only if no later Deactivate on this output has raised the counter.
        If (basestate.sessionid = deactivatesessions(output - 1)) Then activateoutputcore(token)
        sessionhandle.Set()

    End Sub

End Class
