Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Xml.Serialization
Imports belnotec
Imports solrenor
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens

''' <summary>
''' Device plumbing, second part: the ONVIF requests made for clients, the PTZ lock and tours, the
''' combined (complex) events and the guards of connected users.
''' </summary>
Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region " ONVIF client requests "

    ''' <summary>
    ''' True while the device still exists in this server, so a late ONVIF reply can be applied.
    ''' </summary>
    Private Function checkdevicecontext(ByVal deviceid As Short) As Boolean
        Return basedevicedescriptors IsNot Nothing AndAlso deviceid >= 1 AndAlso deviceid <= basedevicedescriptors.Length AndAlso basedevicedescriptors(deviceid - 1) IsNot Nothing
    End Function

    ''' <summary>
    ''' Prepares one ONVIF request for a client: a binding of the asked service on the device's
    ''' announced address with its credentials, and the request state; the command then starts on
    ''' a pool thread. Devices without ONVIF addresses get no request.
    ''' </summary>
    Private Sub onvifmaincommand(ByVal service As ONVIFSERVICE, ByVal command As WaitCallback, ByVal commandname As String, ByVal clientcontext As Short, ByVal deviceid As Short, ByVal uuid As String, ByVal userparams() As String)
        Dim devicerows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
        Dim addressrows() As MainServerDataSet.DYNAMICADDRESSRow = serverdataset.DYNAMICADDRESS.Select("id=" & Converter.ToString(deviceid))
        If devicerows.Length = 0 OrElse addressrows.Length = 0 Then Return

        Dim devicerow As MainServerDataSet.DEVICESRow = devicerows(0)
        Dim devicetype As MainDeviceType = getdevicetype(devicerow)
        Dim asyncparams As New AsyncONVIFParams With {.commandname = commandname, .clientcontext = clientcontext, .deviceid = deviceid, .uuid = uuid, .userparams = userparams}

        Dim protocol As OnvifClientProtocol
        Dim serviceaddress As String
        Select Case service
            Case ONVIFSERVICE.MEDIA2
                asyncparams.onvifmedia2 = New OnvifMedia2.Media2Binding(deviceid, AddressOf devicecertificatevalidationcallback)
                protocol = asyncparams.onvifmedia2
                serviceaddress = addressrows(0).media2service
            Case ONVIFSERVICE.PTZ
                asyncparams.onvifptz = New OnvifPTZ.PTZBinding(deviceid, AddressOf devicecertificatevalidationcallback)
                protocol = asyncparams.onvifptz
                serviceaddress = addressrows(0).ptzservice
            Case Else
                asyncparams.onvifmedia = New OnvifMedia.MediaBinding(deviceid, AddressOf devicecertificatevalidationcallback)
                protocol = asyncparams.onvifmedia
                serviceaddress = addressrows(0).mediaservice
        End Select

        protocol.Url = getonvifaddress(devicerow.address, devicerow.usessl, serviceaddress)
        protocol.Proxy = Nothing
        protocol.PreAuthenticate = True
        protocol.Timeout = DEVICETIMEOUT
        If devicerow.username <> "" AndAlso devicerow.password <> "" AndAlso (devicetype.authtype = 1 OrElse devicetype.authtype = 2) Then
            Dim usernametoken As New UsernameToken(devicerow.username, devicerow.password, If(devicetype.authtype = 1, PasswordOption.SendPlainText, PasswordOption.SendHashed))
            Dim onvifpolicy As New Policy()
            onvifpolicy.Assertions.Add(New AddressingAssertion)
            onvifpolicy.Assertions.Add(New SecurityAssertion(usernametoken))
            protocol.Credentials = New NetworkCredential(devicerow.username, devicerow.password)
            protocol.SetPolicy(onvifpolicy)
        End If

        ThreadPool.QueueUserWorkItem(command, asyncparams)
    End Sub

    ''' <summary>
    ''' The full service URL: http on the device address, or https on the device host and its TLS
    ''' port (usessl). A service path that starts with ":" carries its own port.
    ''' </summary>
    Private Function getonvifaddress(ByVal address As String, ByVal usessl As Integer, ByVal serviceaddress As String) As String
        Dim host As String = ""
        CommonShared.GetNetworkPort(address, host)
        If usessl = 0 Then
            Return HTTP & If(serviceaddress.StartsWith(":"), host, address) & serviceaddress
        End If
        Return HTTPS & host & If(serviceaddress.StartsWith(":"), "", ":" & Converter.ToString(usessl)) & serviceaddress
    End Function

    ''' <summary>
    ''' Runs when the wait for an ONVIF reply ends. On a timeout the pending call is cancelled, so its
    ''' completion handler answers the client with an error.
    ''' </summary>
    Private Sub onviftimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
        If Not timedout Then Return
        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)
        Try
            asyncparams.onvifmedia?.CancelAsync(asyncparams)
            asyncparams.onvifmedia2?.CancelAsync(asyncparams)
            asyncparams.onvifptz?.CancelAsync(asyncparams)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub onvifmediagetprofiles(ByVal state As Object)
        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)
        Dim media As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler media.GetProfilesCompleted, AddressOf onvifmediagetprofilescallback
        Try
            media.GetProfilesAsync(asyncparams)
        Catch ex As Exception
            onvifmediagetprofilescallback(media, New OnvifMedia.GetProfilesCompletedEventArgs(Nothing, Nothing, True, asyncparams))
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmedia2getprofiles(ByVal state As Object)
        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)
        Dim media As OnvifMedia2.Media2Binding = asyncparams.onvifmedia2
        AddHandler media.GetProfilesCompleted, AddressOf onvifmedia2getprofilescallback
        Try
            media.GetProfilesAsync(Nothing, New String() {"All"}, asyncparams)
        Catch ex As Exception
            onvifmedia2getprofilescallback(media, New OnvifMedia2.GetProfilesCompletedEventArgs(Nothing, Nothing, True, asyncparams))
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' userparams: entity, configuration token, configuration as the XML the options and list
    ''' replies send. The token of the request wins over the one in the XML.
    ''' </summary>
    Private Sub onvifmediasetvideoencoderconfiguration(ByVal state As Object)
        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)
        Dim media As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler media.SetVideoEncoderConfigurationCompleted, AddressOf onvifmediasetvideoencoderconfigurationcallback
        Try
            Dim configuration As OnvifMedia.VideoEncoderConfiguration
            Using reader As New StringReader(asyncparams.userparams(2))
                configuration = DirectCast(New XmlSerializer(GetType(OnvifMedia.VideoEncoderConfiguration)).Deserialize(reader), OnvifMedia.VideoEncoderConfiguration)
            End Using
            If asyncparams.userparams(1) <> "" Then configuration.token = asyncparams.userparams(1)
            media.SetVideoEncoderConfigurationAsync(configuration, True, asyncparams)
        Catch ex As Exception
            onvifmediasetvideoencoderconfigurationcallback(media, New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams))
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmediasetvideoencoderconfigurationcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim media As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler media.SetVideoEncoderConfigurationCompleted, AddressOf onvifmediasetvideoencoderconfigurationcallback
        media.Dispose()
        onvifsetvideoencoderconfigurationresult(e, "0")
    End Sub

    Private Sub onvifmedia2setvideoencoderconfiguration(ByVal state As Object)
        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)
        Dim media As OnvifMedia2.Media2Binding = asyncparams.onvifmedia2
        AddHandler media.SetVideoEncoderConfigurationCompleted, AddressOf onvifmedia2setvideoencoderconfigurationcallback
        Try
            Dim configuration As OnvifMedia2.VideoEncoder2Configuration
            Using reader As New StringReader(asyncparams.userparams(2))
                configuration = DirectCast(New XmlSerializer(GetType(OnvifMedia2.VideoEncoder2Configuration)).Deserialize(reader), OnvifMedia2.VideoEncoder2Configuration)
            End Using
            If asyncparams.userparams(1) <> "" Then configuration.token = asyncparams.userparams(1)
            media.SetVideoEncoderConfigurationAsync(configuration, asyncparams)
        Catch ex As Exception
            onvifmedia2setvideoencoderconfigurationcallback(media, New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams))
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)
    End Sub

    Private Sub onvifmedia2setvideoencoderconfigurationcallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim media As OnvifMedia2.Media2Binding = DirectCast(sender, OnvifMedia2.Media2Binding)
        RemoveHandler media.SetVideoEncoderConfigurationCompleted, AddressOf onvifmedia2setvideoencoderconfigurationcallback
        media.Dispose()
        onvifsetvideoencoderconfigurationresult(e, "1")
    End Sub

    ''' <summary>
    ''' Reply layout: category, "modifyresult", device id, request uuid, entity and token of the
    ''' request, "ok" or "error", and the media service ("0" Media, "1" Media2).
    ''' </summary>
    Private Sub onvifsetvideoencoderconfigurationresult(ByVal e As System.ComponentModel.AsyncCompletedEventArgs, ByVal mediaservice As String)
        Dim asyncparams As AsyncONVIFParams = DirectCast(e.UserState, AsyncONVIFParams)
        If asyncparams Is Nothing Then Return
        asyncparams.waithandle.Set()
        Dim success As Boolean = Not e.Cancelled AndAlso e.Error Is Nothing
        If centrallock() = False Then Return
        If checkdevicecontext(asyncparams.deviceid) Then
            clientcommander.SendCommand(New String() {"dynamicprofile", "modifyresult", Converter.ToString(asyncparams.deviceid), asyncparams.uuid, asyncparams.userparams(0), asyncparams.userparams(1), If(success, "ok", "error"), mediaservice}, asyncparams.clientcontext, 0, False, 0, Nothing)
        End If
        centralunlock()
    End Sub

    ''' <summary>
    ''' Media2 options completion: the same reply as the Media one, with the options of the first
    ''' (or only) encoding and "1" as the media service.
    ''' </summary>
    Private Sub onvifmedia2getvideoencoderconfigurationoptionscallback(ByVal sender As Object, ByVal e As OnvifMedia2.GetVideoEncoderConfigurationOptionsCompletedEventArgs)
        Dim media As OnvifMedia2.Media2Binding = DirectCast(sender, OnvifMedia2.Media2Binding)
        RemoveHandler media.GetVideoEncoderConfigurationOptionsCompleted, AddressOf onvifmedia2getvideoencoderconfigurationoptionscallback
        media.Dispose()
        Dim asyncparams As AsyncONVIFParams = e.UserState
        If asyncparams Is Nothing Then Return
        asyncparams.waithandle.Set()

        Dim success As Boolean = Not e.Cancelled AndAlso e.Error Is Nothing
        Dim options() As OnvifMedia2.VideoEncoder2ConfigurationOptions = Nothing
        If success Then
            Try
                options = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If
        If options Is Nothing Then success = False

        If centrallock() = False Then Return
        If Not checkdevicecontext(asyncparams.deviceid) Then
            centralunlock()
            Return
        End If

        Dim serialized As String = ""
        If success Then
            Dim writer As New StringWriter()
            Try
                For i As Integer = 0 To options.Length - 1
                    If options(i) Is Nothing Then Continue For
                    Dim alist() As System.Xml.XmlAttribute = options(i).AnyAttr
                    xmlupdateattributes(alist)
                    options(i).AnyAttr = alist
                Next
                Dim ser As New XmlSerializer(GetType(OnvifMedia2.VideoEncoder2ConfigurationOptions()))
                ser.Serialize(writer, options)
                serialized = writer.ToString()
            Catch ex As Exception
                serialized = ""
                success = False
            End Try
            writer.Close()
        End If

        clientcommander.SendCommand(New String() {"dynamicprofile", "optionsresult", Converter.ToString(asyncparams.deviceid), asyncparams.uuid, asyncparams.userparams(0), asyncparams.userparams(1), If(success, "ok", "error"), serialized, "1"}, asyncparams.clientcontext, 0, False, 0, Nothing)
        centralunlock()
    End Sub

