' Defines part of a Windows service that tears down its subsystems and builds the per-device media
' chain for each configured device. The detach helpers stop timers, remove event handlers before
' closing each object, and close database objects and engines, so they can run even when only part
' of the state was built. attachdevice resolves a device type from the device row and makes sure
' the device has a descriptor. It then attaches parsers, PTZ, IO, tours, event, meta and edge
' pieces in a fixed order and finishes with updatedevice and the neural preparation.
' attachfirstmediaparser picks one stream parser for slot 0 of the device: capture, file, HTTP
' MJPEG, RTSP or ONVIF RTSP, with optional audio and ONVIF object parsers. Every per-device array
' is indexed by deviceid - 1, and every parser receives the shared globaltimer.
#Region "imports"

Imports System.Xml.XPath
Imports System.Threading
Imports System.ServiceProcess
Imports belnotec
Imports belsarel
Imports pelbera
Imports seltanex
Imports selrorex.URLHelper
Imports jalderex
Imports pelverex
Imports solrenor
Imports System.Runtime.InteropServices
Imports selrorex
Imports selrorex.RTSPExtensions
Imports System.Drawing
Imports privaza
Imports privaza.MediaRecorder
Imports priraren
Imports System.Management
Imports talrito.BackgroundModel
Imports talrito.BackgroundModel.BackgroundModel
Imports atsonvif
Imports atsonvif.ONVIFTransaction
Imports atsonvif.ONVIFTransTopic
Imports talrito.FibaroDetector
Imports System.IO
Imports talrito.NeuralBase
Imports talrito.NeuralBase.NeuralEngine
Imports talrito.VehicleReID
Imports System.Web.Services.Protocols
Imports drasario.LPRReader
Imports dalbemex
Imports System.Collections.Generic
Imports belnotec.eComparison
Imports talrito.MetaDetector
Imports talrito
Imports atsonvif.ONVIFAudioBackChannel
Imports System.Threading.Thread

#End Region

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase


#Region "Declarations"

    'constants

    'default fake mjpeg path

    'attached data variables

    'connection processing variables

    'general timers

    'media recorders and engines

    'mainchannel selected connections

    'virtual server for tcpdataforwarding

    'custom vars

#End Region

