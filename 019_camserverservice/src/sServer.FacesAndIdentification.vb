Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Net.Security
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports solrenor
Imports belnotec
Imports pelverex
Imports drasario
Imports belsarel
Imports zalvatra

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase


#Region "ClientCommands"




    ''' <summary>
    ''' Builds a nine-field reply that starts out as an error, then finds up to three usable network
    ''' slots and runs detection on the decoded image under one shared server detect id. An
    ''' immediate reply goes out only when something fails; success just stores a context under that
    ''' id. Replies go to the client's own context when one is given, and otherwise to the
    ''' administrator with client context -1.
    ''' </summary>
    Private Sub handlefacedetect(ByVal context As BaseClientContext, ByVal searchid As Long, ByVal deviceid As Short, ByVal reliability As Integer, ByVal imagedata As String, ByVal zonedata As String, ByVal forcetype As Integer)
        ' Field 4 starts as "error" and is overwritten with "network" or "image" only on those
        ' specific failures. Fields 5 to 8 keep these defaults in every early reply.
        Dim commanditem(8) As String
        commanditem(0) = "face"
        commanditem(1) = "detect"
        commanditem(2) = solrenor.Converter.ToString(searchid)
        commanditem(3) = solrenor.Converter.ToString(deviceid)
        commanditem(4) = "error"
        commanditem(5) = "0"
        commanditem(6) = ""
        commanditem(7) = ""
        commanditem(8) = "0"

        'find first hef that has a face detection network
        Dim indexf As Integer = -1
        Dim indexh As Integer = -1
        Dim indexv As Integer = -1
        ' Scans the 16 slots, and each index takes the first slot holding its required pair:
        ' indexf needs columns 0 and 3, indexh needs 0 and 6, and indexv needs 1 and 2. If slot 2
        ' has columns 0 and 3, slot 5 has 1 and 2, and no slot has column 6, the result is
        ' indexf=2, indexv=5, indexh=-1, and the loop runs all 16 slots because it never exits
        ' early.
        For index As Integer = 0 To 15
            If indexf = -1 AndAlso Not neuralnetworks(index, 0) Is Nothing AndAlso Not neuralnetworks(index, 3) Is Nothing Then
                indexf = index
            End If
            If indexh = -1 AndAlso Not neuralnetworks(index, 0) Is Nothing AndAlso Not neuralnetworks(index, 6) Is Nothing Then
                indexh = index
            End If
            If indexv = -1 AndAlso Not neuralnetworks(index, 1) Is Nothing AndAlso Not neuralnetworks(index, 2) Is Nothing Then
                indexv = index
            End If
            If indexf > -1 AndAlso indexh > -1 AndAlso indexv > -1 Then
                Exit For
            End If
        Next
        ' A forcetype of 0 drops the column-1 path, 1 drops both column-0 paths, and any other
        ' value keeps every slot found.
        If forcetype = 0 Then indexv = -1
        If forcetype = 1 Then indexf = -1 : indexh = -1

        ' This runs only when no path is left after the scan and forcetype filtering, and the
        ' reply then reports "network".
        If indexf = -1 AndAlso indexh = -1 AndAlso indexv = -1 Then
            commanditem(4) = "network"
            If Not context Is Nothing Then
                clientcommander.SendCommand(commanditem, context.clientcontext, 0, False, 0, Nothing)
            Else
                administratorcommander.SendCommand(commanditem, -1, 0, False, 0, Nothing)
            End If
            Exit Sub
        End If

        'parse imagedata
        Dim imagedataarray() As Byte
        ' A malformed base64 string is reported as "image" and stops processing before any detect
        ' id is used.
        Try
            imagedataarray = Convert.FromBase64String(imagedata)
        Catch ex As Exception
            commanditem(4) = "image"
            If Not context Is Nothing Then
                clientcommander.SendCommand(commanditem, context.clientcontext, 0, False, 0, Nothing)
            Else
                administratorcommander.SendCommand(commanditem, -1, 0, False, 0, Nothing)
            End If
            Exit Sub
        End Try

        ' The Bitmap reads from this stream, so the stream has to stay alive for as long as the
        ' bitmap is in use.
        Dim imagedatastream As New MemoryStream(imagedataarray)

        'parse imagedata bitmap
        Dim imagedatabitmap As Bitmap
        Try
            imagedatabitmap = New Bitmap(imagedatastream)
        Catch ex As Exception
            commanditem(4) = "image"
            If Not context Is Nothing Then
                clientcommander.SendCommand(commanditem, context.clientcontext, 0, False, 0, Nothing)
            Else
                administratorcommander.SendCommand(commanditem, -1, 0, False, 0, Nothing)
            End If
            Exit Sub
        End Try

        Dim imagedatachannels As Integer
        ' Only 24-bit RGB and 32-bit RGB/ARGB are accepted, and the channel count of 3 or 4 feeds
        ' the header builder. Indexed, 16-bit or 48-bit formats get an "image" reply.
        Select Case imagedatabitmap.PixelFormat
            Case PixelFormat.Format24bppRgb
                imagedatachannels = 3
            Case PixelFormat.Format32bppRgb, PixelFormat.Format32bppArgb
                imagedatachannels = 4
            Case Else
                commanditem(4) = "image"
                If Not context Is Nothing Then
                    clientcommander.SendCommand(commanditem, context.clientcontext, 0, False, 0, Nothing)
                Else
                    administratorcommander.SendCommand(commanditem, -1, 0, False, 0, Nothing)
                End If
                Exit Sub
        End Select

        ' The id is advanced once per accepted image, even if no network then takes it. On
        ' reaching Int32.MaxValue it wraps to 1, so issued ids stay between 1 and Int32.MaxValue-1
        ' as long as the counter starts non-negative.
        featureserverdetectid += 1
        If featureserverdetectid = Int32.MaxValue Then featureserverdetectid = 1
        ' One header buffer built from width, height and channels is shared by all three detection
        ' calls below.
        Dim bitmapbuffer As Byte() = getbitmapinfoheader(imagedatabitmap.Width, imagedatabitmap.Height, imagedatachannels)

        'lock imagedata
        Dim imagedatadata As BitmapData = imagedatabitmap.LockBits(New Rectangle(0, 0, imagedatabitmap.Width, imagedatabitmap.Height), ImageLockMode.ReadOnly, imagedatabitmap.PixelFormat)

        'process detection
        Dim detectcount As Integer = 0
        ' Each call gets the locked pixel pointer, a byte length of stride times height, and the
        ' reliability percentage as a fraction (75 becomes 0.75). Only calls that return True are
        ' counted, so detectcount is the number of results to expect under this id. The face and
        ' head paths use column 0 of their slot, and the other face path uses column 1.
        If indexf > -1 AndAlso neuralnetworks(indexf, 0).ProcessImageData(FeatureProcessType.DetectRequest, featureserverdetectid, bitmapbuffer, imagedatadata.Scan0, imagedatadata.Stride * imagedatadata.Height, New IntSize(imagedatadata.Width, imagedatadata.Height), reliability / 100.0, NeuralDetectorProcessKeyType.Face, 1) Then
            detectcount += 1
        End If
        If indexh > -1 AndAlso neuralnetworks(indexh, 0).ProcessImageData(FeatureProcessType.DetectRequest, featureserverdetectid, bitmapbuffer, imagedatadata.Scan0, imagedatadata.Stride * imagedatadata.Height, New IntSize(imagedatadata.Width, imagedatadata.Height), reliability / 100.0, NeuralDetectorProcessKeyType.Head, 1) Then
            detectcount += 1
        End If
        If indexv > -1 AndAlso neuralnetworks(indexv, 1).ProcessImageData(FeatureProcessType.DetectRequest, featureserverdetectid, bitmapbuffer, imagedatadata.Scan0, imagedatadata.Stride * imagedatadata.Height, New IntSize(imagedatadata.Width, imagedatadata.Height), reliability / 100.0, NeuralDetectorProcessKeyType.Face, 1) Then
            detectcount += 1
        End If

        'unlock imagedata
        imagedatabitmap.UnlockBits(imagedatadata)

        'dispose bitmap
        imagedatabitmap.Dispose()

        'if not detection was issued send error as not any network was free
        If detectcount = 0 Then
            ' No network accepted the request, so the reply keeps the generic "error" in field 4,
            ' which tells this case apart from "network" and "image".
            If Not context Is Nothing Then
                clientcommander.SendCommand(commanditem, context.clientcontext, 0, False, 0, Nothing)
            Else
                administratorcommander.SendCommand(commanditem, -1, 0, False, 0, Nothing)
            End If
            Exit Sub
        End If

        'save feature detect context
        Dim fdcontext As New FeatureDetectContext
        ' Storing the client context, or -1 for an administrator request, lets results for this
        ' detect id be routed the same way as the replies above. The zone data travels with the
        ' context.
        With fdcontext
            .serverdetectid = featureserverdetectid
            .clientsearchid = searchid
            .deviceid = deviceid
            If Not context Is Nothing Then .clientcontext = context.clientcontext Else .clientcontext = -1
            .detectcount = detectcount
            .zonedata = zonedata
        End With
        ' Assignment through the indexer replaces any entry already stored under this id, for
        ' example one left over from before the counter wrapped.
        featuredetectstore(featureserverdetectid) = fdcontext

    End Sub

    ''' <summary>
    ''' Each client context has at most one search. Any running search for the client is signalled
    ''' to stop and removed first, and a searchnew of 0 then resumes from that search's saved state
    ''' instead of starting over. The search itself runs on its own thread.
    ''' </summary>
    Private Sub handlefacesearch(ByVal context As BaseClientContext, ByVal searchnew As Integer, ByVal searchid As Long, ByVal deviceid As Short, ByVal firststamp As Long, ByVal laststamp As Long, ByVal similarity As Integer, ByVal resettime As Integer, ByVal vectortext As String, ByVal extratype As Integer, ByVal count As Integer)
        'stop other client searches

        Dim fscontext As FeatureSearchContext = Nothing
        If featuresearchstore.TryGetValue(context.clientcontext, fscontext) Then
            fscontext.stopsearchhandle.Set()
            featuresearchstore.Remove(context.clientcontext)
        End If

        ' A continue request with no earlier search for this client gets status 1 and starts
        ' nothing.
        If searchnew = 0 AndAlso fscontext Is Nothing Then
            'return error as its an attempt to continue
            sendfeaturesearchstatus(context.clientcontext, searchid, 1)
            Exit Sub
        End If

        Dim statedevicestore As SortedList(Of Short, Long)
        Dim statefeaturestore As Dictionary(Of Short, SortedList(Of Integer, Long))
        Dim statetimestamp As Long
        Dim statedeviceid As Short

        ' A continuation carries over the device store, feature store, timestamp and device id. A
        ' new search starts with an empty feature store, a zero timestamp and a zero device id,
        ' because those locals are left unassigned.
        If searchnew = 0 Then
            statedevicestore = fscontext.statedevicestore
            statefeaturestore = fscontext.statefeaturestore
            statetimestamp = fscontext.statetimestamp
            statedeviceid = fscontext.statedeviceid
        Else
            'get devices and ignore in case none is free
            statedevicestore = getsearchdevicestore(context, deviceid)
            statefeaturestore = New Dictionary(Of Short, SortedList(Of Integer, Long))
            If statedevicestore.Count = 0 Then
                sendfeaturesearchstatus(context.clientcontext, searchid, 1)
                Exit Sub
            End If
        End If

        'construct float array
        Dim vectorsbuffer() As Byte = Convert.FromBase64String(vectortext)
        ' The decoded bytes are reinterpreted as Single values, four bytes each, so 512 bytes give
        ' 128 floats at indices 0 to 127. BlockCopy copies the raw bytes in machine byte order.
        Dim vectorfloats(vectorsbuffer.Length \ 4 - 1) As Single
        Buffer.BlockCopy(vectorsbuffer, 0, vectorfloats, 0, vectorsbuffer.Length)

        'save the context
        fscontext = New FeatureSearchContext
        With fscontext
            .clientcontext = context.clientcontext
            .context = context
            .searchid = searchid
            .searchcount = count
            .deviceid = deviceid
            .firststamp = firststamp
            .laststamp = laststamp
            ' The percentages become fractions (80 becomes 0.8), and the reset time is scaled by
            ' SECOND.
            .similarity = similarity / 100.0F
            .resetinterval = resettime * SECOND
            .extratype = extratype
            .vector = vectorfloats
            .statedevicestore = statedevicestore
            .statefeaturestore = statefeaturestore
            .statetimestamp = statetimestamp
            .statedeviceid = statedeviceid
        End With

        ' The context is registered before the thread starts, so a stop or a new search from the
        ' same client can find it and set its stop handle.
        featuresearchstore.Add(context.clientcontext, fscontext)

        ' The search runs on a dedicated thread, so this handler returns at once. The only way to
        ' end the search early is through the context's stop handle.
        Dim thread As New Thread(Sub()
                                     'start the search in this thread
                                     processfeaturesearch(fscontext)
                                 End Sub)
        thread.Start()

    End Sub

    ''' <summary>
    ''' The searchid is not compared, so whatever search this client context has running is stopped
    ''' and removed. A client with no search is left unchanged.
    ''' </summary>
    Private Sub handlefacesearchstop(ByVal context As BaseClientContext, ByVal searchid As Long)

        Dim fscontext As FeatureSearchContext = Nothing
        If featuresearchstore.TryGetValue(context.clientcontext, fscontext) Then
            fscontext.stopsearchhandle.Set()
            featuresearchstore.Remove(context.clientcontext)
        End If

    End Sub

    Private Sub handleaddonlprlicense(ByVal clientcontext As Short, ByVal licensetype As String, ByVal licensetext As String)

        ' "txt" writes the text as is and "pkg" writes the base64-decoded bytes. Write errors are
        ' swallowed, and any other type writes nothing, but the background step below runs in
        ' every case.
        Select Case licensetype

            Case "txt"
                Try
                    System.IO.File.WriteAllText(addonlprpath & "license\license.txt", licensetext)
                Catch ex As Exception

                End Try

            Case "pkg"
                Dim filebuffer As Byte() = Convert.FromBase64String(licensetext)
                Try
                    System.IO.File.WriteAllBytes(addonlprpath & "update\update.pkg", filebuffer)
                Catch ex As Exception

                End Try

        End Select

        ' The queued work runs after this handler returns. It applies the package, tells the
        ' requesting client, and then forces a machine restart after a 10-second delay, so the
        ' reply is sent before the restart.
        ThreadPool.QueueUserWorkItem(Sub()

                                         lprengine.AddonLicensePackageSet()

                                         Dim commanditem(1) As String
                                         commanditem(0) = "addon"
                                         commanditem(1) = "lpr"
                                         clientcommander.SendCommand(commanditem, clientcontext, 0, False, 0, Nothing)

                                         'restart server
                                         Process.Start("shutdown.exe", "-r -f -t 10")

                                     End Sub)

    End Sub

    Private Sub handleaddonuiclicense(ByVal clientcontext As Short, ByVal licensetype As String, ByVal licensetext As String)

        ' This works the same way as the LPR license handler, but no engine call and no reply are
        ' made before the forced restart.
        Select Case licensetype

            Case "txt"
                Try
                    System.IO.File.WriteAllText(addonuicpath & "license\license.txt", licensetext)
                Catch ex As Exception

                End Try

            Case "pkg"
                Dim filebuffer As Byte() = Convert.FromBase64String(licensetext)
                Try
                    System.IO.File.WriteAllBytes(addonuicpath & "update\update.pkg", filebuffer)
                Catch ex As Exception

                End Try

        End Select

        ThreadPool.QueueUserWorkItem(Sub()

                                         'restart server
                                         Process.Start("shutdown.exe", "-r -f -t 10")

                                     End Sub)

    End Sub

    Private Sub handleaddonlprdemo(ByVal clientcontext As Short, ByVal activation As String)

        ' Attach is tried only when the engine reports ready. The reply says "ok" whenever the
        ' attach state is Attached afterwards, including when the engine was already attached
        ' before this call.
        lprengine.ActivateDemo(activation)

        If lprengine.GetReadyState(False) Then lprengine.Attach()

        Dim commanditem(3) As String
        commanditem(0) = "addon"
        commanditem(1) = "lpr"
        commanditem(2) = "demoresult"
        commanditem(3) = If(lprengine.attachstate = LPRAttachState.Attached, "ok", "error")
        clientcommander.SendCommand(commanditem, clientcontext, 0, False, 0, Nothing)

    End Sub