#End Region

#Region " PTZ lock and tours "

    ''' <summary>
    ''' Decides whether a user may move a PTZ camera now. Another user's lock holds for
    ''' PTZTIMEWINDOWMS after his last move and only a higher priority breaks it (force ignores it).
    ''' On success the lock is taken or renewed, a running tour pauses, and the preset state becomes
    ''' presetid (0 for a free move). manual is True when the move should be logged: a new holder,
    ''' or PTZMINLOGINTERVAL since the holder's last logged move.
    ''' </summary>
    Private Function commonptzhandlerex(ByVal deviceid As Short, ByVal userinternalid As Long, ByVal ptzpriority As Integer, ByVal presetid As Integer, ByVal ismove As Boolean, ByRef manual As Boolean, ByVal force As Boolean) As Boolean
        manual = False
        If Not checkdevicecontext(deviceid) Then Return False
        Dim descriptor As DeviceDescriptor = basedevicedescriptors(deviceid - 1)
        If descriptor Is Nothing OrElse baseptzdrivers(deviceid - 1) Is Nothing Then Return False

        Dim timestamp As Long = globaltimer.GetRelativeTimeStamp()
        SyncLock descriptor
            Dim otherholder As Boolean = descriptor.ptzlockuserinternalid <> 0 AndAlso descriptor.ptzlockuserinternalid <> userinternalid AndAlso timestamp < descriptor.ptzlockexpiry
            If otherholder AndAlso Not force AndAlso ptzpriority <= descriptor.ptzlockpriority Then Return False

            If descriptor.ptzlockuserinternalid <> userinternalid OrElse timestamp - descriptor.ptzlastlogtime > PTZMINLOGINTERVAL Then
                manual = True
                descriptor.ptzlastlogtime = timestamp
            End If
            descriptor.LockPTZ(userinternalid, ptzpriority, timestamp + PTZTIMEWINDOW100NS, PTZTIMEWINDOWMS)
        End SyncLock

        baseregulartours(deviceid - 1)?.SmartPause()
        baseptzstatepresets(deviceid - 1) = If(ismove, 0, presetid)
        Return True
    End Function

    ''' <summary>
    ''' A tour step: the camera goes to the step's preset unless a user holds its PTZ lock.
    ''' </summary>
    Private Sub touractionhandler(ByVal deviceid As Short, ByVal presetid As Integer, ByVal speed As Integer, ByVal isresuming As Boolean)
        If centrallock() = False Then Return
        Try
            Dim descriptor As DeviceDescriptor = basedevicedescriptors(deviceid - 1)
            Dim driver As BasePTZDriver = baseptzdrivers(deviceid - 1)
            If descriptor Is Nothing OrElse driver Is Nothing Then Return
            If descriptor.ptzlockuserinternalid <> 0 AndAlso globaltimer.GetRelativeTimeStamp() < descriptor.ptzlockexpiry Then Return
            driver.GotoPreset(presetid, If(speed > 0, speed, PTZDEFAULTSPEED))
            baseptzstatepresets(deviceid - 1) = presetid
        Finally
            centralunlock()
        End Try
    End Sub

