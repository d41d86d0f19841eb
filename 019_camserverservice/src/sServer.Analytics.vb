Imports System.Threading
Imports solrenor
Imports belnotec
Imports pelverex
Imports zalvatra
Imports drasario
Imports talrito

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ' Analytics: plate and wagon-number engines, server motion, neural networks and the metadata
    ' and object data that they and the device parsers report.

    Private Const DECODEINDEXBITMAP As Integer = 0
    ''' <summary>
    ''' Slot 1 is the pointer-type decode that the networks ask for. Slot 0, above, carries the
    ''' bitmap decode shared by the plate engine, the wagon-number engine and server motion.
    ''' </summary>
    Private Const DECODEINDEXNEURAL As Integer = 1
    ''' <summary>
    ''' Each caller in this file sends its own reason code with its decode request: plate engine 1,
    ''' server motion 2, networks 3, wagon-number engine 4. One device can therefore hold several
    ''' requests on the same decode slot.
    ''' </summary>
    Private Const DECODEREASONLPR As Integer = 1
    Private Const DECODEREASONMOTION As Integer = 2
    Private Const DECODEREASONNEURAL As Integer = 3
    Private Const DECODEREASONUIC As Integer = 4
    ''' <summary>
    ''' Type bits 0 to 6 each select one network kind, so the valid part of a type mask is (1
    ''' &lt;&lt; 7) - 1 = 127.
    ''' </summary>
    Private Const NEURALNETWORKTYPES As Integer = 7
    ''' <summary>
    ''' Stream id given to server motion events. objectdatahandlersynccore also uses it to store
    ''' object data in the pixel scene engine instead of the neural one.
    ''' </summary>
    Private Const STREAMIDMOTION As Integer = 100
    ''' <summary>
    ''' Milliseconds that the benchmark waits for each decoder test: 600000 ms is ten minutes.
    ''' </summary>
    Private Const DECODERTESTTIMEOUT As Integer = 600000

    ''' <summary>
    ''' Set once, before the shared engines are created, so later attachmetaengines calls skip that
    ''' setup.
    ''' </summary>
    Private metaenginesattached As Boolean
    ''' <summary>
    ''' Set once the matrix has been joined to the engines; stays False while basematrix does not
    ''' exist yet, so a later call can still join it.
    ''' </summary>
    Private metamatrixattached As Boolean
    ''' <summary>
    ''' Per GPU slot, a bit mask of the network types whose Opened answer was 0. neuralopenedhandler
    ''' builds it, detachneuralnetworksgpu clears it, and attachmetamatrix copies it into the
    ''' matrix.
    ''' </summary>
    Private neuralopenmasks(NEURALMAXGPUCOUNT - 1) As Integer
    ''' <summary>
    ''' Last reported status per device input, keyed deviceid * 100 + inputid. A repeated identical
    ''' status therefore raises no event.
    ''' </summary>
    Private analyticinputstates As New Dictionary(Of Integer, Integer)

#Region " neural networks "

    ''' <summary>
    ''' Every handle starts signalled, so the first WaitOne passes at once. neuralhandle guards the
    ''' neuralnetworks array; one intra handle per slot and one inter handle per type are passed to
    ''' each network's Open.
    ''' </summary>
    Private Sub createneuralhandles()
        neuralhandle = New AutoResetEvent(True)
        For i As Integer = 0 To NEURALMAXGPUCOUNT - 1
            neuralintrahandles(i) = New AutoResetEvent(True)
        Next
        For j As Integer = 0 To NEURALNETWORKTYPES - 1
            neuralinterhandles(j) = New AutoResetEvent(True)
        Next
        ' Object searches run on their own thread through the shared search entry.
        ObjectSearchContext.SearchCore = AddressOf objectsearchcore
    End Sub

    ''' <summary>
    ''' All three tests must pass: the slot lies in range, the mask has at least one of the seven
    ''' type bits, and at least one installation exists under dnnpath. For example, type 128 gives
    ''' 128 And 127 = 0, so it is rejected.
    ''' </summary>
    Private Function iseligibleforneuralnetwork(ByVal neuralindex As Integer, ByVal type As Integer) As Boolean
        If neuralindex < 0 OrElse neuralindex >= NEURALMAXGPUCOUNT Then Return False
        If (type And ((1 << NEURALNETWORKTYPES) - 1)) = 0 Then Return False
        Return NeuralNetwork.GetInstallCount(dnnpath) > 0
    End Function

    ''' <summary>
    ''' Opens one network per type bit on slot neuralindex. Each network answers through Opened on
    ''' its own thread; the client gets "neural statusresult" once every network has answered.
    ''' </summary>
    Private Sub attachneuralnetworksgpu(ByVal clientcontext As Short, ByVal neuralindex As Integer, ByVal type As Integer, ByVal input As Integer)
        ' Any networks already on this slot are closed and its masks and pending open state
        ' cleared before the new set is built.
        detachneuralnetworksgpu(neuralindex)

        ' The class count comes from the depth of the NEURAL row whose id is neuralindex + 1. With
        ' no such row it stays 0.
        Dim classes As Integer = 0
        Dim neuralrows() As MainServerDataSet.NEURALRow = serverdataset.NEURAL.Select("id=" & Converter.ToString(neuralindex + 1))
        If neuralrows.Length > 0 Then classes = neuralrows(0).depth

        ' Feature networks (types 2, 3 and 6) read the detector's buffer, so it is kept.
        Dim keepbuffer As Boolean = False
        ' One type whose network depends on another is enough to make every network of the slot
        ' keep its buffer.
        For t As Integer = 0 To NEURALNETWORKTYPES - 1
            If ((type >> t) And 1) = 1 AndAlso NeuralHelper.networkdepends(t) Then keepbuffer = True
        Next

        ' pending counts the networks still to answer Opened and failed counts the answers that
        ' were not 0; neuralopenedhandler works from these.
        Dim opencontext As New OpenNetworksContext With {.clientcontext = clientcontext, .neuralindex = neuralindex}
        Dim opened As New List(Of KeyValuePair(Of Integer, NeuralNetwork))

        ' neuralhandle is held only while the array and the open context are filled. Open is
        ' called after it is released because neuralopenedhandler waits on neuralhandle when a
        ' network fails.
        neuralhandle.WaitOne()
        For t As Integer = 0 To NEURALNETWORKTYPES - 1
            If ((type >> t) And 1) = 0 Then Continue For
            Dim network As New NeuralNetwork(globaltimer)
            ' A copy made per iteration, so each handler reports its own type and not the loop
            ' variable's last value.
            Dim networktype As Integer = t
            ' The handler ignores the context argument of Opened and routes the answer by the
            ' captured slot and type.
            AddHandler network.Opened, Sub(context As Short, result As Integer) neuralopenedhandler(neuralindex, networktype, result)
            AddHandler network.ImageProcessed, AddressOf neuralimageprocessedhandler
            AddHandler network.BenchmarkPart, AddressOf neuralbenchmarkparthandler
            AddHandler network.Benchmarked, AddressOf neuralbenchmarkedhandler
            neuralnetworks(neuralindex, t) = network
            opencontext.pending += 1
            opened.Add(New KeyValuePair(Of Integer, NeuralNetwork)(t, network))
        Next
        neuralinputs(neuralindex) = input
        ' The context is stored before any Open call so that even the first answer finds it. It
        ' replaces any context stored earlier for the slot.
        SyncLock neuralopenstore
            neuralopenstore(CShort(neuralindex)) = opencontext
        End SyncLock
        ' The matrix shares this same array, so it sees the new networks at once.
        If basematrix IsNot Nothing Then basematrix.neuralnetworks = neuralnetworks
        neuralhandle.Set()

        For Each entry As KeyValuePair(Of Integer, NeuralNetwork) In opened
            ' Each network receives the slot as its context, the per-slot intra handle and the
            ' per-type inter handle.
            entry.Value.Open(CShort(neuralindex), neuralindex, rootpath, entry.Key, input, classes, keepbuffer, neuralintrahandles(neuralindex), neuralinterhandles(entry.Key))
        Next
    End Sub

    Private Sub detachneuralnetworksgpu(ByVal neuralindex As Integer)
        ' Slots outside 0 to NEURALMAXGPUCOUNT - 1 are ignored.
        If neuralindex < 0 OrElse neuralindex >= NEURALMAXGPUCOUNT Then Return
        neuralhandle.WaitOne()
        For t As Integer = 0 To NEURALNETWORKTYPES - 1
            ' Each network is taken out of the array before Close, so no other reader of the array
            ' picks it up while it closes. Exceptions from Close are discarded so that the
            ' remaining types still get closed.
            Dim network As NeuralNetwork = neuralnetworks(neuralindex, t)
            If network IsNot Nothing Then
                neuralnetworks(neuralindex, t) = Nothing
                Try
                    network.Close()
                Catch ex As Exception
                End Try
            End If
        Next
        ' Both the server's mask and the matrix's masks drop to 0, so no type of this slot counts
        ' as open any more.
        neuralopenmasks(neuralindex) = 0
        If basematrix IsNot Nothing Then
            basematrix.networktypemask(neuralindex) = 0
            basematrix.networkretarget(neuralindex) = 0
        End If
        ' Removing the pending context makes late Opened answers from networks closed here return
        ' early in neuralopenedhandler.
        SyncLock neuralopenstore
            neuralopenstore.Remove(CShort(neuralindex))
        End SyncLock
        neuralhandle.Set()
    End Sub

    ''' <summary>
    ''' For example, type 5 selects bits 0 and 2, so pending is 2. Bit 0 opens and the mask becomes
    ''' 1. Bit 2 then fails: failed becomes 1 and pending 0, so the set is finished and the client
    ''' gets "error". A successful type 2 also sets the matrix's retarget flag for the slot.
    ''' </summary>
    Private Sub neuralopenedhandler(ByVal neuralindex As Integer, ByVal networktype As Integer, ByVal result As Integer)
        Dim opencontext As OpenNetworksContext = Nothing
        Dim finished As Boolean = False
        SyncLock neuralopenstore
            ' No context means the slot was detached or its set already finished; the answer is
            ' dropped.
            If Not neuralopenstore.TryGetValue(CShort(neuralindex), opencontext) Then Return
            opencontext.pending -= 1
            If result <> 0 Then
                opencontext.failed += 1
            Else
                neuralopenmasks(neuralindex) = neuralopenmasks(neuralindex) Or (1 << networktype)
                If basematrix IsNot Nothing Then
                    basematrix.networktypemask(neuralindex) = neuralopenmasks(neuralindex)
                    If networktype = 2 Then basematrix.networkretarget(neuralindex) = 1
                End If
            End If
            ' Only the answer that brings pending to 0 removes the context and goes on past the
            ' return below.
            If opencontext.pending = 0 Then
                neuralopenstore.Remove(CShort(neuralindex))
                finished = True
            End If
        End SyncLock
        ' The failed network is taken out of the array under neuralhandle and closed outside both
        ' locks.
        If result <> 0 Then
            ' A network that did not open (no model, no engine library) leaves its slot free.
            neuralhandle.WaitOne()
            Dim network As NeuralNetwork = neuralnetworks(neuralindex, networktype)
            neuralnetworks(neuralindex, networktype) = Nothing
            neuralhandle.Set()
            If network IsNot Nothing Then
                Try
                    network.Close()
                Catch ex As Exception
                End Try
            End If
        End If
        ' Every answer except the last ends here.
        If Not finished Then Return

        If opencontext.failed > 0 Then
            ' The code in the message is the result of the answer that finished the set.
            writeloginfo("Neural network " & Converter.ToString(neuralindex + 1) & " could not be opened (" & Converter.ToString(result) & ").", EventLogEntryType.Warning)
        End If

        ' If the central lock cannot be taken, neither the client answer nor the device refresh
        ' happens.
        If Not centrallock() Then Return
        ' Opens started by attachneuralnetworks carry clientcontext -1 and get no reply.
        If opencontext.clientcontext >= 0 Then
            clientcommander.SendCommand(New String() {"neural", "statusresult", If(opencontext.failed = 0, "ok", "error")}, opencontext.clientcontext)
        End If
        ' The option counts of every device depend on the networks that are now running.
        For Each devicerow As MainServerDataSet.DEVICESRow In serverdataset.DEVICES.Select("", "id")
            manageneuralsources(CShort(devicerow.id))
        Next
        centralunlock()
    End Sub

    Private Sub neuralimageprocessedhandler(ByVal index As Integer, ByVal type As Integer, ByVal state As ImageState, ByVal detectionlist As NeuralDetectionList)
        ' basematrix is read once, so the null check and the call use the same object.
        Dim matrix As cMatrix = basematrix
        If matrix IsNot Nothing Then matrix.NeuralImageCallback(index, type, state, detectionlist)
    End Sub

    ''' <summary>
    ''' Opens the networks of every active NEURAL row that this machine can run.
    ''' </summary>
    Private Sub attachneuralnetworks()
        For Each neuralrow As MainServerDataSet.NEURALRow In serverdataset.NEURAL.Select("active=1", "id")
            ' NEURAL ids are 1-based: row id 1 is slot 0.
            Dim neuralindex As Integer = neuralrow.id - 1
            If iseligibleforneuralnetwork(neuralindex, neuralrow.type) Then
                ' -1 as the client context means nobody is told when the set has opened.
                attachneuralnetworksgpu(-1, neuralindex, neuralrow.type, neuralrow.input)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The new zone store is built fully from the device's NEURALZONE rows, in zoneid order; a
    ''' repeated zoneid keeps the later row. The old zones are disposed before the new store
    ''' replaces them. The matrix then gets the current sources, which may be Nothing, together with
    ''' the new zones.
    ''' </summary>
    Private Sub prepareneuralzones(ByVal devicerow As MainServerDataSet.DEVICESRow)
        Dim deviceid As Short = CShort(devicerow.id)
        Dim zonestore As New Dictionary(Of Integer, NeuralZone)
        For Each zonerow As MainServerDataSet.NEURALZONERow In serverdataset.NEURALZONE.Select("deviceid=" & Converter.ToString(deviceid), "zoneid")
            ' The exclude and closed columns count as True only when they equal 1.
            Dim zone As New NeuralZone(zonerow.zoneid, zonerow.name, zonerow.exclude = 1, zonerow.direction, zonerow.area, True, zonerow.closed = 1, zonerow.presetid, zonerow.objectmin, zonerow.objectmax, zonerow.confidence, zonerow.timestamp, zonerow.geocolor, zonerow.geoalpha, zonerow.geolevel, zonerow.geopolygon)
            zonestore(zone.zoneid) = zone
        Next

        Dim oldstore As Dictionary(Of Integer, NeuralZone) = Nothing
        If neuralzonestore.TryGetValue(deviceid, oldstore) Then
            For Each oldzone As NeuralZone In oldstore.Values
                oldzone.Dispose()
            Next
        End If
        neuralzonestore(deviceid) = zonestore

        Dim sourcestore As Dictionary(Of Integer, NeuralSource) = Nothing
        neuralsourcestore.TryGetValue(deviceid, sourcestore)
        If basematrix IsNot Nothing Then basematrix.PrepareAnonymization(deviceid, sourcestore, zonestore)
    End Sub

    ''' <summary>
    ''' Builds the device's source store the same way prepareneuralzones builds zones, one
    ''' NeuralSource per NEURALSOURCE row in sourceid order. The matrix is then handed these sources
    ''' with the zones currently stored for the device.
    ''' </summary>
    Private Sub prepareneuralsources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal streamrow As MainServerDataSet.STREAMSRow)
        Dim deviceid As Short = CShort(devicerow.id)
        Dim sourcestore As New Dictionary(Of Integer, NeuralSource)
        For Each sourcerow As MainServerDataSet.NEURALSOURCERow In serverdataset.NEURALSOURCE.Select("deviceid=" & Converter.ToString(deviceid), "sourceid")
            Dim source As New NeuralSource(sourcerow.sourceid, sourcerow.name, sourcerow.zone, sourcerow.detectlevel, sourcerow.detecttime, sourcerow.comparer, sourcerow.objectcount, sourcerow.objectdata, sourcerow.colors, sourcerow.similarity, sourcerow.facegroup, sourcerow.moving, sourcerow.stoptime, New String() {})
            ' Anonymization settings come from the first NEURALANONYM row matching both the device
            ' and the source; a source without a row keeps its defaults.
            Dim anonymrows() As MainServerDataSet.NEURALANONYMRow = serverdataset.NEURALANONYM.Select("deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(sourcerow.sourceid))
            If anonymrows.Length > 0 Then source.SetupAnonym(anonymrows(0).effect, anonymrows(0).level, anonymrows(0).delay, anonymrows(0).inflate)
            sourcestore(source.sourceid) = source
        Next
        ' The earlier store for the device is replaced without disposing its sources.
        neuralsourcestore(deviceid) = sourcestore

        Dim zonestore As Dictionary(Of Integer, NeuralZone) = Nothing
        neuralzonestore.TryGetValue(deviceid, zonestore)
        If basematrix IsNot Nothing Then basematrix.PrepareAnonymization(deviceid, sourcestore, zonestore)
    End Sub

    Private Sub manageneuralsources(ByVal deviceid As Short)
        Dim devicerows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
        Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid))
        ' A device without a DEVICES or STREAMS row is skipped. The second stream row is optional
        ' and passed as Nothing when absent.
        If devicerows.Length = 0 OrElse streamrows.Length = 0 Then Return
        Dim secondstreamrows() As MainServerDataSet.SECONDSTREAMRow = serverdataset.SECONDSTREAM.Select("deviceid=" & Converter.ToString(deviceid))
        ' The current day and quarter from the global timer choose the schedule entry.
        manageneuralsources(devicerows(0), streamrows(0), If(secondstreamrows.Length > 0, secondstreamrows(0), Nothing), getdevicetype(devicerows(0)), globaltimer.GetDayIndex, globaltimer.GetQuarterIndex)
    End Sub

    ''' <summary>
    ''' Decodes the device for its neural network while a scheduled neural source, stored object
    ''' data, a JSON or live feature viewer needs it; otherwise the decode is released.
    ''' </summary>
    Private Sub manageneuralsources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal streamrow As MainServerDataSet.STREAMSRow, ByVal secondstreamrow As MainServerDataSet.SECONDSTREAMRow, ByVal devicetype As MainDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short = CShort(devicerow.id)
        ' The device id doubles as a 1-based array index, so ids outside 1 to MAXDEVICES are
        ' ignored.
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return

        ' Sources switched on by their schedule.
        Dim activesources As New Dictionary(Of Integer, Boolean)
        Dim sourcestore As Dictionary(Of Integer, NeuralSource) = Nothing
        Dim anyactive As Boolean = False
        If neuralsourcestore.TryGetValue(deviceid, sourcestore) Then
            For Each sourceid As Integer In sourcestore.Keys
                ' Source ids are 1-based: source 1 maps to NEURALFIRST, source 2 to NEURALFIRST +
                ' 1.
                Dim eventsourceid As Integer = CommonShared.GetDeviceEventSource(serverrealid, deviceid, CType(DEVICESOURCE.NEURALFIRST + sourceid - 1, DEVICESOURCE))
                ' A significancy above 0 for the current quarter means the schedule has the source
                ' switched on.
                Dim active As Boolean = getanalyticsignificancy(eventsourceid, day, quarter) > 0
                activesources(sourceid) = active
                If active Then anyactive = True
            Next
        End If
        ' The map is stored even when the device has no sources, so objectdatahandlersynccore
        ' always finds one for a device handled here.
        neuralsourcetypestore(deviceid) = activesources

        ' Without the matrix or the device's descriptor, only the schedule states above are
        ' updated and no decode request is sent.
        If basematrix Is Nothing OrElse basedevicedescriptors Is Nothing OrElse basedevicedescriptors(deviceid - 1) Is Nothing Then Return

        ' A neuralid of 0 gives slot -1, which counts as no network present.
        Dim neuralindex As Integer = streamrow.neuralid - 1
        Dim networkpresent As Boolean = False
        If neuralindex >= 0 AndAlso neuralindex < NEURALMAXGPUCOUNT Then
            For t As Integer = 0 To NEURALNETWORKTYPES - 1
                If neuralnetworks(neuralindex, t) IsNot Nothing Then networkpresent = True
            Next
        End If

        Dim jsoncount As Integer = 0
        jsondatasubscribers.TryGetValue(deviceid, jsoncount)
        Dim livecontexts As List(Of FeatureLiveContext) = Nothing
        Dim liveviewers As Boolean = featurelivestore.TryGetValue(deviceid, livecontexts) AndAlso livecontexts.Count > 0

        ' For example, a running network, real video, internal detection and only storage switched
        ' on (neuralstore = 1) are enough; with no network on the slot, nothing else matters.
        Dim needed As Boolean = networkpresent AndAlso devicetype.fakevideo = 0 AndAlso streamrow.neuralexternal = 0 AndAlso
                                (anyactive OrElse streamrow.neuralstore = 1 OrElse jsoncount > 0 OrElse liveviewers)

        ' Frame rates of -1 in both entries are sent unchanged when the decode is not needed,
        ' which releases it for this reason.
        Dim decodefps() As Double = {-1, -1}
        Dim usegpu() As Integer = {0, 0}
        If needed Then
            basematrix.SetNeuralOptions(neuralindex, deviceid, streamrow.neuraltype, streamrow.neurallevel / 100.0F, streamrow.neuraltracker, streamrow.neuraldynamic, streamrow.neuralcolors, streamrow.neuraloptions)
            ' The detect rate wins when set, else the decode rate, else 5. For example, detect 0
            ' and decode 0 give 5.
            Dim fps As Double = If(streamrow.neuraldetectfps > 0, streamrow.neuraldetectfps, streamrow.neuraldecodefps)
            If fps <= 0 Then fps = 5
            ' The second stream decodes only when it is selected and its row exists; otherwise the
            ' main stream does.
            Dim streamindex As Integer = If(streamrow.streamindex = 1 AndAlso secondstreamrow IsNot Nothing, 1, 0)
            decodefps(streamindex) = fps
            ' The GPU flags of both streams are set whichever stream decodes. The second stream's
            ' flag is 0 when it has no row.
            usegpu(0) = If(streamrow.ignoregpu = 1, 0, 1)
            usegpu(1) = If(secondstreamrow Is Nothing OrElse secondstreamrow.ignoregpu = 1, 0, 1)
        End If
        ' A slot of -1, no network, is sent as 0 because the index cannot be negative.
        updateanalyticdecode(deviceid, DECODEREASONNEURAL, decodefps, usegpu, DECODETYPE.POINTER, Math.Max(neuralindex, 0), DECODEINDEXNEURAL)
    End Sub