#Region "Detachment Helpers"

    ''' <summary>
    ''' Removes the connectionhandler subscription before Close, so the provider cannot raise
    ''' VerifiedConnection into the service while or after it closes. Unlike the other helpers it
    ''' has no Nothing check, so it expects connectionprovider to have been created.
    ''' </summary>
    Private Sub detachconnectionprovider()

        RemoveHandler Me.connectionprovider.VerifiedConnection, AddressOf connectionhandler
        Me.connectionprovider.Close()

    End Sub

    ''' <summary>
    ''' Does nothing when no client commander was created, so it can run during shutdown of a
    ''' partially started service.
    ''' </summary>
    Private Sub detachclientcommander()

        If Not (Me.clientcommander Is Nothing) Then Me.clientcommander.Close()

    End Sub

    ''' <summary>
    ''' Runs through the five recorder slots, 0 to 4. Each recorder has all seven of its handlers
    ''' removed before Close, so that closing it cannot call back into the service. The recorder
    ''' interface provider is closed only after every recorder.
    ''' </summary>
    Private Sub detachrecorders()

        Dim n As Integer

        'detach recorders
        For n = 0 To 4

            ' Empty slots are skipped, so a server with fewer than five configured recorders still
            ' detaches cleanly.
            If Not (Me.recorders(n) Is Nothing) Then

                RemoveHandler Me.recorders(n).DiskStatus, AddressOf recorderdiskstatushandler
                RemoveHandler Me.recorders(n).VerifyTimestamp, AddressOf recorderverifytimestamphandler
                RemoveHandler Me.recorders(n).RecordEvent, AddressOf recorderrecordeventhandler
                RemoveHandler Me.recorders(n).MediaStoreAttaching, AddressOf recordermediastoreattachinghandler
                RemoveHandler Me.recorders(n).MediaStoreRemoving, AddressOf recordermediastoreremovinghandler
                RemoveHandler Me.recorders(n).MediaStoreCreated, AddressOf recordermediastorecreatedhandler
                RemoveHandler Me.recorders(n).MediaStoreDeleted, AddressOf recordermediastoredeletedhandler

                ' Close comes after the RemoveHandler calls. Closing first could deliver disk or
                ' media store events to handlers of a service that is already shutting down.
                Me.recorders(n).Close()

            End If

        Next n

        ' Closed after the recorders and only when it was created.
        If Not (Me.recorderinterfaceprovider Is Nothing) Then Me.recorderinterfaceprovider.Close()

    End Sub

    ''' <summary>
    ''' Closes the virtual server used for TCP data forwarding, if one was created.
    ''' </summary>
    Private Sub detachvirtualserver()

        If Me.virtualserver IsNot Nothing Then Me.virtualserver.Close()

    End Sub

    ''' <summary>
    ''' Closes the network manager only when it exists.
    ''' </summary>
    Private Sub detachnetmanager()

        If Me.netmanager IsNot Nothing Then Me.netmanager.Close()

    End Sub

    ''' <summary>
    ''' Stops and disposes the heartbeat and dataset timers. Each is a System.Threading.Timer, so it
    ''' is first changed to Infinite due time and period, which cancels pending callbacks, and only
    ''' then disposed.
    ''' </summary>
    Private Sub detachspecialtimers()

        If Me.heartbeattimer IsNot Nothing Then

            ' Change with Infinite for both values prevents new callbacks from being queued. A
            ' callback that is already running can still finish after this call.
            Me.heartbeattimer.Change(Timeout.Infinite, Timeout.Infinite)
            Me.heartbeattimer.Dispose()

        End If

        If Me.datasettimer IsNot Nothing Then

            Me.datasettimer.Change(Timeout.Infinite, Timeout.Infinite)
            Me.datasettimer.Dispose()
            ' Reset to -1 together with the disposal, so this interval no longer describes a live
            ' dataset timer.
            Me.datasetdueinterval = -1

        End If

    End Sub

    ''' <summary>
    ''' Uses the same stop-then-dispose sequence for the complex floating timer and the periodic
    ''' timer. The global timer is a different kind of object with Quarter and Alarm events, so its
    ''' handlers are removed before its Close.
    ''' </summary>
    Private Sub detachtimers()

        'detach  timers
        If Not (Me.complexfloatingtimer Is Nothing) Then

            ' Stopping the timer before Dispose keeps a due callback from starting against state
            ' that is being torn down.
            Me.complexfloatingtimer.Change(Timeout.Infinite, Timeout.Infinite)
            Me.complexfloatingtimer.Dispose()

        End If

        If Not (Me.periodictimer Is Nothing) Then

            Me.periodictimer.Change(Timeout.Infinite, Timeout.Infinite)
            Me.periodictimer.Dispose()

        End If

        If Not (Me.globaltimer Is Nothing) Then

            ' Handlers are removed first so that a quarter or alarm tick during Close does not run
            ' service code.
            RemoveHandler Me.globaltimer.Quarter, AddressOf timerquarterhandler
            RemoveHandler Me.globaltimer.Alarm, AddressOf timeralarmhandler
            Me.globaltimer.Close()

        End If

    End Sub

    ''' <summary>
    ''' Disposes the administrator watchdog if it was created. No stop step precedes the Dispose
    ''' here.
    ''' </summary>
    Private Sub detachadministratorwatchdog()

        If Not (Me.administratorwatchdog Is Nothing) Then

            Me.administratorwatchdog.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Closes the server, meta and control data objects and then the five record data slots 0 to 4.
    ''' Each one is checked for Nothing, so partially initialised data can be closed in any
    ''' combination.
    ''' </summary>
    Private Sub detachdbdata()

        Dim n As Integer

        If Not (Me.serverdata Is Nothing) Then Me.serverdata.Close()
        If Not (Me.metadata Is Nothing) Then Me.metadata.Close()
        If Not (Me.controldata Is Nothing) Then Me.controldata.Close()
        For n = 0 To 4
            If Not (Me.recorddata(n) Is Nothing) Then Me.recorddata(n).Close()
        Next

    End Sub

    ''' <summary>
    ''' The capture engine exists only after a brand 200 device has been attached, because
    ''' attachfirstmediaparser creates it lazily, so it may be Nothing here.
    ''' </summary>
    Private Sub detachcaptureengine()

        If Me.captureengine IsNot Nothing Then Me.captureengine.Close()

    End Sub

    ''' <summary>
    ''' Builds everything for one device row, with deviceid = devicerow.id used as a 1-based slot
    ''' (deviceid - 1) in the per-device arrays. Level 1 attaches the media, object, matrix, PTZ,
    ''' IO, ping, tour, event, meta engine and edge parts. Level 2 adds the transaction connector
    ''' and backup settings. updatedevice then applies the configuration using the global timer's
    ''' current day and quarter indexes, and neural zones and sources are prepared last. transactrow
    ''' and backup may be Nothing. globaltimer must already exist, because updatedevice and every
    ''' parser read it.
    ''' </summary>
    Private Sub attachdevice(ByVal devicerow As MainServerDataSet.DEVICESRow,
                             ByVal streamrow As MainServerDataSet.STREAMSRow,
                             ByVal secondstreamrow As MainServerDataSet.SECONDSTREAMRow,
                             ByVal audiodevicerow As MainServerDataSet.DEVICESRow,
                             ByVal audiodevicetype As MainDeviceType,
                             ByVal dynamicaddressrow As MainServerDataSet.DYNAMICADDRESSRow,
                             ByVal transactrow As MainServerDataSet.TRANSACTRow,
                             ByVal objectdatarows() As MainServerDataSet.OBJECTDATARow,
                             ByVal backup As BackupDescriptor)

        ' ptzdeviceid is Int16 so that it matches deviceid when it is stored as the paired PTZ
        ' device.
        Dim deviceid, ptzdeviceid As Int16
        Dim devicetype As MainDeviceType

        'unpack devicerow values
        deviceid = CShort(devicerow.id)
        ' Selects how the device type is resolved. 1000000 uses the RTSP type. 999999, and any id
        ' of 0 or below, resolve a dynamic type by device id. Any other positive value is a static
        ' lookup. For example, a row with devicetypeid 999999 and id 7 calls
        ' getdynamicdevicetype(7).
        If devicerow.devicetypeid > 0 Then

            If devicerow.devicetypeid = 1000000 Then

                ' The special id 1000000 does not depend on the device id.
                devicetype = Me.getrtspdevicetype()

            ElseIf devicerow.devicetypeid = 999999 Then

                ' The dynamic lookup is keyed by the device id, not by the type id.
                devicetype = Me.getdynamicdevicetype(deviceid)

            Else

                ' Ordinary positive type ids are passed through unchanged to the static lookup.
                devicetype = Me.getstaticdevicetype(devicerow.devicetypeid)

            End If

        Else

            ' Ids of 0 or below take the same dynamic path as 999999, using the row id.
            devicetype = Me.getdynamicdevicetype(CShort(devicerow.id))

        End If

        'creates the basedevicedescriptor for each primary device (no paired) as required
        If Me.basedevicedescriptors(deviceid - 1) Is Nothing Then

            ' A descriptor is created only when the slot is empty, so a re-attach keeps the
            ' existing descriptor and whatever state it holds. The resolved brand and the raw
            ' devicetypeid from the row are stored, together with the PTZ unlock callback.
            Me.basedevicedescriptors(deviceid - 1) = New DeviceDescriptor(devicetype.brandid,
                                                                          devicerow.devicetypeid,
                                                                          deviceid,
                                                                          AddressOf ptzunlockdevicecallback)

        End If

        'updates the siadescriptor (if the server is restarting the siaaccount and siadevice may have been modified and the siadescriptor has to be readjusted to its original values)
        Me.basedevicedescriptors(deviceid - 1).siaaccount = devicerow.siaaccount
        ' siaaccount and siadevice are copied again on every attach, even when the descriptor
        ' already existed, so a restart restores the row's values over any changed ones.
        Me.basedevicedescriptors(deviceid - 1).siadevice = devicerow.siadevice

        'Level 1
        'attach the primary parser
        Me.attachfirstmediaparser(devicerow, streamrow, devicetype, audiodevicerow, audiodevicetype, dynamicaddressrow)

        'attach the secondary parser
        If streamrow.secondstream = 1 Then attachsecondmediaparser(devicerow, streamrow, secondstreamrow, devicetype, audiodevicerow, audiodevicetype, dynamicaddressrow)

        'attach the object parser
        attachobjectdata(deviceid, objectdatarows)

        'updates the corresponding channel matrix
        attachmatrixchannel(devicerow, streamrow, secondstreamrow, devicetype)

        'PTZ ; if the device declares PTZ also attach a possible second PTZ based on the detailoffset
        If devicerow.ptz = 1 Then

            ' The PTZ driver receives the backup descriptor, which may be Nothing, along with the
            ' dynamic address row.
            attachptzdriver(devicerow, streamrow, devicetype, dynamicaddressrow, backup)

            'if detailoffset non zero, the paired ptz device is set
            If devicerow.detailoffset <> 0 Then

                ' The paired PTZ device is this device's id shifted by detailoffset. Device 3 with
                ' offset 2 pairs with device 5. Device 3 with offset -5 gives -2, which the next
                ' check rejects.
                ptzdeviceid = CShort(deviceid + devicerow.detailoffset)
                ' Only ids within 1 to MAXDEVICES are stored. Otherwise the descriptor keeps
                ' whatever ptzdeviceid it already had.
                If ptzdeviceid >= 1 AndAlso ptzdeviceid <= MAXDEVICES Then Me.basedevicedescriptors(deviceid - 1).ptzdeviceid = ptzdeviceid

            End If

        End If

        'if the device declares port, inputs or outputs attach a port and the possible io; also attach ipping processing if required
        If devicerow.port = 1 Then

            ' The IO parser is attached only when the type declares at least one input or output.
            ' For example, 0 inputs and 2 outputs still qualifies.
            If devicetype.inputs + devicetype.outputs > 0 Then attachioparser(devicerow, devicetype, dynamicaddressrow)
            ' IP ping processing is attached for every device whose port flag is 1, whether or not
            ' it has IO.
            attachipping(devicerow)

        End If

        'if the device has predefined tours attach
        If devicerow.tourid > 0 Then attachtour(devicerow)

        'event parser
        attacheventparser(devicerow, streamrow, devicetype, dynamicaddressrow)

        'custom engines
        attachmetaengines(deviceid)

        'attach edge synchronization
        If devicerow.syncedge = 1 Then attachedgestorage(devicerow, streamrow, dynamicaddressrow, devicetype, If(backup Is Nothing, Nothing, backup.edgedownloadstore))

        'Level 2
        'attach transactional data
        If Not (transactrow Is Nothing) Then attachdataconnector(deviceid, transactrow)

        'backup settings
        If backup IsNot Nothing Then setbackupdescriptor(Me.basedevicedescriptors(deviceid - 1), backup)

        'finally set the configuration parameters for the device
        updatedevice(devicerow, streamrow, secondstreamrow, devicetype, Me.globaltimer.GetDayIndex, Me.globaltimer.GetQuarterIndex)

        'attach neural zones
        prepareneuralzones(devicerow)

        'attach neural sources
        prepareneuralsources(devicerow, streamrow)

    End Sub

    ''' <summary>
    ''' Creates the primary stream parser, in stream slot 0, for one device. Brands 200 and above
    ''' are handled first and return early. For network devices, the stream's media type chooses
    ''' between HTTP MJPEG (type 1), URIs composed per brand (2, 3, 4, 5, 99), and ONVIF or
    ''' shared-link RTSP (0, 100). Other media types attach nothing. Ping and quality metadata from
    ''' any network parser go to metadatahandlerasync.
    ''' </summary>
    Private Sub attachfirstmediaparser(ByVal devicerow As MainServerDataSet.DEVICESRow,
                                       ByVal streamrow As MainServerDataSet.STREAMSRow,
                                       ByVal devicetype As MainDeviceType,
                                       ByVal audiodevicerow As MainServerDataSet.DEVICESRow,
                                       ByVal audiodevicetype As MainDeviceType,
                                       ByVal dynamicaddressrow As MainServerDataSet.DYNAMICADDRESSRow)

        ' v1, v2 and v3 carry maxbitrate, bitratepriority and rotation from the stream row. v1 is
        ' also the rate passed in KB to the capture parser, multiplied by 1024.
        Dim streamcode, frameratecode, v1, v2, v3 As Integer
        Dim deviceid As Int16
        Dim address, user, pwd, profile, token As String
        Dim remoteport, localport As Integer
        ' qi and qj stay 0 unless the stream row has a positive resolution id.
        Dim qi, qj As Int16
        Dim audio, isrtsp As Boolean
        Dim transport As RTPTransport
        Dim rtspchromeextension As Integer

        deviceid = CShort(devicerow.id)
        address = devicerow.address
        user = devicerow.username
        pwd = devicerow.password
        remoteport = devicerow.port
        audio = devicerow.audiomode > 0

        ' A separate audio device is used only when the camera's own audio is off. For example,
        ' audiomode 0 with an audio row gives True, while audiomode 2 ignores the audio row.
        ' Because of this, the own-audio and audio-device branches below never both write the
        ' audio slot.
        Dim hasaudiodevice As Boolean = audiodevicerow IsNot Nothing AndAlso Not audio

        If streamrow.resolutionid > 0 Then

            ' Splits the resolution id into the two dimension values that are later given to
            ' InjectCustomParams.
            parseresolutionid(streamrow.resolutionid, qi, qj)

        End If

        frameratecode = streamrow.framerate
        streamcode = streamrow.compression
        profile = streamrow.profile
        ' localport holds streamrow.bitrate, not a port. It reaches only the brand 1 URI composer.
        localport = streamrow.bitrate
        v1 = streamrow.maxbitrate
        v2 = streamrow.bitratepriority
        v3 = streamrow.rotation

        'virtualserver
        Dim istunneled As Integer = streamrow.virtual
        ' The stream token is used only by the ONVIF RTSP parser in the media type 0 and 100
        ' branch.
        token = streamrow.token

        ' Brands from 200 upward never reach the network code. 200 uses the capture engine, 202
        ' reads a file source, and every other brand above 200 attaches nothing. Case Is > 200
        ' comes after 200 and 202, and Select Case takes the first match, so those two keep their
        ' own handling.
        Select Case devicetype.brandid

            '---------------------------------------------------------------------------------------------
            ' capture engine processing
            '---------------------------------------------------------------------------------------------
            Case 200

                'system required only once
                If Me.captureengine Is Nothing Then attachcaptureengine()

                'attach to base parser
                Me.basecaptureparsers(deviceid - 1, 0) = New CaptureParser(deviceid, 0, address, frameratecode, v1 * 1024, Me.captureengine.Status)

                'modify the timer
                Me.basecaptureparsers(deviceid - 1, 0).SetTimer(Me.globaltimer)
                ' The return keeps capture devices out of the RTSP and MJPEG setup, which would
                ' need a network address.
                Return

            ' The file parser reuses usessl and the password field from the device row as
            ' constructor arguments, together with the audio flag.
            Case 202

                ' Unlike the capture parser, the file parser receives the global timer directly in
                ' its constructor.
                Me.basefileparsers(deviceid - 1, 0) = New FileParser(Me.globaltimer, deviceid, 0, address, devicerow.usessl, pwd, audio)
                Return

            ' Brands above 200 other than 200 and 202 return here with no media parser.
            Case Is > 200

                ' Ends the method for these brands before the network port handling.
                Return

        End Select

        'processing of non-capture devices
        Dim temp As String = ""
        Dim rtspport As Integer = CommonShared.GetNetworkPort(address, temp)
        temp = "rtsp://" + temp

        ' A result of 0 falls back to port 80.
        If rtspport = 0 Then rtspport = 80


        ' primary substream
        Select Case streamrow.mediatypeid

            '---------------------------------------------------------------------------------------------
            ' live jpeg format processing
            '---------------------------------------------------------------------------------------------
            Case 1

                ' For live JPEG, isrtsp True means the HTTP MJPEG parser path is taken. Only brand
                ' 6 sets it False, which sends it to the RTSP code further down.
                isrtsp = True

                'creates a new audioparser if there is
                If audio Then

                    ' The camera's own audio parser depends on the brand. Brands not listed get no
                    ' audio parser even when audiomode is on.
                    Select Case devicetype.brandid

                        ' Brand 1 cameras get their own audio parser, built with the device row's
                        ' address and credentials.
                        Case 1

                            Me.baseaudioparsers(deviceid - 1, 0) = New cAxisAudioParser(devicerow.address,
                                                                                        devicerow.username,
                                                                                        devicerow.password,
                                                                                        sServer.DEVICETIMEOUT,
                                                                                        devicerow.usessl,
                                                                                        deviceid, 0,
                                                                                        AddressOf devicecertificatevalidationcallback,
                                                                                        Me.globaltimer)

                        ' Brand 4 uses the same constructor arguments with its own audio parser
                        ' class.
                        Case 4

                            Me.baseaudioparsers(deviceid - 1, 0) = New cSanyoAudioParser(devicerow.address,
                                                                                         devicerow.username,
                                                                                         devicerow.password,
                                                                                         sServer.DEVICETIMEOUT,
                                                                                         devicerow.usessl,
                                                                                         deviceid, 0,
                                                                                         AddressOf devicecertificatevalidationcallback,
                                                                                         Me.globaltimer)

                        ' Brand 5 chooses between two audio parser classes by the device type name
                        ' prefix. The second class is later linked to the matching MJPEG parser.
                        Case 5

                            'Panasonic + HCM735: there are two different audio parsers depending on the version. The cPanasonicAudioParser2 handles audio as if it were rtsp and the
                            'monitor handles the monitor control at the same data connection. The old audioparser opens a different data connection and handles the audio only

                            If Not devicetype.typename.StartsWith("BB-HCM7", StringComparison.OrdinalIgnoreCase) Then

                                ' Used for brand 5 types whose name does not start with the
                                ' prefix.
                                Me.baseaudioparsers(deviceid - 1, 0) = New cPanasonicAudioParser(devicerow.address,
                                                                                                 devicerow.username,
                                                                                                 devicerow.password,
                                                                                                 sServer.DEVICETIMEOUT,
                                                                                                 devicerow.usessl,
                                                                                                 deviceid, 0,
                                                                                                 AddressOf devicecertificatevalidationcallback,
                                                                                                 Me.globaltimer)

                            Else

                                ' Used for the prefixed brand 5 types. The link made after the
                                ' MJPEG parser is created depends on this exact type.
                                Me.baseaudioparsers(deviceid - 1, 0) = New cPanasonicAudioParser2(devicerow.address,
                                                                                                  devicerow.username,
                                                                                                  devicerow.password,
                                                                                                  sServer.DEVICETIMEOUT,
                                                                                                  devicerow.usessl,
                                                                                                  deviceid, 0,
                                                                                                  AddressOf devicecertificatevalidationcallback,
                                                                                                  Me.globaltimer)

                            End If

                        ' Only device type 10001 of brand 100 gets an own-audio parser on this
                        ' path.
                        Case 100

                            'NORTEVIO devices
                            If devicerow.devicetypeid = 10001 Then

                                Me.baseaudioparsers(deviceid - 1, 0) = New cNORTEVIOAudioParser(address,
                                                                                             user,
                                                                                             pwd,
                                                                                             sServer.DEVICETIMEOUT,
                                                                                             devicerow.usessl,
                                                                                             deviceid, 0,
                                                                                             AddressOf devicecertificatevalidationcallback,
                                                                                             Me.globaltimer)

                            End If

                    End Select

                End If

                'creates a new audioparser for the audiodevice if there is one
                If hasaudiodevice Then

                    ' Only brand 1 audio devices are supported. The parser connects to the audio
                    ' device's address and credentials but is stored in this camera's slot.
                    Select Case audiodevicetype.brandid

                        Case 1

                            Me.baseaudioparsers(deviceid - 1, 0) = New cAxisAudioParser(audiodevicerow.address,
                                                                                        audiodevicerow.username,
                                                                                        audiodevicerow.password,
                                                                                        sServer.DEVICETIMEOUT,
                                                                                        audiodevicerow.usessl,
                                                                                        deviceid, 0,
                                                                                        AddressOf devicecertificatevalidationcallback,
                                                                                        Me.globaltimer)

                    End Select

                End If

                ' A fakevideo value other than 0 replaces the brand parser with FakeMJPEGParser,
                ' which is built with the server's fakepath.
                If devicetype.fakevideo = 0 Then

                    Select Case devicetype.brandid

                        Case 1

                            'this class is considered for cameras that establish 3 connections and for those that establish 4
                            If devicerow.devicetypeid >= sServer.PTZMAXTOURS Then

                                ' A type id at or above the PTZMAXTOURS constant selects the first
                                ' class, and lower ids select the second. The comparison is
                                ' against the type id, not against a tour count.
                                Me.basemjpegparsers(deviceid - 1, 0) = New cAxisMJPEGParser(address,
                                                                                            user,
                                                                                            pwd,
                                                                                            sServer.DEVICETIMEOUT,
                                                                                            devicerow.usessl,
                                                                                            deviceid, 0,
                                                                                            AddressOf devicecertificatevalidationcallback,
                                                                                            Me.globaltimer,
                                                                                            remoteport,
                                                                                            istunneled)

                            Else

                                Me.basemjpegparsers(deviceid - 1, 0) = New cAxisMJPEGParser2(address,
                                                                                             user,
                                                                                             pwd,
                                                                                             sServer.DEVICETIMEOUT,
                                                                                             devicerow.usessl,
                                                                                             deviceid, 0,
                                                                                             AddressOf devicecertificatevalidationcallback,
                                                                                             Me.globaltimer,
                                                                                             remoteport,
                                                                                             istunneled)

                            End If

                        ' Brand 2 uses its own MJPEG parser with the same argument list as brand
                        ' 1.
                        Case 2

                            Me.basemjpegparsers(deviceid - 1, 0) = New cIQeyeMJPEGParser(address,
                                                                                         user,
                                                                                         pwd, sServer.DEVICETIMEOUT,
                                                                                         devicerow.usessl,
                                                                                         deviceid, 0,
                                                                                         AddressOf devicecertificatevalidationcallback,
                                                                                         Me.globaltimer,
                                                                                         remoteport,
                                                                                         istunneled)

                        ' Brand 4 uses its own MJPEG parser with the same argument list.
                        Case 4

                            Me.basemjpegparsers(deviceid - 1, 0) = New cSanyoMJPEGParser(address,
                                                                                         user,
                                                                                         pwd, sServer.DEVICETIMEOUT,
                                                                                         devicerow.usessl,
                                                                                         deviceid, 0,
                                                                                         AddressOf devicecertificatevalidationcallback,
                                                                                         Me.globaltimer,
                                                                                         remoteport,
                                                                                         istunneled)

                        ' Brand 5 picks its MJPEG parser by the same type name prefix used for
                        ' audio, so each prefixed device gets matching audio and video classes.
                        Case 5

                            'for Panasonic there are two ways for reading the video. HCM735 posseses RTSP but does not possess the uri for live mjpeg so HCM735 is handled as
                            'rtsp device. All other Panasonic devices can be managed with the live jpeg approach
                            If Not devicetype.typename.StartsWith("BB-HCM7", StringComparison.OrdinalIgnoreCase) Then

                                ' Used for brand 5 types without the prefix.
                                Me.basemjpegparsers(deviceid - 1, 0) = New cPanasonicMJPEGParser(address,
                                                                                                 user,
                                                                                                 pwd,
                                                                                                 sServer.DEVICETIMEOUT,
                                                                                                 devicerow.usessl,
                                                                                                 deviceid, 0,
                                                                                                 AddressOf devicecertificatevalidationcallback,
                                                                                                 Me.globaltimer,
                                                                                                 remoteport,
                                                                                                 istunneled)

                            Else

                                ' Used for prefixed brand 5 types. When the matching audio parser
                                ' exists, it is attached next.
                                Me.basemjpegparsers(deviceid - 1, 0) = New cPanasonicMJPEGParser2(address,
                                                                                                  user,
                                                                                                  pwd,
                                                                                                  sServer.DEVICETIMEOUT,
                                                                                                  devicerow.usessl,
                                                                                                  deviceid, 0,
                                                                                                  AddressOf devicecertificatevalidationcallback,
                                                                                                  Me.globaltimer,
                                                                                                  remoteport,
                                                                                                  istunneled)

                                ' The link is made only when the audio branch above created the
                                ' second brand 5 audio class. That is why audio parsers are built
                                ' before video in this branch.
                                If Not (Me.baseaudioparsers(deviceid - 1, 0) Is Nothing) AndAlso TypeOf Me.baseaudioparsers(deviceid - 1, 0) Is cPanasonicAudioParser2 Then

                                    ' Hands the audio parser to the MJPEG parser, which uses the
                                    ' same data connection, as the comment at the audio branch
                                    ' explains.
                                    CType(Me.basemjpegparsers(deviceid - 1, 0), cPanasonicMJPEGParser2).SetAudioParser(CType(Me.baseaudioparsers(deviceid - 1, 0), cPanasonicAudioParser2))

                                End If

                            End If

                            ' Both brand 5 variants are cast to HTTPParser so that their metadata
                            ' also reaches metadatahandlerasync.
                            CType(Me.basemjpegparsers(deviceid - 1, 0), HTTPParser).ProvideMetaData(AddressOf metadatahandlerasync)

                        ' Brand 6 creates no MJPEG parser. It composes an RTSP URI and continues
                        ' to the RTSP parser below.
                        Case 6

                            ' Clearing isrtsp skips the MJPEG setup block and leads to the RTSP
                            ' block.
                            isrtsp = False
                            temp = composeWisenet(temp, devicetype.ports, devicerow.port, deviceid, 0)

                        ' Brand 100 picks between two MJPEG parser classes by device type id.
                        Case 100

                            'NORTEVIO devices
                            If devicerow.devicetypeid = 10001 Then

                                ' Used only for device type 10001.
                                Me.basemjpegparsers(deviceid - 1, 0) = New cATEASMJPEGParser2(address,
                                                                   user,
                                                                   pwd,
                                                                   sServer.DEVICETIMEOUT,
                                                                   devicerow.usessl,
                                                                   deviceid, 0,
                                                                   AddressOf devicecertificatevalidationcallback,
                                                                   Me.globaltimer,
                                                                   remoteport,
                                                                   istunneled)

                            Else

                                ' Used for every other brand 100 device type.
                                Me.basemjpegparsers(deviceid - 1, 0) = New cATEASMJPEGParser(address,
                                                                               user,
                                                                               pwd,
                                                                               sServer.DEVICETIMEOUT,
                                                                               devicerow.usessl,
                                                                               deviceid, 0,
                                                                               AddressOf devicecertificatevalidationcallback,
                                                                               Me.globaltimer,
                                                                               remoteport,
                                                                               istunneled)

                            End If

                    End Select

                Else

                    ' The fake parser gets neither a certificate callback nor the tunnelling flag.
                    ' It receives the server's fake path as its source.
                    Me.basemjpegparsers(deviceid - 1, 0) = New FakeMJPEGParser(address,
                                                                               user,
                                                                               pwd,
                                                                               sServer.DEVICETIMEOUT,
                                                                               devicerow.usessl,
                                                                               deviceid, 0,
                                                                               Me.globaltimer,
                                                                               remoteport,
                                                                               Me.fakepath)

                End If

                'only the case in which the device is an mjpeg compliant device
                If isrtsp Then

                    'set the live preset parameters and set the reading of possible metadata angles to the metadata handler
                    Me.basemjpegparsers(deviceid - 1, 0).InjectCustomParams(qi, qj, frameratecode, streamcode, v3)
                    ' After the live parameters are injected, ping and quality metadata are routed
                    ' to the shared async metadata handler.
                    Me.basemjpegparsers(deviceid - 1, 0).ProvidePingMetaData(AddressOf metadatahandlerasync)
                    Me.basemjpegparsers(deviceid - 1, 0).ProvideQualityMetaData(AddressOf metadatahandlerasync)
                    ' MJPEG devices stop here. Only brand 6 continues to the RTSP setup below.
                    Return

                End If

                'rtsp processing for devices without live mjpeg
                If streamrow.neuralexternal = 1 Then rtspchromeextension = 1
                ' Transport is derived from the stream profile.
                transport = gettransportfromprofile(profile, False)
                ' The RTSP parser keeps alive with GET_PARAMETER and no timeout flag. Its local
                ' port base is 22200 + (deviceid - 1) * 8, so device 1 gets 22200 and device 3
                ' gets 22216, which gives each device a block of 8 ports.
                Me.basertspparsers(deviceid - 1, 0) = New BaseRTSPParser(devicetype.brandid, Me.serverrealid, deviceid, 0, address, temp, sServer.RTSPPORT, user, pwd, transport, 22200 + (deviceid - 1) * 8, audio, Me.globaltimer, False, rtspport, devicerow.usessl, "GET_PARAMETER", False, rtspchromeextension, AddressOf devicecertificatevalidationcallback, False)
                ' The same custom values as for MJPEG are injected, plus the port data, media
                ' type, audio mode and v1.
                Me.basertspparsers(deviceid - 1, 0).InjectCustomParams(devicetype.ports, devicerow.port, streamrow.mediatypeid, qi, qj, frameratecode, devicerow.audiomode, streamcode, v1)
                Me.basertspparsers(deviceid - 1, 0).ProvidePingMetaData(AddressOf metadatahandlerasync)
                Me.basertspparsers(deviceid - 1, 0).ProvideQualityMetaData(AddressOf metadatahandlerasync)

                ' Without the neural external flag, no ONVIF object parser is created.
                If rtspchromeextension <> 1 Then Return

                ' The object parser is created only when neural external is set. It writes into
                ' the shared custom object store.
                Me.baseonvifobjectparsers(deviceid - 1) = New ONVIFObjectParser(deviceid, Me.globaltimer)
                Me.baseonvifobjectparsers(deviceid - 1).SetCustomObjectStore(Me.customobjectstore)
                ' Text from the RTSP stream goes to basertspparser1_TextReceived, and objects
                ' parsed from it go to objectdatahandlerasync.
                AddHandler Me.basertspparsers(deviceid - 1, 0).TextReceived, AddressOf basertspparser1_TextReceived
                AddHandler Me.baseonvifobjectparsers(deviceid - 1).ObjectData, AddressOf objectdatahandlerasync


            Case 2, 3, 4, 5, 99

                Dim settimeout As Boolean
                Dim timeoutrefresh As String
                Dim rtsptransport As RTPTransport

                ' Only an external audio device adds audio here, and only for brand 1.
                If hasaudiodevice Then

                    Select Case audiodevicetype.brandid

                        Case 1

                            Me.baseaudioparsers(deviceid - 1, 0) = New cAxisAudioParser(audiodevicerow.address, audiodevicerow.username, audiodevicerow.password, sServer.DEVICETIMEOUT, audiodevicerow.usessl, deviceid, 0, AddressOf devicecertificatevalidationcallback, Me.globaltimer)

                    End Select

                End If

                ' Defaults mean no keepalive method and no timeout. Brands 5 and 6 override them
                ' below.
                settimeout = False
                timeoutrefresh = ""

                Select Case devicetype.brandid

                    ' neuralexternal is honoured only for brands 1 and 6 in this branch.
                    Case 1

                        If streamrow.neuralexternal = 1 Then rtspchromeextension = 1
                        ' The brand 1 composer receives the full stream settings, including the
                        ' bitrate in localport, and whether the extension is on.
                        temp = composeAxis(temp, devicerow.port, istunneled, streamrow.mediatypeid, qi, qj, frameratecode, streamcode, localport, v1, v2, v3, audio, rtspchromeextension = 1)

                    Case 2

                        ' Audio is passed as 1 or 0, and the profile value axrtsphttp switches the
                        ' URI form.
                        temp = composeIQeye(temp, If(audio, 1, 0), profile = "axrtsphttp")

                    Case 3

                        ' Builds the brand 3 URI from the base and the device port.
                        temp = composeioImage(temp, devicerow.port)

                    Case 4

                        ' Builds the brand 4 URI from the base, the device port and the media
                        ' type.
                        temp = composeSanyo(temp, devicerow.port, streamrow.mediatypeid)

                    Case 5

                        ' Brand 5 takes the tunnelling flag, the media type and the axrtsphttp
                        ' profile check.
                        temp = composePanasonic(temp, istunneled, streamrow.mediatypeid, profile = "axrtsphttp")

                        If devicetype.typename.StartsWith("BB-HCM7", StringComparison.OrdinalIgnoreCase) Then

                            ' Only prefixed brand 5 types send GET_PARAMETER as keepalive.
                            timeoutrefresh = "GET_PARAMETER"

                        End If

                        ' Every brand 5 device sets the timeout flag, prefixed or not.
                        settimeout = True

                    Case 6

                        If streamrow.neuralexternal = 1 Then rtspchromeextension = 1
                        ' Brand 6 composes its URI the same way as on the live JPEG path and
                        ' always keeps alive with GET_PARAMETER.
                        temp = composeWisenet(temp, devicetype.ports, devicerow.port, deviceid, 0)
                        timeoutrefresh = "GET_PARAMETER"

                End Select

                rtsptransport = gettransportfromprofile(profile, False)
                ' Uses the same 8-port block per device as the live JPEG path, with the keepalive
                ' and timeout values chosen by brand above.
                Me.basertspparsers(deviceid - 1, 0) = New BaseRTSPParser(devicetype.brandid, Me.serverrealid, deviceid, 0, address, temp, sServer.RTSPPORT, user, pwd, rtsptransport, 22200 + (deviceid - 1) * 8, audio, Me.globaltimer, False, rtspport, devicerow.usessl, timeoutrefresh, settimeout, rtspchromeextension, AddressOf devicecertificatevalidationcallback, False)
                ' The custom values passed here match the ones in the live JPEG RTSP path.
                Me.basertspparsers(deviceid - 1, 0).InjectCustomParams(devicetype.ports, devicerow.port, streamrow.mediatypeid, qi, qj, frameratecode, devicerow.audiomode, streamcode, v1)
                Me.basertspparsers(deviceid - 1, 0).ProvidePingMetaData(AddressOf metadatahandlerasync)
                Me.basertspparsers(deviceid - 1, 0).ProvideQualityMetaData(AddressOf metadatahandlerasync)

                ' The ONVIF object parser is added only when this branch set rtspchromeextension
                ' to 1.
                If rtspchromeextension <> 1 Then Return

                ' This object parser is wired to the same store and handlers as in the live JPEG
                ' RTSP path.
                Me.baseonvifobjectparsers(deviceid - 1) = New ONVIFObjectParser(deviceid, Me.globaltimer)
                Me.baseonvifobjectparsers(deviceid - 1).SetCustomObjectStore(Me.customobjectstore)
                AddHandler Me.basertspparsers(deviceid - 1, 0).TextReceived, AddressOf basertspparser1_TextReceived
                AddHandler Me.baseonvifobjectparsers(deviceid - 1).ObjectData, AddressOf objectdatahandlerasync


            ' Media types 0 and 100 use either the ONVIF RTSP parser or, for shared device types,
            ' a plain RTSP link.
            Case 0, 100

                If hasaudiodevice Then

                    Select Case audiodevicetype.brandid

                        Case 1

                            Me.baseaudioparsers(deviceid - 1, 0) = New cAxisAudioParser(audiodevicerow.address, audiodevicerow.username, audiodevicerow.password, sServer.DEVICETIMEOUT, audiodevicerow.usessl, deviceid, 0, AddressOf devicecertificatevalidationcallback, Me.globaltimer)

                    End Select

                End If

                ' A sharedtypeid of 0 means a direct ONVIF device. Any other value treats the
                ' address as a complete RTSP URI.
                If devicetype.sharedtypeid = 0 Then

                    Dim ip, iptimeout As String
                    Dim rtsptransport As RTPTransport

                    ip = address
                    iptimeout = ""
                    ' The port is read again from the address, with its own output variable, and 0
                    ' falls back to 80.
                    rtspport = CommonShared.GetNetworkPort(ip, iptimeout)
                    If rtspport = 0 Then rtspport = 80

                    rtsptransport = gettransportfromprofile(profile, False)

                    If streamrow.neuralexternal = 1 Then rtspchromeextension = 1
                    ' The ONVIF parser is built from the stream token and the media and media2
                    ' service addresses of the dynamic address row, so that row must be present
                    ' for these devices. It uses the same 8-port local block.
                    Me.baseonvifrtspparsers(deviceid - 1, 0) = New ONVIFRTSPParser(devicetype.brandid, Me.serverrealid, deviceid, 0, address, sServer.RTSPPORT, token, user, pwd, rtsptransport, 22200 + (deviceid - 1) * 8, audio, Me.globaltimer, rtspport, devicerow.usessl, dynamicaddressrow.mediaservice, dynamicaddressrow.media2service, devicetype.authtype, devicetype.mediaservice, rtspchromeextension, AddressOf devicecertificatevalidationcallback, False)
                    Me.baseonvifrtspparsers(deviceid - 1, 0).ProvidePingMetaData(AddressOf metadatahandlerasync)
                    Me.baseonvifrtspparsers(deviceid - 1, 0).ProvideQualityMetaData(AddressOf metadatahandlerasync)

                    ' As in the other RTSP paths, object parsing is attached only when neural
                    ' external is set.
                    If rtspchromeextension = 1 Then

                        Me.baseonvifobjectparsers(deviceid - 1) = New ONVIFObjectParser(deviceid, Me.globaltimer)
                        Me.baseonvifobjectparsers(deviceid - 1).SetCustomObjectStore(Me.customobjectstore)
                        ' Text comes through the ONVIF parser's own handler,
                        ' onvifrtspparsers_TextReceived.
                        AddHandler Me.baseonvifrtspparsers(deviceid - 1, 0).TextReceived, AddressOf onvifrtspparsers_TextReceived
                        AddHandler Me.baseonvifobjectparsers(deviceid - 1).ObjectData, AddressOf objectdatahandlerasync

                    End If

                Else

                    ' link for shared devices
                    Dim uri As System.Uri = Nothing

                    ' An address that is not an absolute URI is logged here and leaves uri
                    ' Nothing. The shared device then gets no parser.
                    Try

                        ' System.Uri throws on relative or malformed input, which the Catch turns
                        ' into a warning.
                        uri = New System.Uri(address)

                    Catch ex As Exception

                        ' The warning names the device id and the exception message. uri stays
                        ' Nothing, so no parser is created.
                        writeloginfo("Shared device " & Converter.ToString(deviceid) & " address is not a valid absolute URI: " & ex.Message, EventLogEntryType.Warning)

                    End Try

                    If Not (uri Is Nothing) Then

                        transport = gettransportfromprofile(profile, False)
                        ' System.Uri reports -1 when the URI has no port and its scheme has no
                        ' known default. Any value outside 1 to 65535 falls back to 80.
                        If uri.Port > 0 AndAlso uri.Port <= 65535 Then

                            rtspport = uri.Port

                        Else

                            rtspport = 80

                        End If
                        ' The shared link passes brand 0, an empty host and the whole address as
                        ' the URI, keeps alive with SET_PARAMETER, and has no extension. No custom
                        ' parameters are injected on this path.
                        Me.basertspparsers(deviceid - 1, 0) = New BaseRTSPParser(0, Me.serverrealid, deviceid, 0, "", address, sServer.RTSPPORT, user, pwd, transport, 22200 + (deviceid - 1) * 8, audio, Me.globaltimer, False, rtspport, devicerow.usessl, "SET_PARAMETER", False, 0, AddressOf devicecertificatevalidationcallback, False)
                        Me.basertspparsers(deviceid - 1, 0).ProvidePingMetaData(AddressOf metadatahandlerasync)
                        Me.basertspparsers(deviceid - 1, 0).ProvideQualityMetaData(AddressOf metadatahandlerasync)


                    End If

                End If

        End Select

    End Sub

#End Region

End Class
