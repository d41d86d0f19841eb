' Handles server-side client requests for the DLNA switch, recording protection ranges,
' media-store progress, neural network slots, benchmarks, per-camera neural settings, detection
' zones and neural event sources. Each handler follows the same path: validate the arguments,
' write the change through serverdata or controldata, reload the affected serverdataset table with
' refreshserverdataset, rebuild the live neural or DLNA state from the fresh rows, broadcast the
' new state to every client with SendCommandToAll, and reply to the caller with SendCommand. Later
' steps read the in-memory dataset, so the refresh must come after the database write and before
' any re-preparation.
Imports solrenor
Imports belnotec

Partial Public Class sServer
    Inherits ServiceProcess.ServiceBase


    ''' <summary>
    ''' Applies a DLNA on/off request. When turning off, the running server is detached before the
    ''' setting is stored. When turning on, the server is attached or its channel list is reloaded
    ''' only after the new values are stored and broadcast.
    ''' </summary>
    Private Sub handlesystemdlna(ByVal clientcontext As Short, ByVal status As Boolean, ByVal channeldata As String)
        If status = False Then
            If dlnacoreserver IsNot Nothing Then
                detachdlnaserver()
            End If
        End If
        ' Both SYSTEM2 rows are rewritten on every call, including when status is unchanged. The
        ' channel list is stored with single quotes doubled so it fits the SQL string literal.
        serverdata.RunOnce("UPDATE SYSTEM2 SET value='" & Converter.ToString(status) & "' WHERE variable='DLNA'")
        serverdata.RunOnce("UPDATE SYSTEM2 SET value='" & channeldata.Replace("'", "''") & "' WHERE variable='DLNALIST'")
        refreshserverdataset("SYSTEM2", "variable", "")
        ' All clients receive the new state, including the caller. The caller then also gets a
        ' separate "dlnaresult ok" acknowledgement.
        clientcommander.SendCommandToAll(New String() {"system", "dlna", Converter.ToString(status), channeldata})
        clientcommander.SendCommand(New String() {"system", "dlnaresult", "ok"}, clientcontext)
        If status = True Then
            If dlnacoreserver Is Nothing Then
                attachdlnaserver()
            Else
                ' When the DLNA server already runs, it is not restarted. The new channel string
                ' is parsed into a fresh DLNAChannelList and pushed into the live server instead.
                Dim dlnalist As New DLNAChannelList
                dlnalist.Import(channeldata, False)
                dlnacoreserver.Import(dlnalist)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds or removes a protected time range on one camera's recordings, keeps the protection
    ''' table in controldata in step with the in-memory ProtectController, then broadcasts and logs
    ''' the change. Any argument that fails validation makes the method return silently, with no
    ''' reply to the client.
    ''' </summary>
    Private Sub handlemediaprotect(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal level As Integer, ByVal userinternalid As Long)
        Dim protectupdate As Boolean
        Dim protectsetting As String
        Dim protectempty As Boolean
        Dim protectold As Integer
        Dim protectdescription As String
        If deviceid >= 1 AndAlso deviceid <= MAXDEVICES Then
            If firststamp >= 1 AndAlso laststamp >= 1 Then
                If level >= 0 Then
                    ' The caller's own protect level for this camera caps the request. For
                    ' example, a user with level 3 may set 1 to 3 or clear with 0, but a request
                    ' for 4 is ignored.
                    protectold = context.GetCameraProtectLevel(deviceid)
                    If level <= protectold Then
                        If baseprotectcontrollers(deviceid - 1) Is Nothing Then
                            ' Level 0 means remove. With no controller for this camera there is
                            ' nothing to remove, so no row or controller is created.
                            If level = 0 Then Return
                            baseprotectcontrollers(deviceid - 1) = New ProtectController()
                            ' protectupdate marks a controller that did not exist before. Its row
                            ' is inserted rather than updated.
                            protectupdate = True
                        End If
                        If level > 0 Then
                            baseprotectcontrollers(deviceid - 1).AddIntervalProtection(firststamp, laststamp, level)
                        Else
                            ' Removal is done with the caller's own protect level, not with the
                            ' requested 0.
                            baseprotectcontrollers(deviceid - 1).RemoveIntervalProtection(firststamp, laststamp, protectold)
                            If baseprotectcontrollers(deviceid - 1).IsEmpty Then protectempty = True
                        End If
                        protectsetting = baseprotectcontrollers(deviceid - 1).ToString()
                        ' Exactly one of INSERT, DELETE or UPDATE runs. A new controller only
                        ' comes from a level above 0, so it is never empty at this point. A
                        ' controller emptied by removal loses both its row and its array slot.
                        If protectupdate = True Then
                            controldata.RunOnce("INSERT INTO protection(id,lockdata) VALUES(" & Converter.ToString(deviceid) & ",'" & protectsetting & "')")
                        Else
                            If protectempty = True Then
                                controldata.RunOnce("DELETE FROM protection WHERE id=" & Converter.ToString(deviceid))
                                baseprotectcontrollers(deviceid - 1) = Nothing
                            Else
                                controldata.RunOnce("UPDATE protection SET lockdata='" & protectsetting & "' WHERE id=" & Converter.ToString(deviceid))
                            End If
                        End If
                        ' Clients receive the full serialized protection state of the camera, not
                        ' just the changed range. protectsetting is still the string taken before
                        ' any slot was cleared.
                        clientcommander.SendCommandToAll(New String() {"media", "protect", Converter.ToString(deviceid), protectsetting})
                        protectdescription = StringHelper.SafeJoin(0, New String() {Converter.ToString(serverrealid), Converter.ToString(deviceid), Converter.ToString(firststamp), Converter.ToString(laststamp), Converter.ToString(level)})
                        sendlogitemtoadministrator(context.userid, userinternalid, "RECPROTECT", protectdescription)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports media-store progress to one client, but only while mediastorelock is set. Recorders
    ''' 0 to 4 are polled in order, and the first one reporting a non-negative progress is sent with
    ''' its path and its 1-based number. For example, if only recorders(2) reports 0.5, the reply is
    ''' "mediastore", its path, "3", "0.5". If none report, nothing is sent.
    ''' </summary>
    Private Sub handlemediastoreasyncstatus(ByVal clientcontext As Short)
        Dim mainpath As String
        Dim p As Single
        Dim mi As Integer
        If mediastorelock = True Then
            mainpath = ""
            For mi = 0 To 4
                p = recorders(mi).GetAsyncStatus(mainpath)
                If Not (p < 0.0!) Then
                    clientcommander.SendCommand(New String() {"mediastore", mainpath, Converter.ToString(mi + 1), Converter.ToString(p)}, clientcontext)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates or updates one neural network slot (id is 1-based, the GPU slot index is id-1). It
    ''' reattaches the network only when needed, re-evaluates neural sources on every device, and
    ''' replies to the caller.
    ''' </summary>
    Private Sub handleneuralstatus(ByVal clientcontext As Short, ByVal id As Integer, ByVal type As Integer, ByVal depth As Integer, ByVal input As Integer, ByVal name As String, ByVal active As Integer)
        ' protocol is the install count the requested type needs. It starts at 3, and each later
        ' check overrides the earlier ones, so the highest set bit among bits 3 to 7 decides. For
        ' example, type 40 (bits 3 and 5) gives protocol 6.
        Dim protocol As Integer = 3
        Dim neuralindex As Integer
        Dim availabledevice As belnotec.MainServerDataSet.DEVICESRow()
        Dim neuralrows As belnotec.MainServerDataSet.NEURALRow()
        Dim neuraltype As Integer
        Dim neuralinput As Integer
        Dim neuralactive As Integer
        Dim attachresult As Boolean
        Dim cleanneural As Boolean
        Dim needattach As Boolean
        Dim devicecount As Integer
        Dim di As Integer
        Dim errorcode As String
        If CBool(type >> 3 And 1) = True Then protocol = 4
        If CBool(type >> 4 And 1) = True Then protocol = 5
        If CBool(type >> 5 And 1) = True Then protocol = 6
        If CBool(type >> 6 And 1) = True Then protocol = 7
        If CBool(type >> 7 And 1) = True Then protocol = 8
        Dim strings As String() = {"", "", "", "", "", "", "", "", ""}
        errorcode = ""
        ' If fewer networks are installed under dnnpath than the protocol needs, the request is
        ' refused with "install" before anything is stored or detached.
        If zalvatra.NeuralNetwork.GetInstallCount(dnnpath) < protocol Then errorcode = "install"
        If errorcode <> "" Then
            strings = New String() {"neural", "statusresult", errorcode}
            clientcommander.SendCommand(strings, clientcontext)
            Return
        End If
        neuralindex = id - 1
        neuralrows = serverdataset.NEURAL.Select("id=" & Converter.ToString(id))
        ' With no stored row, the previous type, input and active values stay 0. A new slot
        ' requested with type 0 and input 0 therefore does not count as changed.
        If neuralrows.Length > 0 Then
            neuraltype = neuralrows(0).type
            neuralinput = neuralrows(0).input
            neuralactive = neuralrows(0).active
        End If
        needattach = neuraltype <> type OrElse neuralinput <> input
        ' The running network is released when the slot is switched off or its type or input
        ' changed. GC.Collect then runs right after the detach.
        If active = 0 OrElse needattach = True Then
            detachneuralnetworksgpu(neuralindex)
            System.GC.Collect()
        End If
        If neuralrows.Length = 0 Then
            ' Storing the slot always resets the names column to an empty string, both on insert
            ' and on update.
            serverdata.RunOnce("INSERT INTO NEURAL(id,name,gpuindex,type,depth,input,active,names) VALUES(" & Converter.ToString(id) & ",'" & name.Replace("'", "''") & "'," & Converter.ToString(neuralindex) & "," & Converter.ToString(type) & "," & Converter.ToString(depth) & "," & Converter.ToString(input) & "," & Converter.ToString(active) & ",'')")
        Else
            serverdata.RunOnce("UPDATE NEURAL SET name='" & name.Replace("'", "''") & "',type=" & Converter.ToString(type) & ",depth=" & Converter.ToString(depth) & ",input=" & Converter.ToString(input) & ",active=" & Converter.ToString(active) & ",names='' WHERE id=" & Converter.ToString(id))
        End If
        refreshserverdataset("NEURAL", "id", "")
        If active = 1 Then
            ' An attach is tried only when the slot is now active and was inactive before, or when
            ' its type or input changed. An already active, unchanged slot keeps its running
            ' network.
            If neuralactive = 0 OrElse needattach = True Then
                ' cleanneural records that an attach was considered. attachresult records whether
                ' iseligibleforneuralnetwork allowed it.
                If iseligibleforneuralnetwork(neuralindex, type) Then
                    attachneuralnetworksgpu(clientcontext, neuralindex, type, input)
                    attachresult = True
                Else
                    attachresult = False
                End If
                cleanneural = True
            End If
        End If
        ' Every device's neural sources are re-managed, because any camera may use this slot.
        availabledevice = serverdataset.DEVICES.Select("", "id")
        devicecount = availabledevice.Length
        For di = 0 To devicecount - 1
            manageneuralsources(CShort(availabledevice(di).id))
        Next
        ' The broadcast always carries an empty last field, matching the names reset above.
        strings = New String() {"neural", "status", Converter.ToString(id), Converter.ToString(type), Converter.ToString(depth), Converter.ToString(input), name, Converter.ToString(active), ""}
        clientcommander.SendCommandToAll(strings)
        strings = New String() {"neural", "statusresult", "ok"}
        ' If an attach was tried and refused, the caller gets "error". If an attach was started,
        ' no "statusresult" is sent from here. If no attach was needed, the caller gets "ok".
        If cleanneural = True Then
            If attachresult = False Then
                strings = New String() {"neural", "statusresult", "error"}
                clientcommander.SendCommand(strings, clientcontext)
            End If
        Else
            clientcommander.SendCommand(strings, clientcontext)
        End If
    End Sub

    ''' <summary>
    ''' Starts a neural benchmark for the caller unless one is already running. While busy, the
    ''' caller immediately gets a result built from NeuralBenchmark(-2) together with neuralid.
    ''' </summary>
    Private Sub handleneuraltest(ByVal context As BaseClientContext, ByVal neuralid As Integer, ByVal flags As Integer)
        If benchmarkrunning = True Then
            sendbenchmarkresult(context.clientcontext, "", "", "", "", "", "", neuralid, New zalvatra.NeuralBenchmark(-2), -1, Nothing, Nothing)
        Else
            ' All benchmark state is reset before the first part handler call and before runneuralbenchmark is
            ' queued on the thread pool.
            benchmarkrunning = True
            benchmarkcontext = context.clientcontext
            benchmarkneuralid = neuralid
            benchmarkflags = flags
            benchmarkcpu = ""
            benchmarkram = ""
            benchmarkdriver = ""
            benchmarkosname = ""
            benchmarkosbuild = ""
            benchmarkbios = ""
            benchmarkresult = New zalvatra.NeuralBenchmark(-1)
            benchmarktype = -1
            benchmarkcpumatrix = ""
            benchmarkgpumatrix = ""
            neuralbenchmarkparthandler(0, "", "")
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf runneuralbenchmark)
        End If
    End Sub

    ''' <summary>
    ''' Applies neural settings to one or more cameras at once. deviceids is a comma-separated id
    ''' list. Any numeric argument equal to Integer.MinValue means "leave unchanged" and is left out
    ''' of the UPDATE. window is not stored, only echoed back.
    ''' </summary>
    Private Sub handleneuralsetup(ByVal context As BaseClientContext, ByVal deviceids As String, ByVal neuralid As Integer, ByVal detectfps As Integer, ByVal detectlevel As Integer, ByVal tracker As Integer, ByVal [dynamic] As Integer, ByVal store As Integer, ByVal target As Integer, ByVal window As Integer, ByVal colors As Integer, ByVal options As Integer, ByVal similarity As Integer, ByVal type As Integer, ByVal filter As Integer, ByVal mask As Integer, ByVal streamindex As Integer)
        Dim errorcode As String
        Dim availabledevice As belnotec.MainServerDataSet.DEVICESRow()
        Dim availablestream As belnotec.MainServerDataSet.STREAMSRow()
        Dim availablessstream As belnotec.MainServerDataSet.SECONDSTREAMRow()
        Dim sui As Integer
        Dim u As Integer
        Dim neuraltypeset As Integer
        Dim neuraltypeup As Integer
        Dim neuralupdate As System.Text.StringBuilder
        Dim neuraltyperef As Double
        Dim updaterunned As Boolean
        Dim strings(18) As String
        Dim neurallogdescription As String
        errorcode = "ok"
        ' deviceids is used as raw text inside SQL IN(...) lists below. Only digits, commas and
        ' whitespace are accepted, for example "3, 7,12". Anything else, or null, gives an empty
        ' device set and an "error" reply.
        If deviceids Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(deviceids, "^\s*[0-9]+(\s*,\s*[0-9]+)*\s*$") Then
            availabledevice = New belnotec.MainServerDataSet.DEVICESRow() {}
        Else
            availabledevice = serverdataset.DEVICES.Select("id IN(" & deviceids & ")")
        End If
        If availabledevice.Length = 0 Then errorcode = "error"
        If errorcode = "ok" Then
            u = 0
            neuraltyperef = 127.0
            ' type and mask combine in two steps. Bits of type outside mask are ORed into the
            ' stored neuraltype. Then, unless type is 127, the stored value is ANDed with type.
            ' For example, with stored 6, type 5 and mask 4, the OR of 1 gives 7 and the AND of 5
            ' gives 5. With stored 2, the result is 3 and then 1.
            neuraltypeset = type And Not mask
            neuraltypeup = type
            neuralupdate = New System.Text.StringBuilder()
            neuralupdate.Append("UPDATE STREAMS SET ")
            If neuralid > Integer.MinValue Then neuralupdate.Append("neuralid=" & Converter.ToString(neuralid) & ",")
            If detectfps > Integer.MinValue Then neuralupdate.Append("neuraldetectfps=" & Converter.ToString(detectfps) & ",")
            If detectlevel > Integer.MinValue Then neuralupdate.Append("neurallevel=" & Converter.ToString(detectlevel) & ",")
            If tracker > Integer.MinValue Then neuralupdate.Append("neuraltracker=" & Converter.ToString(tracker) & ",")
            If [dynamic] > Integer.MinValue Then neuralupdate.Append("neuraldynamic=" & Converter.ToString([dynamic]) & ",")
            If store > Integer.MinValue Then neuralupdate.Append("neuralstore=" & Converter.ToString(store) & ",")
            If target > Integer.MinValue Then neuralupdate.Append("neuraltarget=" & Converter.ToString(target) & ",")
            If colors > Integer.MinValue Then neuralupdate.Append("neuralcolors=" & Converter.ToString(colors) & ",")
            If options > Integer.MinValue Then neuralupdate.Append("neuraloptions=" & Converter.ToString(options) & ",")
            If similarity > Integer.MinValue Then neuralupdate.Append("neuralsimilarity=" & Converter.ToString(similarity) & ",")
            ' The OR step is skipped when type has no bits outside mask, because ORing 0 changes
            ' nothing.
            If type > Integer.MinValue AndAlso neuraltypeset <> u Then neuralupdate.Append("neuraltype=neuraltype|" & Converter.ToString(neuraltypeset) & ",")
            If filter > Integer.MinValue Then neuralupdate.Append("neuralfilter=" & Converter.ToString(filter) & ",")
            If streamindex > Integer.MinValue Then neuralupdate.Append("streamindex=" & Converter.ToString(streamindex) & ",")
            ' A trailing comma means at least one column was appended. The comma is dropped and
            ' the WHERE clause is added. When no setting was supplied, the SET statement is never
            ' run.
            If neuralupdate(neuralupdate.Length - 1) = ","c Then
                Dim _NEURALCS_ As String
                neuralupdate.Length -= 1
                neuralupdate.Append(" WHERE deviceid IN(" & deviceids & ")")
                _NEURALCS_ = neuralupdate.ToString()
                serverdata.RunOnce(_NEURALCS_)
                updaterunned = True
            End If
            ' The AND step runs as its own statement after the OR step. The order matters, because
            ' the AND must also clear any bits the OR just set that are not in type.
            If type > Integer.MinValue AndAlso neuraltypeup <> neuraltyperef Then
                serverdata.RunOnce("UPDATE STREAMS SET neuraltype=neuraltype&" & Converter.ToString(neuraltypeup) & " WHERE deviceid IN(" & deviceids & ")")
                updaterunned = True
            End If
            ' Sources are only rebuilt if a statement actually changed STREAMS. The rows are
            ' re-read after the refresh, so they carry the new values.
            If updaterunned = True Then
                refreshserverdataset("STREAMS", "deviceid,streamid", "")
                availablestream = serverdataset.STREAMS.Select("deviceid IN(" & deviceids & ")")
                availablessstream = serverdataset.SECONDSTREAM.Select("deviceid IN(" & deviceids & ")")
                ' Each device row is paired with the STREAMS and SECONDSTREAM rows at the same
                ' array position.
                For sui = 0 To availabledevice.Length - 1
                    prepareneuralsources(availabledevice(sui), availablestream(sui))
                    manageneuralsources(availabledevice(sui), availablestream(sui), availablessstream(sui), getdevicetype(availabledevice(sui)), globaltimer.GetDayIndex, globaltimer.GetQuarterIndex)
                Next
            End If
            strings(0) = "neural"
            strings(1) = "setup"
            strings(2) = deviceids
            strings(3) = Converter.ToString(neuralid)
            ' Field 4 is always sent as "0".
            strings(4) = "0"
            strings(5) = Converter.ToString(detectfps)
            strings(6) = Converter.ToString(detectlevel)
            strings(7) = Converter.ToString(tracker)
            strings(8) = Converter.ToString([dynamic])
            strings(9) = Converter.ToString(store)
            strings(10) = Converter.ToString(target)
            strings(11) = Converter.ToString(window)
            strings(12) = Converter.ToString(colors)
            strings(13) = Converter.ToString(options)
            strings(14) = Converter.ToString(similarity)
            strings(15) = Converter.ToString(type)
            strings(16) = Converter.ToString(filter)
            strings(17) = Converter.ToString(mask)
            strings(18) = Converter.ToString(streamindex)
            clientcommander.SendCommandToAll(strings)
            neurallogdescription = StringHelper.SafeJoin(0, New String() {Converter.ToString(serverrealid), deviceids})
            sendlogitemtoadministrator(context.userid, context.userinternalid, "NEURALSETUP", neurallogdescription)
        End If
        ' The caller always gets a setupresult with "ok" or "error", even when nothing was stored.
        strings = New String() {"neural", "setupresult", deviceids, errorcode, Converter.ToString(window)}
        clientcommander.SendCommand(strings, context.clientcontext)
    End Sub

    ''' <summary>
    ''' Replaces all detection zones of one camera with the zones in zonedata. It turns relative
    ''' expiry codes into absolute timestamps, detaches event sources from zones that are gone or
    ''' excluded, then broadcasts and logs the change. Out-of-range device ids get no reply at all.
    ''' </summary>
    Private Sub handleneuralzones(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal zonedata As String, ByVal window As Integer, ByVal effect As Integer)
        Dim zonestrings As String()
        Dim zonetimerefresh As Boolean
        Dim neuralsourcechanged As Boolean
        Dim availablestream As belnotec.MainServerDataSet.STREAMSRow()
        Dim availablesource As belnotec.MainServerDataSet.NEURALSOURCERow()
        Dim si As Integer
        Dim initiallist As List(Of NeuralZone)
        Dim activelist As List(Of Integer)
        Dim currentdatetime As DateTime
        Dim zoneindex As Integer
        Dim ti As Long
        Dim ni As Integer
        Dim target As String
        Dim errorcode As String
        Dim availabledevice As MainServerDataSet.DEVICESRow()
        Dim strings(5) As String
        Dim neurallogdescription As String
        If deviceid >= 1 AndAlso deviceid <= MAXDEVICES Then
            zonetimerefresh = False
            errorcode = "ok"
            availabledevice = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
            availablestream = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid))
            ' Devices whose type has fakevideo set to 1 cannot have zones, and the request is
            ' answered with "error".
            If availabledevice.Length = 0 Then errorcode = "error" Else If getdevicetype(availabledevice(0)).fakevideo = 1 Then errorcode = "error"
            strings = New String() {"neural", "zonesresult", Converter.ToString(deviceid), errorcode, Converter.ToString(window), Converter.ToString(effect)}
            If errorcode = "ok" Then
                initiallist = New List(Of NeuralZone)()
                activelist = New List(Of Integer)()
                ' An empty zonedata is valid. It deletes every zone of the camera. activelist
                ' collects only non-exclude zone ids, which event sources may keep.
                If zonedata <> "" Then
                    zonestrings = StringHelper.SafeSplit(2, zonedata)
                    For ni = 0 To zonestrings.Length - 1
                        target = zonestrings(ni)
                        Dim zonedis As NeuralZone = NeuralZone.FromString(target)
                        initiallist.Add(zonedis)
                        If zonedis.zoneexclude = False Then activelist.Add(zonedis.zoneid)
                    Next
                End If
                ' Zones are replaced as a whole: every existing row is deleted and each parsed
                ' zone is inserted again.
                serverdata.RunOnce("DELETE FROM NEURALZONE WHERE deviceid=" & Converter.ToString(deviceid))
                For ni = 0 To initiallist.Count - 1
                    ti = initiallist(ni).zonetimestamp
                    ' A negative timestamp is a relative expiry code. -1 clears it to 0, -2 means
                    ' the next full hour, -3 the next midnight, -4 the start of the next week, -5
                    ' the first day of next month, and any other negative value means that many
                    ' seconds from now. All are local-time based and are stored as UTC FILETIME
                    ' ticks.
                    If ti < 0 Then
                        zonetimerefresh = True
                        currentdatetime = DateTime.Now
                        Select Case -ti
                            Case 1
                                initiallist(ni).zonetimestamp = 0
                            Case 2
                                currentdatetime = New DateTime(currentdatetime.Year, currentdatetime.Month, currentdatetime.Day, currentdatetime.Hour, 0, 0).AddHours(1)
                            Case 3
                                currentdatetime = New DateTime(currentdatetime.Year, currentdatetime.Month, currentdatetime.Day, 0, 0, 0).AddDays(1)
                            Case 4
                                ' The next week starts on the current culture's first day of week.
                                ' For example, with Monday (1) first and today Wednesday (3), 1 <=
                                ' 3 gives 8, and adding 5 days lands on next Monday. On a Sunday
                                ' (0), 1 > 0, so 1 day is added.
                                zoneindex = Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                Dim zoneindex2 As Integer = CInt(currentdatetime.DayOfWeek)
                                If zoneindex <= zoneindex2 Then zoneindex += 7
                                currentdatetime = New DateTime(currentdatetime.Year, currentdatetime.Month, currentdatetime.Day, 0, 0, 0).AddDays(zoneindex - zoneindex2)
                            Case 5
                                currentdatetime = New DateTime(currentdatetime.Year, currentdatetime.Month, 1, 0, 0, 0).AddMonths(1)
                            Case Else
                                currentdatetime = currentdatetime.AddSeconds(-ti)
                        End Select
                        If -ti > 1 Then initiallist(ni).zonetimestamp = currentdatetime.ToUniversalTime().ToFileTimeUtc()
                    End If
                    serverdata.RunOnce("INSERT INTO NEURALZONE(deviceid,zoneid,name,exclude,area,direction,closed,presetid,objectmin,objectmax,confidence,timestamp,geocolor,geoalpha,geolevel,geopolygon) VALUES(" & Converter.ToString(deviceid) & "," & Converter.ToString(initiallist(ni).zoneid) & ",'" & initiallist(ni).zonename.Replace("'", "''") & "'," & Converter.ToString(initiallist(ni).zoneexclude) & ",'" & Replace(initiallist(ni).zonearea, "'", "''") & "'," & Converter.ToString(initiallist(ni).zonedirection) & "," & Converter.ToString(initiallist(ni).zoneclosed) & "," & Converter.ToString(initiallist(ni).zonepreset) & ",'" & Replace(initiallist(ni).zoneobjectmin, "'", "''") & "','" & Replace(initiallist(ni).zoneobjectmax, "'", "''") & "'," & Converter.ToString(initiallist(ni).zoneconfidence) & "," & Converter.ToString(initiallist(ni).zonetimestamp) & "," & Converter.ToString(initiallist(ni).zonegeocolor) & "," & Converter.ToString(initiallist(ni).zonegeoalpha) & "," & Converter.ToString(initiallist(ni).zonegeolevel) & ",'" & Replace(initiallist(ni).zonegeopolygon, "'", "''") & "')")
                Next
                ' When any timestamp was resolved, zonedata is rebuilt from the parsed zones. The
                ' broadcast then carries the absolute timestamps that were stored instead of the
                ' relative codes.
                If zonetimerefresh = True Then
                    Dim zonelist2 As New List(Of String)()
                    For Each zonistr As NeuralZone In initiallist
                        zonelist2.Add(zonistr.ToString())
                    Next
                    zonedata = StringHelper.SafeJoin(2, zonelist2.ToArray)
                End If
                refreshserverdataset("NEURALZONE", "deviceid,zoneid", "")
                availablesource = serverdataset.NEURALSOURCE.Select("deviceid=" & Converter.ToString(deviceid))
                ' Any event source whose zone is not an active zone is reset to zone 0. This
                ' includes sources that pointed at a removed or excluded zone.
                For si = 0 To availablesource.Length - 1
                    zoneindex = availablesource(si).zone
                    If activelist.Contains(zoneindex) = False Then
                        serverdata.RunOnce("UPDATE NEURALSOURCE SET zone=0 WHERE deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(availablesource(si).sourceid))
                        neuralsourcechanged = True
                    End If
                Next
                If neuralsourcechanged = True Then refreshserverdataset("NEURALSOURCE", "deviceid,sourceid", "")
                ' Zones are always re-prepared. Sources are re-prepared only when one of them was
                ' moved back to zone 0.
                prepareneuralzones(availabledevice(0))
                If neuralsourcechanged = True Then prepareneuralsources(availabledevice(0), availablestream(0))
                strings = New String() {"neural", "zones", Converter.ToString(deviceid), zonedata, Converter.ToString(window), Converter.ToString(effect)}
                clientcommander.SendCommandToAll(strings)
                neurallogdescription = StringHelper.SafeJoin(0, New String() {Converter.ToString(serverrealid), Converter.ToString(deviceid)})
                sendlogitemtoadministrator(context.userid, context.userinternalid, "NEURALZONES", neurallogdescription)
            End If
            strings = New String() {"neural", "zonesresult", Converter.ToString(deviceid), errorcode, Converter.ToString(window), Converter.ToString(effect)}
            clientcommander.SendCommand(strings, context.clientcontext)
        End If
    End Sub

    ''' <summary>
    ''' Creates one neural event source on a camera with the lowest free source id, stores its
    ''' detection and anonymization settings together, rebuilds the camera's sources, broadcasts the
    ''' full definition and replies "createresult ok".
    ''' </summary>
    Private Sub handleneuraleventsourcecreate(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal name As String, ByVal zoneid As Integer, ByVal level As Integer, ByVal objectdata As String, ByVal time As Integer, ByVal comparer As Integer, ByVal objectcount As Integer, ByVal colors As Integer, ByVal similarity As Integer, ByVal facegroup As Integer, ByVal anonymeffect As Integer, ByVal anonymlevel As Integer, ByVal anonymdelay As Integer, ByVal anonyminflate As Integer, ByVal moving As Integer, ByVal stoptime As Integer)
        Dim errorcode As String
        Dim sourceid As Integer
        Dim sourcerows As belnotec.MainServerDataSet.NEURALSOURCERow()
        Dim sourceindex As Integer
        Dim devices As MainServerDataSet.DEVICESRow()
        Dim streams As MainServerDataSet.STREAMSRow()
        Dim neurallogdescription As String
        Dim strings(20) As String
        If deviceid >= 1 AndAlso deviceid <= MAXDEVICES Then
            errorcode = "ok"
            sourceid = 1
            ' Source ids are read in ascending order, and the loop stops at the first gap. For
            ' example, existing ids 1, 2, 4 give 3, ids 1, 2 give 3, and no rows give 1.
            sourcerows = serverdataset.NEURALSOURCE.Select("deviceid=" & Converter.ToString(deviceid), "sourceid")
            For sourceindex = 0 To sourcerows.Length - 1
                If sourceid < sourcerows(sourceindex).sourceid Then Exit For
                sourceid += 1
            Next
            ' Both inserts sit between EnsureAtomicStart and EnsureAtomicStop, so the NEURALSOURCE
            ' and NEURALANONYM rows for the new source are written as one unit.
            serverdata.EnsureAtomicStart()
            serverdata.RunOnce("INSERT INTO NEURALSOURCE(deviceid,sourceid,name,zone,detectlevel,objectdata,detecttime,comparer,objectcount,colors,similarity,facegroup,moving,stoptime) VALUES(" & Converter.ToString(deviceid) & "," & Converter.ToString(sourceid) & ",'" & name.Replace("'", "''") & "'," & Converter.ToString(zoneid) & "," & Converter.ToString(level) & ",'" & Replace(objectdata, "'", "''") & "'," & Converter.ToString(time) & "," & Converter.ToString(comparer) & "," & Converter.ToString(objectcount) & "," & Converter.ToString(colors) & "," & Converter.ToString(similarity) & "," & Converter.ToString(facegroup) & "," & Converter.ToString(moving) & "," & Converter.ToString(stoptime) & ")")
            ' The NEURALANONYM insert lists no columns, so the values must follow the table's
            ' column order: device, source, effect, level, delay, inflate.
            serverdata.RunOnce("INSERT INTO NEURALANONYM VALUES(" & Converter.ToString(deviceid) & "," & Converter.ToString(sourceid) & "," & Converter.ToString(anonymeffect) & "," & Converter.ToString(anonymlevel) & "," & Converter.ToString(anonymdelay) & "," & Converter.ToString(anonyminflate) & ")")
            serverdata.EnsureAtomicStop()
            ' Both tables are reloaded before prepareneuralsources runs, so it sees the new source
            ' and its anonymization row.
            refreshserverdataset("NEURALSOURCE", "deviceid,sourceid", "")
            refreshserverdataset("NEURALANONYM", "deviceid,sourceid", "")
            devices = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
            streams = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid))
            prepareneuralsources(devices(0), streams(0))
            strings(0) = "neural"
            strings(1) = "eventsource"
            strings(2) = "create"
            strings(3) = Converter.ToString(deviceid)
            strings(4) = Converter.ToString(sourceid)
            strings(5) = name
            strings(6) = Converter.ToString(zoneid)
            strings(7) = Converter.ToString(level)
            strings(8) = objectdata
            strings(9) = Converter.ToString(time)
            strings(10) = Converter.ToString(comparer)
            strings(11) = Converter.ToString(objectcount)
            strings(12) = Converter.ToString(colors)
            strings(13) = Converter.ToString(similarity)
            strings(14) = Converter.ToString(facegroup)
            strings(15) = Converter.ToString(anonymeffect)
            strings(16) = Converter.ToString(anonymlevel)
            strings(17) = Converter.ToString(anonymdelay)
            strings(18) = Converter.ToString(anonyminflate)
            strings(19) = Converter.ToString(moving)
            strings(20) = Converter.ToString(stoptime)
            clientcommander.SendCommandToAll(strings)
            neurallogdescription = StringHelper.SafeJoin(0, New String() {Converter.ToString(serverrealid), Converter.ToString(deviceid)})
            sendlogitemtoadministrator(context.userid, context.userinternalid, "NEURALSOURCE", neurallogdescription)
            ' errorcode is set to "ok" at the start and never changed, so a created source is
            ' always reported as successful.
            strings = New String() {"neural", "eventsource", "createresult", Converter.ToString(deviceid), errorcode}
            clientcommander.SendCommand(strings, context.clientcontext)
        End If
    End Sub

End Class
