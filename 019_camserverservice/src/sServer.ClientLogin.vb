Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Threading
Imports System.DirectoryServices.Protocols

Imports solrenor
Imports belnotec
Imports pelbera

Partial Public Class sServer
    Inherits ServiceBase

#Region "Client command link"

    ''' <summary>
    ''' Protocol number of the opening frame of the client command link.
    ''' </summary>
    Private Const CLIENTLINKPROTOCOL As Integer = 21

    ''' <summary>
    ''' Time a login of a user whom the administrator has not confirmed yet waits for the
    ''' confirmation, and the step in which it looks.
    ''' </summary>
    Private Const LOGINCONFIRMWAIT As Integer = 5000
    Private Const LOGINCONFIRMSTEP As Integer = 250

    ''' <summary>
    ''' The listener of the client command link again, for its function requests.
    ''' </summary>
    Private WithEvents connectionprovider1 As cMasterListener

    ''' <summary>
    ''' A login that waits on a thread-pool thread: for the administrator's confirmation of the
    ''' user (asynclogin) or for the LDAP server (asyncldaplogin). It comes from a desktop client
    ''' (commanderstate) or a web client (websocket).
    ''' </summary>
    Private Class AsyncLoginState
        Public commanderstate As BaseCommanderState
        Public websocket As StateWebSocket
        Public username As String
        Public password As String
        Public platform As String
        Public version As String
        Public platformcode As Integer
        Public resellerid As String
        Public ldapdomain As String
        Public ldaptlsport As Integer
    End Class

    ''' <summary>
    ''' Opens the client command link on SERVERPORT: the commander that carries the commands of
    ''' the desktop clients and the listener that verifies their connections and receives
    ''' function requests.
    ''' </summary>
    Private Sub attachconnectionprovider1()

        If clientcommander Is Nothing Then
            clientcommander = New BaseCommander
            clientcommander.SetConnectionParams(CLIENTLINKPROTOCOL, connectionaeskey, connectionaesiv)
        End If

        connectionprovider = New cMasterListener(CLIENTLINKPROTOCOL, connectionaeskey, connectionaesiv)
        connectionprovider1 = connectionprovider
        AddHandler connectionprovider.VerifiedConnection, AddressOf connectionhandler
        AddHandler connectionprovider.MediaConnection, AddressOf mediaconnectionhandler

        If Not connectionprovider.Open(atssystem.serverport) Then
            writeloginfo("Client port " & Converter.ToString(atssystem.serverport) & " cannot be opened.", EventLogEntryType.Error)
        End If

    End Sub

    ''' <summary>
    ''' A verified client connection goes to the client commander, which reads its commands.
    ''' </summary>
    Private Sub connectionhandler(ByVal sender As cMasterListener, ByVal socket As Socket)

        Dim commander As BaseCommander = clientcommander
        If commander Is Nothing Then
            socket.Close()
            Return
        End If
        commander.Attach(socket)

    End Sub

    ''' <summary>
    ''' A media connection of a desktop client (any group) gets the 40-byte reply its receiver
    ''' reads, its connection id in the last 8 bytes; "media open" with that id replays to it.
    ''' </summary>
    Private Sub mediaconnectionhandler(ByVal sender As cMasterListener, ByVal socket As Socket, ByVal group As Integer)

        Dim id As Long = Interlocked.Increment(clientmediaconnectionid)
        Dim reply(39) As Byte
        Buffer.BlockCopy(BitConverter.GetBytes(id), 0, reply, 32, 8)
        Dim mediasender As cMediaSender = If(netmanager Is Nothing, Nothing, netmanager.CreateTCPSender(socket, False, id, AddressOf clientmediadisconnected))
        Try
            If mediasender Is Nothing Then Throw New ObjectDisposedException("netmanager")
            mediasender.SetBufferLevel(8, 0)
            socket.Send(reply)
        Catch ex As Exception
            socket.Close()
            Return
        End Try
        clientmediahandle.WaitOne()
        clientmediasenders(id) = mediasender
        clientmediahandle.Set()

    End Sub

    Private Sub clientmediadisconnected(ByVal sender As cMediaSender, ByVal id As Long)

        clientmediahandle.WaitOne()
        clientmediasenders.Remove(id)
        clientmediahandle.Set()
        SyncLock clientreplaycontexts
            clientreplaycontexts.Remove(id)
        End SyncLock

    End Sub

    ''' <summary>
    ''' A desktop client is gone: its login, its subscriptions and its camera bindings end.
    ''' </summary>
    Private Sub clientcommander_Disconnected(ByVal sender As BaseCommander, ByVal state As BaseCommanderState, ByVal servercontext As Short) Handles clientcommander.Disconnected

        If centrallock() Then
            Dim clientcontext As BaseClientContext = Nothing
            If state.userinternalid > 0 AndAlso clientmainstore.TryGetValue(state.userinternalid, clientcontext) AndAlso clientcontext.clientstate Is state Then
                SyncLock clientmainstore
                    clientmainstore.Remove(clientcontext.userinternalid)
                End SyncLock
                clienthelpstore.Remove(clientcontext.userid)
                For Each subscribers As HashSet(Of ConnectContext) In transactionsubscribers.Values
                    subscribers.RemoveWhere(Function(c) c.context = servercontext)
                Next
                For Each subscribers As HashSet(Of ConnectContext) In objectdatasubscribers.Values
                    subscribers.RemoveWhere(Function(c) c.context = servercontext)
                Next
                For Each subscribers As HashSet(Of ConnectContext) In countersubscribers.Values
                    subscribers.RemoveWhere(Function(c) c.context = servercontext)
                Next
                SyncLock mobilecameramap
                    For Each binding As KeyValuePair(Of Short, Short) In New List(Of KeyValuePair(Of Short, Short))(mobilecameramap)
                        If binding.Value = servercontext Then mobilecameramap.Remove(binding.Key)
                    Next
                End SyncLock
                manageguards()
            End If
            centralunlock()
        End If

    End Sub

