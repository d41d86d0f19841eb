Imports System.Threading
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports belnotec
Imports solrenor
Imports priraren
Imports selrorex

''' <summary>
''' Device plumbing: device types, resolutions and transports for attachdevice, the per-device
''' event sources (inputs, ping, quality, dynamic and ONVIF events), the custom events and the
''' capture engine.
''' </summary>
Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region " device types "

    ''' <summary>
    ''' Resolves the type of a configured device the same way attachdevice does: 1000000 is a plain
    ''' RTSP source, 999999 and ids of 0 or less are types read from the device itself, all others
    ''' come from the administrator's type list.
    ''' </summary>
    Private Function getdevicetype(ByVal devicerow As MainServerDataSet.DEVICESRow) As MainDeviceType
        If devicerow.devicetypeid = 1000000 Then Return getrtspdevicetype()
        If devicerow.devicetypeid = 999999 OrElse devicerow.devicetypeid <= 0 Then Return getdynamicdevicetype(CShort(devicerow.id))
        Return getstaticdevicetype(devicerow.devicetypeid)
    End Function

    ''' <summary>
    ''' A type from the administrator's DEVICETYPES table. An unknown id gives an ONVIF type with
    ''' no ports, inputs or outputs.
    ''' </summary>
    Private Function getstaticdevicetype(ByVal devicetypeid As Integer) As MainDeviceType
        Dim rows() As MainAdministratorDataSet.DEVICETYPESRow = administratordataset.DEVICETYPES.Select("id=" & Converter.ToString(devicetypeid))
        Dim devicetype As New MainDeviceType With {.typename = "", .friendname = "", .ports = 1}
        If rows.Length = 0 Then Return devicetype
        filldevicetype(devicetype, rows(0))
        Return devicetype
    End Function

    ''' <summary>
    ''' A type the device reported about itself (ONVIF detection), stored per device in DYNAMICTYPES
    ''' under the device id. Without a row the device is a plain ONVIF device.
    ''' </summary>
    Private Function getdynamicdevicetype(ByVal deviceid As Short) As MainDeviceType
        Dim devicetype As New MainDeviceType With {.typename = "ONVIF", .friendname = "ONVIF", .ports = 1}
        Dim rows() As DataRow = serverdataset.DYNAMICTYPES.Select("id=" & Converter.ToString(deviceid))
        If rows.Length > 0 Then filldevicetype(devicetype, rows(0))
        ' Dynamic types are always served through ONVIF.
        devicetype.brandid = 0
        Return devicetype
    End Function

    ''' <summary>
    ''' A plain RTSP source: brand 0 with shared type 1000000, so it gets the raw-URI parser and no
    ''' ONVIF event parser.
    ''' </summary>
    Private Function getrtspdevicetype() As MainDeviceType
        Return New MainDeviceType With {.typename = "RTSP", .friendname = "RTSP", .brandid = 0, .sharedtypeid = 1000000, .ports = 1}
    End Function

    ''' <summary>
    ''' Copies every MainDeviceType field whose column the row carries.
    ''' </summary>
    Private Sub filldevicetype(ByVal devicetype As MainDeviceType, ByVal row As DataRow)
        For Each field As Reflection.FieldInfo In GetType(MainDeviceType).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            Dim value As Object = getoptionalcolumn(row, field.Name)
            If value Is Nothing Then Continue For
            Try
                field.SetValue(devicetype, Convert.ChangeType(value, field.FieldType, Globalization.CultureInfo.InvariantCulture))
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The value of a column the row's table may lack: Nothing when the column is absent or null.
    ''' </summary>
    Private Function getoptionalcolumn(ByVal row As DataRow, ByVal column As String) As Object
        If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return Nothing
        Return row(column)
    End Function

    ''' <summary>
    ''' 0 selects the ONVIF Media service, 1 Media2: Media2 is used when the device type asks for
    ''' it and the device announced a Media2 address.
    ''' </summary>
    Private Function getmediaservice(ByVal deviceid As Short) As Integer
        Dim devicerows() As MainServerDataSet.DEVICESRow = serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid))
        If devicerows.Length = 0 Then Return 0
        If getdevicetype(devicerows(0)).mediaservice = 0 Then Return 0
        Dim addressrows() As MainServerDataSet.DYNAMICADDRESSRow = serverdataset.DYNAMICADDRESS.Select("id=" & Converter.ToString(deviceid))
        If addressrows.Length = 0 OrElse addressrows(0).IsNull("media2service") OrElse addressrows(0).media2service = "" Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' Width and height of a resolution id from the administrator's RESOLUTIONS table, read from
    ''' its width and height columns or from a "WIDTHxHEIGHT" name. Unknown ids leave both as they
    ''' are.
    ''' </summary>
    Private Sub parseresolutionid(ByVal resolutionid As Integer, ByRef width As Short, ByRef height As Short)
        Dim rows() As DataRow = administratordataset.RESOLUTIONS.Select("id=" & Converter.ToString(resolutionid))
        If rows.Length = 0 Then Return
        Dim w As Object = getoptionalcolumn(rows(0), "width")
        Dim h As Object = getoptionalcolumn(rows(0), "height")
        If w IsNot Nothing AndAlso h IsNot Nothing Then
            width = CShort(w)
            height = CShort(h)
            Return
        End If
        Dim name As Object = getoptionalcolumn(rows(0), "name")
        If name Is Nothing Then Return
        Dim parts() As String = CStr(name).ToLowerInvariant().Split("x"c)
        Dim pw, ph As Short
        If parts.Length = 2 AndAlso Short.TryParse(parts(0).Trim(), pw) AndAlso Short.TryParse(parts(1).Trim(), ph) Then
            width = pw
            height = ph
        End If
    End Sub

    ''' <summary>
    ''' The RTP transport for a stream profile; the same rule serves the upload matrix.
    ''' </summary>
    Private Function gettransportfromprofile(ByVal profile As String, ByVal noudp As Boolean) As RTPTransport
        Return zalvatra.cUploadMatrix.gettransportfromprofile(profile, noudp)
    End Function

    ''' <summary>
    ''' A 40-byte BITMAPINFOHEADER for an uncompressed top-down image of 1, 3 or 4 channels; rows
    ''' are padded to 4 bytes as in the locked bitmap.
    ''' </summary>
    Private Function getbitmapinfoheader(ByVal width As Integer, ByVal height As Integer, ByVal channels As Integer) As Byte()
        Dim header(39) As Byte
        Dim stride As Integer = (width * channels + 3) And Not 3
        BitConverter.GetBytes(40).CopyTo(header, 0)
        BitConverter.GetBytes(width).CopyTo(header, 4)
        BitConverter.GetBytes(-height).CopyTo(header, 8)
        BitConverter.GetBytes(CShort(1)).CopyTo(header, 12)
        BitConverter.GetBytes(CShort(channels * 8)).CopyTo(header, 14)
        BitConverter.GetBytes(0).CopyTo(header, 16)
        BitConverter.GetBytes(stride * height).CopyTo(header, 20)
        Return header
    End Function

    ''' <summary>
    ''' The name of one device event source as clients show it: a symbolic name given to the source
    ''' first, then the name of the dynamic, combined, neural or custom event, then a plain text for
    ''' the basic sources.
    ''' </summary>
    Private Function getdevicesourcetext(ByVal deviceid As Short, ByVal devicesource As DEVICESOURCE) As String
        Dim symbolic() As MainServerDataSet.SYMBOLICNAMESRow = serverdataset.SYMBOLICNAMES.Select("deviceid=" & Converter.ToString(deviceid) & " AND nameid=" & Converter.ToString(CInt(devicesource)))
        For i As Integer = 0 To symbolic.Length - 1
            If symbolic(i).group <> "OUTPUT" AndAlso symbolic(i).name <> "" Then Return symbolic(i).name
        Next

        Dim offset As Integer
        If devicesource >= DEVICESOURCE.ONVIFFIRST AndAlso devicesource <= DEVICESOURCE.ONVIFLAST Then
            Dim rows() As MainServerDataSet.DYNAMICEVENTRow = serverdataset.DYNAMICEVENT.Select("deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(devicesource - DEVICESOURCE.ONVIFFIRST + 1))
            If rows.Length > 0 Then Return rows(0).name
        ElseIf SourceHelper.IsComplexSource(devicesource) Then
            Dim rows() As MainServerDataSet.COMPLEXEVENTRow = serverdataset.COMPLEXEVENT.Select("deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(devicesource - DEVICESOURCE.COMPLEXFIRST + 1))
            If rows.Length > 0 Then Return rows(0).name
        ElseIf SourceHelper.IsNeuralSource(devicesource) Then
            Dim rows() As MainServerDataSet.NEURALSOURCERow = serverdataset.NEURALSOURCE.Select("deviceid=" & Converter.ToString(deviceid) & " AND sourceid=" & Converter.ToString(devicesource - DEVICESOURCE.NEURALFIRST + 1))
            If rows.Length > 0 Then Return rows(0).name
        ElseIf SourceHelper.IsCustomSource(devicesource, offset) Then
            Dim rows() As MainAdministratorDataSet.DEVICEEVENTSOURCESRow = administratordataset.DEVICEEVENTSOURCES.Select("id=" & Converter.ToString(devicesource - offset))
            If rows.Length > 0 Then Return rows(0).code
        ElseIf SourceHelper.IsInputSource(devicesource) Then
            Return "Input " & Converter.ToString(SourceHelper.GetInputForSource(devicesource))
        End If

        Select Case devicesource
            Case DEVICESOURCE.BASICMOTION : Return "Motion"
            Case DEVICESOURCE.BASICLOSS : Return "Connection loss"
            Case DEVICESOURCE.BASICQUALITY : Return "Video quality"
            Case DEVICESOURCE.SERVERMOTION : Return "Server motion"
            Case DEVICESOURCE.LPRUNREGISTERED : Return "Plate unregistered"
            Case DEVICESOURCE.LPRWHITELISTED : Return "Plate whitelisted"
            Case DEVICESOURCE.LPRBLACKLISTED : Return "Plate blacklisted"
            Case DEVICESOURCE.LPRUSER1 : Return "Plate list 1"
            Case DEVICESOURCE.LPRUSER2 : Return "Plate list 2"
            Case DEVICESOURCE.SPECIALMANUALRECORDING : Return "Manual recording"
        End Select
        If devicesource >= DEVICESOURCE.USERFIRST AndAlso devicesource <= DEVICESOURCE.USERLAST Then Return "User " & Converter.ToString(devicesource - DEVICESOURCE.USERFIRST + 1)
        Return Converter.ToString(CInt(devicesource))
    End Function

#End Region

#Region " device callbacks "

    ''' <summary>
    ''' TLS check for device connections. Without a certificate policy every certificate passes;
    ''' with one, a certificate with errors passes only when it is the one stored for the device
    ''' (thumbprint or base64 data, in the server's store first, then the administrator's).
    ''' </summary>
    Private Function devicecertificatevalidationcallback(ByVal deviceid As Short, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslpolicyerrors As SslPolicyErrors) As Boolean
        If sslpolicyerrors = SslPolicyErrors.None OrElse servercertpolicy = 0 Then Return True
        If certificate Is Nothing Then Return False

        Dim thumbprint As String = certificate.GetCertHashString()
        Dim rawdata As String = Convert.ToBase64String(certificate.GetRawCertData())
        Dim stored As String = Nothing
        certstorelock.EnterReadLock()
        Try
            If Not servercertstore.TryGetValue(deviceid, stored) Then admincertstore.TryGetValue(deviceid, stored)
        Finally
            certstorelock.ExitReadLock()
        End Try
        If stored Is Nothing Then Return False
        stored = stored.Trim()
        Return String.Compare(stored, thumbprint, True) = 0 OrElse stored = rawdata
    End Function

    ''' <summary>
    ''' The PTZ lock of a device ran out: the camera is free for the next user and for its tour.
    ''' </summary>
    Private Sub ptzunlockdevicecallback(ByVal deviceid As Short)
        If centrallock() = False Then Return
        If basedevicedescriptors(deviceid - 1) IsNot Nothing Then basedevicedescriptors(deviceid - 1).UnlockPTZ()
        centralunlock()
    End Sub

    ''' <summary>
    ''' Text carried in a device's RTSP session (ONVIF metadata) feeds its object parser.
    ''' </summary>
    Private Sub basertspparser1_TextReceived(ByVal deviceid As Short, ByVal text As String)
        baseonvifobjectparsers(deviceid - 1)?.ProvideData(text)
    End Sub

    Private Sub onvifrtspparsers_TextReceived(ByVal deviceid As Short, ByVal text As String)
        baseonvifobjectparsers(deviceid - 1)?.ProvideData(text)
    End Sub

    ''' <summary>
    ''' One shared capture engine serves every capture source (brand 200).
    ''' </summary>
    Private Sub attachcaptureengine()
        captureengine = New CaptureEngine()
    End Sub

#End Region

#Region " event sources "

    ''' <summary>
    ''' Starts or stops the event of one source. A start is only made while the source's schedule
    ''' is significant now (after the source's event delay, if it has one); a start of a running
    ''' timed source restarts its reset time. Combined events that depend on the source are
    ''' reviewed afterwards.
    ''' </summary>
    Private Sub devicesourceeventchange(ByVal eventsourceid As Integer, ByVal start As Boolean, ByVal activesource As Boolean, ByVal data As String, ByVal streamid As Integer, ByVal resettimeoverride As Integer, ByVal detailtext As String, ByVal imagetext As String)
        Dim timedeventsource As EventMainTimer = Nothing
        Dim running As Boolean = eventsourcetimers.TryGetValue(eventsourceid, timedeventsource)

        Dim delaytimer As EventDelayTimer = Nothing
        If eventdelaytimers Is Nothing Then eventdelaytimers = New Dictionary(Of Integer, EventDelayTimer)

        If Not start Then
            ' A stop before the delay ran out means the event never starts.
            If eventdelaytimers.TryGetValue(eventsourceid, delaytimer) Then
                eventdelaytimers.Remove(eventsourceid)
                RemoveHandler delaytimer.StartEvent, AddressOf eventdelaytimerstarthandler
                delaytimer.Close()
            End If
            If Not running Then Return
            eventstopcore(eventsourceid, False)
        ElseIf running Then
            If Not activesource Then timedeventsource.Enabled = True
            Return
        Else
            Dim usermessage As String = ""
            Dim condition, resettime, duration, dynamicsource, extendedhandling, eventdelay, siaalarm As Integer
            Dim hidden As Boolean
            Dim significancy As Integer = getscheduledeventsignificancy(eventsourceid, Now, globaltimer.GetDayIndex(), globaltimer.GetQuarterIndex(), usermessage, condition, resettime, duration, dynamicsource, extendedhandling, eventdelay, hidden, siaalarm)
            If significancy <= 0 Then Return
            If resettimeoverride > 0 Then resettime = resettimeoverride

            Dim siaparams As String = ""
            Dim serverid, deviceid As Short
            Dim devicesource As DEVICESOURCE
            If CommonShared.IsEventSourceDevice(eventsourceid) Then CommonShared.ParseDeviceEventSource(eventsourceid, serverid, deviceid, devicesource)
            If siaalarm > 0 AndAlso deviceid > 0 Then
                Dim descriptor As DeviceDescriptor = If(deviceid >= 1 AndAlso deviceid <= basedevicedescriptors.Length, basedevicedescriptors(deviceid - 1), Nothing)
                If descriptor IsNot Nothing Then siaparams = StringHelper.SafeJoin(0, descriptor.siaaccount, Converter.ToString(descriptor.siadevice), Converter.ToString(siaalarm))
            End If

            ' With an event delay the event starts only if no stop comes within eventdelay seconds;
            ' a repeated start while waiting keeps the first one.
            If eventdelay > 0 Then
                If eventdelaytimers.ContainsKey(eventsourceid) Then Return
                delaytimer = New EventDelayTimer(globaltimer.GetRelativeTimeStamp(), deviceid, devicesource, eventsourceid, significancy, usermessage, resettime, duration, data, activesource, extendedhandling, hidden, streamid, siaparams, "", detailtext, imagetext, "")
                AddHandler delaytimer.StartEvent, AddressOf eventdelaytimerstarthandler
                eventdelaytimers.Add(eventsourceid, delaytimer)
                delaytimer.Run(eventdelay)
                Return
            End If

            eventstartcore(Now, eventsourceid, significancy, usermessage, resettime, duration, data, activesource, extendedhandling, hidden, streamid, siaparams, "", detailtext, imagetext)
        End If

        managecomplexsources(eventsourceid, False, False)
    End Sub

    ''' <summary>
    ''' The event delay of a source ran out without a stop: the event starts with what was given
    ''' at its start.
    ''' </summary>
    Private Sub eventdelaytimerstarthandler(ByVal sender As EventDelayTimer, ByVal delaystate As EventDelayState)
        If centrallock() = False Then Return
        Try
            Dim current As EventDelayTimer = Nothing
            If eventdelaytimers.TryGetValue(delaystate.delayeventsourceid, current) AndAlso current Is sender Then
                eventdelaytimers.Remove(delaystate.delayeventsourceid)
                RemoveHandler sender.StartEvent, AddressOf eventdelaytimerstarthandler
                sender.Close()
                If Not eventsourcetimers.ContainsKey(delaystate.delayeventsourceid) Then
                    eventstartcore(Now, delaystate.delayeventsourceid, delaystate.delaysignificancy, delaystate.delayusermessage, delaystate.delayresettime, delaystate.delayduration, delaystate.delaydata, delaystate.delayactivesource, delaystate.delayextendedhandling, delaystate.delayhidden, delaystate.delaystreamid, delaystate.delaysiaparams, delaystate.delayuuid, delaystate.delaydetailtext, delaystate.delayimagetext, delaystate.delayparams)
                    managecomplexsources(delaystate.delayeventsourceid, False, False)
                End If
            End If
        Finally
            centralunlock()
        End Try
    End Sub

    ''' <summary>
    ''' Watches the inputs whose event source is significant now and stops the events of the
    ''' others.
    ''' </summary>
    Private Sub manageinputsources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal devicetype As MainDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short = CShort(devicerow.id)
        Dim addinputs As New List(Of Integer)
        Dim removeinputs As New List(Of Integer)
        For input As Integer = 1 To Math.Min(devicetype.inputs, 8)
            Dim eventsourceid As Integer = CommonShared.GetDeviceEventSource(serverrealid, deviceid, SourceHelper.GetSourceForInput(input))
            If getsourcesignificancy(eventsourceid, day, quarter) > 0 Then
                addinputs.Add(input)
            Else
                removeinputs.Add(input)
                devicesourceeventchange(eventsourceid, False, True, "", 0, 0, "", "")
            End If
        Next
        baseioparsers(deviceid - 1)?.UpdateInputs(addinputs, removeinputs)
    End Sub

    ''' <summary>
    ''' The reachability ping runs while the connection-loss source is significant.
    ''' </summary>
    Private Sub managepingsources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short = CShort(devicerow.id)
        If baseippings(deviceid - 1) Is Nothing Then Return
        Dim eventsourceid As Integer = CommonShared.GetDeviceEventSource(serverrealid, deviceid, DEVICESOURCE.BASICLOSS)
        If getsourcesignificancy(eventsourceid, day, quarter) > 0 Then
            baseippings(deviceid - 1).Start()
        Else
            baseippings(deviceid - 1).Stop()
            devicesourceeventchange(eventsourceid, False, True, "", 0, 0, "", "")
        End If
    End Sub

    ''' <summary>
    ''' The primary stream's parsers check the picture quality while the quality source is
    ''' significant, at the level its event source row holds as condition; 0 stops the check.
    ''' </summary>
    Private Sub managequalitysources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short = CShort(devicerow.id)
        Dim eventsourceid As Integer = CommonShared.GetDeviceEventSource(serverrealid, deviceid, DEVICESOURCE.BASICQUALITY)
        Dim condition As Integer
        Dim level As Integer = 0
        If getsourcesignificancy(eventsourceid, day, quarter, condition) > 0 Then level = condition
        basemjpegparsers(deviceid - 1, 0)?.WatchQuality(level)
        basertspparsers(deviceid - 1, 0)?.WatchQuality(level)
        baseonvifrtspparsers(deviceid - 1, 0)?.WatchQuality(level)
        If level <= 0 Then devicesourceeventchange(eventsourceid, False, True, "", 0, 0, "", "")
    End Sub

    ''' <summary>
    ''' Topic events of devices with an RTSP event stream (Axis): the stream subscribes to the
    ''' topics of the device's dynamic events that are significant now.
    ''' </summary>
    Private Sub managedynamicsources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal devicetype As MainDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short = CShort(devicerow.id)
        If basedynamiceventparsers(deviceid - 1) Is Nothing Then Return
        Dim realsources As List(Of DynamicDataSource) = builddynamicstores(deviceid, day, quarter)
        Dim topics As New List(Of String)
        For Each source As DynamicDataSource In realsources
            For Each dynamicsource As DynamicEventSource In {source.dynamicstartsource, source.dynamicstopsource}
                If dynamicsource IsNot Nothing AndAlso Not topics.Contains(dynamicsource.realname) Then topics.Add(dynamicsource.realname)
            Next
        Next
        basedynamiceventparsers(deviceid - 1).Subscribe(topics.ToArray())
    End Sub

    ''' <summary>
    ''' Events of devices whose event parser reports every event (ONVIF, Wisenet): only the
    ''' significant dynamic events are matched in eventparsernotifyhandler.
    ''' </summary>
    Private Sub manageonvifsources(ByVal devicerow As MainServerDataSet.DEVICESRow, ByVal devicetype As MainDeviceType, ByVal day As Integer, ByVal quarter As Integer)
        Dim deviceid As Short = CShort(devicerow.id)
        If baseeventparsers(deviceid - 1) Is Nothing Then Return
        builddynamicstores(deviceid, day, quarter)
    End Sub

    ''' <summary>
    ''' Rebuilds the device's dynamic event lists from its DYNAMICEVENT rows: every defined event in
    ''' the full store, the ones significant now in the real store. Events that left the real store
    ''' are stopped. A row's start and stop sources are serialized DynamicEventSource texts; without
    ''' them the event's name is the topic that starts it.
    ''' </summary>
    Private Function builddynamicstores(ByVal deviceid As Short, ByVal day As Integer, ByVal quarter As Integer) As List(Of DynamicDataSource)
        Dim fullsources As New List(Of DynamicDataSource)
        Dim realsources As New List(Of DynamicDataSource)
        Dim rows() As MainServerDataSet.DYNAMICEVENTRow = serverdataset.DYNAMICEVENT.Select("deviceid=" & Converter.ToString(deviceid))
        For Each row As MainServerDataSet.DYNAMICEVENTRow In rows
            Dim source As New DynamicDataSource(row.name)
            source.dynamicsourceid = CommonShared.GetDeviceEventSource(serverrealid, deviceid, CType(DEVICESOURCE.ONVIFFIRST + row.sourceid - 1, DEVICESOURCE))
            Dim starttext As Object = getoptionalcolumn(row, "startsource")
            Dim stoptext As Object = getoptionalcolumn(row, "stopsource")
            Dim include As Object = getoptionalcolumn(row, "include")
            source.dynamicstartsource = If(starttext IsNot Nothing AndAlso CStr(starttext) <> "", DynamicEventSource.Deserialize(CStr(starttext)), New DynamicEventSource With {.realname = row.name})
            If stoptext IsNot Nothing AndAlso CStr(stoptext) <> "" Then source.dynamicstopsource = DynamicEventSource.Deserialize(CStr(stoptext))
            If include IsNot Nothing Then source.dynamicinclude = CInt(include)
            source.dynamicstartsource?.Compile(True, True)
            source.dynamicstopsource?.Compile(True, True)
            fullsources.Add(source)
            If getsourcesignificancy(source.dynamicsourceid, day, quarter) > 0 Then
                realsources.Add(source)
            Else
                devicesourceeventchange(source.dynamicsourceid, False, True, "", 0, 0, "", "")
            End If
        Next
        dynamicfulleventstore(deviceid) = fullsources
        dynamicrealeventstore(deviceid) = realsources
        Return realsources
    End Function

    ''' <summary>
    ''' Schedule significancy of a source at the given day and quarter (-1 for an unknown source).
    ''' </summary>
    Private Function getsourcesignificancy(ByVal eventsourceid As Integer, ByVal day As Integer, ByVal quarter As Integer, Optional ByRef condition As Integer = 0) As Integer
        Dim resettime, duration, dynamicsource, extendedhandling, eventdelay, siaalarm As Integer
        Dim hidden As Boolean
        Return getscheduledeventsignificancy(eventsourceid, Now, day, quarter, Nothing, condition, resettime, duration, dynamicsource, extendedhandling, eventdelay, hidden, siaalarm)
    End Function

    ''' <summary>
    ''' An event reported by a device's event parser: every significant dynamic event whose start
    ''' source it fits starts (held until its stop source arrives, if it has one), and every one whose
    ''' stop source it fits stops. The event's serialized text goes along as data.
    ''' </summary>
    Private Sub eventparsernotifyhandler(ByVal deviceid As Short, ByVal source As DynamicEventSource)
        If source Is Nothing OrElse centrallock() = False Then Return
        Try
            Dim realsources As List(Of DynamicDataSource) = Nothing
            If Not dynamicrealeventstore.TryGetValue(deviceid, realsources) Then Return
            For Each dynamicsource As DynamicDataSource In realsources
                If dynamicsource.dynamicstopsource IsNot Nothing AndAlso dynamiceventfits(dynamicsource.dynamicstopsource, source) Then
                    devicesourceeventchange(dynamicsource.dynamicsourceid, False, True, "", 0, 0, "", "")
                ElseIf dynamiceventfits(dynamicsource.dynamicstartsource, source) Then
                    devicesourceeventchange(dynamicsource.dynamicsourceid, True, dynamicsource.dynamicstopsource IsNot Nothing, source.Serialize(), 0, 0, "", "")
                End If
            Next
        Finally
            centralunlock()
        End Try
    End Sub

    ''' <summary>
    ''' A reported event fits a defined one when the topic is the same and every item the
    ''' definition names is present with a value that passes its check.
    ''' </summary>
    Private Function dynamiceventfits(ByVal definition As DynamicEventSource, ByVal reported As DynamicEventSource) As Boolean
        If definition Is Nothing OrElse String.Compare(definition.realname, reported.realname, True) <> 0 Then Return False
        Return dynamicitemsfit(definition.sourcestore, reported.sourcestore) AndAlso dynamicitemsfit(definition.datastore, reported.datastore)
    End Function

    Private Function dynamicitemsfit(ByVal definition As Dictionary(Of String, DynamicEventItem), ByVal reported As Dictionary(Of String, DynamicEventItem)) As Boolean
        For Each item As KeyValuePair(Of String, DynamicEventItem) In definition
            ' An item without a value only names the item and accepts any value.
            If item.Value.dynamicvalue Is Nothing OrElse item.Value.dynamicvalue = "" Then Continue For
            Dim reporteditem As DynamicEventItem = Nothing
            If Not reported.TryGetValue(item.Key, reporteditem) Then Return False
            If Not item.Value.Check(reporteditem) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' A custom event by code (e.g. "TRANSACT", "ATSBUTTON3"): every custom source of the
    ''' administrator's DEVICEEVENTSOURCES list with that code is started (status 1) or stopped
    ''' (status 0) on the device.
    ''' </summary>
    Private Sub customeventhandlercode(ByVal status As Integer, ByVal deviceid As Short, ByVal code As String, ByVal data As String, ByVal activesource As Boolean, ByVal streamid As Integer)
        Dim rows() As MainAdministratorDataSet.DEVICEEVENTSOURCESRow = administratordataset.DEVICEEVENTSOURCES.Select("code='" & code.Replace("'", "''") & "'")
        For i As Integer = 0 To rows.Length - 1
            Dim source As DEVICESOURCE
            If rows(i).id <= 50 Then
                source = DEVICESOURCE.CUSTOMFIRST + rows(i).id - 1
            Else
                source = DEVICESOURCE.CUSTOMFIRST2 + rows(i).id - 51
            End If
            customeventhandlersource(status, deviceid, source, streamid, data, activesource, 0, "", "")
        Next
    End Sub

    ''' <summary>
    ''' Starts (status 1) or stops (status 0) the event of one custom source of a device. A positive
    ''' resettime replaces the source's stored reset time.
    ''' </summary>
    Private Sub customeventhandlersource(ByVal status As Integer, ByVal deviceid As Short, ByVal source As DEVICESOURCE, ByVal streamid As Integer, ByVal data As String, ByVal activesource As Boolean, ByVal resettime As Integer, ByVal detailtext As String, ByVal imagetext As String)
        If basedevicedescriptors Is Nothing OrElse deviceid < 1 OrElse deviceid > basedevicedescriptors.Length OrElse basedevicedescriptors(deviceid - 1) Is Nothing Then Return
        Dim eventsourceid As Integer = CommonShared.GetDeviceEventSource(serverrealid, deviceid, source)
        devicesourceeventchange(eventsourceid, status <> 0, activesource, data, streamid, resettime, detailtext, imagetext)
    End Sub

#End Region

End Class
