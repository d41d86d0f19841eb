Imports System.Data
Imports System.Linq
Imports System.ServiceProcess
Imports System.Threading

Imports solrenor
Imports belnotec

Partial Public Class sServer
    Inherits ServiceBase

#Region "Client datasets"

    ''' <summary>
    ''' "dataset get server": the server dataset as XML, as far as the client may see it (see
    ''' getclientserverdataset); the XML goes packed.
    ''' </summary>
    Private Sub handledatasetgetserver(ByVal context As BaseClientContext, ByVal filter As String, ByVal sort As Short, ByVal cameraid As Long)

        Dim dataset As MainServerDataSet = getclientserverdataset(context, filter, sort, cameraid, 0, 0)
        clientcommander.SendCommand(New String() {"dataset", "get", "server", dataset.GetXml()}, context.clientcontext, 0, False, 0, New Integer() {3})

    End Sub

    ''' <summary>
    ''' "dataset get mserver": like "dataset get server", one page of limit devices (0 = all)
    ''' from offset on. The reply carries offset and the number of devices the client may see.
    ''' </summary>
    Private Sub handledatasetgetmserver(ByVal clientcontext As Short, ByVal filter As String, ByVal sort As Short, ByVal offset As Integer, ByVal cameraid As Long, ByVal limit As Long)

        Dim context As BaseClientContext = getsocketclientcontext(clientcontext)
        If context Is Nothing Then Return

        Dim total As Integer
        Dim dataset As MainServerDataSet = getclientserverdataset(context, filter, sort, cameraid, offset, limit, total)
        clientcommander.SendCommand(New String() {"dataset", "get", "mserver", Converter.ToString(offset), Converter.ToString(total), dataset.GetXml()}, clientcontext, 0, False, 0, New Integer() {5})

    End Sub

    ''' <summary>
    ''' A copy of the server dataset for one client: only the tables named in filter (a level-1
    ''' list; "" = all), only devices the user may view (only cameraid when it is above 0), and in
    ''' every table with a deviceid column only the rows of those devices. sort 1 orders the
    ''' devices by name, else by id. With limit above 0 only limit devices from offset on stay;
    ''' total receives the number of devices before paging.
    ''' </summary>
    Private Function getclientserverdataset(ByVal context As BaseClientContext, ByVal filter As String, ByVal sort As Short, ByVal cameraid As Long, ByVal offset As Integer, ByVal limit As Long, Optional ByRef total As Integer = 0) As MainServerDataSet

        Dim dataset As New MainServerDataSet
        dataset.Merge(serverdataset)

        Dim devicerows As IEnumerable(Of MainServerDataSet.DEVICESRow) = dataset.DEVICES.Select().Where(Function(r) (cameraid <= 0 OrElse r.id = cameraid) AndAlso context.GetCameraPermission(CShort(r.id), SecurityCommon.CameraPermissions.View, dualloginmap))
        If sort = 1 Then
            devicerows = devicerows.OrderBy(Function(r) r.name, StringComparer.CurrentCultureIgnoreCase)
        Else
            devicerows = devicerows.OrderBy(Function(r) r.id)
        End If
        Dim visible As List(Of MainServerDataSet.DEVICESRow) = devicerows.ToList
        total = visible.Count
        If limit > 0 Then visible = visible.Skip(Math.Max(offset, 0)).Take(CInt(Math.Min(limit, Integer.MaxValue))).ToList

        ' DEVICES is rebuilt in the chosen order.
        Dim deviceids As New HashSet(Of Integer)
        Dim devicevalues As New List(Of Object())
        For Each row As MainServerDataSet.DEVICESRow In visible
            deviceids.Add(row.id)
            devicevalues.Add(row.ItemArray)
        Next
        dataset.DEVICES.Clear()
        For Each values As Object() In devicevalues
            dataset.DEVICES.Rows.Add(values)
        Next

        Dim tablenames As New HashSet(Of String)(StringHelper.SafeSplit(1, filter), StringComparer.OrdinalIgnoreCase)
        For Each table As DataTable In dataset.Tables
            If tablenames.Count > 0 AndAlso Not tablenames.Contains(table.TableName) Then
                table.Clear()
            ElseIf table IsNot dataset.DEVICES AndAlso table.Columns.Contains("deviceid") Then
                For Each row As DataRow In table.Select()
                    If Not deviceids.Contains(Converter.ToInteger(Convert.ToString(row("deviceid"), Globalization.CultureInfo.InvariantCulture))) Then table.Rows.Remove(row)
                Next
            End If
        Next

        dataset.AcceptChanges()
        Return dataset

    End Function

    ''' <summary>
    ''' The logged-in desktop client on the commander context, or Nothing.
    ''' </summary>
    Private Function getsocketclientcontext(ByVal clientcontext As Short) As BaseClientContext

        For Each context As BaseClientContext In clientmainstore.Values
            If context.protocoltype = SecurityCommon.ConnectionTypes.SOCKET AndAlso context.clientcontext = clientcontext Then Return context
        Next
        Return Nothing

    End Function

#End Region

#Region "Net"

    ''' <summary>
    ''' "net ping": answered at once with the server's absolute time stamp.
    ''' </summary>
    Private Sub handlenetping(ByVal clientcontext As Short)

        clientcommander.SendCommand(New String() {"net", "pingresult", Converter.ToString(globaltimer.GetAbsoluteTimeStamp)}, clientcontext, 0, False, 0, Nothing)

    End Sub

    ''' <summary>
    ''' "system2 set" of a client: a setting of this server (SYSTEM2 of server.db, as the GPU and
    ''' DLNA settings are kept); every client hears the new value.
    ''' </summary>
    Private Sub handlesystem2set(ByVal clientcontext As Short, ByVal variable As String, ByVal value As String)

        setserversystemvalue(variable, value)
        refreshserverdataset("SYSTEM2", "variable", "")
        clientcommander.SendCommandToAll(New String() {"system2", "set", variable, value})
        clientcommander.SendCommand(New String() {"system2", "setresult", "ok"}, clientcontext)

    End Sub

#End Region

#Region "Administrator e-mail"

    ''' <summary>
    ''' Keys of the prepared statements of this file in serverdata.
    ''' </summary>
    Private Const QUERYADMINEMAILINSERT As Integer = 9201
    Private Const QUERYADMINEMAILUPDATE As Integer = 9202
    Private Const QUERYADMINEMAILDELETE As Integer = 9203
    Private Const QUERYTIMESOURCEINSERT As Integer = 9204
    Private Const QUERYTIMESOURCEUPDATE As Integer = 9205
    Private Const QUERYTIMESOURCEDELETE As Integer = 9206

    ''' <summary>
    ''' Creates (id 0) or changes an administrator e-mail account of this server. data is the
    ''' level-1 list server|addressfrom|addressto|username|password|tls|smtp; notifications
    ''' holds one bit per event condition the account is told of.
    ''' </summary>
    Private Sub handleadminemailcreateedit(ByVal clientcontext As Short, ByVal id As Integer, ByVal data As String, ByVal notifications As Integer)

        Dim fields() As String = StringHelper.SafeSplit(1, data)
        Dim convertok As Boolean = True
        If fields.Length < 7 Then convertok = False
        Dim tls As Integer, smtp As Integer
        If convertok Then
            tls = Converter.ToInteger(fields(5), convertok)
            smtp = Converter.ToInteger(fields(6), convertok)
        End If
        If Not convertok Then
            clientcommander.SendCommand(New String() {"adminemail", "createeditresult", "error"}, clientcontext, 0, False, 0, Nothing)
            Return
        End If

        Dim done As Boolean
        If id <= 0 OrElse serverdataset.ADMINEMAIL.FindByid(id) Is Nothing Then
            If id <= 0 Then id = getnewmaxid("ADMINEMAIL", "id", "")
            done = runpreparedquery(serverdata, QUERYADMINEMAILINSERT, "INSERT INTO ADMINEMAIL(id,server,addressfrom,addressto,username,password,notifications,tls,smtp) VALUES(?,?,?,?,?,?,?,?,?)", id, fields(0), fields(1), fields(2), fields(3), fields(4), notifications, tls, smtp)
        Else
            done = runpreparedquery(serverdata, QUERYADMINEMAILUPDATE, "UPDATE ADMINEMAIL SET server=?,addressfrom=?,addressto=?,username=?,password=?,notifications=?,tls=?,smtp=? WHERE id=?", fields(0), fields(1), fields(2), fields(3), fields(4), notifications, tls, smtp, id)
        End If
        refreshserverdataset("ADMINEMAIL", "id", "")

        If done Then clientcommander.SendCommandToAll(New String() {"adminemail", "createedit", Converter.ToString(id), data, Converter.ToString(notifications)}, Nothing)
        clientcommander.SendCommand(New String() {"adminemail", "createeditresult", If(done, "ok", "error"), Converter.ToString(id)}, clientcontext, 0, False, 0, Nothing)

    End Sub

    Private Sub handleadminemailremove(ByVal clientcontext As Short, ByVal id As Integer)

        Dim done As Boolean = runpreparedquery(serverdata, QUERYADMINEMAILDELETE, "DELETE FROM ADMINEMAIL WHERE id=?", id)
        refreshserverdataset("ADMINEMAIL", "id", "")

        If done Then clientcommander.SendCommandToAll(New String() {"adminemail", "remove", Converter.ToString(id)}, Nothing)
        clientcommander.SendCommand(New String() {"adminemail", "removeresult", If(done, "ok", "error")}, clientcontext, 0, False, 0, Nothing)

    End Sub

    ''' <summary>
    ''' Sends text as a mail through the administrator e-mail account id (a test of the account).
    ''' </summary>
    Private Sub handleadminemailnotify(ByVal clientcontext As Short, ByVal id As Integer, ByVal text As String)

        Dim row As MainServerDataSet.ADMINEMAILRow = serverdataset.ADMINEMAIL.FindByid(id)
        If row IsNot Nothing Then
            mailsender.QueueMessage(row.addressto, "Notification - " & servername, text, row.server, row.addressfrom, row.username, row.password, "", False, row.tls)
        End If
        clientcommander.SendCommand(New String() {"adminemail", "notifyresult", If(row IsNot Nothing, "ok", "error")}, clientcontext, 0, False, 0, Nothing)

    End Sub

    ''' <summary>
    ''' The administrator has this server mail an event centrally: after delay seconds every
    ''' administrator e-mail account whose notifications hold the bit of eventcondition gets a
    ''' mail naming the event code.
    ''' </summary>
    Private Sub handleadminemailcentralize(ByVal eventcondition As Short, ByVal eventcode As Integer, ByVal delay As Integer)

        If eventcondition < 0 OrElse eventcondition > 30 Then Return

        Dim recipients As New List(Of MainServerDataSet.ADMINEMAILRow)
        For Each row As MainServerDataSet.ADMINEMAILRow In serverdataset.ADMINEMAIL.Select()
            If (row.notifications And (1 << eventcondition)) <> 0 Then recipients.Add(row)
        Next
        If recipients.Count = 0 Then Return

        Dim subject As String = "Event " & Converter.ToString(eventcode) & " - " & servername
        Dim body As String = "Event code " & Converter.ToString(eventcode) & ", condition " & Converter.ToString(eventcondition) & ", server " & servername & "."
        Dim mails As List(Of String()) = recipients.Select(Function(r) New String() {r.addressto, r.server, r.addressfrom, r.username, r.password, Converter.ToString(r.tls)}).ToList

        Dim sendmails As TimerCallback = Sub(state As Object)
                                             For Each m As String() In mails
                                                 mailsender.QueueMessage(m(0), subject, body, m(1), m(2), m(3), m(4), "", False, Converter.ToInteger(m(5)))
                                             Next
                                         End Sub
        If delay <= 0 Then
            sendmails(Nothing)
        Else
            Dim delaytimer As Timer = Nothing
            delaytimer = New Timer(Sub(state As Object)
                                       sendmails(Nothing)
                                       delaytimer.Dispose()
                                   End Sub, Nothing, delay * 1000, Timeout.Infinite)
        End If

    End Sub

#End Region

#Region "SMTP servers, certificates, custom objects (administrator dataset)"

    Private Sub handlesmtpadd(ByVal id As Integer, ByVal host As String, ByVal name As String, ByVal username As String, ByVal password As String, ByVal address As String, ByVal port As Integer)

        Dim row As MainAdministratorDataSet.SMTPRow = administratordataset.SMTP.NewSMTPRow
        row.id = id
        setsmtprow(row, host, name, username, password, address, port)
        administratordataset.SMTP.AddSMTPRow(row)

    End Sub

    Private Sub handlesmtpupdate(ByVal id As Integer, ByVal host As String, ByVal name As String, ByVal username As String, ByVal password As String, ByVal address As String, ByVal port As Integer)

        Dim rows() As MainAdministratorDataSet.SMTPRow = administratordataset.SMTP.Select("id=" + Converter.ToString(id))
        If rows.Length = 0 Then
            handlesmtpadd(id, host, name, username, password, address, port)
        Else
            setsmtprow(rows(0), host, name, username, password, address, port)
        End If

    End Sub

    Private Sub setsmtprow(ByVal row As MainAdministratorDataSet.SMTPRow, ByVal host As String, ByVal name As String, ByVal username As String, ByVal password As String, ByVal address As String, ByVal port As Integer)

        row.host = host
        row.name = name
        row.username = username
        row.password = password
        row.address = address
        row.port = port

    End Sub

    Private Sub handlesmtpdelete(ByVal id As Integer)

        For Each row As MainAdministratorDataSet.SMTPRow In administratordataset.SMTP.Select("id=" + Converter.ToString(id))
            administratordataset.SMTP.RemoveSMTPRow(row)
        Next

    End Sub

    ''' <summary>
    ''' A certificate the administrator trusts for devices; admincertstore follows.
    ''' </summary>
    Private Sub handlecertadd(ByVal id As Integer, ByVal name As String, ByVal subject As String, ByVal [date] As Long, ByVal filename As String, ByVal password As String)

        For Each old As MainAdministratorDataSet.DEVICECERTRow In administratordataset.DEVICECERT.Select("id=" + Converter.ToString(id))
            administratordataset.DEVICECERT.RemoveDEVICECERTRow(old)
        Next

        Dim row As MainAdministratorDataSet.DEVICECERTRow = administratordataset.DEVICECERT.NewDEVICECERTRow
        row.id = id
        row.name = name
        row.subject = subject
        row._date = [date]
        row.filename = filename
        row.password = password
        administratordataset.DEVICECERT.AddDEVICECERTRow(row)
        refreshadmincertstore()

    End Sub

    Private Sub handlecertdelete(ByVal id As Integer)

        For Each row As MainAdministratorDataSet.DEVICECERTRow In administratordataset.DEVICECERT.Select("id=" + Converter.ToString(id))
            administratordataset.DEVICECERT.RemoveDEVICECERTRow(row)
        Next
        refreshadmincertstore()

    End Sub

    ''' <summary>
    ''' admincertstore: id to subject of every certificate of the administrator dataset.
    ''' </summary>
    Private Sub refreshadmincertstore()

        SyncLock admincertstore
            admincertstore.Clear()
            For Each row As MainAdministratorDataSet.DEVICECERTRow In administratordataset.DEVICECERT.Select()
                admincertstore(row.id) = row.subject
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' A custom object class of the administrator: objectid is its class number, id the object
    ''' type name the object parsers match (case-insensitive), json its form, formsectionid the
    ''' form section it belongs to.
    ''' </summary>
    Private Sub handlecustomobjectaddorupdate(ByVal objectid As Integer, ByVal id As String, ByVal json As String, ByVal formsectionid As Integer)

        Dim rows() As MainAdministratorDataSet.CUSTOMOBJECTRow = administratordataset.CUSTOMOBJECT.Select("id=" + Converter.ToString(objectid))
        Dim row As MainAdministratorDataSet.CUSTOMOBJECTRow
        If rows.Length > 0 Then
            row = rows(0)
        Else
            row = administratordataset.CUSTOMOBJECT.NewCUSTOMOBJECTRow
            row.id = objectid
        End If
        row.name = id
        row.json = json
        row.formsectionid = formsectionid
        If rows.Length = 0 Then administratordataset.CUSTOMOBJECT.AddCUSTOMOBJECTRow(row)
        refreshcustomobjectstore()

    End Sub

    Private Sub handlecustomobjectremove(ByVal objectid As Integer)

        For Each row As MainAdministratorDataSet.CUSTOMOBJECTRow In administratordataset.CUSTOMOBJECT.Select("id=" + Converter.ToString(objectid))
            administratordataset.CUSTOMOBJECT.RemoveCUSTOMOBJECTRow(row)
        Next
        refreshcustomobjectstore()

    End Sub

    ''' <summary>
    ''' customobjectstore(0): lower-case type name to class number, for the object parsers, which
    ''' hold the array and so see the new dictionary at once.
    ''' </summary>
    Private Sub refreshcustomobjectstore()

        Dim store As New Dictionary(Of String, Integer)
        For Each row As MainAdministratorDataSet.CUSTOMOBJECTRow In administratordataset.CUSTOMOBJECT.Select()
            If row.name <> "" Then store(row.name.ToLowerInvariant()) = row.id
        Next
        customobjectstore(0) = store

    End Sub

#End Region

#Region "Time sources"

    ''' <summary>
    ''' A time event source of this server: it starts at starttime and fires for duration
    ''' seconds every interval seconds, repetitions times (0 = without end), on the days of
    ''' weekdays (bit 0 = Sunday), with options.
    ''' </summary>
    Private Sub handletimesourceadd(ByVal clientcontext As Short, ByVal name As String, ByVal starttime As Date, ByVal duration As Integer, ByVal interval As Integer, ByVal repetitions As Integer, ByVal weekdays As Integer, ByVal options As Integer)

        Dim id As Integer = getnewmaxid("TIMESOURCE", "id", "")
        Dim done As Boolean = runpreparedquery(serverdata, QUERYTIMESOURCEINSERT, "INSERT INTO TIMESOURCE(id,name,starttime,duration,interval,repetitions,weekdays,options) VALUES(?,?,?,?,?,?,?,?)", id, name, Converter.ToString(starttime), duration, interval, repetitions, weekdays, options)
        refreshserverdataset("TIMESOURCE", "id", "")

        If done Then clientcommander.SendCommandToAll(New String() {"timesource", "add", Converter.ToString(id), name, Converter.ToString(starttime), Converter.ToString(duration), Converter.ToString(interval), Converter.ToString(repetitions), Converter.ToString(weekdays), Converter.ToString(options)}, Nothing)
        clientcommander.SendCommand(New String() {"timesource", "addresult", If(done, "ok", "error"), Converter.ToString(id)}, clientcontext, 0, False, 0, Nothing)

    End Sub

    Private Sub handletimesourceupdate(ByVal clientcontext As Short, ByVal id As Integer, ByVal name As String, ByVal starttime As Date, ByVal duration As Integer, ByVal interval As Integer, ByVal repetitions As Integer, ByVal weekdays As Integer, ByVal options As Integer)

        Dim done As Boolean = serverdataset.TIMESOURCE.Select("id=" + Converter.ToString(id)).Length > 0 AndAlso
            runpreparedquery(serverdata, QUERYTIMESOURCEUPDATE, "UPDATE TIMESOURCE SET name=?,starttime=?,duration=?,interval=?,repetitions=?,weekdays=?,options=? WHERE id=?", name, Converter.ToString(starttime), duration, interval, repetitions, weekdays, options, id)
        refreshserverdataset("TIMESOURCE", "id", "")

        If done Then clientcommander.SendCommandToAll(New String() {"timesource", "update", Converter.ToString(id), name, Converter.ToString(starttime), Converter.ToString(duration), Converter.ToString(interval), Converter.ToString(repetitions), Converter.ToString(weekdays), Converter.ToString(options)}, Nothing)
        clientcommander.SendCommand(New String() {"timesource", "updateresult", If(done, "ok", "error")}, clientcontext, 0, False, 0, Nothing)

    End Sub

    ''' <summary>
    ''' Removes a time source of this server, and with it the administrator's event actions on it
    ''' (as "timesource remove" from the administrator does).
    ''' </summary>
    Private Sub handleservertimesourceremove(ByVal clientcontext As Short, ByVal id As Integer)

        Dim done As Boolean = runpreparedquery(serverdata, QUERYTIMESOURCEDELETE, "DELETE FROM TIMESOURCE WHERE id=?", id)
        refreshserverdataset("TIMESOURCE", "id", "")
        handleadmintimesourceremove(servermainid, id)

        If done Then clientcommander.SendCommandToAll(New String() {"timesource", "remove", Converter.ToString(id)}, Nothing)
        clientcommander.SendCommand(New String() {"timesource", "removeresult", If(done, "ok", "error")}, clientcontext, 0, False, 0, Nothing)

    End Sub

#End Region

End Class