#End Region

#Region "AdminCommands"

    ''' <summary>
    ''' Decides whether the administrator's identification is accepted, with each check able to
    ''' clear systemcheck. Accepted values are copied into the server fields. A rejection, or an
    ''' administrator feature level below the local one, closes the connection and then either
    ''' starts an update or arms a reconnect.
    ''' </summary>
    Private Sub handlesystemidentification(ByVal result As String, ByVal id As Short, ByVal devices As Integer, ByVal name As String, ByVal updatecode As Integer, ByVal httpport As Integer, ByVal sessionid As Long, ByVal aesstring128 As String, ByVal level As Integer, ByVal webclient As Boolean, ByVal webforcetls As Boolean, ByVal centralizedata As Integer, ByVal aesstring192 As String, ByVal aesstring256 As String, ByVal backup As Integer, ByVal systemid As Integer, ByVal edition As Integer, ByVal certpolicy As Integer, ByVal httpsport As Integer, ByVal trialid As Integer)
        ' An id of zero or less is rejected. An id of 1000 or more is accepted only when no local
        ' DEVICES row has an id above 128.
        Dim systemcheck As Boolean = id > 0
        If id >= 1000 Then
            systemcheck = serverdataset.DEVICES.Select("id>128").Length = 0
        End If

        ' A backup identification on a server with cluster id 0 is rejected if the server already
        ' has any device, time source, backup task or neural row.
        If systemcheck AndAlso backup = 1 AndAlso clusterserverid = 0 Then
            With serverdataset
                If .DEVICES.Count > 0 OrElse .TIMESOURCE.Count > 0 OrElse .BACKUPTASK.Count > 0 OrElse .NEURAL.Count > 0 Then systemcheck = False
            End With
        End If

        ' A local trial id of -1 skips this check. A local 0 rejects any positive incoming id, and
        ' any other local value rejects a differing nonzero incoming id. With a local value of 5,
        ' an incoming 7 is rejected, while 0 or 5 pass.
        If systemcheck AndAlso atssystem.trialid <> -1 Then
            If atssystem.trialid = 0 Then
                If trialid > 0 Then systemcheck = False
            ElseIf trialid <> 0 Then
                If atssystem.trialid <> trialid Then systemcheck = False
            End If
        End If

        If systemcheck Then
            servermainid = id
            serverrealid = id
            serverdevices = devices
            servername = name
            serversessionid = sessionid
            serverwebclient = webclient
            serverwebforcetls = webforcetls
            servercentralizedata = centralizedata
            serverbackup = backup = 1
            serversystemid = systemid
            serveredition = edition
            servercertpolicy = certpolicy
            serveraesstring128 = aesstring128
            serveraesstring192 = aesstring192
            serveraesstring256 = aesstring256
            serveraeskey128 = New Byte() {}
            serveraeskey192 = New Byte() {}
            serveraeskey256 = New Byte() {}
            ' Empty key strings leave the keys as the empty arrays set just above. Non-empty
            ' strings are base64-decoded.
            If aesstring128 <> "" Then serveraeskey128 = Convert.FromBase64String(aesstring128)
            If aesstring192 <> "" Then serveraeskey192 = Convert.FromBase64String(aesstring192)
            If aesstring256 <> "" Then serveraeskey256 = Convert.FromBase64String(aesstring256)
        End If

        ' The fields set above stay in place even when a lower level leads here. Update code 2
        ' updates over HTTPS only when TLS is forced and an HTTPS port was given, and uses the
        ' HTTP port otherwise. Any other code arms the watchdog once, since a period of -1
        ' disables repeats.
        If Not systemcheck OrElse level < atssystem.featurelevel Then
            closeadministratorcommander()
            If updatecode = 2 Then
                If serverwebforcetls AndAlso httpsport > 0 Then
                    updateserver(httpsport, True)
                Else
                    updateserver(httpport, False)
                End If
            Else
                administratorwatchdog.Change(RECONNECTINTERVAL, -1)
            End If
            Exit Sub
        End If

        'save server featurelevel
        If level > atssystem.featurelevel Then
            serverdata.RunOnce("UPDATE SYSTEM SET value='" & Converter.ToString(level) & "' WHERE variable='FEATURELEVEL'")
            atssystem.featurelevel = level
        End If

        'save trialid
        If trialid <> atssystem.trialid Then
            serverdata.RunOnce("UPDATE SYSTEM SET value='" & Converter.ToString(trialid) & "' WHERE variable='TRIALID'")
            atssystem.trialid = trialid
        End If

        If Not serverbackup Then updateeventsources(serverrealid)
        If clusterserverid > 0 Then clusterresumecore(clusterserverid)

        getadministratordataset()

    End Sub

    Private Sub handlesystemclose(ByVal serverid As Short)

        ' Requests for any other server id are ignored. For the main id, the heartbeat and dataset
        ' timers are stopped, and datasetdueinterval is set to -1 to record that the dataset timer
        ' is off, while the watchdog is armed once for a reconnect.
        If serverid = servermainid Then
            closeadministratorcommander()
            administratorwatchdog.Change(RECONNECTINTERVAL, -1)
            heartbeattimer.Change(-1, -1)
            datasettimer.Change(-1, -1)
            datasetdueinterval = -1
        End If

    End Sub

    Private Sub handlesystemtime(ByVal absolutetimestamp As Long)

        'first check if we are in the 5 hour limits from dst change
        'if so dont change time at all as server clock has been notified
        'and will take care of it
        Dim localtimestamp As DateTime = DateTime.FromFileTimeUtc(absolutetimestamp).ToLocalTime
        Dim dstchanges As DaylightTime = TimeZone.CurrentTimeZone.GetDaylightChanges(localtimestamp.Year)
        If dstchanges.Delta.Ticks <> 0 Then
            Dim startdaysdiff As TimeSpan = localtimestamp.Subtract(dstchanges.Start)
            Dim enddaysdiff As TimeSpan = localtimestamp.Subtract(dstchanges.End)
            If Math.Abs(startdaysdiff.TotalHours) < 5 OrElse Math.Abs(enddaysdiff.TotalHours) < 5 Then Exit Sub
        End If

        atsSetLocalTime(localtimestamp.Year, localtimestamp.Month, localtimestamp.Day, localtimestamp.Hour, localtimestamp.Minute, localtimestamp.Second, localtimestamp.Millisecond)
        'we do it twice to avoid dst change issues
        atsSetLocalTime(localtimestamp.Year, localtimestamp.Month, localtimestamp.Day, localtimestamp.Hour, localtimestamp.Minute, localtimestamp.Second, localtimestamp.Millisecond)

    End Sub

    Private Sub handlesystemautobackup(ByVal backupdays As Integer, ByVal backupcount As Integer)

        ' Both SYSTEM2 rows must already exist, since element 0 of each Select result is written
        ' directly. The values are stored as strings in the in-memory dataset only.
        administratordataset.SYSTEM2.Select("variable='AUTOBACKUPDAYS'")(0).value = Converter.ToString(backupdays)
        administratordataset.SYSTEM2.Select("variable='AUTOBACKUPCOUNT'")(0).value = Converter.ToString(backupcount)

    End Sub

    ''' <summary>
    ''' Replaces the whole administrator dataset with the received XML and then runs every step that
    ''' depends on it. Startup completes only once, the web server is switched to match
    ''' serverwebclient, and the dataset timer is started.
    ''' </summary>
    Private Sub handledatasetgetadministrator(ByVal administratorxml As String)

        'clear current administrator dataset
        For Each atsDataTable As System.Data.DataTable In administratordataset.Tables
            ' Clearing every table first keeps ReadXml from merging old rows with the new ones.
            atsDataTable.Clear()
        Next

        'get administrator dataset from administrator
        administratordataset.ReadXml(New StringReader(administratorxml))

        'start server
        If Not startupcompleted Then completestartup()

        ' With the web client on, the first call attaches the streaming server and later calls
        ' only reopen websocket connections. With it off, an existing websocket server stops
        ' accepting connections.
        If serverwebclient Then
            If streaminghttpserver Is Nothing Then
                attachstreamingserver()
            Else
                websocketserver.AcceptConnections(True)
            End If
        ElseIf Not websocketserver Is Nothing Then
            websocketserver.AcceptConnections(False)
        End If

        ' The first dataset tick comes after 2 seconds and then every DATASETINTERVAL. The due
        ' value is recorded to match, and handlesystemclose resets it to -1.
        datasettimer.Change(2000, DATASETINTERVAL)
        datasetdueinterval = 2000

        runsystemnotifications(2001, keyadmin)

        If Not serverbackup Then uploaddynamicschedules()
        uploadextendedalarms()

        ' The configuration upload is retried only after an earlier failure, and the flag stays
        ' set until an upload succeeds.
        If autobackupfail Then autobackupfail = Not uploadconfiguration()

        refresheventcodes()
        refreshuserpolicyparams()
        refreshadmincertstore()
        refresheventchannels()
        refreshcustomobjectstore()

        manageguards()
        refreshguards()
        updatelicensestatus()

        'send all complexsource counters values
        managecomplexsources(0, False, False)
        ' Counter values are sent for every complex source only after managecomplexsources has
        ' updated the list.
        For Each cesitem As KeyValuePair(Of Integer, ComplexEventSource) In complexsourcelist
            sendcounteradminvalue(cesitem.Key)
        Next

        centralizesmtpstep()

    End Sub

    ''' <summary>
    ''' For each listed device, this removes the action rows under the device's own event sources,
    ''' the action rows that name the device as a target, and its dynamic schedules. AKV rows for
    ''' all listed devices are then removed in one pass.
    ''' </summary>
    Private Sub handleadmindeviceremovebatch(ByVal serverid As Short, ByVal deviceids As String, ByVal options As Integer)
        Dim deviceidlist() As String = deviceids.Split(",")
        Dim parseddeviceids As New List(Of String)
        For index As Integer = 0 To deviceidlist.Length - 1
            Dim ok As Boolean = True
            Dim deviceid As Short = Converter.ToShort(deviceidlist(index), ok)
            parseddeviceids.Add(Converter.ToString(deviceid))

            ' The range runs from the device's source for DEVICESOURCE.MINVALUE to its source for
            ' kind 255, inclusive, and is applied to all six action tables.
            Dim deviceeventsourceinit As Integer = CommonShared.GetDeviceEventSource(serverid, deviceid, DEVICESOURCE.MINVALUE)
            Dim deviceeventsourceinput As Integer = CommonShared.GetDeviceEventSource(serverid, deviceid, 255)

            'remove device input events from events
            Dim deviceinputevents() As MainAdministratorDataSet.EVENTDEVICESRow = administratordataset.EVENTDEVICES.Select("eventsourceid>=" & Converter.ToString(deviceeventsourceinit) & " AND eventsourceid<=" & Converter.ToString(deviceeventsourceinput))
            For eindex As Integer = 0 To UBound(deviceinputevents)
                administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(deviceinputevents(eindex))
            Next
            Dim deviceinputeventsptz() As MainAdministratorDataSet.EVENTPTZRow = administratordataset.EVENTPTZ.Select("eventsourceid>=" & Converter.ToString(deviceeventsourceinit) & " AND eventsourceid<=" & Converter.ToString(deviceeventsourceinput))
            For eindex As Integer = 0 To UBound(deviceinputeventsptz)
                administratordataset.EVENTPTZ.RemoveEVENTPTZRow(deviceinputeventsptz(eindex))
            Next
            Dim deviceinputeventsout() As MainAdministratorDataSet.EVENTOUTPUTRow = administratordataset.EVENTOUTPUT.Select("eventsourceid>=" & Converter.ToString(deviceeventsourceinit) & " AND eventsourceid<=" & Converter.ToString(deviceeventsourceinput))
            For eindex As Integer = 0 To UBound(deviceinputeventsout)
                administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(deviceinputeventsout(eindex))
            Next
            Dim deviceinputeventsmail() As MainAdministratorDataSet.EVENTMAILRow = administratordataset.EVENTMAIL.Select("eventsourceid>=" & Converter.ToString(deviceeventsourceinit) & " AND eventsourceid<=" & Converter.ToString(deviceeventsourceinput))
            For eindex As Integer = 0 To UBound(deviceinputeventsmail)
                administratordataset.EVENTMAIL.RemoveEVENTMAILRow(deviceinputeventsmail(eindex))
            Next
            Dim deviceinputeventsurl() As MainAdministratorDataSet.EVENTURLRow = administratordataset.EVENTURL.Select("eventsourceid>=" & Converter.ToString(deviceeventsourceinit) & " AND eventsourceid<=" & Converter.ToString(deviceeventsourceinput))
            For eindex As Integer = 0 To UBound(deviceinputeventsurl)
                administratordataset.EVENTURL.RemoveEVENTURLRow(deviceinputeventsurl(eindex))
            Next
            Dim deviceinputeventsreset() As MainAdministratorDataSet.EVENTRESETRow = administratordataset.EVENTRESET.Select("eventsourceid>=" & Converter.ToString(deviceeventsourceinit) & " AND eventsourceid<=" & Converter.ToString(deviceeventsourceinput))
            For eindex As Integer = 0 To UBound(deviceinputeventsreset)
                administratordataset.EVENTRESET.RemoveEVENTRESETRow(deviceinputeventsreset(eindex))
            Next

            'remove device triggers from events
            Dim deviceevents() As MainAdministratorDataSet.EVENTDEVICESRow = administratordataset.EVENTDEVICES.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid))
            For eindex As Integer = 0 To UBound(deviceevents)
                administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(deviceevents(eindex))
            Next
            Dim deviceeventsptz() As MainAdministratorDataSet.EVENTPTZRow = administratordataset.EVENTPTZ.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid))
            For eindex As Integer = 0 To UBound(deviceeventsptz)
                administratordataset.EVENTPTZ.RemoveEVENTPTZRow(deviceeventsptz(eindex))
            Next
            Dim deviceeventsout() As MainAdministratorDataSet.EVENTOUTPUTRow = administratordataset.EVENTOUTPUT.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid))
            For eindex As Integer = 0 To UBound(deviceeventsout)
                administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(deviceeventsout(eindex))
            Next
            Dim deviceeventsmail() As MainAdministratorDataSet.EVENTMAILRow = administratordataset.EVENTMAIL.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid))
            For eindex As Integer = 0 To UBound(deviceeventsmail)
                administratordataset.EVENTMAIL.RemoveEVENTMAILRow(deviceeventsmail(eindex))
            Next
            Dim deviceeventsurl() As MainAdministratorDataSet.EVENTURLRow = administratordataset.EVENTURL.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid))
            For eindex As Integer = 0 To UBound(deviceeventsurl)
                administratordataset.EVENTURL.RemoveEVENTURLRow(deviceeventsurl(eindex))
            Next
            Dim deviceeventsreset() As MainAdministratorDataSet.EVENTRESETRow = administratordataset.EVENTRESET.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid))
            For eindex As Integer = 0 To UBound(deviceeventsreset)
                administratordataset.EVENTRESET.RemoveEVENTRESETRow(deviceeventsreset(eindex))
            Next

            'remove other triggers
            Dim deviceschedules() As MainAdministratorDataSet.DYNAMICSCHEDULERow = administratordataset.DYNAMICSCHEDULE.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid))
            For dindex As Integer = 0 To UBound(deviceschedules)
                administratordataset.DYNAMICSCHEDULE.RemoveDYNAMICSCHEDULERow(deviceschedules(dindex))
            Next

        Next

        ' The IN list is built from the parsed ids, so "3,7" selects deviceid IN(3,7) for this
        ' server.
        Dim akvitems() As MainAdministratorDataSet.AKVDEVICERow = administratordataset.AKVDEVICE.Select("serverid=" & Converter.ToString(serverid) & " AND deviceid IN(" & String.Join(",", parseddeviceids) & ")")
        For Each akvitem As MainAdministratorDataSet.AKVDEVICERow In akvitems
            administratordataset.AKVDEVICE.RemoveAKVDEVICERow(akvitem)
        Next

    End Sub

#End Region


End Class