#End Region

#Region " combined events "

    ''' <summary>
    ''' Rebuilds the combined event sources from the COMPLEXEVENT rows, keyed by their event source
    ''' ids. Counters of sources that remain are kept; a floating source is reviewed every second by
    ''' complexfloatingtimer.
    ''' </summary>
    Private Sub refreshcomplexevents()
        Dim rows() As MainServerDataSet.COMPLEXEVENTRow = serverdataset.COMPLEXEVENT.Select()
        Dim floating As Boolean
        complexsourcelist.Clear()
        complexdoms.Clear()
        For Each row As MainServerDataSet.COMPLEXEVENTRow In rows
            Dim source As ComplexEventSource
            Try
                source = New ComplexEventSource(serverrealid, CShort(row.deviceid), row.sourceid, row.dependency, row.domid, row.condition)
            Catch ex As Exception
                Continue For
            End Try
            complexsourcelist(source.maineventsourceid) = source
            If row.domid <> "" Then complexdoms(source.maineventsourceid) = row.domid
            If row.floating <> 0 Then floating = True
        Next

        For Each key As Integer In New List(Of Integer)(complexcounters.Keys)
            If Not complexsourcelist.ContainsKey(key) Then complexcounters.Remove(key)
        Next

        If floating AndAlso complexfloatingtimer Is Nothing Then
            complexfloatingtimer = New Timer(AddressOf complexfloatingtimercallback, Nothing, 1000, 1000)
        ElseIf Not floating AndAlso complexfloatingtimer IsNot Nothing Then
            complexfloatingtimer.Change(Timeout.Infinite, Timeout.Infinite)
            complexfloatingtimer.Dispose()
            complexfloatingtimer = Nothing
        End If
    End Sub

    Private Sub complexfloatingtimercallback(ByVal state As Object)
        If centrallock() = False Then Return
        managecomplexsources(0, False, True)
        centralunlock()
    End Sub

    ''' <summary>
    ''' Reviews combined events: all of them for eventsourceid 0, the one given when isself is set,
    ''' otherwise those that depend on the changed source. floatingonly limits the review to floating
    ''' events. An event that became true starts, one that became false stops; a change is passed
    ''' on to the combined events that depend on it.
    ''' </summary>
    Private Sub managecomplexsources(ByVal eventsourceid As Integer, ByVal isself As Boolean, ByVal floatingonly As Boolean)
        Dim pending As New Queue(Of Integer)
        Dim visited As New HashSet(Of Integer)
        pending.Enqueue(eventsourceid)
        Dim first As Boolean = True

        While pending.Count > 0
            Dim changedid As Integer = pending.Dequeue()
            Dim review As New List(Of ComplexEventSource)
            For Each item As KeyValuePair(Of Integer, ComplexEventSource) In complexsourcelist
                If changedid = 0 AndAlso first Then
                    review.Add(item.Value)
                ElseIf isself AndAlso first Then
                    If item.Key = changedid Then review.Add(item.Value)
                ElseIf item.Value.DependsOn(changedid) <> 0 Then
                    review.Add(item.Value)
                End If
            Next
            first = False

            For Each source As ComplexEventSource In review
                If Not visited.Add(source.maineventsourceid) Then Continue For
                If floatingonly AndAlso Not iscomplexfloating(source) Then Continue For

                Dim counter As Long
                Dim countervalue As Long? = Nothing
                If complexcounters.TryGetValue(source.maineventsourceid, counter) Then countervalue = counter
                Dim active As Boolean = source.IsActive(eventsourcetimers, countervalue)
                Dim running As Boolean = eventsourcetimers.ContainsKey(source.maineventsourceid)
                If active = running Then Continue For

                If active Then
                    Dim usermessage As String = ""
                    Dim condition, resettime, duration, dynamicsource, extendedhandling, eventdelay, siaalarm As Integer
                    Dim hidden As Boolean
                    Dim significancy As Integer = getscheduledeventsignificancy(source.maineventsourceid, Now, globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex(), usermessage, condition, resettime, duration, dynamicsource, extendedhandling, eventdelay, hidden, siaalarm)
                    If significancy <= 0 Then Continue For
                    eventstartcore(Now, source.maineventsourceid, significancy, usermessage, resettime, duration, "", True, extendedhandling, hidden, 0, "")
                Else
                    eventstopcore(source.maineventsourceid, False)
                End If
                pending.Enqueue(source.maineventsourceid)
            Next
        End While
    End Sub

    Private Function iscomplexfloating(ByVal source As ComplexEventSource) As Boolean
        Dim rows() As MainServerDataSet.COMPLEXEVENTRow = serverdataset.COMPLEXEVENT.Select("deviceid=" & Converter.ToString(source.maindeviceid) & " AND sourceid=" & Converter.ToString(source.mainsourceid))
        Return rows.Length > 0 AndAlso rows(0).floating <> 0
    End Function

#End Region

#Region " guards "

    ''' <summary>
    ''' Reloads the guards of the connected users from the administrator's GUARD rows (user,
    ''' device, event source); the guard type follows the source's group through guardtypemap, and
    ''' sources of groups without a guard type are left out.
    ''' </summary>
    Private Sub refreshguards()
        activeuserguards.Clear()
        For Each row As DataRow In administratordataset.GUARD.Select()
            Dim userid As Object = getoptionalcolumn(row, "userid")
            Dim deviceid As Object = getoptionalcolumn(row, "deviceid")
            Dim eventsourceid As Object = getoptionalcolumn(row, "eventsourceid")
            If userid Is Nothing OrElse deviceid Is Nothing OrElse eventsourceid Is Nothing Then Continue For

            Dim serverid, sourcedeviceid As Short
            Dim devicesource As DEVICESOURCE
            CommonShared.ParseDeviceEventSource(CInt(eventsourceid), serverid, sourcedeviceid, devicesource)
            Dim group As Integer = getsourcegroup(devicesource)
            If group < 0 OrElse group >= guardtypemap.Length OrElse guardtypemap(group) < 0 Then Continue For

            Dim guards As List(Of GuardContext) = Nothing
            If Not activeuserguards.TryGetValue(CInt(userid), guards) Then
                guards = New List(Of GuardContext)
                activeuserguards.Add(CInt(userid), guards)
            End If
            guards.Add(New GuardContext With {.deviceid = CShort(deviceid), .eventsourceid = CInt(eventsourceid), .guardtype = guardtypemap(group)})
        Next
        manageguards()
    End Sub

    ''' <summary>
    ''' Keeps guards only for connected users with the right to view the guarded camera; the events
    ''' of users who left are dropped. guardisactive tells whether any guard is held.
    ''' </summary>
    Private Sub manageguards()
        Dim connected As New Dictionary(Of Integer, BaseClientContext)
        For Each context As BaseClientContext In clientmainstore.Values
            connected(context.userid) = context
        Next

        guardisactive = False
        For Each pair As KeyValuePair(Of Integer, List(Of GuardContext)) In activeuserguards
            Dim context As BaseClientContext = Nothing
            Dim isconnected As Boolean = connected.TryGetValue(pair.Key, context)
            For Each guard As GuardContext In pair.Value
                guard.userinternalid = If(isconnected, context.userinternalid, 0)
                If isconnected AndAlso context.GetCameraPermission(guard.deviceid, SecurityCommon.CameraPermissions.View, Nothing) Then guardisactive = True
            Next
        Next

        For Each userid As Integer In New List(Of Integer)(activeuserguardevents.Keys)
            If Not connected.ContainsKey(userid) Then activeuserguardevents.Remove(userid)
        Next
    End Sub

    ''' <summary>
    ''' The DEVICESOURCEGROUP of a device source (-1 for none).
    ''' </summary>
    Private Function getsourcegroup(ByVal devicesource As DEVICESOURCE) As Integer
        If SourceHelper.IsCustomSource(devicesource) Then Return DEVICESOURCEGROUP.CUSTOM
        If SourceHelper.IsPlateSource(devicesource) Then Return DEVICESOURCEGROUP.LPRECOGNITION
        If devicesource >= DEVICESOURCE.ONVIFFIRST AndAlso devicesource <= DEVICESOURCE.ONVIFLAST Then Return DEVICESOURCEGROUP.ONVIF
        If SourceHelper.IsComplexSource(devicesource) Then Return DEVICESOURCEGROUP.COMPLEX
        If devicesource = DEVICESOURCE.SERVERMOTION Then Return DEVICESOURCEGROUP.SERVER
        If devicesource = DEVICESOURCE.EXTENDEDTRANSACT Then Return DEVICESOURCEGROUP.TRANSACT
        If devicesource >= DEVICESOURCE.BASICMOTION AndAlso devicesource <= DEVICESOURCE.BASICQUALITY Then Return DEVICESOURCEGROUP.BASIC
        Return -1
    End Function

#End Region

End Class
