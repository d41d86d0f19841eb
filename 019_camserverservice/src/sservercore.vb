' Handles client requests for a camera server service: it changes complex events, ONVIF media
' profiles, recording rules and special dates, and starts a storage drive query. Database-backed
' handlers follow one order: write through serverdata, reload the cached table with
' refreshserverdataset, rebuild any state derived from it, broadcast the change to all clients
' with SendCommandToAll, then reply to the requesting client context. ONVIF profile handlers do no
' work themselves. They choose a service (MEDIA, MEDIA2 or PTZ) and a callback, then pass both to
' onvifmaincommand together with the client context, device, uuid and a string argument array.
' Recording-rule and special-date changes end by recomputing record streams for the current day
' and quarter index and resending recorder states.
Imports solrenor
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports pelverex
Imports belnotec
Imports System.Net.Mail

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Adds a complex event row. The cached COMPLEXEVENT table is reloaded, sorted by deviceid and
    ''' sourceid, before refreshcomplexevents runs, and only then are clients told. Unlike update
    ''' and remove, no event source is stopped or managed here.
    ''' </summary>
    Private Sub handledevicecomplexeventadd(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal sourceid As Integer, ByVal name As String, ByVal dependency As String, ByVal domid As String, ByVal condition As String, ByVal floating As Integer)
        ' Text fields have each apostrophe doubled so they stay inside their SQL literals; a name
        ' of a'b is written as 'a''b'. Numeric fields go in unquoted through Converter.ToString.
        serverdata.RunOnce("INSERT INTO COMPLEXEVENT(deviceid,sourceid,name,dependency,domid,condition,floating) VALUES(" + Converter.ToString(deviceid) + "," + Converter.ToString(sourceid) + ",'" + name.Replace("'", "''") + "','" + Replace(dependency, "'", "''") + "','" + domid.Replace("'", "''") + "','" + Replace(condition, "'", "''") + "'," + Converter.ToString(floating) + ")")
        refreshserverdataset("COMPLEXEVENT", "deviceid,sourceid", "")
        refreshcomplexevents()
        ' The broadcast carries the original, unescaped strings. The requester gets a separate
        ' addresult reply after it.
        clientcommander.SendCommandToAll(New String() {"device", "complexevent", "add", Converter.ToString(deviceid), Converter.ToString(sourceid), name, dependency, domid, condition, Converter.ToString(floating)}, Nothing)
        clientcommander.SendCommand(New String() {"device", "complexevent", "addresult", "ok"}, clientcontext, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Rewrites an existing complex event. The event is stopped before its row changes and
    ''' restarted through managecomplexsources only after the cache, the derived events and the
    ''' clients are updated.
    ''' </summary>
    Private Sub handledevicecomplexeventupdate(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal sourceid As Integer, ByVal name As String, ByVal dependency As String, ByVal domid As String, ByVal condition As String, ByVal floating As Integer)
        ' sourceid is 1-based relative to COMPLEXFIRST. Sourceid 1 maps to
        ' DEVICESOURCE.COMPLEXFIRST itself and sourceid 3 to COMPLEXFIRST + 2, and that enum value
        ' is resolved to the server's event source id.
        Dim eventsourceid As Integer = CommonShared.GetDeviceEventSource(serverrealid, deviceid, CType(DEVICESOURCE.COMPLEXFIRST + sourceid - 1, DEVICESOURCE))
        eventstopcore(eventsourceid, False)
        serverdata.RunOnce("UPDATE COMPLEXEVENT SET name='" + name.Replace("'", "''") + "',dependency='" + Replace(dependency, "'", "''") + "',domid='" + domid.Replace("'", "''") + "',condition='" + Replace(condition, "'", "''") + "',floating=" + Converter.ToString(floating) + " WHERE deviceid=" + Converter.ToString(deviceid) + " AND sourceid=" + Converter.ToString(sourceid))
        refreshserverdataset("COMPLEXEVENT", "deviceid,sourceid", "")
        refreshcomplexevents()
        clientcommander.SendCommandToAll(New String() {"device", "complexevent", "update", Converter.ToString(deviceid), Converter.ToString(sourceid), name, dependency, domid, condition, Converter.ToString(floating)}, Nothing)
        clientcommander.SendCommand(New String() {"device", "complexevent", "updateresult", "ok"}, clientcontext, 0, False, 0, Nothing)
        managecomplexsources(eventsourceid, True, False)
        ' Counter values are pushed to the web and admin sides only when the event has a domid; an
        ' empty domid skips both sends.
        If domid <> "" Then
            sendcounterwebvalue(eventsourceid, -1)
            sendcounteradminvalue(eventsourceid)
        End If
    End Sub

    ''' <summary>
    ''' The event source id comes from the caller rather than being derived from sourceid as in
    ''' update. The event is stopped first, and then both its EVENTSOURCES row and its COMPLEXEVENT
    ''' row are deleted.
    ''' </summary>
    Private Sub handledevicecomplexeventremove(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal sourceid As Integer, ByVal eventsourceid As Integer)
        eventstopcore(eventsourceid, False)
        serverdata.RunOnce("DELETE FROM EVENTSOURCES WHERE id=" + Converter.ToString(eventsourceid))
        serverdata.RunOnce("DELETE FROM COMPLEXEVENT WHERE deviceid=" + Converter.ToString(deviceid) + " AND sourceid=" + Converter.ToString(sourceid))
        ' EVENTSOURCES is reloaded with the filter active=1, so the cache holds only active
        ' sources.
        refreshserverdataset("EVENTSOURCES", "id", "active=1")
        refreshserverdataset("COMPLEXEVENT", "deviceid,sourceid", "")
        refreshcomplexevents()
        clientcommander.SendCommandToAll(New String() {"device", "complexevent", "remove", Converter.ToString(deviceid), Converter.ToString(sourceid), Converter.ToString(eventsourceid)}, Nothing)
        clientcommander.SendCommand(New String() {"device", "complexevent", "removeresult", "ok"}, clientcontext, 0, False, 0, Nothing)
    End Sub


    ''' <summary>
    ''' A getmediaservice result of 0 selects the MEDIA service; any other value selects MEDIA2. A
    ''' profile list needs no uuid and no arguments.
    ''' </summary>
    Private Sub handledynamicprofilerefresh(ByVal clientcontext As Int16, ByVal deviceid As Int16)
        If getmediaservice(deviceid) = 0 Then
            onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediagetprofiles, "getprofiles", clientcontext, deviceid, "", New String() {})
        Else
            onvifmaincommand(ONVIFSERVICE.MEDIA2, AddressOf onvifmedia2getprofiles, "getprofiles", clientcontext, deviceid, "", New String() {})
        End If
    End Sub

    ''' <summary>
    ''' Creating a profile always goes through MEDIA, whatever getmediaservice returns for the
    ''' device. The arguments are the profile name and then the token.
    ''' </summary>
    Private Sub handledynamicprofilecreate(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal uuid As String, ByVal name As String, ByVal token As String)
        onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediacreateprofile, "createprofile", clientcontext, deviceid, uuid, New String() {name, token})
    End Sub

    ''' <summary>
    ''' Deleting a profile also always uses MEDIA, and passes only the profile token.
    ''' </summary>
    Private Sub handledynamicprofileremove(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal uuid As String, ByVal token As String)
        onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediadeleteprofile, "deleteprofile", clientcontext, deviceid, uuid, New String() {token})
    End Sub

    ''' <summary>
    ''' Loads a single profile by token. The service choice follows the same 0 = MEDIA rule as the
    ''' profile refresh.
    ''' </summary>
    Private Sub handledynamicprofileload(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal uuid As String, ByVal token As String)
        If getmediaservice(deviceid) = 0 Then
            onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediagetprofile, "getprofile", clientcontext, deviceid, uuid, New String() {token})
        Else
            onvifmaincommand(ONVIFSERVICE.MEDIA2, AddressOf onvifmedia2getprofile, "getprofile", clientcontext, deviceid, uuid, New String() {token})
        End If
    End Sub

    ''' <summary>
    ''' The configuration string is both the case selector and the command name passed on. Only
    ''' video encoder configurations depend on getmediaservice; metadata always uses MEDIA2 and PTZ
    ''' uses the PTZ service. An unmatched string falls through, and this method then issues no
    ''' command.
    ''' </summary>
    Private Sub handledynamicprofilelist(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal uuid As String, ByVal token As String, ByVal configuration As String)
        Select Case configuration
            Case "getvideosourceconfigurations"
                onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediagetvideosourceconfigurations, configuration, clientcontext, deviceid, uuid, New String() {token})

            Case "getvideoencoderconfigurations"
                If getmediaservice(deviceid) = 0 Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediagetvideoencoderconfigurations, configuration, clientcontext, deviceid, uuid, New String() {token})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA2, AddressOf onvifmedia2getvideoencoderconfigurations, configuration, clientcontext, deviceid, uuid, New String() {token})
                End If

            Case "getaudiosourceconfigurations"
                onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediagetaudiosourceconfigurations, configuration, clientcontext, deviceid, uuid, New String() {token})

            Case "getaudioencoderconfigurations"
                onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediagetaudioencoderconfigurations, configuration, clientcontext, deviceid, uuid, New String() {token})

            Case "getptzconfigurations"
                onvifmaincommand(ONVIFSERVICE.PTZ, AddressOf onvifptzgetptzconfigurations, configuration, clientcontext, deviceid, uuid, New String() {token})

            Case "getvideoanalyticsconfigurations"
                onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediagetvideoanalyticsconfigurations, configuration, clientcontext, deviceid, uuid, New String() {token})

            Case "getmetadataconfigurations"
                onvifmaincommand(ONVIFSERVICE.MEDIA2, AddressOf onvifmedia2getmetadataconfigurations, configuration, clientcontext, deviceid, uuid, New String() {token})
        End Select
    End Sub

    ''' <summary>
    ''' An empty configurationtoken means detach the entity's configuration from the profile, so
    ''' only the profile token is sent. Otherwise the configuration is added, with the profile token
    ''' first and the configuration token second. Every branch, PTZ included, uses MEDIA, and an
    ''' unknown entity is ignored.
    ''' </summary>
    Private Sub handledynamicprofileupdate(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal uuid As String, ByVal profiletoken As String, ByVal entity As String, ByVal configurationtoken As String)
        Select Case entity
            Case "videosourceconfiguration"
                If configurationtoken = "" Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaremovevideosourceconfiguration, "removevideosourceconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaaddvideosourceconfiguration, "addvideosourceconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken, configurationtoken})
                End If

            Case "videoencoderconfiguration"
                If configurationtoken = "" Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaremovevideoencoderconfiguration, "removevideoencoderconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaaddvideoencoderconfiguration, "addvideoencoderconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken, configurationtoken})
                End If

            Case "audiosourceconfiguration"
                If configurationtoken = "" Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaremoveaudiosourceconfiguration, "removeaudiosourceconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaaddaudiosourceconfiguration, "addaudiosourceconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken, configurationtoken})
                End If

            Case "audioencoderconfiguration"
                If configurationtoken = "" Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaremoveaudioencoderconfiguration, "removeaudioencoderconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaaddaudioencoderconfiguration, "addaudioencoderconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken, configurationtoken})
                End If

            Case "ptzconfiguration"
                If configurationtoken = "" Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaremoveptzconfiguration, "removeptzconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaaddptzconfiguration, "addptzconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken, configurationtoken})
                End If

            Case "videoanalyticsconfiguration"
                If configurationtoken = "" Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaremovevideoanalyticsconfiguration, "removevideoanalyticsconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaaddvideoanalyticsconfiguration, "addvideoanalyticsconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken, configurationtoken})
                End If

            Case "metadataconfiguration"
                If configurationtoken = "" Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaremovemetadataconfiguration, "removemetadataconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediaaddmetadataconfiguration, "addmetadataconfiguration", clientcontext, deviceid, uuid, New String() {profiletoken, configurationtoken})
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Only video encoder options are handled, and the entity name is repeated as the first
    ''' argument. Any other entity sends nothing.
    ''' </summary>
    Private Sub handledynamicprofileoptions(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal uuid As String, ByVal entity As String, ByVal configurationtoken As String)
        Select Case entity
            Case "videoencoderconfiguration"
                If getmediaservice(deviceid) = 0 Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediagetvideoencoderconfigurationoptions, "videoencoderconfigurationoptions", clientcontext, deviceid, uuid, New String() {entity, configurationtoken})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA2, AddressOf onvifmedia2getvideoencoderconfigurationoptions, "videoencoderconfigurationoptions", clientcontext, deviceid, uuid, New String() {entity, configurationtoken})
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Same routing as the options request, with the configuration data appended as a third
    ''' argument for the set call.
    ''' </summary>
    Private Sub handledynamicprofilemodify(ByVal clientcontext As Int16, ByVal deviceid As Int16, ByVal uuid As String, ByVal entity As String, ByVal configurationtoken As String, ByVal configurationdata As String)
        Select Case entity
            Case "videoencoderconfiguration"
                If getmediaservice(deviceid) = 0 Then
                    onvifmaincommand(ONVIFSERVICE.MEDIA, AddressOf onvifmediasetvideoencoderconfiguration, "setvideoencoderconfiguration", clientcontext, deviceid, uuid, New String() {entity, configurationtoken, configurationdata})
                Else
                    onvifmaincommand(ONVIFSERVICE.MEDIA2, AddressOf onvifmedia2setvideoencoderconfiguration, "setvideoencoderconfiguration", clientcontext, deviceid, uuid, New String() {entity, configurationtoken, configurationdata})
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The drive query runs on a thread-pool thread with the client context as its state object.
    ''' This method returns at once, so any reply comes from asynchandlestoragegetdrives.
    ''' </summary>
    Private Sub handlestoragegetdrives(ByVal clientcontext As Int16)
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf asynchandlestoragegetdrives), clientcontext)
    End Sub

    ''' <summary>
    ''' Upserts a recording rule keyed by its name. A name already in the cached RECORDINGRULES
    ''' table reuses that row's id and becomes an UPDATE; otherwise getnewmaxid supplies a new id
    ''' and the rule is inserted.
    ''' </summary>
    Private Sub handlerecordingruleadd(ByVal context As BaseClientContext, ByVal rulename As String, ByVal fpslow As Integer, ByVal fpsaverage As Integer, ByVal fpshigh As Integer, ByVal fpsspeedup As Integer, ByVal schedule0 As String, ByVal schedule1 As String, ByVal schedule2 As String, ByVal schedule3 As String, ByVal schedule4 As String, ByVal schedule5 As String, ByVal schedule6 As String, ByVal audio As Integer, ByVal prealarm As Integer, ByVal prealarmduration As Integer, ByVal prealarmrate As Integer, ByVal usesecondary As Integer, ByVal broadcast As Boolean)
        Dim ruleid As Integer
        Dim addnew As Boolean
        ' The name is escaped the same way inside the DataTable filter expression, so a name with
        ' an apostrophe still matches its row.
        Dim serverrule() As MainServerDataSet.RECORDINGRULESRow = CType(serverdataset.RECORDINGRULES, AutoDataTable(Of MainServerDataSet.RECORDINGRULESRow)).Select("name='" + rulename.Replace("'", "''") + "'")
        If serverrule.Length > 0 Then
            ruleid = serverrule(0).id
        Else
            addnew = True
            ruleid = getnewmaxid("RECORDINGRULES", "id", "")
        End If

        Dim command As String
        If addnew Then
            command = "INSERT INTO RECORDINGRULES(id,name,low,average,high,speedup,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6,audio,prealarm,prealarmduration,prealarmrate,usesecondary) VALUES (" + Converter.ToString(ruleid) + ",'" + rulename.Replace("'", "''") + "'," + Converter.ToString(fpslow) + "," + Converter.ToString(fpsaverage) + "," + Converter.ToString(fpshigh) + "," + Converter.ToString(fpsspeedup) + ",'" + Replace(schedule0, "'", "''") + "','" + Replace(schedule1, "'", "''") + "','" + Replace(schedule2, "'", "''") + "','" + Replace(schedule3, "'", "''") + "','" + Replace(schedule4, "'", "''") + "','" + Replace(schedule5, "'", "''") + "','" + Replace(schedule6, "'", "''") + "'," + Converter.ToString(audio) + "," + Converter.ToString(prealarm) + "," + Converter.ToString(prealarmduration) + "," + Converter.ToString(prealarmrate) + "," + Converter.ToString(usesecondary) + ")"
        Else
            command = "UPDATE RECORDINGRULES SET name='" + rulename.Replace("'", "''") + "',low=" + Converter.ToString(fpslow) + ",average=" + Converter.ToString(fpsaverage) + ",high=" + Converter.ToString(fpshigh) + ",speedup=" + Converter.ToString(fpsspeedup) + ",schedule0='" + Replace(schedule0, "'", "''") + "',schedule1='" + Replace(schedule1, "'", "''") + "',schedule2='" + Replace(schedule2, "'", "''") + "',schedule3='" + Replace(schedule3, "'", "''") + "',schedule4='" + Replace(schedule4, "'", "''") + "',schedule5='" + Replace(schedule5, "'", "''") + "',schedule6='" + Replace(schedule6, "'", "''") + "',audio=" + Converter.ToString(audio) + ",prealarm=" + Converter.ToString(prealarm) + ",prealarmduration=" + Converter.ToString(prealarmduration) + ",prealarmrate=" + Converter.ToString(prealarmrate) + ",usesecondary=" + Converter.ToString(usesecondary) + " WHERE id=" + Converter.ToString(ruleid)
        End If
        serverdata.RunOnce(command)
        refreshserverdataset("RECORDINGRULES", "id", "")
        ' Clients get an "add" command for both inserts and updates. The broadcast flag is
        ' included as text, and when it is True the requester receives no separate addresult.
        clientcommander.SendCommandToAll(New String() {"recordingrule", "add", Converter.ToString(ruleid), rulename, Converter.ToString(fpslow), Converter.ToString(fpsaverage), Converter.ToString(fpshigh), Converter.ToString(fpsspeedup), schedule0, schedule1, schedule2, schedule3, schedule4, schedule5, schedule6, Converter.ToString(audio), Converter.ToString(prealarm), Converter.ToString(prealarmduration), Converter.ToString(prealarmrate), Converter.ToString(usesecondary), Converter.ToString(broadcast)}, Nothing)
        If Not broadcast Then
            clientcommander.SendCommand(New String() {"recordingrule", "addresult", rulename, "ok"}, context.clientcontext, 0, False, 0, Nothing)
        End If

        ' Only an update of an existing rule recomputes record streams for the current day and
        ' quarter and resends recorder states; a newly inserted rule skips this.
        If Not addnew Then
            managerecordstreams(globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex())
            sendrecorderstates(-1)
        End If

        ' The log entry joins the server id and rule name, tagged RULEADD or RULEUPDATE according
        ' to the branch taken, and is attributed to the requesting user.
        Dim loginformation As String = StringHelper.SafeJoin(0, New String() {Converter.ToString(serverrealid), rulename})
        sendlogitemtoadministrator(0, context.userinternalid, If(addnew, "RULEADD", "RULEUPDATE"), loginformation)
    End Sub

    ''' <summary>
    ''' Deletes a recording rule after setting every reference to it back to 0. The name is read
    ''' from the cache before deletion so the log can name the rule; an unknown id leaves it empty.
    ''' </summary>
    Private Sub handlerecordingruleremove(ByVal context As BaseClientContext, ByVal recordingruleid As Integer)
        Dim rulename As String = ""
        Dim serverrule() As MainServerDataSet.RECORDINGRULESRow = CType(serverdataset.RECORDINGRULES, AutoDataTable(Of MainServerDataSet.RECORDINGRULESRow)).Select("id=" + Converter.ToString(recordingruleid))
        If serverrule.Length > 0 Then
            rulename = serverrule(0).name
        End If
        ' The reference clearing and the delete run between EnsureAtomicStart and
        ' EnsureAtomicStop. That covers DEVICES.recordingruleid and DEVICERECORDINGRULE columns
        ' recordingruleid2 through recordingruleid5.
        serverdata.EnsureAtomicStart()
        serverdata.RunOnce("UPDATE DEVICES SET recordingruleid=0 WHERE recordingruleid=" + Converter.ToString(recordingruleid))
        serverdata.RunOnce("UPDATE DEVICERECORDINGRULE SET recordingruleid2=0 WHERE recordingruleid2=" + Converter.ToString(recordingruleid))
        serverdata.RunOnce("UPDATE DEVICERECORDINGRULE SET recordingruleid3=0 WHERE recordingruleid3=" + Converter.ToString(recordingruleid))
        serverdata.RunOnce("UPDATE DEVICERECORDINGRULE SET recordingruleid4=0 WHERE recordingruleid4=" + Converter.ToString(recordingruleid))
        serverdata.RunOnce("UPDATE DEVICERECORDINGRULE SET recordingruleid5=0 WHERE recordingruleid5=" + Converter.ToString(recordingruleid))
        serverdata.RunOnce("DELETE FROM RECORDINGRULES WHERE id=" + Converter.ToString(recordingruleid))
        serverdata.EnsureAtomicStop(False)
        ' All three affected tables are reloaded, because devices pointing at the removed id now
        ' hold 0.
        refreshserverdataset("DEVICES", "id", "")
        refreshserverdataset("DEVICERECORDINGRULE", "deviceid", "")
        refreshserverdataset("RECORDINGRULES", "id", "")
        clientcommander.SendCommandToAll(New String() {"recordingrule", "remove", Converter.ToString(recordingruleid)}, Nothing)
        clientcommander.SendCommand(New String() {"recordingrule", "removeresult", "ok"}, context.clientcontext, 0, False, 0, Nothing)
        ' Unlike the add path, removal always recomputes record streams and resends recorder
        ' states, since devices may have lost their rule.
        managerecordstreams(globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex())
        sendrecorderstates(-1)

        Dim loginformation As String = StringHelper.SafeJoin(0, New String() {Converter.ToString(serverrealid), rulename})
        sendlogitemtoadministrator(0, context.userinternalid, "RULEREMOVE", loginformation)
    End Sub

    ''' <summary>
    ''' Replaces the whole special-date list. Every SPECIALDATES row is first flagged removed=1,
    ''' then each incoming date reuses a flagged row or gets a new id, so the row count never
    ''' shrinks.
    ''' </summary>
    Private Sub handlerecordingruleexceptions(ByVal clientcontext As Int16, ByVal exceptionsdata As String, ByVal optionsdata As String)
        serverdata.EnsureAtomicStart()
        Try
        serverdata.RunOnce("UPDATE SPECIALDATES SET removed=1")
        If exceptionsdata <> "" Then
            Dim exceptions() As String = exceptionsdata.Split(","c)
            Dim options() As String = optionsdata.Split(","c)
            ' exceptionsdata is read in groups of four comma-separated fields: year, month, day
            ' and treatasday. Integer division drops a trailing partial group, so 9 fields give 9
            ' \ 4 = 2 dates. options holds one entry per group, matched by the group index.
            For index As Integer = 0 To exceptions.Length \ 4 - 1
                Dim year As Integer = Converter.ToInteger(exceptions(index * 4), True)
                Dim month As Integer = Converter.ToInteger(exceptions(index * 4 + 1), True)
                Dim day As Integer = Converter.ToInteger(exceptions(index * 4 + 2), True)
                Dim treatasday As Integer = Converter.ToInteger(exceptions(index * 4 + 3), True)

                ' New Date throws on an out-of-range month or day. The Finally block still ends
                ' the atomic section, but the exception then propagates, and the refresh and
                ' notifications below are skipped.
                Dim specialdate As Date = New Date(year, month, day)
                ' The query runs again on every pass. Each reused row is set back to removed=0, so
                ' the next pass finds a different flagged row, and once none remain new ids are
                ' allocated.
                serverset = serverdata.RunResult("SELECT id FROM SPECIALDATES WHERE removed=1")
                Dim addnew As Boolean = Not serverset.Read()
                Dim id As Integer
                If addnew Then
                    id = getnewmaxid("SPECIALDATES", "id", "")
                Else
                    id = Converter.ToInteger(serverset.Item(0), True)
                End If

                Dim command As String
                If addnew Then
                    ' periodic is written as 1 only when the parsed year is exactly 1004,
                    ' otherwise 0. The date is stored as the long from mASQL.DateToLong, and the
                    ' group's option is parsed to an integer.
                    command = "INSERT INTO SPECIALDATES(id,specialdate,treatasday,periodic,removed,options) VALUES(" + Converter.ToString(id) + "," + Converter.ToString(mASQL.DateToLong(specialdate)) + "," + Converter.ToString(treatasday) + "," + If(year = 1004, "1", "0") + ",0," + Converter.ToString(Converter.ToInteger(options(index), True)) + ")"
                Else
                    command = "UPDATE SPECIALDATES SET specialdate=" + Converter.ToString(mASQL.DateToLong(specialdate)) + ",treatasday=" + Converter.ToString(treatasday) + ",periodic=" + If(year = 1004, "1", "0") + ",removed=0,options=" + Converter.ToString(Converter.ToInteger(options(index), True)) + " WHERE id=" + Converter.ToString(id)
                End If

                serverdata.RunOnce(command)
            Next
        End If
        Finally
            serverdata.EnsureAtomicStop(False)
        End Try
        ' The reload filter removed=0 hides any leftover flagged rows from the cache.
        ' refreshspecialdates then runs on the reloaded table.
        refreshserverdataset("SPECIALDATES", "id", "removed=0")
        refreshspecialdates()

        'update all devices
        Dim dayindex As Integer = globaltimer.GetDayIndex()
        Dim quarterindex As Integer = globaltimer.GetQuarterIndex()
        ' Devices are sorted by id and the stream tables by deviceid, and the three arrays are
        ' paired by position. This assumes each device has exactly one STREAMS row and one
        ' SECONDSTREAM row in the same order.
        Dim devices() As MainServerDataSet.DEVICESRow = CType(serverdataset.DEVICES, AutoDataTable(Of MainServerDataSet.DEVICESRow)).Select("", "id")
        Dim streams() As MainServerDataSet.STREAMSRow = CType(serverdataset.STREAMS, AutoDataTable(Of MainServerDataSet.STREAMSRow)).Select("", "deviceid")
        Dim secondstreams() As MainServerDataSet.SECONDSTREAMRow = CType(serverdataset.SECONDSTREAM, AutoDataTable(Of MainServerDataSet.SECONDSTREAMRow)).Select("", "deviceid")
        For deviceindex As Integer = 0 To devices.Length - 1
            ' Every device is re-evaluated with the same captured day and quarter index, so all of
            ' them see one consistent moment even if the timer advances during the loop.
            updatedevice(devices(deviceindex), streams(deviceindex), secondstreams(deviceindex), getdevicetype(devices(deviceindex)), dayindex, quarterindex)
        Next
        ' Record streams are recomputed after all devices are updated. Clients then receive the
        ' raw exceptions and options strings, the requester gets exceptionsresult, and recorder
        ' states are resent last.
        managerecordstreams(dayindex, quarterindex)
        clientcommander.SendCommandToAll(New String() {"recordingrule", "exceptions", exceptionsdata, optionsdata}, Nothing)
        clientcommander.SendCommand(New String() {"recordingrule", "exceptionsresult", "ok"}, clientcontext, 0, False, 0, Nothing)
        sendrecorderstates(-1)
    End Sub

End Class
