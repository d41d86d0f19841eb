' Dispatches socket.io commands from the web interface to their handlers, and cleans up per
' endpoint when a socket disconnects, all under the central lock that every path must release.
' Commands are checked by field count and parsed before a handler gets the logged-in client
' context from clientmainstore; only ping and login work without one. The same stores drive
' security updates, which rebuild each web client's visible device, preset and output tables
' through getwebdataset and push them with updatewebclientdata. Further helpers convert
' timestamps, send metadata to the administrator server, store the SSL password encrypted, number
' transaction events and fan them out to subscribers, track the RUNNING flag, split service
' addresses and route object data into the analytics paths.
Imports System.ServiceProcess
Imports System.IO

Imports solrenor
Imports belnotec
Imports belnotec.CommonShared
Imports zalvatra
Imports privaza
Imports belsarel
Imports pelverex
Imports dalbemex

Partial Public Class sServer

    Inherits ServiceBase

    'socket.io handler for the webserver interface
    Private Sub websocketcommandhandler(ByVal websocket As StateWebSocket, ByVal values() As String)
        ' Dispatch runs only when centrallock succeeds; otherwise the message is dropped without
        ' reply. values(2) holds the command and values(3) the subcommand, and every early return
        ' before the final centralunlock must release the lock itself.
        If centrallock() Then
            ' A ping is accepted from any socket, even before login, and does nothing beyond
            ' releasing the lock.
            If values(2) = "ping" Then
                centralunlock()
                Return
            End If
            Dim clientcontext As BaseClientContext = Nothing
            ' A userinternalid of 0 or less means the socket has not logged in, so no lookup is
            ' tried and clientcontext stays Nothing.
            If websocket.userinternalid > 0 Then
                clientmainstore.TryGetValue(websocket.userinternalid, clientcontext)
            End If
            ' Any command other than login from a socket without a context marks the socket for
            ' closing instead of replying.
            If clientcontext Is Nothing AndAlso values(2) <> "login" Then
                websocket.closeconnection = True
                centralunlock()
                Return
            End If
            ' UBound gives the last index, so a check like uboundvalues <> 6 requires exactly
            ' seven fields, indices 0 through 6.
            Dim uboundvalues As Integer = UBound(values)
            Select Case values(2)
                Case "ptz"
                    ' Subcommand groups need at least index 3; an unknown subcommand falls through
                    ' to the final unlock without action.
                    If uboundvalues < 3 Then
                        centralunlock()
                        Return
                    End If
                    Select Case values(3)
                        Case "pantilt"
                            If uboundvalues <> 6 Then
                                centralunlock()
                                Return
                            End If
                            Dim buttonid As Short
                            Dim devicesourceid As Integer
                            Dim presenceid As Integer
                            ' If any field fails ParseValue, Exit Select skips the handler but
                            ' still reaches the centralunlock at the end.
                            If Not ParseValue(values(4), buttonid) OrElse
                                Not ParseValue(values(5), devicesourceid) OrElse
                                Not ParseValue(values(6), presenceid) Then Exit Select
                            sslhandleptzpantilt(clientcontext, buttonid, devicesourceid, presenceid)
                        Case "zoom"
                            If uboundvalues <> 5 Then
                                centralunlock()
                                Return
                            End If
                            Dim buttonid As Short
                            Dim devicesourceid As Integer
                            If Not ParseValue(values(4), buttonid) OrElse
                               Not ParseValue(values(5), devicesourceid) Then Exit Select
                            sslhandleptzzoom(clientcontext, buttonid, devicesourceid)
                        Case "gotopreset"
                            If uboundvalues <> 6 Then
                                centralunlock()
                                Return
                            End If
                            Dim buttonid As Short
                            Dim devicesourceid As Integer
                            Dim presetid As Integer
                            If Not ParseValue(values(4), buttonid) OrElse
                               Not ParseValue(values(5), devicesourceid) OrElse
                               Not ParseValue(values(6), presetid) Then Exit Select
                            sslhandleptzgotopreset(clientcontext, buttonid, devicesourceid, presetid)
                    End Select
                Case "login"
                    ' Login is the only command that can arrive here with clientcontext Nothing,
                    ' so the socket itself is passed on along with the three fields exactly as
                    ' received.
                    If uboundvalues <> 5 Then
                        centralunlock()
                        Return
                    End If
                    Dim username As String = values(3)
                    Dim sha1pass As String = values(4)
                    Dim version As String = values(5)
                    sslhandlelogin(websocket, username, sha1pass, version, "", True)
                Case "dataset"
                    If uboundvalues < 3 Then
                        centralunlock()
                        Return
                    End If
                    Select Case values(3)
                        Case "get"
                            If uboundvalues <> 4 Then
                                centralunlock()
                                Return
                            End If
                            Dim name As String = values(4)
                            sslhandledatasetget(clientcontext, name)
                    End Select
                Case "media"
                    If uboundvalues < 3 Then
                        centralunlock()
                        Return
                    End If
                    Select Case values(3)
                        Case "loadsample"
                            If uboundvalues <> 7 Then
                                centralunlock()
                                Return
                            End If
                            Dim devicesourceid As Short
                            Dim starttimestamp As Long
                            Dim stoptimestamp As Long
                            Dim samplecount As Integer
                            If Not ParseValue(values(4), devicesourceid) OrElse
                                Not ParseValue(values(5), starttimestamp) OrElse
                                Not ParseValue(values(6), stoptimestamp) OrElse
                                Not ParseValue(values(7), samplecount) Then Exit Select
                            sslhandlemedialoadsample(clientcontext, devicesourceid, starttimestamp, stoptimestamp, samplecount)
                        Case "open"
                            ' Open accepts seven or more fields. Indices 7 and 8 are an optional
                            ' version and archive id, which stay 0 when absent and whose parse
                            ' results are not checked. Fields beyond index 8 are ignored, while
                            ' the first three numeric fields must all parse.
                            If uboundvalues < 6 Then
                                centralunlock()
                                Return
                            End If
                            Dim version As Integer = 0
                            Dim archiveid As Integer = 0
                            If uboundvalues >= 7 Then
                                ParseValue(values(7), version)
                            End If
                            If uboundvalues >= 8 Then
                                ParseValue(values(8), archiveid)
                            End If
                            Dim devicesourceid As Short
                            Dim timestamp As Long
                            Dim scalefactor As Short
                            If Not ParseValue(values(4), devicesourceid) OrElse
                               Not ParseValue(values(5), timestamp) OrElse
                               Not ParseValue(values(6), scalefactor) Then Exit Select
                            sslhandlemediaopen(clientcontext, devicesourceid, timestamp, scalefactor, version, archiveid)
                        Case "loadstats"
                            If uboundvalues <> 4 Then
                                centralunlock()
                                Return
                            End If
                            Dim devicesourceid As Short
                            If Not ParseValue(values(4), devicesourceid) Then Exit Select
                            sslhandlemedialoadstats(clientcontext, devicesourceid)
                        Case "export"
                            If uboundvalues <> 6 Then
                                centralunlock()
                                Return
                            End If
                            Dim devicesourceid As Short
                            Dim starttimestamp As Long
                            Dim stoptimestamp As Long
                            If Not ParseValue(values(4), devicesourceid) OrElse
                               Not ParseValue(values(5), starttimestamp) OrElse
                               Not ParseValue(values(6), stoptimestamp) Then Exit Select
                            sslhandlemediaexport(clientcontext, devicesourceid, starttimestamp, stoptimestamp)
                    End Select
                Case "output"
                    If uboundvalues < 3 Then
                        centralunlock()
                        Return
                    End If
                    Select Case values(3)
                        Case "pulse"
                            If uboundvalues <> 6 Then
                                centralunlock()
                                Return
                            End If
                            Dim outputchannel As Short
                            Dim deviceid As Integer
                            Dim outputduration As Integer
                            If Not ParseValue(values(4), outputchannel) OrElse
                               Not ParseValue(values(5), deviceid) OrElse
                               Not ParseValue(values(6), outputduration) Then Exit Select
                            sslhandleoutputpulse(clientcontext, outputchannel, deviceid, outputduration)
                    End Select
            End Select
            ' Reached after every handled or skipped command, including an Exit Select on a parse
            ' failure.
            centralunlock()
        End If
    End Sub

    'disconnect socket.io handler for the webserver interface
    Private Sub websocketdisconnectedhandler(ByVal state As Object)
        Dim clientcontext As BaseClientContext = Nothing
        Dim websocket As StateWebSocket = state
        ' Cleanup depends on the endpoint path the socket connected to; sockets with any other
        ' path only take and release the lock.
        If centrallock() Then
            Select Case websocket.path
                Case "/control"
                    ' Removing the context from clientmainstore (by internal id) and
                    ' clienthelpstore (by user id) keeps the two stores in step. manageguards runs
                    ' only when a context was actually removed.
                    If clientmainstore.TryGetValue(websocket.userinternalid, clientcontext) Then
                        clientmainstore.Remove(clientcontext.userinternalid)
                        clienthelpstore.Remove(clientcontext.userid)
                        manageguards()
                    End If
                Case "/livemedia"
                    ' A live media socket may carry a WebSocketMatrixStream; when that stream was
                    ' allowed JSON data, the per-device subscriber count held for it is given back
                    ' here.
                    If Not websocket.userobject Is Nothing Then
                        Dim websocketmatrixstream As WebSocketMatrixStream = websocket.userobject
                        Dim subscribers As Integer
                        If jsondatasubscribers.TryGetValue(websocketmatrixstream.GetDevice(), subscribers) AndAlso
                           subscribers > 0 AndAlso
                           websocketmatrixstream.userallowjson Then
                            ' The count is only decremented from a positive value, so it never
                            ' goes below 0. When it drops to 0, for example from 1,
                            ' manageneuralsources is called for that device.
                            subscribers -= 1
                            jsondatasubscribers(websocketmatrixstream.GetDevice()) = subscribers
                            If subscribers = 0 Then
                                manageneuralsources(websocketmatrixstream.GetDevice())
                            End If
                        End If
                    End If
                    ' The socket is removed from basematrix whether or not it carried a stream
                    ' object.
                    basematrix.RemoveWebSocket(websocket)
                Case "/replaymedia"
                    recorderinterfaceprovider.RemoveWebSocket(websocket)
            End Select
            centralunlock()
        End If
    End Sub

    Private Sub refreshuserpolicyparams()
        Dim datarows() As MainAdministratorDataSet.SYSTEM2Row
        ' Each slot maps to the SYSTEM2 variable USERPOLICYPARAM with a 1-based suffix, so index 0
        ' reads USERPOLICYPARAM1. A slot with no matching row keeps its previous value, and only
        ' the first matching row is used.
        For index As Integer = 0 To userpolicyparams.Length - 1
            datarows = administratordataset.SYSTEM2.Select("variable='USERPOLICYPARAM" & solrenor.Converter.ToString(index + 1) & "'")
            If datarows.Length > 0 Then
                userpolicyparams(index) = solrenor.Converter.ToInteger(datarows(0).value)
            End If
        Next
    End Sub

    'retrieve a customized dataset for a webclient according to its restrictions
    Private Function getwebdataset(ByVal context As BaseClientContext, ByVal serverdataset As MainServerDataSet, ByVal initial As Boolean) As WebServerDataSet
        Dim dataset As New WebServerDataSet
        ' PrepareDeviceTable fills the web DEVICES table and returns the devices this context may
        ' see, keyed by device id as Short. That key set filters every table below except the two
        ' event tables.
        Dim visibledevices As Dictionary(Of Short, Integer) = context.PrepareDeviceTable(serverdataset.DEVICES, dataset.DEVICES)

        Dim presets() As MainServerDataSet.PRESETSRow = serverdataset.PRESETS.Select
        For index1 As Integer = 0 To presets.Length - 1
            ' Presets of devices outside the visible set are left out; deviceid is narrowed with
            ' CShort to match the dictionary key type.
            If visibledevices.ContainsKey(CShort(presets(index1).deviceid)) Then
                Dim datarow As WebServerDataSet.PRESETSRow = dataset.PRESETS.NewPRESETSRow
                datarow.deviceid = presets(index1).deviceid
                datarow.id = presets(index1).id
                datarow.type = presets(index1).type
                datarow.name = presets(index1).name
                dataset.PRESETS.AddPRESETSRow(datarow)
            End If
        Next

        Const SYMBOLICNAMESGROUPOUTPUT As String = "OUTPUT"

        Dim symbolicnames() As MainServerDataSet.SYMBOLICNAMESRow = serverdataset.SYMBOLICNAMES.Select
        For index1 As Integer = 0 To symbolicnames.Length - 1
            ' Only symbolic names in the OUTPUT group that belong to visible devices are copied;
            ' updatewebclientdata sends these as the available outputs.
            If visibledevices.ContainsKey(CShort(symbolicnames(index1).deviceid)) AndAlso
               symbolicnames(index1).group = SYMBOLICNAMESGROUPOUTPUT Then
                Dim datarow As WebServerDataSet.SYMBOLICNAMESRow = dataset.SYMBOLICNAMES.NewSYMBOLICNAMESRow
                datarow.id = symbolicnames(index1).id
                datarow.deviceid = symbolicnames(index1).deviceid
                datarow.nameid = symbolicnames(index1).nameid
                datarow.name = symbolicnames(index1).name
                dataset.SYMBOLICNAMES.AddSYMBOLICNAMESRow(datarow)
            End If
        Next

        If initial Then
            'dynamic/complex events should only be passed at login stage
            Dim dynamicevents() As MainServerDataSet.DYNAMICEVENTRow = serverdataset.DYNAMICEVENT.Select
            For index1 As Integer = 0 To dynamicevents.Length - 1
                Dim datarow As WebServerDataSet.DYNAMICEVENTRow = dataset.DYNAMICEVENT.NewDYNAMICEVENTRow
                datarow.deviceid = dynamicevents(index1).deviceid
                datarow.sourceid = dynamicevents(index1).sourceid
                datarow.name = dynamicevents(index1).name
                dataset.DYNAMICEVENT.AddDYNAMICEVENTRow(datarow)
            Next
            Dim complexevents() As MainServerDataSet.COMPLEXEVENTRow = serverdataset.COMPLEXEVENT.Select
            For index1 As Integer = 0 To complexevents.Length - 1
                Dim datarow As WebServerDataSet.COMPLEXEVENTRow = dataset.COMPLEXEVENT.NewCOMPLEXEVENTRow
                datarow.deviceid = complexevents(index1).deviceid
                datarow.sourceid = complexevents(index1).sourceid
                datarow.name = complexevents(index1).name
                dataset.COMPLEXEVENT.AddCOMPLEXEVENTRow(datarow)
            Next
            Return dataset
        Else
            Return dataset
        End If
    End Function

    'updates the security of one or all the active webclients
    Private Sub updateusercontextsecurity(Optional ByVal userinternalid As Long = 0)
        ' The day and quarter indices are read once, so every context in a bulk update is judged
        ' against the same time slot.
        Dim dayindex As Integer = globaltimer.GetDayIndex
        Dim quarterindex As Integer = globaltimer.GetQuarterIndex

        ' A userinternalid of 0, the default, means every context in clientmainstore; otherwise
        ' only the matching context is updated. An unknown id updates no context but still runs
        ' the basematrix and guard steps below.
        If userinternalid = 0 Then
            'update securitycontext for all active webclients
            For Each clientcontextpair As KeyValuePair(Of Long, BaseClientContext) In clientmainstore
                clientcontextpair.Value.UpdateSecurity(administratordataset.USERS, administratordataset.USERGROUP,
                                                       serverdataset.RESTRICTIONS, dayindex, quarterindex,
                                                       dynamicschedules)
                ' A fresh dataset is pushed only to contexts with protocoltype 2 whose websocket
                ' has userdatastatus set, since their visible devices may have changed.
                If clientcontextpair.Value.protocoltype = 2 AndAlso clientcontextpair.Value.websocket.userdatastatus Then
                    updatewebclientdata(clientcontextpair.Value)
                End If
            Next
        Else
            Dim clientcontext As BaseClientContext = Nothing
            If clientmainstore.TryGetValue(userinternalid, clientcontext) Then
                clientcontext.UpdateSecurity(administratordataset.USERS, administratordataset.USERGROUP,
                                             serverdataset.RESTRICTIONS, dayindex, quarterindex,
                                             dynamicschedules)
                If clientcontext.protocoltype = 2 AndAlso clientcontext.websocket.userdatastatus Then
                    updatewebclientdata(clientcontext)
                End If
            End If
        End If

        'update the basematrix (appset and channels)
        basematrix.ApplySecurity(clientmainstore, userinternalid)

        ' manageguards runs last, after the contexts and the basematrix reflect the new security.
        manageguards()
    End Sub

    'send webclient dataset (eg. devices, presets)
    Private Sub updatewebclientdata(ByVal context As BaseClientContext)
        ' Passing False to getwebdataset skips the event tables, so a refresh carries only
        ' devices, presets and output symbolic names.
        Dim dataset As WebServerDataSet = getwebdataset(context, serverdataset, False)
        ' Each message has four fields: dataset, refresh, the table name, and the table as JSON
        ' from SimpleJSON.SerializeDataTable. One array is refilled for each of the three
        ' messages, queued in the order devices, presets, symbolicnames.
        Dim wsmessage(3) As String
        wsmessage(0) = "dataset"
        wsmessage(1) = "refresh"
        wsmessage(2) = "devices"
        wsmessage(3) = SimpleJSON.SerializeDataTable(dataset.DEVICES)
        websocketserver.QueueCommand(context.websocket, wsmessage)

        wsmessage(0) = "dataset"
        wsmessage(1) = "refresh"
        wsmessage(2) = "presets"
        wsmessage(3) = SimpleJSON.SerializeDataTable(dataset.PRESETS)
        websocketserver.QueueCommand(context.websocket, wsmessage)

        'send available outputs
        wsmessage(0) = "dataset"
        wsmessage(1) = "refresh"
        wsmessage(2) = "symbolicnames"
        wsmessage(3) = SimpleJSON.SerializeDataTable(dataset.SYMBOLICNAMES)
        websocketserver.QueueCommand(context.websocket, wsmessage)
    End Sub

    'convert from java GMTmillis to filetime (100 nanosecond ticks)
    Private Function convertjavatimestamp(ByVal timestamp As Long) As Long
        ' Inputs below 1 or above 126144000000000 milliseconds return -1 as an invalid marker.
        ' Otherwise the milliseconds are added to javatimebase and converted to UTC file time, so
        ' 1000 yields javatimebase plus one second, expressed in 100 ns ticks.
        If timestamp < 1 OrElse timestamp > 126144000000000 Then Return -1
        Return javatimebase.AddMilliseconds(timestamp).ToFileTimeUtc
    End Function

    'send metadata details to the administrator server
    Private Sub centralizemetadata(ByVal metadataid As Long, ByVal devicesourceid As DEVICESOURCE, ByVal deviceid As Short,
                                   ByVal data As String, ByVal timestamp As Long, ByVal startstop As Integer)
        ' The item is kept locally by id and also sent to the administrator server; the send
        ' happens even when the item is not stored.
        Dim centralitem As New CentralItem
        centralitem.id = metadataid
        centralitem.devicesourceid = devicesourceid
        centralitem.deviceid = deviceid
        centralitem.data = data
        centralitem.timestamp = timestamp

        Dim targetlist As SortedList(Of Long, CentralItem)

        ' A startstop of 1 selects the start list; any other value, not only 0, selects the stop
        ' list.
        If startstop = 1 Then
            targetlist = centralmetadatastartlist
        Else
            targetlist = centralmetadatastoplist
        End If

        ' Each list is capped at 150000 entries and keeps the first item for an id, because
        ' SortedList.Add throws on a duplicate key.
        If targetlist.Count < 150000 AndAlso Not targetlist.ContainsKey(centralitem.id) Then
            targetlist.Add(centralitem.id, centralitem)
        End If

        ' After the two command words come eight fields: server real id, metadata id, the device
        ' source as its integer value, device id, data, an empty field, timestamp and the
        ' startstop flag.
        Dim command(9) As String
        command(0) = "metadata"
        command(1) = "centralize"
        command(2) = solrenor.Converter.ToString(serverrealid)
        command(3) = solrenor.Converter.ToString(centralitem.id)
        command(4) = solrenor.Converter.ToString(CInt(centralitem.devicesourceid))
        command(5) = solrenor.Converter.ToString(centralitem.deviceid)
        command(6) = centralitem.data
        command(7) = ""
        command(8) = solrenor.Converter.ToString(centralitem.timestamp)
        command(9) = solrenor.Converter.ToString(startstop)
        administratorcommander.SendCommand(command)
    End Sub

    'encrypt and save the ssl certificate password
    Private Sub writesslpassword(ByVal password As String)
        ' The password is encrypted before it touches disk. The file name is appended directly to
        ' sslcertificatespath, which therefore has to end with a path separator.
        Dim ciphertext As String = MainCrypt.EncryptStringToString(password)
        Dim sw As StreamWriter
        Try
            ' Passing False overwrites any existing ssl.txt. If the file cannot be opened, the
            ' method returns silently and the caller gets no error.
            sw = New StreamWriter(sslcertificatespath & "ssl.txt", False)
        Catch ex As Exception
            Return
        End Try

        ' Write and Close failures are swallowed separately, so a failed write still tries to
        ' close the file.
        Try
            sw.Write(ciphertext)
        Catch ex As Exception
        End Try

        Try
            sw.Close()
        Catch ex As Exception
        End Try
    End Sub

    'read and decrypt the ssl certificate password
    Private Function readsslpassword() As String
        Dim plaintext As String = ""

        ' Every failure returns an empty string: a missing file, an open error, a read error
        ' (plaintext stays empty) or an empty file. Callers therefore cannot tell these cases
        ' apart from having no password.
        If Not File.Exists(sslcertificatespath & "ssl.txt") Then Return ""

        Dim sr As StreamReader
        Try
            sr = New StreamReader(sslcertificatespath & "ssl.txt")
        Catch ex As Exception
            Return ""
        End Try

        Try
            plaintext = sr.ReadToEnd
        Catch ex As Exception
        End Try

        Try
            sr.Close()
        Catch ex As Exception
        End Try

        ' Only non-empty content is decrypted, with the MainCrypt counterpart of the call used in
        ' writesslpassword.
        If plaintext <> "" Then
            Return MainCrypt.DecryptStringToString(plaintext)
        Else
            Return ""
        End If
    End Function

    Private Sub transactionstarthandler(ByVal deviceid As Short)
        ' Transactions are numbered and stored only while metadatapathattached is set; without it,
        ' subscribers are not told of the start either.
        If Not centrallock() Then Return
        If Not metadatapathattached Then
            centralunlock()
            Return
        End If

        ' The current absolute timestamp serves as the marker for this transaction and is passed
        ' to RunOnce twice.
        Dim markerid As Long = globaltimer.GetAbsoluteTimeStamp
        ' A transactionid of 0 means it has not been seeded yet, so the first start after startup
        ' reads the highest id in the transact table and continues from it; a stored maximum of 41
        ' gives this transaction id 42.
        If transactionid = 0 Then
            transactionid = transactsplitdata.GetMaxValue("SELECT id FROM transact ORDER BY id DESC LIMIT 1")
        End If
        transactionid += 1
        transactsplitdata.RunOnce(markerid, PTZMAXTOURS, transactionid, markerid, deviceid)
        ' The id is kept per device so that transactionlinehandler can attach the following lines
        ' to this transaction.
        transactionstore(deviceid) = transactionid

        Dim subscribers As HashSet(Of ConnectContext) = Nothing
        ' With no subscriber set for the device, the transaction is still recorded but nobody is
        ' notified.
        If Not transactionsubscribers.TryGetValue(deviceid, subscribers) Then
            centralunlock()
            Return
        End If

        Dim command(4) As String
        ' Each subscriber gets a five-field transact live message carrying its own connection
        ' number and START, with an empty text field.
        For Each subscriber As ConnectContext In subscribers
            command(0) = "transact"
            command(1) = "live"
            command(2) = solrenor.Converter.ToString(subscriber.connection)
            command(3) = "START"
            command(4) = ""
            clientcommander.SendCommand(command, subscriber.context)
        Next

        centralunlock()
    End Sub


    Private Sub transactionstophandler(ByVal deviceid As Short)
        ' Unlike start and line handling, stop does not check metadatapathattached and stores
        ' nothing; it only notifies subscribers. transactionstore keeps the device's id, so lines
        ' arriving after STOP still go to that transaction.
        If Not centrallock() Then Return

        Dim subscribers As HashSet(Of ConnectContext) = Nothing
        If Not transactionsubscribers.TryGetValue(deviceid, subscribers) Then
            centralunlock()
            Return
        End If

        Dim command(4) As String
        For Each subscriber As ConnectContext In subscribers
            command(0) = "transact"
            command(1) = "live"
            command(2) = solrenor.Converter.ToString(subscriber.connection)
            command(3) = "STOP"
            command(4) = ""
            clientcommander.SendCommand(command, subscriber.context)
        Next

        centralunlock()
    End Sub

    Private Sub transactionlinehandler(ByVal deviceid As Short, ByVal offset As Integer, ByVal text As String)
        If Not centrallock() Then Return
        If Not metadatapathattached Then
            centralunlock()
            Return
        End If

        Dim id As Long
        ' A line is stored only if a transaction was started for the device. RunOnce receives the
        ' timestamp twice, along with the transaction id, the line offset, the device and the
        ' text.
        If transactionstore.TryGetValue(deviceid, id) Then
            Dim timestamp As Long = globaltimer.GetAbsoluteTimeStamp
            transactsplitdata.RunOnce(timestamp, 101, id, offset, deviceid, timestamp, text)
        End If

        Dim subscribers As HashSet(Of ConnectContext) = Nothing
        ' Subscribers receive LINE with the raw text in the fifth field.
        If transactionsubscribers.TryGetValue(deviceid, subscribers) Then
            Dim command(4) As String
            For Each subscriber As ConnectContext In subscribers
                command(0) = "transact"
                command(1) = "live"
                command(2) = solrenor.Converter.ToString(subscriber.connection)
                command(3) = "LINE"
                command(4) = text
                clientcommander.SendCommand(command, subscriber.context)
            Next
        End If

        'forward the custom event
        customeventhandlercode(1, deviceid, "TRANSACT", text, False, 0)

        ' The lock is released only after the custom event is forwarded, so that call also runs
        ' inside the central lock.
        centralunlock()
    End Sub

    'set the server in 'running' mode or return false if already enabled
    Private Function enterrunningstate() As Boolean
        ' The previous RUNNING value is read before EnsureAtomicStart. It is then written as '1'
        ' inside the atomic section that EnsureAtomicStop(True) closes.
        Dim statement As String = "SELECT value FROM SYSTEM WHERE variable='RUNNING'"
        Dim resultset As SQLiteResultSet = serverdata.RunResult(statement)
        serverdata.EnsureAtomicStart()

        ' A missing RUNNING row counts as a clean first start: the row is inserted with '1' and
        ' True is returned.
        If Not resultset.Read Then
            serverdata.RunOnce("INSERT INTO SYSTEM(variable,value) VALUES('RUNNING','1')")
            serverdata.EnsureAtomicStop(True)
            Return True
        End If

        Dim value As String = resultset.Item(0)
        serverdata.RunOnce("UPDATE SYSTEM SET value='1' WHERE variable='RUNNING'")
        serverdata.EnsureAtomicStop(True)

        ' The result is True only when the stored value was exactly '0', as written by
        ' leaverunningstate. A '1' left by a run that never reached leaverunningstate, or any
        ' other text, gives False.
        Return value = "0"
    End Function

    'set the server in 'not running' mode
    Private Sub leaverunningstate()
        ' This only updates an existing row; if enterrunningstate never created the RUNNING row,
        ' nothing is written.
        serverdata.RunOnce("UPDATE SYSTEM SET value='0' WHERE variable='RUNNING'")
    End Sub

    'return a string depicting the user profile
    Private Function getuserprofile(ByVal userid As Integer) As String
        ' Profiles are looked up by user and by this server's servermainid; when several rows
        ' match, the first one's profile is returned.
        Dim userrows() As MainAdministratorDataSet.USERPROFILESRow = administratordataset.USERPROFILES.Select("userid=" & solrenor.Converter.ToString(userid) & " AND serverid=" & solrenor.Converter.ToString(servermainid))
        ' A UBound of -1 means no row matched, and the literal NO is returned in place of a
        ' profile.
        If UBound(userrows) = -1 Then
            Return "NO"
        Else
            Return userrows(0).profile
        End If
    End Function

    Private Sub parseobjectdataaddress(ByVal baseaddress As String, ByRef parseraddress As String, ByRef parserusessl As Integer, ByRef parserpage As String)
        ' parserusessl doubles as a port: 0 for plain or scheme-less addresses, HTTPSPORT for
        ' HTTPS, or a custom port found below. The HTTP and HTTPS prefixes are cut off as 7 and 8
        ' characters.
        If baseaddress.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) Then
            baseaddress = baseaddress.Substring(7)
            parserusessl = 0
        ElseIf baseaddress.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) Then
            baseaddress = baseaddress.Substring(8)
            parserusessl = HTTPSPORT
        Else
            parserusessl = 0
        End If

        'check for a custom port
        If parserusessl > 0 Then
            ' Custom ports are looked for only on HTTPS addresses. The port candidate is the text
            ' between the first colon and the next slash, or the end of the string.
            Dim index1 As Integer = baseaddress.IndexOf(":"c)
            If index1 > -1 Then
                Dim index2 As Integer = baseaddress.IndexOf("/"c, index1 + 1)
                If index2 = -1 Then index2 = baseaddress.Length
                Dim customportstring As String = baseaddress.Substring(index1 + 1, index2 - index1 - 1)
                Dim customport As Integer
                ' A port from 1 to 65535 is cut out of the address together with its colon, so a
                ' remainder host:8443/feed becomes host/feed with parserusessl 8443. An empty,
                ' non-numeric or out-of-range port leaves the address unchanged and keeps
                ' HTTPSPORT.
                If customportstring <> "" AndAlso
                   ParseValue(customportstring, customport) AndAlso
                   customport > 0 AndAlso
                   customport <= 65535 Then
                    baseaddress = baseaddress.Remove(index1, index2 - index1)
                    parserusessl = customport
                End If
            End If
        End If

        ' The first slash splits host from page, so host/feed gives parseraddress host and
        ' parserpage /feed; a bare trailing slash yields an empty page.
        Dim index As Integer = baseaddress.IndexOf("/"c)
        If index = -1 Then
            parseraddress = baseaddress
            parserpage = ""
        Else
            parseraddress = baseaddress.Substring(0, index)
            parserpage = baseaddress.Substring(index)
            If parserpage = "/" Then parserpage = ""
        End If
    End Sub

    'asyncronous entry point for the neural metadata analytics
    Private Sub objectdatahandlerasync(ByVal context As Short, ByVal usertype As Integer, ByVal userid As Integer, ByVal deviceid As Short, ByVal streamid As Integer, ByVal data As ObjectData, ByVal external As Boolean)
        ' The arguments are packed into an ObjectDataState and queued on objectdataasyncprovider,
        ' so the caller returns without running the analytics itself.
        objectdataasyncprovider.QueueData(New ObjectDataState() With {.usertype = usertype,
                                   .userid = userid,
                                   .deviceid = deviceid,
                                   .streamid = streamid,
                                   .data = data,
                                   .external = external})
    End Sub

    'syncronous (in parser thread) entry point for the neural metadata analytics
    Private Sub objectdatahandlersyncparser(ByVal deviceid As Short, ByVal streamid As Integer, ByVal data As ObjectData)
        ' A relative timestamp of 0 means none was set, so this path stamps the data with the
        ' current relative time before handing it on.
        If data.relativetimestamp = 0 Then data.relativetimestamp = globaltimer.GetRelativeTimeStamp()
        objectdatahandlersynccore(True, deviceid, streamid, data, False, 0, False)
    End Sub

    'syncronous (in security enabled or unprivileged thread) entry point for the neural metadata analytics
    Private Sub objectdatahandlersyncneural(ByVal state As ObjectDataState)
        ' A userid of 0 routes the queued state to the common core path along with its external
        ' flag. Any other user id goes to objectdatahandlesyncspecial with usertype and userid,
        ' which receives neither streamid nor external.
        If state.userid = 0 Then
            objectdatahandlersynccore(True, state.deviceid, state.streamid, state.data, False, 0, state.external)
        Else
            objectdatahandlesyncspecial(state.usertype, state.userid, state.deviceid, state.data)
        End If
    End Sub
End Class