#End Region

#Region " plate, wagon number and server motion engines "

    ''' <summary>
    ''' Engines shared by all devices are set up on the first call (a deviceid of 0 sets up only
    ''' these), the matrix is joined to them once it exists; then the device's own object data
    ''' stores are opened.
    ''' </summary>
    Private Sub attachmetaengines(ByVal deviceid As Short)
        ' The flag is set before the work, so a repeated call never runs the shared setup twice.
        If Not metaenginesattached Then
            metaenginesattached = True
            attachmetaenginescore()
        End If
        ' Joining waits until the matrix exists; any later call joins it once it appears.
        If Not metamatrixattached AndAlso basematrix IsNot Nothing Then
            metamatrixattached = True
            attachmetamatrix()
        End If

        ' Device id 0 stops here after the shared setup.
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        ' Each device gets two scene engines, created once: mode 0 for network object data and
        ' mode 1 for the pixel data of the motion stream, both in the metascene folder.
        If baseneuralengines(deviceid - 1) Is Nothing Then
            baseneuralengines(deviceid - 1) = New SceneEngine(deviceid, NEURALDATACOUNT, 0)
            baseneuralengines(deviceid - 1).Attach(metascenepath)
        End If
        If basepixelengines(deviceid - 1) Is Nothing Then
            basepixelengines(deviceid - 1) = New SceneEngine(deviceid, NEURALDATACOUNT, 1)
            basepixelengines(deviceid - 1).Attach(metascenepath)
        End If
    End Sub

    Private Sub attachmetaenginescore()
        ' Half the logical processors, at least one. For example, 8 gives 4, and 1 gives 0, which
        ' is raised to 1.
        Dim threads As Integer = Math.Max(1, Environment.ProcessorCount \ 2)

        ' The engines keep their own licence, dongle and installation checks: an engine that is
        ' not ready stays detached and reads nothing.
        If lprengine Is Nothing Then
            lprengine = New DeepLPREngine(globaltimer, rootpath, addonlprpath, threads)
            ' Plate results enter the same queued metadata path as parser and matrix metadata.
            lprengine.ProvideMetaData(AddressOf metadatahandlerasync)
            ' The callback shares the per-engine notified field with enginelicensestate, so each
            ' engine is logged once per licence loss.
            lprengine.ProvideStateCallbacks(Sub(licensed As Boolean) enginelicensestate("Plate reading", licensed, lprenginelicensenotified))
            ' A threshold or code list is passed on only when configured; otherwise the engine
            ' keeps its own.
            If atssystem.lprthreshold > 0 Then lprengine.SetParams(atssystem.lprthreshold)
            If atssystem.lprcodelist IsNot Nothing Then lprengine.SetCodeList(atssystem.lprcodelist)
            Dim installed As Boolean
            Try
                ' Attach runs only when GetReadyState returns True; the installed flag is not
                ' used. After an exception the engine object still exists, but
                ' managetextenginesource requests no decode unless its attachstate is Attached.
                If lprengine.GetReadyState(installed) Then lprengine.Attach()
            Catch ex As Exception
                writeloginfo("Plate reading engine: " & ex.Message, EventLogEntryType.Warning)
            End Try
        End If
        If uicengine Is Nothing Then
            uicengine = New DeepUICEngine(globaltimer, rootpath, addonuicpath, threads)
            uicengine.ProvideMetaData(AddressOf metadatahandlerasync)
            uicengine.ProvideStateCallbacks(Sub(licensed As Boolean) enginelicensestate("Wagon number", licensed, uicenginelicensenotified))
            If atssystem.uicthreshold > 0 Then uicengine.SetParams(atssystem.uicthreshold)
            Dim installed As Boolean
            Try
                If uicengine.GetReadyState(installed) Then uicengine.Attach()
            Catch ex As Exception
                writeloginfo("Wagon number engine: " & ex.Message, EventLogEntryType.Warning)
            End Try
        End If

        ' Networks and the TCP receiver are attached here, so like the engines they are set up
        ' only on the first call.
        attachneuralnetworks()
        attachtcpreceiver()
    End Sub

    ''' <summary>
    ''' The matrix decodes for the engines and reports server motion and network results.
    ''' </summary>
    Private Sub attachmetamatrix()
        ' The matrix receives references to the server's engines and arrays, so later changes to
        ' these arrays reach it too.
        basematrix.lprengine = lprengine
        basematrix.uicengine = uicengine
        basematrix.motiondetectors = basemotiondetectors
        basematrix.neuralnetworks = neuralnetworks
        For i As Integer = 0 To NEURALMAXGPUCOUNT - 1
            basematrix.networktypemask(i) = neuralopenmasks(i)
            ' Retarget follows bit 2 of the mask, as neuralopenedhandler does when type 2 opens.
            ' For example, mask 5 has bit 2 set, so retarget is 1.
            basematrix.networkretarget(i) = If(((neuralopenmasks(i) >> 2) And 1) = 1, 1, 0)
        Next
        ' Both matrix events enter queued handlers, so the matrix's threads do not do the server's
        ' processing.
        AddHandler basematrix.MetaData, AddressOf metadatahandlerasync
        AddHandler basematrix.ObjectData, AddressOf objectdatahandlerasync
    End Sub

    ''' <summary>
    ''' An engine that loses its licence is logged once until it is licensed again.
    ''' </summary>
    Private Sub enginelicensestate(ByVal name As String, ByVal licensed As Boolean, ByRef notified As Integer)
        ' A licensed report resets the flag so a later loss is logged again. CompareExchange sets
        ' 1 only from 0, so concurrent callbacks log a loss once.
        If licensed Then
            notified = 0
        ElseIf Interlocked.CompareExchange(notified, 1, 0) = 0 Then
            writeloginfo(name & " engine is not licensed.", EventLogEntryType.Warning)
        End If
    End Sub

    Private Sub managelicenseplatesources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal streamrow As MainServerDataSet.STREAMSRow, ByVal secondstreamrow As MainServerDataSet.SECONDSTREAMRow, ByVal day As Integer, ByVal quarter As Integer)
        ' Plates use the LPROPTION table and reason 1 on the bitmap decode slot.
        managetextenginesource(lprengine, "LPROPTION", DECODEREASONLPR, devicerow, streamrow, secondstreamrow)
    End Sub

    Private Sub managewagonnumbersources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal streamrow As MainServerDataSet.STREAMSRow, ByVal secondstreamrow As MainServerDataSet.SECONDSTREAMRow, ByVal day As Integer, ByVal quarter As Integer)
        ' Wagon numbers use the UICOPTION table and reason 4, so they share the bitmap slot with
        ' plates without replacing the plate request.
        managetextenginesource(uicengine, "UICOPTION", DECODEREASONUIC, devicerow, streamrow, secondstreamrow)
    End Sub

    ''' <summary>
    ''' A device with a stored option row (threshold above 0) is read by the engine while the
    ''' engine is attached; the decode runs at the stored frame rate on the stored stream.
    ''' </summary>
    Private Sub managetextenginesource(ByVal engine As BaseLPREngine, ByVal table As String, ByVal reason As Integer, ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal streamrow As MainServerDataSet.STREAMSRow, ByVal secondstreamrow As MainServerDataSet.SECONDSTREAMRow)
        Dim deviceid As Short = CShort(devicerow.id)
        If engine Is Nothing OrElse deviceid < 1 OrElse deviceid > MAXDEVICES Then Return

        ' Index 0 is the threshold that switches reading on, indexes 1 to 5 go to the engine
        ' unchanged, and index 6 is the frame rate.
        Dim options() As Integer = readaddonoptions(table, deviceid)
        Dim decodefps() As Double = {-1, -1}
        Dim usegpu() As Integer = {0, 0}
        If options IsNot Nothing AndAlso options(0) > 0 Then
            ' The device settings reach the engine even when it is not attached; only the decode
            ' request depends on the attach state.
            engine.SetAllDevice(deviceid, options(0), options(1), options(2), options(3), options(4), options(5), readlprmask(deviceid))
            If engine.attachstate = LPRAttachState.Attached Then
                ' Only the main stream decodes, at the stored rate or 5 when that is 0. Entry 1
                ' stays -1.
                decodefps(0) = If(options(6) > 0, options(6), 5)
            End If
        Else
            ' A missing row or a threshold of 0 clears the device in the engine and releases its
            ' decode.
            engine.SetAllDevice(deviceid, 0, 0, 0, 0, 0, 0, Nothing)
        End If
        updateanalyticdecode(deviceid, reason, decodefps, usegpu, DECODETYPE.BITMAP, 0, DECODEINDEXBITMAP)
    End Sub

    ''' <summary>
    ''' Server motion detection runs while the device's server motion source is scheduled.
    ''' </summary>
    Private Sub manageserveranalyticsources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal streamrow As MainServerDataSet.STREAMSRow, ByVal secondstreamrow As MainServerDataSet.SECONDSTREAMRow, ByVal devicetype As MainDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short = CShort(devicerow.id)
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return

        Dim eventsourceid As Integer = CommonShared.GetDeviceEventSource(serverrealid, deviceid, DEVICESOURCE.SERVERMOTION)
        ' Fake video devices never get server motion, whatever the schedule.
        Dim needed As Boolean = devicetype.fakevideo = 0 AndAlso getanalyticsignificancy(eventsourceid, day, quarter) > 0
        Dim decodefps() As Double = {-1, -1}
        Dim usegpu() As Integer = {0, 0}
        If needed Then
            ' MOTIONCONFIGURATION: sensitivity, threshold, adaptation, frame rate (defaults when
            ' the device has no row).
            Dim options() As Integer = readmotionoptions(deviceid)
            ' The detector is created once per device and reconfigured on every call while needed;
            ' when not needed, it stays but its decode is released.
            If basemotiondetectors(deviceid - 1) Is Nothing Then basemotiondetectors(deviceid - 1) = New MotionDetector()
            basemotiondetectors(deviceid - 1).SetupMotion(options(0), options(1), options(2), True)
            ' Index 3 is the frame rate, on the main stream only.
            decodefps(0) = options(3)
            ' The array is handed to the matrix again so it has the detector that may have just
            ' been created.
            If basematrix IsNot Nothing Then basematrix.motiondetectors = basemotiondetectors
        End If
        updateanalyticdecode(deviceid, DECODEREASONMOTION, decodefps, usegpu, DECODETYPE.BITMAP, 0, DECODEINDEXBITMAP)
    End Sub

    ''' <summary>
    ''' A device without a descriptor is skipped. The matrix receives two separate frame-rate arrays
    ''' with equal values, a zeroed third array, the GPU flags and the type, CUDA index and decode
    ''' slot.
    ''' </summary>
    Private Sub updateanalyticdecode(ByVal deviceid As Short, ByVal reason As Integer, ByVal decodefps() As Double, ByVal usegpu() As Integer, ByVal type As DECODETYPE, ByVal cudaindex As Integer, ByVal decodeindex As Integer)
        ' A device without a descriptor (not attached) has no matrix channel to decode.
        If basematrix Is Nothing OrElse basedevicedescriptors(deviceid - 1) Is Nothing Then Return
        basematrix.UpdateDecodeStreams(deviceid, reason, decodefps, CType(decodefps.Clone(), Double()), New Integer() {0, 0}, usegpu, type, cudaindex, decodeindex)
    End Sub

    ''' <summary>
    ''' Only the significancy is used; the other schedule outputs are discarded. A value above 0
    ''' means the source is active.
    ''' </summary>
    Private Function getanalyticsignificancy(ByVal eventsourceid As Integer, ByVal day As Integer, ByVal quarter As Integer) As Integer
        Dim condition, resettime, duration, dynamicsource, extendedhandling, eventdelay, siaalarm As Integer
        Dim hidden As Boolean
        Return getscheduledeventsignificancy(eventsourceid, Now, day, quarter, Nothing, condition, resettime, duration, dynamicsource, extendedhandling, eventdelay, hidden, siaalarm)
    End Function

    ''' <summary>
    ''' Starts (status True) or stops an event of a device source as its schedule allows. Sources
    ''' whose state is reported (inputs, ping, quality) stop explicitly; pulses (plates, motion,
    ''' neural) end with their reset time.
    ''' </summary>
    Private Sub analyticeventset(ByVal deviceid As Short, ByVal source As DEVICESOURCE, ByVal status As Boolean, ByVal activesource As Boolean, ByVal data As String, ByVal streamid As Integer, ByVal detailtext As String, ByVal imagetext As String)
        Dim eventsourceid As Integer = CommonShared.GetDeviceEventSource(serverrealid, deviceid, source)
        If status Then
            ' A source whose event timer is running is not started again, so a held input or a
            ' repeated report raises one event.
            If eventsourcetimers.ContainsKey(eventsourceid) Then Return
            Dim usermessage As String = ""
            Dim condition, resettime, duration, dynamicsource, extendedhandling, eventdelay, siaalarm As Integer
            Dim hidden As Boolean
            Dim significancy As Integer = getscheduledeventsignificancy(eventsourceid, Now, globaltimer.GetDayIndex, globaltimer.GetQuarterIndex, usermessage, condition, resettime, duration, dynamicsource, extendedhandling, eventdelay, hidden, siaalarm)
            ' A schedule that gives 0 or less for the current quarter suppresses the event.
            If significancy <= 0 Then Return
            eventstartcore(Now, eventsourceid, significancy, usermessage, resettime, duration, data, activesource, extendedhandling, hidden, streamid, "", "", detailtext, imagetext)
        Else
            ' A stop is only sent to a source whose event is running.
            If Not eventsourcetimers.ContainsKey(eventsourceid) Then Return
            eventstopcore(eventsourceid, False)
        End If
        ' Complex sources are re-evaluated after every start and stop; the early returns skip
        ' this.
        managecomplexsources(eventsourceid, False, False)
    End Sub

#End Region

#Region " metadata "

    'asyncronous entry point for parser, ping, engine and matrix metadata
    Private Sub metadatahandlerasync(ByVal context As Short, ByVal deviceid As Short, ByVal itemlist As MetaItemList)
        ' The call only queues the three arguments and returns; the overload below that takes a
        ' MetaDataState unpacks them.
        metadataasyncprovider.QueueData(New MetaDataState With {.context = context, .deviceid = deviceid, .itemlist = itemlist})
    End Sub

    Private Sub metadatahandlersync(ByVal state As MetaDataState)
        metadatahandlersync(state.context, state.deviceid, state.itemlist)
    End Sub

    'syncronous entry point: events, plate checks, storage and live relay of the items
    Private Sub metadatahandlersync(ByVal context As Short, ByVal deviceid As Short, ByVal itemlist As MetaItemList)
        ' Empty lists and invalid ids are dropped before the central lock is taken. The Finally
        ' releases the lock even on the return inside the Try.
        If itemlist Is Nothing OrElse itemlist.Count = 0 Then Return
        If deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        If Not centrallock() Then Return
        Try
            If basedevicedescriptors Is Nothing OrElse basedevicedescriptors(deviceid - 1) Is Nothing Then Return

            For index As Integer = 0 To itemlist.Count - 1
                Dim item As MetaItem = itemlist(index)
                If item Is Nothing Then Continue For
                Select Case item.type
                    Case "I"c
                        Dim input As InputItem = CType(item, InputItem)
                        Dim source As DEVICESOURCE = getinputsource(input.inputid)
                        If source = DEVICESOURCE.NONE Then Continue For
                        ' For example, device 3 input 5 gives key 305. The first report of a key
                        ' always passes, because ContainsKey is False.
                        Dim key As Integer = deviceid * 100 + input.inputid
                        Dim laststatus As Integer = -1
                        analyticinputstates.TryGetValue(key, laststatus)
                        If analyticinputstates.ContainsKey(key) AndAlso laststatus = input.inputstatus Then Continue For
                        analyticinputstates(key) = input.inputstatus
                        ' A nonzero input status starts the input source and 0 stops it.
                        analyticeventset(deviceid, source, input.inputstatus <> 0, True, "", 0, "", "")
                    Case "P"c
                        Dim ping As PingItem = CType(item, PingItem)
                        ' A device that stops answering raises its loss source until it answers again.
                        analyticeventset(deviceid, DEVICESOURCE.BASICLOSS, ping.pingstatus = 0, True, "", 0, "", "")
                    Case "Q"c
                        Dim quality As QualityItem = CType(item, QualityItem)
                        ' Status 1 means the frame rate met the watch level; 0 raises the quality source.
                        analyticeventset(deviceid, DEVICESOURCE.BASICQUALITY, quality.qualitystatus = 0, True, Converter.ToString(quality.qualitylevel), 0, "", "")
                    Case "N"c
                        Dim motion As ServerMotionItem = CType(item, ServerMotionItem)
                        ' A threshold of 0 disables the check. For example, level 40 with
                        ' threshold 30 starts the motion source with "40" as data on stream 100.
                        ' Motion is only ever started here, never stopped.
                        If motion.servermotionlevel >= motion.servermotionthreshold AndAlso motion.servermotionthreshold > 0 Then
                            analyticeventset(deviceid, DEVICESOURCE.SERVERMOTION, True, False, Converter.ToString(motion.servermotionlevel), STREAMIDMOTION, "", "")
                        End If
                    Case "L"c
                        ' The item's position in the list travels with the check.
                        queueplatecheck(deviceid, CType(item, LicenseItem), index, False)
                    Case "W"c
                        Dim wagon As WagonItem = CType(item, WagonItem)
                        ' Wagon numbers are stored with source NONE and raise no event.
                        writemetadatastart(deviceid, DEVICESOURCE.NONE, wagon.textstring, wagon.ToString(), wagon.textreadtime)
                End Select
            Next

            ' Live relay to the client that attached to this device's metadata.
            If metadataclientcontext >= 0 AndAlso metadatadeviceid = deviceid Then
                Dim relay As New MetaItemList
                For Each item As MetaItem In itemlist
                    If item IsNot Nothing AndAlso (metadatacode = "" OrElse metadatacode.IndexOf(item.type) >= 0) Then relay.Add(item)
                Next
                If relay.Count > 0 Then
                    clientcommander.SendCommand(New String() {"metadata", "live", Converter.ToString(deviceid), relay.ToString()}, CShort(metadataclientcontext))
                End If
            End If
        Finally
            centralunlock()
        End Try
    End Sub

    Private Function getinputsource(ByVal inputid As Integer) As DEVICESOURCE
        Select Case inputid
            ' For example, input 3 maps to BASICINPUT1 + 2 and input 6 to BASICINPUT5 + 1. Ids
            ' outside 1 to 12 give NONE, which the caller skips.
            Case 1 To 4
                Return CType(DEVICESOURCE.BASICINPUT1 + inputid - 1, DEVICESOURCE)
            Case 5 To 12
                Return CType(DEVICESOURCE.BASICINPUT5 + inputid - 5, DEVICESOURCE)
            Case Else
                Return DEVICESOURCE.NONE
        End Select
    End Function

    ''' <summary>
    ''' A plate is reported once while it stays in view (same text within 30 seconds) and then
    ''' waits for the administrator's list check; without an administrator it is treated as
    ''' unregistered.
    ''' </summary>
    Private Sub queueplatecheck(ByVal deviceid As Short, ByVal item As LicenseItem, ByVal index As Integer, ByVal external As Boolean)
        Dim nowstamp As Long = globaltimer.GetAbsoluteTimeStamp
        ' The key joins device and text, so the same plate on two devices counts twice.
        Dim key As String = Converter.ToString(deviceid) & ":" & item.textstring
        Dim platestate As LicensePlateState = Nothing
        ' Every sighting less than 30 seconds after the last one only extends the entry. For
        ' example, reads at 0, 20 and 45 seconds give one report; a gap of over 30 seconds starts
        ' a new report.
        If licenseplatestore.TryGetValue(key, platestate) AndAlso nowstamp - platestate.lasttimestamp < 30 * SECOND Then
            platestate.lasttimestamp = nowstamp
            Return
        End If
        licenseplatestore(key) = New LicensePlateState With {.deviceid = deviceid, .text = item.textstring, .firsttimestamp = nowstamp, .lasttimestamp = nowstamp}

        ' Old entries are dropped so the store does not grow without end.
        If licenseplatestore.Count > 1000 Then
            Dim stale As New List(Of String)
            For Each entry As KeyValuePair(Of String, LicensePlateState) In licenseplatestore
                If nowstamp - entry.Value.lasttimestamp > 30 * SECOND Then stale.Add(entry.Key)
            Next
            For Each s As String In stale
                licenseplatestore.Remove(s)
            Next
        End If

        Dim checkstate As New CheckPlateState With {.deviceid = deviceid, .item = item, .index = index, .external = external}
        If administratorcommander Is Nothing Then
            ' Code 0 with an empty list name is the unregistered path.
            metadatalicenseplateitemchecked(deviceid, item, index, external, 0, "")
            Return
        End If
        ' The id sent with the request is the key under which the plate's state waits for the
        ' administrator's answer.
        checkplateid += 1
        ' Unanswered checks older than the last 1000 are dropped.
        If checkplatestore.Count >= 1000 Then checkplatestore.RemoveAt(0)
        checkplatestore.Add(checkplateid, checkstate)
        administratorcommander.SendCommand(New String() {"lpr", "check", Converter.ToString(serverrealid), Converter.ToString(checkplateid), Converter.ToString(deviceid), item.textstring, item.textsystem}, 0, 0, False, 0, Nothing)
    End Sub

    ''' <summary>
    ''' The administrator's answer for a plate: code 0 unregistered, 1 white list, 2 black list,
    ''' 3 and 4 the two user lists. The plate is stored, raises the matching source and goes to
    ''' the clients.
    ''' </summary>
    Private Sub metadatalicenseplateitemchecked(ByVal deviceid As Short, ByVal item As LicenseItem, ByVal index As Integer, ByVal external As Boolean, ByVal code As Integer, ByVal listname As String)
        If item Is Nothing OrElse deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        Dim source As DEVICESOURCE
        Select Case code
            ' Codes outside 1 to 4 are treated as unregistered.
            Case 1 : source = DEVICESOURCE.LPRWHITELISTED
            Case 2 : source = DEVICESOURCE.LPRBLACKLISTED
            Case 3 : source = DEVICESOURCE.LPRUSER1
            Case 4 : source = DEVICESOURCE.LPRUSER2
            Case Else : source = DEVICESOURCE.LPRUNREGISTERED
        End Select

        ' The plate is stored at its read time, or now when the engine gave none. The returned
        ' metadata id is sent to the clients.
        Dim metadataid As Long = writemetadatastart(deviceid, source, item.textstring, item.ToString(), If(item.textreadtime > 0, item.textreadtime, globaltimer.GetAbsoluteTimeStamp))
        ' The event data is the plate text and its detail is the list name.
        analyticeventset(deviceid, source, True, False, item.textstring, 0, listname, "")
        ' Every client gets the plate, with the external flag telling which path it came from.
        clientcommander.SendCommandToAll(New String() {"lpr", "plate", Converter.ToString(deviceid), Converter.ToString(metadataid), Converter.ToString(code), listname, item.ToString(), Converter.ToString(external)}, Nothing)
    End Sub

    Private Sub objecteventhandler(ByVal deviceid As Short, ByVal streamid As Integer, ByVal eventnames() As String)
        ' Invalid ids or a missing name list are ignored.
        If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse eventnames Is Nothing Then Return
        ' Each name an object parser reports is a custom event code of the device.
        For Each eventname As String In eventnames
            If eventname Is Nothing OrElse eventname = "" Then Continue For
            ' Each name goes in as a custom event code with stream id passed through, so parser
            ' events share the device's custom event handling.
            customeventhandlercode(1, deviceid, eventname, "", False, streamid)
        Next
    End Sub

#End Region

#Region " object data "

    ''' <summary>
    ''' local: from this server's own parsers or networks. forcestore/store: the administrator's
    ''' targeted data says itself whether it is stored.
    ''' </summary>
    Private Sub objectdatahandlersynccore(ByVal local As Boolean, ByVal deviceid As Short, ByVal streamid As Integer, ByVal data As ObjectData, ByVal forcestore As Boolean, ByVal store As Integer, ByVal external As Boolean)
        ' An absent timestamp is replaced by the current absolute time before storage and relay,
        ' so both see the same value.
        If data Is Nothing OrElse deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        If data.absolutetimestamp = 0 Then data.absolutetimestamp = globaltimer.GetAbsoluteTimeStamp
        Dim streamrows() As MainServerDataSet.STREAMSRow = serverdataset.STREAMS.Select("deviceid=" & Converter.ToString(deviceid))

        ' Storage for the searches.
        Dim dostore As Boolean = If(forcestore, store = 1, streamrows.Length > 0 AndAlso streamrows(0).neuralstore = 1)
        If dostore AndAlso metadatapathattached Then
            ' The motion stream id picks the pixel engine; every other stream picks the network
            ' engine. A device without an engine stores nothing.
            Dim engine As SceneEngine = If(streamid = STREAMIDMOTION, basepixelengines(deviceid - 1), baseneuralengines(deviceid - 1))
            If engine IsNot Nothing Then engine.SaveData(data.absolutetimestamp, data.BinarySerialize(False, False, Nothing, Nothing))
        End If

        Dim serialized As String = Nothing

        ' Live relay to the clients that opened this device's object data.
        SyncLock objectdatasubscribers
            Dim subscribers As HashSet(Of ConnectContext) = Nothing
            If objectdatasubscribers.TryGetValue(deviceid, subscribers) AndAlso subscribers.Count > 0 Then
                ' The data is serialized only when someone listens. The same string is reused for
                ' the feature windows below.
                serialized = Convert.ToBase64String(data.BinarySerialize(True, False, Nothing, Nothing))
                For Each subscriber As ConnectContext In subscribers
                    ' Each subscriber gets its own connection number in the command.
                    clientcommander.SendCommand(New String() {"objectdata", "live", Converter.ToString(subscriber.connection), Converter.ToString(deviceid), Converter.ToString(streamid), serialized}, subscriber.context)
                Next
            End If
        End SyncLock

        ' Live feature windows.
        Dim livecontexts As List(Of FeatureLiveContext) = Nothing
        If featurelivestore.TryGetValue(deviceid, livecontexts) AndAlso livecontexts.Count > 0 Then
            If serialized Is Nothing Then serialized = Convert.ToBase64String(data.BinarySerialize(True, False, Nothing, Nothing))
            ' The list is copied, so its contents are enumerated from a snapshot.
            For Each live As FeatureLiveContext In livecontexts.ToArray()
                clientcommander.SendCommand(New String() {"face", "live", Converter.ToString(deviceid), Converter.ToString(live.window), serialized}, live.clientcontext)
            Next
        End If

        ' Neural sources: a scheduled source fires when enough matching objects are in its zone.
        If Not local OrElse external Then Return
        Dim sourcestore As Dictionary(Of Integer, NeuralSource) = Nothing
        Dim activesources As Dictionary(Of Integer, Boolean) = Nothing
        ' Both the source store and the schedule map must exist; the zones are optional.
        If Not neuralsourcestore.TryGetValue(deviceid, sourcestore) OrElse Not neuralsourcetypestore.TryGetValue(deviceid, activesources) Then Return
        Dim zonestore As Dictionary(Of Integer, NeuralZone) = Nothing
        neuralzonestore.TryGetValue(deviceid, zonestore)

        If Not centrallock() Then Return
        Try
            For Each source As NeuralSource In sourcestore.Values
                Dim active As Boolean = False
                ' Sources missing from the schedule map, or off in it, are skipped.
                If Not activesources.TryGetValue(source.sourceid, active) OrElse Not active Then Continue For
                Dim count As Integer = countsourceobjects(source, zonestore, data)
                ' A required count of 0 still needs one object. For example, 3 matching objects
                ' fire a source that requires 2.
                If count > 0 AndAlso count >= Math.Max(1, source.sourceobjectcount) Then
                    Dim devsource As DEVICESOURCE = CType(DEVICESOURCE.NEURALFIRST + source.sourceid - 1, DEVICESOURCE)
                    Dim alarmkey As Integer = CommonShared.GetDeviceEventSource(serverrealid, deviceid, devsource)
                    Dim lastalarm As Long = 0
                    neuraldevicealarmstore.TryGetValue(alarmkey, lastalarm)
                    ' After an alarm, the same source stays quiet until NEURALMAXALARMTIME has
                    ' passed on the data's own timestamps.
                    If data.absolutetimestamp - lastalarm < NEURALMAXALARMTIME Then Continue For
                    neuraldevicealarmstore(alarmkey) = data.absolutetimestamp
                    ' The source name is the event data and the object count its detail.
                    analyticeventset(deviceid, devsource, True, False, source.sourcename, streamid, Converter.ToString(count), "")
                End If
            Next
        Finally
            centralunlock()
        End Try
    End Sub

    Private Function countsourceobjects(ByVal source As NeuralSource, ByVal zonestore As Dictionary(Of Integer, NeuralZone), ByVal data As ObjectData) As Integer
        Dim zone As NeuralZone = Nothing
        ' Zone 0 means the whole picture. A zone id that is not stored means no object can match.
        If source.sourcezone <> 0 AndAlso (zonestore Is Nothing OrElse Not zonestore.TryGetValue(source.sourcezone, zone)) Then Return 0
        Dim count As Integer = 0
        For Each tracked As TrackedObject In data.trackedobjects
            ' Objects below the source's reliability are not counted.
            If tracked.confidencefloat < source.sourcereliabilityf Then Continue For
            ' An empty class list accepts every class.
            If source.sourceobjectlist.Count > 0 AndAlso Not source.sourceobjectlist.Contains(tracked.classid) Then Continue For
            ' The object's base point, not its box, must lie in the zone.
            If zone IsNot Nothing AndAlso Not zone.FastIsVisible(tracked.basepoint.ToPoint()) Then Continue For
            ' With moving set, objects that have never moved (movetimestamp 0) are left out.
            If source.sourcemoving = 1 AndAlso tracked.movetimestamp = 0 Then Continue For
            count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' Results of a still-image request (face detect): the client gets the objects of each
    ''' network that answers; the request ends with the last one.
    ''' </summary>
    Private Sub objectdatahandlesyncspecial(ByVal usertype As Integer, ByVal userid As Integer, ByVal deviceid As Short, ByVal data As ObjectData)
        ' Only detect requests are handled. Each network's answer counts down the request.
        If usertype <> FeatureProcessType.DetectRequest Then Return
        If Not centrallock() Then Return
        Try
            Dim fdcontext As FeatureDetectContext = Nothing
            If Not featuredetectstore.TryGetValue(userid, fdcontext) Then Return
            ' For example, with detectcount 2 the first answer sends remaining 1, and the second
            ' sends 0 and removes the request.
            fdcontext.detectcount -= 1
            If fdcontext.detectcount <= 0 Then featuredetectstore.Remove(userid)

            Dim commanditem(8) As String
            commanditem(0) = "face"
            commanditem(1) = "detect"
            commanditem(2) = Converter.ToString(fdcontext.clientsearchid)
            commanditem(3) = Converter.ToString(fdcontext.deviceid)
            commanditem(4) = "ok"
            commanditem(5) = Converter.ToString(data.trackedobjects.Count)
            commanditem(6) = Convert.ToBase64String(data.BinarySerialize(True, False, Nothing, Nothing))
            commanditem(7) = fdcontext.zonedata
            ' The remaining count is floored at 0 so a surplus answer does not report a negative
            ' number.
            commanditem(8) = Converter.ToString(Math.Max(fdcontext.detectcount, 0))
            ' A request without a client context is answered to the administrator connection.
            If fdcontext.clientcontext >= 0 Then
                clientcommander.SendCommand(commanditem, fdcontext.clientcontext, 0, False, 0, Nothing)
            ElseIf administratorcommander IsNot Nothing Then
                administratorcommander.SendCommand(commanditem, -1, 0, False, 0, Nothing)
            End If
        Finally
            centralunlock()
        End Try
    End Sub

#End Region

#Region " neural benchmark "

    ''' <summary>
    ''' Benchmark worker: the network under test runs its benchmark; machine details are gathered
    ''' meanwhile and the result goes to the client in sendbenchmarkresult.
    ''' </summary>
    Private Sub runneuralbenchmark(ByVal state As Object)
        Try
            ' Machine details are gathered best effort: an exception leaves the remaining fields
            ' as they were. benchmarkbios is not set here.
            benchmarkcpu = Environment.ProcessorCount.ToString() & " x " & If(Environment.Is64BitOperatingSystem, "x64", "x86")
            benchmarkosname = Environment.OSVersion.Platform.ToString()
            benchmarkosbuild = Environment.OSVersion.VersionString
            benchmarkdriver = Environment.Version.ToString()
            ' Total physical memory in whole megabytes, divided as unsigned integers.
            benchmarkram = Converter.ToString(CLng(My.Computer.Info.TotalPhysicalMemory \ CULng(MBSIZE))) & " MB"
        Catch ex As Exception
        End Try

        ' Flag 1 adds the CPU decoder test, flag 2 the GPU decoder test (first GPU); both read
        ' the sample files of the benchmark folder.
        If (benchmarkflags And 1) <> 0 AndAlso gpumanager IsNot Nothing Then
            ' The test object is kept in a field while it runs. Its parts are reported as part 1,
            ' like the GPU test's.
            Dim cputest As New DecoderCPUTest(globaltimer, gpumanager, dnnbenchmarkpath)
            benchmarkcputest = cputest
            Dim done As New ManualResetEvent(False)
            AddHandler cputest.TestPart, Sub(format As String, resolution As String) neuralbenchmarkparthandler(1, format, resolution)
            AddHandler cputest.Tested, Sub(result As Integer(,))
                                           benchmarkcpumatrix = serializedecodermatrix(result)
                                           done.Set()
                                       End Sub
            cputest.Test()
            ' If Tested never fires within ten minutes, the benchmark goes on and
            ' benchmarkcpumatrix keeps its earlier value.
            done.WaitOne(DECODERTESTTIMEOUT)
        End If
        If (benchmarkflags And 2) <> 0 AndAlso gpumanager IsNot Nothing Then
            ' GPU 0 is the one tested.
            Dim gputest As New DecoderGPUTest(globaltimer, gpumanager, 0, dnnbenchmarkpath)
            benchmarkgputest = gputest
            Dim done As New ManualResetEvent(False)
            AddHandler gputest.TestPart, Sub(format As String, resolution As String) neuralbenchmarkparthandler(1, format, resolution)
            AddHandler gputest.Tested, Sub(result As Integer(,))
                                           benchmarkgpumatrix = serializedecodermatrix(result)
                                           done.Set()
                                       End Sub
            gputest.Test()
            done.WaitOne(DECODERTESTTIMEOUT)
        End If

        ' The network under test is the lowest type on the slot that does not depend on another
        ' network; benchmarktype records which.
        Dim neuralindex As Integer = benchmarkneuralid - 1
        Dim network As NeuralNetwork = Nothing
        If neuralindex >= 0 AndAlso neuralindex < NEURALMAXGPUCOUNT Then
            For t As Integer = 0 To NEURALNETWORKTYPES - 1
                If neuralnetworks(neuralindex, t) IsNot Nothing AndAlso Not NeuralHelper.networkdepends(t) Then
                    network = neuralnetworks(neuralindex, t)
                    benchmarktype = t
                    Exit For
                End If
            Next
        End If

        If network Is Nothing Then
            ' No running network on that slot: -3 as a network that is not running reports.
            neuralbenchmarkedhandler(New NeuralBenchmark(-3))
            Return
        End If
        ' The result arrives later through Benchmarked.
        network.RunBenchmark()
    End Sub

    ''' <summary>
    ''' Decoder counts per format (rows) and resolution (columns).
    ''' </summary>
    Private Function serializedecodermatrix(ByVal result As Integer(,)) As String
        ' Rows are joined with ";" and cells with ",". For example, a 2 x 3 matrix gives
        ' "1,2,3;4,5,6"; Nothing gives "".
        If result Is Nothing Then Return ""
        Dim rows As New List(Of String)
        For r As Integer = 0 To result.GetUpperBound(0)
            Dim cells As New List(Of String)
            For c As Integer = 0 To result.GetUpperBound(1)
                cells.Add(Converter.ToString(result(r, c)))
            Next
            rows.Add(String.Join(",", cells))
        Next
        Return String.Join(";", rows)
    End Function

    Private Sub neuralbenchmarkparthandler(ByVal part As Integer, ByVal format As String, ByVal resolution As String)
        ' Parts are relayed only while a benchmark runs, to the client that started it.
        If Not benchmarkrunning Then Return
        clientcommander.SendCommand(New String() {"neural", "testpart", Converter.ToString(benchmarkneuralid), Converter.ToString(part), format, resolution}, benchmarkcontext)
    End Sub

    Private Sub neuralbenchmarkedhandler(ByVal result As NeuralBenchmark)
        ' The first result ends the run. The flag is cleared after sending, so later results are
        ' dropped.
        If Not benchmarkrunning Then Return
        benchmarkresult = result
        sendbenchmarkresult(benchmarkcontext, benchmarkcpu, benchmarkram, benchmarkdriver, benchmarkosname, benchmarkosbuild, benchmarkbios, benchmarkneuralid, result, benchmarktype, benchmarkcpumatrix, benchmarkgpumatrix)
        benchmarkrunning = False
    End Sub

    Private Sub sendbenchmarkresult(ByVal clientcontext As Short, ByVal cpu As String, ByVal ram As String, ByVal driver As String, ByVal osname As String, ByVal osbuild As String, ByVal bios As String, ByVal neuralid As Integer, ByVal result As NeuralBenchmark, ByVal type As Integer, ByVal cpumatrix As String, ByVal gpumatrix As String)
        ' 18 fields. Field 12 joins CPU, RAM and driver; empty strings replace Nothing values so
        ' every field exists.
        Dim commanditem(17) As String
        commanditem(0) = "neural"
        commanditem(1) = "testresult"
        commanditem(2) = Converter.ToString(neuralid)
        commanditem(3) = Converter.ToString(result.neuralresult)
        commanditem(4) = Converter.ToString(result.cfps)
        commanditem(5) = Converter.ToString(result.fp16)
        commanditem(6) = Converter.ToString(result.int8)
        commanditem(7) = Converter.ToString(result.avdt)
        commanditem(8) = Converter.ToString(result.avit)
        commanditem(9) = Converter.ToString(result.avbs)
        commanditem(10) = Converter.ToString(result.afps)
        commanditem(11) = Converter.ToString(type)
        commanditem(12) = StringHelper.SafeJoin(0, New String() {If(cpu, ""), If(ram, ""), If(driver, "")})
        commanditem(13) = If(osname, "")
        commanditem(14) = If(osbuild, "")
        commanditem(15) = If(bios, "")
        commanditem(16) = If(cpumatrix, "")
        commanditem(17) = If(gpumatrix, "")
        clientcommander.SendCommand(commanditem, clientcontext)
    End Sub

#End Region

End Class