#End Region

#Region "User login"

    ''' <summary>
    ''' "user login" of a desktop client: the user of the administrator dataset, confirmed by the
    ''' administrator, with the MD5 hash of its password (authorization NO) or an LDAP bind
    ''' (LDAP; domain then carries the bind result "ok"), a profile on this server and no other
    ''' open login. The reply is "user loginresult ok|badlogin|passwordexpired"; anything but
    ''' ok ends the connection. resellerid is what the client sends of its reseller; this
    ''' service keeps no reseller setting to hold it against.
    ''' </summary>
    Private Sub handleuserlogin(ByVal state As BaseCommanderState, ByVal username As String, ByVal password As String, ByVal version As String, ByVal platform As Integer, ByVal resellerid As String, ByVal domain As String, ByVal allowrace As Boolean)

        If state.connectionstatus = 0 Then Return

        Dim logincode As Integer = -1
        Dim userid As Integer
        Dim userinternalid As Long

        Dim searchrows() As MainAdministratorDataSet.USERSRow = administratordataset.USERS.Select("username='" + username.Replace("'", "''") + "'")
        If searchrows.Length > 0 Then
            userid = searchrows(0).id
            userinternalid = searchrows(0).internalid
        End If

        Dim request As New AsyncLoginState With {.commanderstate = state, .username = username, .password = password, .version = version, .platformcode = platform, .resellerid = resellerid}

        If userid > 0 AndAlso confirmeduserstore.Contains(userid) = False Then
            If allowrace Then
                ThreadPool.QueueUserWorkItem(AddressOf asynclogin, request)
                Return
            End If
            userid = 0
        End If

        Dim authid As Integer
        If userid > 0 Then
            Dim userctx As New BaseClientContext(state, username, userid, userinternalid, password, Converter.ToString(platform), version, "")
            Dim usergroup As Integer = userctx.GetUserGroup(administratordataset.USERS, globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex(), dynamicschedules)
            If usergroup > 0 Then
                Dim searchrowsgroup() As MainAdministratorDataSet.USERGROUPRow = administratordataset.USERGROUP.Select("id=" + Converter.ToString(usergroup))
                If searchrowsgroup.Length > 0 Then authid = searchrowsgroup(0).authorization
            Else
                authid = searchrows(0).authorization
            End If
            Select Case authid
                Case USERAUTHORIZATION.NO
                    If searchrows(0).password = HashHelper.MD5Hash(password) Then logincode = 0
                Case USERAUTHORIZATION.LDAP
                    If domain = "" Then
                        Dim confdomain As String = getsystemvalue(0, "LDAPDOMAIN")
                        If confdomain <> "" Then
                            request.ldapdomain = confdomain
                            request.ldaptlsport = Converter.ToInteger(getsystemvalue(0, "LDAPTLSPORT"), True)
                            ThreadPool.QueueUserWorkItem(AddressOf asyncldaplogin, request)
                            Return
                        End If
                    ElseIf domain = "ok" Then
                        logincode = 0
                    End If
            End Select
        End If

        If logincode = -1 OrElse getuserprofile(userid) = "NO" Then
            refuseuserlogin(state, "badlogin")
            Return
        End If

        Dim returnvalue As BaseClientContext = Nothing
        If clientmainstore.TryGetValue(userinternalid, returnvalue) Then
            ' As with web logins: the older login is closed and this one refused.
            If returnvalue.protocoltype = SecurityCommon.ConnectionTypes.SOCKET Then
                clientcommander.Close(returnvalue.clientcontext, SecurityCommon.ControlCommands.CLOSE_FORCED)
            Else
                websocketserver.CloseSocket(returnvalue.websocket, True)
            End If
            refuseuserlogin(state, "badlogin")
            Return
        End If

        If authid = USERAUTHORIZATION.NO Then
            Dim pwdexpired As Boolean
            If String.Compare(username, password, True) = 0 Then
                pwdexpired = True
            Else
                pwdexpired = Not CommonShared.IsPasswordCompatibleWithPolicy(password, userpolicyparams(0), userpolicyparams(1), False)
            End If
            If pwdexpired Then
                refuseuserlogin(state, "passwordexpired")
                Return
            End If
        End If

        Dim ctx As New BaseClientContext(state, username, userid, userinternalid, password, Converter.ToString(platform), version, If(searchrows(0).group = "ADMINISTRATOR", searchrows(0).adminsection, ""))
        SyncLock clientmainstore
            clientmainstore.Add(userinternalid, ctx)
        End SyncLock
        clienthelpstore(userid) = userinternalid
        state.userinternalid = userinternalid
        updateusercontextsecurity(userinternalid)

        clientcommander.SendCommand(New String() {"user", "loginresult", "ok", Converter.ToString(userid), Converter.ToString(serverrealid)}, state.context, 0, False, 0, Nothing)

    End Sub

    Private Sub refuseuserlogin(ByVal state As BaseCommanderState, ByVal result As String)

        clientcommander.SendCommand(New String() {"user", "loginresult", result}, state.context, 0, True, 0, Nothing)
        clientcommander.Close(state.context, SecurityCommon.ControlCommands.CLOSE_FORCED)

    End Sub

    ''' <summary>
    ''' A login of a user the administrator has not confirmed yet: waits up to LOGINCONFIRMWAIT
    ''' for the confirmation ("user confirm"), then runs the login again without waiting, which
    ''' refuses it when the user is still unconfirmed.
    ''' </summary>
    Private Sub asynclogin(ByVal state As Object)

        Dim request As AsyncLoginState = TryCast(state, AsyncLoginState)
        If request Is Nothing Then Return

        Dim waited As Integer = 0
        Do
            If centrallock() Then
                Dim userrows() As MainAdministratorDataSet.USERSRow = administratordataset.USERS.Select("username='" + request.username.Replace("'", "''") + "'")
                Dim confirmed As Boolean = userrows.Length = 0 OrElse confirmeduserstore.Contains(userrows(0).id)
                If confirmed OrElse waited >= LOGINCONFIRMWAIT Then
                    continuelogin(request, "")
                    centralunlock()
                    Return
                End If
                centralunlock()
            End If
            Thread.Sleep(LOGINCONFIRMSTEP)
            waited += LOGINCONFIRMSTEP
        Loop

    End Sub

    ''' <summary>
    ''' A login of an LDAP user: binds with user name and password against the LDAPDOMAIN server
    ''' (over TLS on LDAPTLSPORT when one is set, else plain on 389) and runs the login again with
    ''' the outcome ("ok" or "failed") as its domain.
    ''' </summary>
    Private Sub asyncldaplogin(ByVal state As Object)

        Dim request As AsyncLoginState = TryCast(state, AsyncLoginState)
        If request Is Nothing Then Return

        Dim result As String = "failed"
        If request.password <> "" Then
            Try
                Dim port As Integer = If(request.ldaptlsport > 0, request.ldaptlsport, 389)
                Using connection As New LdapConnection(New LdapDirectoryIdentifier(request.ldapdomain, port))
                    connection.AuthType = AuthType.Basic
                    connection.SessionOptions.ProtocolVersion = 3
                    If request.ldaptlsport > 0 Then connection.SessionOptions.SecureSocketLayer = True
                    Dim bindname As String = If(request.username.Contains("@") OrElse request.username.Contains("\"), request.username, request.username & "@" & request.ldapdomain)
                    connection.Bind(New NetworkCredential(bindname, request.password))
                    result = "ok"
                End Using
            Catch ex As Exception
                result = "failed"
            End Try
        End If

        If centrallock() Then
            continuelogin(request, result)
            centralunlock()
        End If

    End Sub

    ''' <summary>
    ''' Runs a waiting login again on the link it came from, if that is still open.
    ''' </summary>
    Private Sub continuelogin(ByVal request As AsyncLoginState, ByVal domain As String)

        If request.commanderstate IsNot Nothing Then
            If request.commanderstate.connectionstatus <> 0 Then
                handleuserlogin(request.commanderstate, request.username, request.password, request.version, request.platformcode, request.resellerid, domain, False)
            End If
        ElseIf request.websocket IsNot Nothing Then
            If request.websocket.closecounter = 0 Then
                sslhandlelogin(request.websocket, request.username, request.password, request.platform, domain, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The administrator confirms users for this server: token is the level-1 list of their
    ''' ids. A login waiting for one of them goes on (asynclogin). locale is the language the
    ''' administrator uses for them; the service does not keep it.
    ''' </summary>
    Private Sub handleuserconfirm(ByVal token As String, ByVal locale As String)

        For Each item As String In StringHelper.SafeSplit(1, token)
            Dim convertok As Boolean = True
            Dim userid As Integer = Converter.ToInteger(item, convertok)
            If convertok AndAlso userid > 0 Then confirmeduserstore.Add(userid)
        Next

    End Sub

    ''' <summary>
    ''' The administrator renamed a user: the dataset row and a logged-in client of that user
    ''' take the new name.
    ''' </summary>
    Private Sub handleusername(ByVal userid As Integer, ByVal name As String)

        Dim userrows() As MainAdministratorDataSet.USERSRow = administratordataset.USERS.Select("id=" + Converter.ToString(userid))
        For Each userrow As MainAdministratorDataSet.USERSRow In userrows
            userrow.username = name
        Next

        Dim userinternalid As Long
        Dim clientcontext As BaseClientContext = Nothing
        If clienthelpstore.TryGetValue(userid, userinternalid) AndAlso clientmainstore.TryGetValue(userinternalid, clientcontext) Then
            clientcontext.username = name
        End If

    End Sub

    ''' <summary>
    ''' The administrator renamed a user group.
    ''' </summary>
    Private Sub handleusernamegroup(ByVal groupid As Integer, ByVal name As String)

        Dim grouprows() As MainAdministratorDataSet.USERGROUPRow = administratordataset.USERGROUP.Select("id=" + Converter.ToString(groupid))
        For Each grouprow As MainAdministratorDataSet.USERGROUPRow In grouprows
            grouprow.name = name
        Next

    End Sub

#End Region

End Class
