' Builds the per-device runtime objects of the service from dataset rows: the second-stream media
' parsers, custom object-data parsers, matrix channel wiring, PTZ drivers, IO and event parsers,
' IP pings, PTZ tours and text data connectors. Every component lands in a class-level array slot
' at index deviceid - 1, so device ids are 1-based; media parser arrays take a second index, with
' 0 for the first stream and 1 for the second. The attach methods fill those slots, and
' attachmatrixchannel only reads them, so the media parsers for a device must be attached before
' its matrix channel is opened. Most components receive the shared globaltimer and the
' devicecertificatevalidationcallback, and most register metadata, object or event handlers on the
' service.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.VisualBasic

Imports pelbera
Imports talrito
Imports drasario
Imports selrorex
Imports solrenor
Imports atsonvif
Imports zalvatra
Imports privaza
Imports seltanex
Imports dalbemex
Imports belsarel
Imports priraren
Imports atssqlnet
Imports System.Collections.Concurrent
Imports belnotec


Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    'CONSTANTS

    'SHARED VARIABLES
    'COMPONENT DECLARATIONS

    'DEVICE DECLARATIONS

    Private basecustomobjectparsers()() As priraren.ExternalObjectParser

    ''' <summary>
    ''' Creates the parsers for stream index 1 of a device. It chooses by brand first: brands 200
    ''' and above are local capture or file sources. For other brands it chooses by the second
    ''' stream's media type: MJPEG, the RTSP-based types, or ONVIF. The profile token and virtual
    ''' port come from the first stream row, but framerate, compression, bitrates, rotation and the
    ''' ONVIF token come from the second stream row.
    ''' </summary>
    Private Sub attachsecondmediaparser(ByVal devicerow As belnotec.MainServerDataSet.DEVICESRow, ByVal firststreamrow As belnotec.MainServerDataSet.STREAMSRow, ByVal secondstreamrow As belnotec.MainServerDataSet.SECONDSTREAMRow, ByVal devicetype As belnotec.MainDeviceType, ByVal audiodevicerow As belnotec.MainServerDataSet.DEVICESRow, ByVal audiodevicetype As belnotec.MainDeviceType, ByVal dynamicaddressrow As belnotec.MainServerDataSet.DYNAMICADDRESSRow)
        Dim deviceid As Short = devicerow.id
        Dim deviceaddress As String = devicerow.address
        Dim deviceusername As String = devicerow.username
        Dim devicepassword As String = devicerow.password
        Dim deviceport As Integer = devicerow.port
        ' Audio is on when audiomode is positive. A separate audio device is used only when one is
        ' supplied and the camera's own audio is off, so audioon and audioextra are never both
        ' true.
        Dim audioon As Boolean = (devicerow.audiomode > 0)
        Dim audioextra As Boolean = (audiodevicerow IsNot Nothing) AndAlso (Not audioon)

        Dim maxwidth As Short
        Dim maxheight As Short
        ' When resolutionid is 0 or less, maxwidth and maxheight stay at their default of 0 and
        ' reach the parsers as 0.
        If secondstreamrow.resolutionid > 0 Then
            parseresolutionid(secondstreamrow.resolutionid, maxwidth, maxheight)
        End If


        Dim maxfps As Integer = secondstreamrow.framerate
        Dim quality As Integer = secondstreamrow.compression
        Dim profiletoken As String = firststreamrow.profile 'NOTE: refering to firststreamrow
        Dim bitrate As Integer = secondstreamrow.bitrate
        Dim maxbitrate As Integer = secondstreamrow.maxbitrate
        Dim bitratepriority As Integer = secondstreamrow.bitratepriority
        Dim rotation As Integer = secondstreamrow.rotation
        Dim virtualport As Integer = firststreamrow.virtual 'NOTE: refering to firststreamrow
        Dim onvifstreamtoken As String = secondstreamrow.token

        Select Case devicetype.brandid

            Case Is >= 200
                Select Case devicetype.brandid

                    Case 200 'CAPTURE
                        ' The capture engine is created on first use, so its Status can be handed
                        ' to each capture parser. maxbitrate is scaled by 1024 before it is
                        ' passed, so a maxbitrate of 2000 becomes 2048000.
                        If captureengine Is Nothing Then attachcaptureengine()
                        basecaptureparsers(deviceid - 1, 1) = New priraren.CaptureParser(deviceid, 1, deviceaddress, maxfps, CInt(maxbitrate * 1024), captureengine.Status)
                        basecaptureparsers(deviceid - 1, 1).SetTimer(globaltimer)

                    Case 202 'FILE INPUT
                        ' Brand 202 reads from a path in the device address. Any other brand from
                        ' 200 up creates no parser here.
                        basefileparsers(deviceid - 1, 1) = New priraren.FileParser(globaltimer, deviceid, 1, deviceaddress, devicerow.usessl, devicepassword, audioon)

                End Select

            Case Else
                Dim basepath As String = ""
                Dim devicenetworkport As Integer = belnotec.CommonShared.GetNetworkPort(deviceaddress, basepath)
                basepath = "rtsp://" & basepath
                If devicenetworkport = 0 Then devicenetworkport = 80

                Select Case secondstreamrow.mediatypeid
                    Case 1 'MJPEG

                        ' This flag decides the outcome after the brand switch. When it stays
                        ' True, the MJPEG parser receives the custom parameters. When a brand
                        ' clears it, an RTSP parser is built on basepath in place of an MJPEG
                        ' parser.
                        Dim mjpegsupportsaudio As Boolean = True

                        ' Audio parsers are created before the video parsers, so the type-specific
                        ' audio parser exists when the MJPEG branch below looks for it in the same
                        ' slot.
                        If audioon Then
                            Select Case devicetype.brandid

                                Case 1 'Axis
                                    baseaudioparsers(deviceid - 1, 1) = New priraren.cAxisAudioParser(devicerow.address, devicerow.username, devicerow.password, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer)
                                Case 4 'Sanyo
                                    baseaudioparsers(deviceid - 1, 1) = New priraren.cSanyoAudioParser(devicerow.address, devicerow.username, devicerow.password, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer)
                                Case 5 'Panasonic
                                    ' The model prefix decides which of the two audio parser
                                    ' classes is used. The same test picks the matching MJPEG
                                    ' parser class below.
                                    If Not devicetype.typename.StartsWith("BB-HCM7", StringComparison.OrdinalIgnoreCase) Then 'BB-HCM7.. do not support mjpeg
                                        baseaudioparsers(deviceid - 1, 1) = New priraren.cPanasonicAudioParser(devicerow.address, devicerow.username, devicerow.password, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer)
                                    Else
                                        baseaudioparsers(deviceid - 1, 1) = New priraren.cPanasonicAudioParser2(devicerow.address, devicerow.username, devicerow.password, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer)
                                    End If

                                Case 100

                                    ' For brand 100, only device type 10001 gets an audio parser.
                                    ' Other type ids of that brand are left without one.
                                    If devicerow.devicetypeid = 10001 Then
                                        baseaudioparsers(deviceid - 1, 1) = New priraren.cNORTEVIOAudioParser(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer)
                                    End If

                            End Select
                        End If
                        ' An external audio device of brand 1 fills the same slot that the
                        ' camera's own audio would use. It can fill it safely here because
                        ' audioextra is only true when audioon is false.
                        If audioextra Then
                            Select Case audiodevicetype.brandid
                                Case 1 'AXIS

                                    baseaudioparsers(deviceid - 1, 1) = New priraren.cAxisAudioParser(audiodevicerow.address, audiodevicerow.username, audiodevicerow.password, DEVICETIMEOUT, audiodevicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer)
                            End Select
                        End If
                        ' A nonzero fakevideo replaces every brand-specific MJPEG parser with
                        ' FakeMJPEGParser, which reads from fakepath. The flag for RTSP audio is
                        ' not cleared on that path, so fake video always takes the
                        ' InjectCustomParams branch.
                        If devicetype.fakevideo = 0 Then
                            Select Case devicetype.brandid
                                Case 1 'Axis
                                    ' For brand 1, device type ids of 100 and above use the first
                                    ' parser class and lower ids use the alternate class.
                                    If devicerow.devicetypeid >= 100 Then
                                        basemjpegparsers(deviceid - 1, 1) = New priraren.cAxisMJPEGParser(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer, deviceport, virtualport)
                                    Else
                                        basemjpegparsers(deviceid - 1, 1) = New priraren.cAxisMJPEGParser2(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer, deviceport, virtualport)
                                    End If

                                Case 2 'IQeye
                                    basemjpegparsers(deviceid - 1, 1) = New priraren.cIQeyeMJPEGParser(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer, deviceport, virtualport)

                                Case 4 'Sanyo
                                    basemjpegparsers(deviceid - 1, 1) = New priraren.cSanyoMJPEGParser(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer, deviceport, virtualport)

                                Case 5 'Panasonic
                                    If Not devicetype.typename.StartsWith("BB-HCM7", StringComparison.OrdinalIgnoreCase) Then 'BB-HCM7.. do not support mjpeg
                                        basemjpegparsers(deviceid - 1, 1) = New priraren.cPanasonicMJPEGParser(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer, deviceport, virtualport)
                                    Else
                                        basemjpegparsers(deviceid - 1, 1) = New priraren.cPanasonicMJPEGParser2(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer, deviceport, virtualport)
                                        ' The two parsers are linked only when the audio slot
                                        ' actually holds the alternate audio parser type. An
                                        ' external audio parser placed in the slot by audioextra
                                        ' fails the TypeOf test and is left unlinked.
                                        If baseaudioparsers(deviceid - 1, 1) IsNot Nothing AndAlso TypeOf baseaudioparsers(deviceid - 1, 1) Is priraren.cPanasonicAudioParser2 Then
                                            CType(basemjpegparsers(deviceid - 1, 1), priraren.cPanasonicMJPEGParser2).SetAudioParser(CType(baseaudioparsers(deviceid - 1, 1), priraren.cPanasonicAudioParser2))
                                        End If
                                    End If
                                    ' Both brand 5 MJPEG parser variants are cast to HTTPParser so
                                    ' that metadata reaches metadatahandlerasync. No other brand
                                    ' registers metadata here.
                                    CType(basemjpegparsers(deviceid - 1, 1), priraren.HTTPParser).ProvideMetaData(New belnotec.MetaDataCallback(AddressOf Me.metadatahandlerasync))

                                Case 6 'Wisenet
                                    ' Brand 6 builds no MJPEG parser under media type 1. It only
                                    ' composes basepath and clears the flag, so the Else branch
                                    ' below creates an RTSP parser. attachmatrixchannel mirrors
                                    ' this when it checks brand 6 with fakevideo 0.
                                    mjpegsupportsaudio = False
                                    basepath = selrorex.URLHelper.ComposeWisenet(basepath, devicetype.ports, deviceport, deviceid, 1)

                                Case 100 'NORTEVIO

                                    If devicerow.devicetypeid = 10001 Then
                                        basemjpegparsers(deviceid - 1, 1) = New priraren.cATEASMJPEGParser2(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer, deviceport, virtualport)
                                    Else
                                        basemjpegparsers(deviceid - 1, 1) = New priraren.cATEASMJPEGParser(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer, deviceport, virtualport)
                                    End If


                            End Select
                        Else
                            ' The fake parser gets no certificate callback and no virtual port,
                            ' unlike the brand-specific parsers.
                            basemjpegparsers(deviceid - 1, 1) = New priraren.FakeMJPEGParser(deviceaddress, deviceusername, devicepassword, DEVICETIMEOUT, devicerow.usessl, deviceid, 1, globaltimer, deviceport, fakepath)
                        End If
                        If mjpegsupportsaudio Then
                            basemjpegparsers(deviceid - 1, 1).InjectCustomParams(maxwidth, maxheight, maxfps, quality, rotation)
                        Else
                            Dim transport As RTPTransport = gettransportfromprofile(profiletoken, False)
                            ' The RTSP fallback for MJPEG always uses GET_PARAMETER and does not
                            ' gather audio in RTSP. The local port base is 22200 + (deviceid - 1)
                            ' * 8, so device 1 starts at 22200 and device 3 starts at 22216,
                            ' leaving eight ports between consecutive devices.
                            basertspparsers(deviceid - 1, 1) = New selrorex.BaseRTSPParser(devicetype.brandid, serverrealid, deviceid, 1, deviceaddress, basepath, RTSPPORT, deviceusername, devicepassword, transport, 22200 + (deviceid - 1) * 8, audioon, globaltimer, False, devicenetworkport, devicerow.usessl, "GET_PARAMETER", False, 0, AddressOf Me.devicecertificatevalidationcallback, False)
                            basertspparsers(deviceid - 1, 1).InjectCustomParams(devicetype.ports, deviceport, secondstreamrow.mediatypeid, maxwidth, maxheight, maxfps, devicerow.audiomode, quality, maxbitrate)
                        End If

                    ' All of these media types go through BaseRTSPParser. Only the URL path and
                    ' the second parameters command change per brand.
                    Case 2, 3, 4, 5, 99 'MPEG4
                        If audioextra AndAlso (audiodevicetype.brandid = 1) Then
                            baseaudioparsers(deviceid - 1, 1) = New priraren.cAxisAudioParser(audiodevicerow.address, audiodevicerow.username, audiodevicerow.password, DEVICETIMEOUT, audiodevicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer)
                        End If

                        Dim audiotobegatheredinrtsp As Boolean = False 'to help compose basepath, not for framework - framework selects on its own
                        Dim secondsetparameterscommand As String = ""   'for panasonic NS-202 for some reason needs params on framework, for compose because of multiple channels need the other command

                        Select Case devicetype.brandid
                            Case 1 'Axis
                                ' The brand 1 URL is given the full set of stream settings,
                                ' including bitrate priority and rotation. The other brands
                                ' receive only a few settings or none.
                                basepath = selrorex.URLHelper.ComposeAxis(basepath, deviceport, virtualport, secondstreamrow.mediatypeid, maxwidth, maxheight, maxfps, quality, bitrate, maxbitrate, bitratepriority, rotation, audioon, False) 'no percent for audio - will add same setting for mjpeg if needed
                            Case 2 'IQeye
                                basepath = selrorex.URLHelper.ComposeIQeye(basepath, If(audioon, 1, 1), profiletoken = "axrtsphttp")
                            Case 3 'ioimage
                                basepath = selrorex.URLHelper.ComposeioImage(basepath, deviceport)
                            Case 4 'Sanyo
                                basepath = selrorex.URLHelper.ComposeSanyo(basepath, deviceport, secondstreamrow.mediatypeid)
                            Case 5 'Panasonic
                                basepath = selrorex.URLHelper.ComposePanasonic(basepath, virtualport, secondstreamrow.mediatypeid, profiletoken = "axrtsphttp")
                                ' Only models with this prefix get GET_PARAMETER. Other brand 5
                                ' models keep the empty command but still set audio to be gathered
                                ' in RTSP.
                                If devicetype.typename.StartsWith("BB-HCM7", StringComparison.OrdinalIgnoreCase) Then secondsetparameterscommand = "GET_PARAMETER"
                                audiotobegatheredinrtsp = True
                            Case 6 'WISE NET
                                basepath = selrorex.URLHelper.ComposeWisenet(basepath, devicetype.ports, deviceport, deviceid, 1)
                                secondsetparameterscommand = "GET_PARAMETER"
                        End Select
                        Dim transport As RTPTransport = gettransportfromprofile(profiletoken, False)
                        basertspparsers(deviceid - 1, 1) = New selrorex.BaseRTSPParser(devicetype.brandid, serverrealid, deviceid, 1, deviceaddress, basepath, RTSPPORT, deviceusername, devicepassword, transport, 22200 + (deviceid - 1) * 8, audioon, globaltimer, False, devicenetworkport, devicerow.usessl, secondsetparameterscommand, audiotobegatheredinrtsp, 0, AddressOf Me.devicecertificatevalidationcallback, False)
                        basertspparsers(deviceid - 1, 1).InjectCustomParams(devicetype.ports, deviceport, secondstreamrow.mediatypeid, maxwidth, maxheight, maxfps, devicerow.audiomode, quality, maxbitrate)

                    ' Media types 0 and 100 need dynamicaddressrow for the media service addresses
                    ' when the device type is not shared, so that row must be supplied in this
                    ' case.
                    Case 0, 100  'ONVIF

                        If audioextra AndAlso (audiodevicetype.brandid = 1) Then
                            baseaudioparsers(deviceid - 1, 1) = New priraren.cAxisAudioParser(audiodevicerow.address, audiodevicerow.username, audiodevicerow.password, DEVICETIMEOUT, audiodevicerow.usessl, deviceid, 1, AddressOf Me.devicecertificatevalidationcallback, globaltimer)
                        End If


                        ' A sharedtypeid of 0 means a full ONVIF device. Any other value treats
                        ' the address as a direct stream URL and uses a plain RTSP parser.
                        If devicetype.sharedtypeid = 0 Then
                            Dim deviceaddressontherebound As String = deviceaddress
                            Dim stayforme As String = ""
                            ' The port is re-derived from the address, overriding devicerow.port,
                            ' and the returned base path is discarded. A result of 0 again becomes
                            ' 80.
                            deviceport = belnotec.CommonShared.GetNetworkPort(deviceaddressontherebound, stayforme)
                            If deviceport = 0 Then deviceport = 80

                            Dim transport As RTPTransport = gettransportfromprofile(profiletoken, False)
                            ' The ONVIF parser receives the second stream's token, along with the
                            ' media and media2 service addresses discovered for the device and the
                            ' type's authtype and mediaservice settings.
                            baseonvifrtspparsers(deviceid - 1, 1) = New selrorex.ONVIFRTSPParser(devicetype.brandid, serverrealid, deviceid, 1, deviceaddress, RTSPPORT, onvifstreamtoken, deviceusername, devicepassword, transport, 22200 + (deviceid - 1) * 8, audioon, globaltimer, deviceport, devicerow.usessl, dynamicaddressrow.mediaservice, dynamicaddressrow.media2service, devicetype.authtype, devicetype.mediaservice, 0, AddressOf Me.devicecertificatevalidationcallback, False)
                        Else
                            ' An address that Uri cannot parse throws here, and the exception is
                            ' swallowed. In that case sourceuri stays Nothing and no parser is
                            ' created for the stream.
                            Dim sourceuri As Uri = Nothing
                            Try
                                sourceuri = New Uri(deviceaddress)
                            Catch ex As Exception
                            End Try
                            If sourceuri IsNot Nothing Then
                                Dim transport As RTPTransport = gettransportfromprofile(profiletoken, False)
                                If sourceuri.Port > 0 AndAlso sourceuri.Port <= 65535 Then deviceport = sourceuri.Port Else deviceport = 80

                                ' Brand 0 and an empty host are passed, and the whole device
                                ' address goes in as the path. The parser uses SET_PARAMETER for
                                ' its second parameters command.
                                basertspparsers(deviceid - 1, 1) = New selrorex.BaseRTSPParser(0, serverrealid, deviceid, 1, "", deviceaddress, RTSPPORT, deviceusername, devicepassword, transport, 22200 + (deviceid - 1) * 8, audioon, globaltimer, False, deviceport, devicerow.usessl, "SET_PARAMETER", False, 0, AddressOf Me.devicecertificatevalidationcallback, False)
                            End If
                        End If


                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Builds one custom object parser per OBJECTDATA row for a device. Row i gets slot i and
    ''' channel number i + 1.
    ''' </summary>
    Private Sub attachobjectdata(ByVal deviceid As Short, ByVal objectdatarows() As belnotec.MainServerDataSet.OBJECTDATARow)
        ' Only the inner array for this device is reallocated, so the outer array must already
        ' have an element at deviceid - 1. Any parsers held earlier for the device are dropped.
        ' With no rows, the inner array is empty and the loop does not run.
        ReDim basecustomobjectparsers(deviceid - 1)(objectdatarows.Length - 1)
        Dim deviceaddress As String = Nothing
        Dim devicenetworkport As Integer
        Dim devicebasepath As String = Nothing

        For i As Integer = 0 To objectdatarows.Length - 1
            ' The same three locals are refilled for each row, so each parser is built from its
            ' own row's parsed address, port and base path.
            parseobjectdataaddress(objectdatarows(i).address, deviceaddress, devicenetworkport, devicebasepath)


            ' Only stream type 1 creates a parser. Other stream types leave their slot as Nothing.
            Select Case objectdatarows(i).streamtype
                Case 1 'vtrack
                    basecustomobjectparsers(deviceid - 1)(i) = New priraren.VTrackObjectParser(deviceaddress, objectdatarows(i).user, objectdatarows(i).password, DEVICETIMEOUT, devicenetworkport, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), i + 1, devicebasepath, objectdatarows(i).param1)
                    ' Both handlers are added before Attach, so data and events raised once the
                    ' parser starts are not missed.
                    AddHandler basecustomobjectparsers(deviceid - 1)(i).ObjectData, AddressOf Me.objectdatahandlersyncparser
                    AddHandler basecustomobjectparsers(deviceid - 1)(i).ObjectEvent, AddressOf Me.objecteventhandler
                    CType(basecustomobjectparsers(deviceid - 1)(i), priraren.HTTPParser).Attach()

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Opens the matrix channel for a device and hands it the parsers already stored for stream 0
    ''' and, when enabled, stream 1. It must therefore run after the media parsers are attached.
    ''' </summary>
    Private Sub attachmatrixchannel(ByVal devicerow As belnotec.MainServerDataSet.DEVICESRow, ByVal streamrow As belnotec.MainServerDataSet.STREAMSRow, ByVal secondstreamrow As belnotec.MainServerDataSet.SECONDSTREAMRow, ByVal devicetype As belnotec.MainDeviceType)
        Dim deviceid As Short = devicerow.id

        ' The channel is opened with the device's encrypt flag before any parser references are
        ' set on it.
        basematrix.OpenChannel(deviceid, devicerow.encrypt)

        For index As Integer = 0 To 1
            ' The second pass is skipped when the stream row has secondstream set to 0, so only
            ' stream 0 is wired in that case.
            If index = 1 AndAlso streamrow.secondstream = 0 Then Exit For

            ' Capture and file brands use their own parser arrays. Other brands from 200 up set no
            ' video reference at all.
            If devicetype.brandid >= 200 Then
                Select Case devicetype.brandid
                    Case 200
                        basematrix.SetVideoParserReference(deviceid, index, basecaptureparsers(deviceid - 1, index))
                    Case 202
                        basematrix.SetVideoParserReference(deviceid, index, basefileparsers(deviceid - 1, index))
                End Select
            Else
                ' This choice must mirror the parsers built per media type. Types 0 and 100 use the
                ' ONVIF parser (RTSP for shared types), type 1 uses MJPEG (or RTSP for real Wisenet
                ' video), and every other type uses RTSP.
                Select Case If(index = 0, streamrow.mediatypeid, secondstreamrow.mediatypeid)
                    Case 0, 100
                        If devicetype.sharedtypeid = 0 Then
                            basematrix.SetVideoParserReference(deviceid, index, baseonvifrtspparsers(deviceid - 1, index))
                        Else
                            basematrix.SetVideoParserReference(deviceid, index, basertspparsers(deviceid - 1, index))
                        End If
                    Case 1
                        If devicetype.brandid = 6 AndAlso devicetype.fakevideo = 0 Then
                            basematrix.SetVideoParserReference(deviceid, index, basertspparsers(deviceid - 1, index))
                        Else
                            basematrix.SetVideoParserReference(deviceid, index, basemjpegparsers(deviceid - 1, index))
                        End If
                    Case Else
                        basematrix.SetVideoParserReference(deviceid, index, basertspparsers(deviceid - 1, index))
                End Select
            End If
            ' An audio reference is set only when that stream slot holds an audio parser. This
            ' includes an external audio device placed in the slot.
            If baseaudioparsers(deviceid - 1, index) IsNot Nothing Then basematrix.SetAudioParserReference(deviceid, index, baseaudioparsers(deviceid - 1, index))  'for audio ask if true or false

        Next

        ' Persistence is applied last, after every reference for the channel has been set.
        basematrix.SetParserPersistence(deviceid, devicerow.persistent)

    End Sub



    ''' <summary>
    ''' Builds the PTZ driver for a device by brand and, when a backup is given, restores its last
    ''' preset. Brands not listed here get no driver.
    ''' </summary>
    Private Sub attachptzdriver(ByVal devicerow As belnotec.MainServerDataSet.DEVICESRow, ByVal streamrow As belnotec.MainServerDataSet.STREAMSRow, ByVal devicetype As belnotec.MainDeviceType, ByVal dynamicaddressrow As belnotec.MainServerDataSet.DYNAMICADDRESSRow, ByVal backup As BackupDescriptor)

        Dim deviceid As Short = devicerow.id
        ' Continuous pan is used when the device type has relativezoom equal to 0.
        Dim continuouspan As Boolean = (devicetype.relativezoom = 0) 'use x/y coordinates for continuous pan if em..
        ' deviceports starts at 0 and stays 0 for brands 0 and 4. It is set only by the brand
        ' cases below.
        Dim deviceports As Integer  'in panasonic consider only one device port - this will cause trouble if device is an hybrid spec, but support is only for one channel at a while anyway, so don't bother
        Select Case devicetype.brandid

            Case 0 'ONVIF
                ' An ONVIF driver is created only for a non-shared type, and it needs
                ' dynamicaddressrow for the media, PTZ and imaging service addresses.
                If devicetype.sharedtypeid = 0 Then
                    baseptzdrivers(deviceid - 1) = New ONVIFPTZDriver(devicerow.address, deviceports, devicerow.username, devicerow.password, continuouspan, devicerow.usessl, deviceid, AddressOf Me.devicecertificatevalidationcallback, streamrow.token, dynamicaddressrow.mediaservice, dynamicaddressrow.media2service, dynamicaddressrow.ptzservice, dynamicaddressrow.imagingservice, devicetype.authtype, devicetype.mediaservice)
                    ' The hybrid mode receives the device port only on multi-port types.
                    ' Single-port types pass 0.
                    baseptzdrivers(deviceid - 1).SetHybridMode(devicetype.hybridbrandid, If(devicetype.ports > 1, devicerow.port, 0)) 'EXPERIMENTAL
                    baseptzdrivers(deviceid - 1).globaltimer = globaltimer
                End If
            Case 1 'Axis
                ' The device port is used on multi-port types, and the stream's virtual port is
                ' used when that leaves 0. A single-port type with virtual 2 ends with deviceports
                ' 2.
                If devicetype.ports > 1 Then deviceports = devicerow.port
                If deviceports = 0 AndAlso streamrow.virtual > 0 Then deviceports = streamrow.virtual

                baseptzdrivers(deviceid - 1) = New AxisPTZDriver(devicerow.address, deviceports, devicerow.username, devicerow.password, continuouspan, devicerow.usessl, deviceid, AddressOf Me.devicecertificatevalidationcallback)
                baseptzdrivers(deviceid - 1).globaltimer = globaltimer
            Case 4 'Sanyo
                baseptzdrivers(deviceid - 1) = New SanyoPTZDriver(devicerow.address, devicerow.username, devicerow.password, devicerow.usessl, deviceid, AddressOf Me.devicecertificatevalidationcallback)
                baseptzdrivers(deviceid - 1).globaltimer = globaltimer
            Case 5 'Panasonic
                Dim panzoomscompressed As Boolean
                ' When the type name starts with any prefix in this list, the driver is told that
                ' pan and zoom values are compressed. Otherwise the flag stays False.
                Dim pannsmodels() As String = New String() {"WV-NS202", "WV-NS95", "WV-NW96", "WV-SC38", "WV-SW39", "WV-SW59", "WV-SC58"}
                For i As Integer = 0 To pannsmodels.Length - 1
                    If devicetype.typename.StartsWith(pannsmodels(i), StringComparison.OrdinalIgnoreCase) Then
                        panzoomscompressed = True
                        Exit For
                    End If
                Next

                ' For this brand only the stream's virtual port is considered, and the device row
                ' port is ignored.
                If streamrow.virtual > 0 Then deviceports = streamrow.virtual

                baseptzdrivers(deviceid - 1) = New PanasonicPTZDriver(devicerow.address, deviceports, devicerow.username, devicerow.password, devicerow.usessl, panzoomscompressed, deviceid, AddressOf Me.devicecertificatevalidationcallback)
                baseptzdrivers(deviceid - 1).globaltimer = globaltimer
            Case 6
                If devicetype.ports > 1 Then deviceports = devicerow.port
                baseptzdrivers(deviceid - 1) = New WisenetPTZDriver(devicerow.address, deviceports, devicerow.username, devicerow.password, devicerow.usessl, deviceid, AddressOf Me.devicecertificatevalidationcallback)
                baseptzdrivers(deviceid - 1).globaltimer = globaltimer
        End Select


        ' The preset is restored only when a backup exists and its preset is positive. It is
        ' written to both the driver and baseptzstatepresets so the two agree.
        If Not (backup Is Nothing OrElse backup.ptzcurrentpreset <= 0) Then
            baseptzdrivers(deviceid - 1).CurrentPreset = backup.ptzcurrentpreset
            baseptzstatepresets(deviceid - 1) = backup.ptzcurrentpreset
        End If

    End Sub

    ''' <summary>
    ''' Creates the IO parser for a device by brand, then attaches it and registers synchronous
    ''' metadata. Unlisted brands leave the method without attaching anything.
    ''' </summary>
    Private Sub attachioparser(ByVal devicerow As belnotec.MainServerDataSet.DEVICESRow, ByVal devicetype As belnotec.MainDeviceType, ByVal dynamicaddressrow As belnotec.MainServerDataSet.DYNAMICADDRESSRow)
        Dim deviceaddress As String = devicerow.address
        Dim deviceusername As String = devicerow.username
        Dim devicepassword As String = devicerow.password
        Dim iotimeout As Integer = DEVICETIMEOUT
        Dim usessl As Integer = devicerow.usessl
        Dim deviceid As Short = devicerow.id

        Select Case devicetype.brandid
            Case 1 'Axis
                ' Only bit 0 of the type options is passed on, so options 5 gives 1 and options 4
                ' gives 0.
                Dim inputoptions As Integer = devicetype.options And 1
                ' An iomodel of 0 selects the pull parser, which takes the fixed 1000 argument.
                ' Any other value selects the push parser.
                If devicerow.iomodel = 0 Then
                    baseioparsers(deviceid - 1) = New priraren.AxisPullIOParser(deviceaddress, deviceusername, devicepassword, iotimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), 1000, inputoptions)
                Else
                    baseioparsers(deviceid - 1) = New priraren.AxisPushIOParser(deviceaddress, deviceusername, devicepassword, iotimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback))
                End If
            Case 2 'IQeye
                baseioparsers(deviceid - 1) = New priraren.IQeyePullIOParser(deviceaddress, deviceusername, devicepassword, iotimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), 1000)
            Case 4 'Sanyo
                baseioparsers(deviceid - 1) = New priraren.SanyoPullIOParser(deviceaddress, deviceusername, devicepassword, iotimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), devicetype.inputs, 1000)
            Case 5 'Panasonic
                baseioparsers(deviceid - 1) = New priraren.PanasonicPullIOParser(deviceaddress, deviceusername, devicepassword, iotimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), 1000)
            Case 6 'Wisenet
                If devicerow.iomodel = 0 Then
                    baseioparsers(deviceid - 1) = New priraren.WisenetPullIOParser(deviceaddress, deviceusername, devicepassword, iotimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), 1000)
                Else
                    baseioparsers(deviceid - 1) = New priraren.WisenetPushIOParser(deviceaddress, deviceusername, devicepassword, iotimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback))
                End If
            ' The ONVIF IO parser needs the discovered device service address from
            ' dynamicaddressrow.
            Case 0 'ONVIF
                baseioparsers(deviceid - 1) = New priraren.ONVIFPullIOParser(deviceaddress, deviceusername, devicepassword, iotimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), dynamicaddressrow.deviceservice, devicetype.authtype)
            ' Exiting here keeps the Attach and metadata calls below from running on an empty
            ' slot.
            Case Else
                Exit Sub
        End Select

        baseioparsers(deviceid - 1).Attach()
        ' The IO parser is cast to HTTPParser to register the metadata callback, so every IO
        ' parser type built above must derive from HTTPParser.
        CType(baseioparsers(deviceid - 1), priraren.HTTPParser).ProvideMetaData(New belnotec.MetaDataCallback(AddressOf Me.metadatahandlersync))

    End Sub

    Private Sub attachipping(ByVal devicerow As belnotec.MainServerDataSet.DEVICESRow)
        Dim deviceid As Short = devicerow.id
        Dim deviceaddress As String = devicerow.address
        Dim usessl As Integer = devicerow.usessl

        ' A ping object is created only when IsCustomProtocol returns zero or less for the
        ' address. Otherwise the device's ping slot is not set.
        If belnotec.CommonShared.IsCustomProtocol(deviceaddress) <= 0 Then
            baseippings(deviceid - 1) = New pelbera.IPPing(deviceaddress, usessl, deviceid)
            baseippings(deviceid - 1).ProvideMetaData(New belnotec.MetaDataCallback(AddressOf Me.metadatahandlerasync))
        End If

    End Sub

    ''' <summary>
    ''' Loads the device's configured tour and its actions from serverdataset and opens a PTZTour
    ''' for the device.
    ''' </summary>
    Private Sub attachtour(ByVal devicerow As belnotec.MainServerDataSet.DEVICESRow)
        Dim tourid As Integer = devicerow.tourid
        Dim deviceid As Short = devicerow.id

        ' The filter matches both the tour id and the device id, so a tour whose id belongs to
        ' another device is not picked up. With no match, no tour is created.
        Dim tourrows() As belnotec.MainServerDataSet.TOURSRow = CType(serverdataset.TOURS, belnotec.AutoDataTable(Of belnotec.MainServerDataSet.TOURSRow)).Select("id=" & solrenor.Converter.ToString(tourid) & " AND deviceid=" & solrenor.Converter.ToString(deviceid))
        If tourrows.Length <> 0 Then
            baseregulartours(deviceid - 1) = New PTZTour()
            ' The action handler is added before Open, so any action the tour raises while opening
            ' reaches touractionhandler.
            AddHandler baseregulartours(deviceid - 1).Action, AddressOf Me.touractionhandler
            Dim touractionrows() As belnotec.MainServerDataSet.TOURACTIONSRow = CType(serverdataset.TOURACTIONS, belnotec.AutoDataTable(Of belnotec.MainServerDataSet.TOURACTIONSRow)).Select("tourid=" & solrenor.Converter.ToString(devicerow.tourid) & " AND deviceid=" & solrenor.Converter.ToString(deviceid))
            ' Resume time and random mode come from the first matching tour row. The action rows
            ' use the same tour id and device id filter.
            baseregulartours(deviceid - 1).Open(tourid, deviceid, tourrows(0).resumetime, tourrows(0).random, touractionrows)
        End If

    End Sub

    ''' <summary>
    ''' Creates an event parser by brand. Brands 0 and 6 use an HTTP event parser that is attached
    ''' here, and brand 1 uses a dynamic RTSP-based event parser. Both kinds report to
    ''' eventparsernotifyhandler.
    ''' </summary>
    Private Sub attacheventparser(ByVal devicerow As belnotec.MainServerDataSet.DEVICESRow, ByVal streamrow As belnotec.MainServerDataSet.STREAMSRow, ByVal devicetype As belnotec.MainDeviceType, ByVal dynamicaddressrow As belnotec.MainServerDataSet.DYNAMICADDRESSRow)
        Dim deviceaddress As String = devicerow.address
        Dim deviceusername As String = devicerow.username
        Dim devicepassword As String = devicerow.password
        Dim eventtimeout As Integer = DEVICETIMEOUT
        Dim usessl As Integer = devicerow.usessl
        Dim deviceid As Short = devicerow.id
        Dim deviceport As Integer = devicerow.port

        Select Case devicetype.brandid
            Case 0 'ONVIF
                ' ONVIF devices whose sharedtypeid is 1000000 get no event parser.
                If devicetype.sharedtypeid <> 1000000 Then
                    baseeventparsers(deviceid - 1) = New priraren.ONVIFEventParser(deviceaddress, deviceusername, devicepassword, eventtimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), deviceport, dynamicaddressrow.eventservice, devicetype.authtype)
                End If
            Case 1 'Axis
                basedynamiceventparsers(deviceid - 1) = New selrorex.DynamicEventParser(deviceaddress, deviceusername, devicepassword, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), globaltimer)
                Dim profiletoken As String = streamrow.profile
                ' The transport is read from the stream's profile with the second argument True,
                ' unlike the media parsers, which pass False.
                Dim transport As RTPTransport = gettransportfromprofile(profiletoken, True)
                basedynamiceventparsers(deviceid - 1).SetRTSP(devicetype.brandid, serverrealid, transport, devicerow.usessl)
            Case 6 'Wisenet
                baseeventparsers(deviceid - 1) = New priraren.WisenetEventParser(deviceaddress, deviceusername, devicepassword, eventtimeout, usessl, deviceid, New belnotec.DeviceCertificateCallback(AddressOf Me.devicecertificatevalidationcallback), deviceport)
        End Select

        ' The two slots are checked separately because each brand fills at most one of them. Only
        ' the HTTP-based parser is attached here.
        If baseeventparsers(deviceid - 1) IsNot Nothing Then
            AddHandler baseeventparsers(deviceid - 1).NotifyEvent, AddressOf Me.eventparsernotifyhandler
            CType(baseeventparsers(deviceid - 1), priraren.HTTPParser).Attach()
        End If
        ' The dynamic parser gets its handler here but no Attach call in this method.
        If basedynamiceventparsers(deviceid - 1) IsNot Nothing Then
            AddHandler basedynamiceventparsers(deviceid - 1).NotifyEvent, AddressOf Me.eventparsernotifyhandler
        End If

    End Sub

    ''' <summary>
    ''' Builds the text data connector for a device from its TRANSACT row, choosing the text
    ''' encoding and transport. It then wires the three transaction events.
    ''' </summary>
    Private Sub attachdataconnector(ByVal deviceid As Short, ByVal transactrow As belnotec.MainServerDataSet.TRANSACTRow)
        ' ASCII is set in the initializer, so it remains the encoding for any unknown textencoding
        ' value and whenever a code page lookup below throws.
        Dim transactsettings As New seltanex.TransactionSettings With {.transactstart = transactrow.transactstart, .transactend = transactrow.transactend, .transactencoding = System.Text.Encoding.ASCII}

        Select Case transactrow.textencoding
            Case 0
                transactsettings.transactencoding = System.Text.Encoding.ASCII
            Case 1
                transactsettings.transactencoding = System.Text.Encoding.Unicode
            Case 2
                transactsettings.transactencoding = System.Text.Encoding.UTF8
            Case 3
                ' A failure to obtain code page 1252, 1250 or 852 is swallowed, which leaves the
                ' ASCII default in place.
                Try
                    transactsettings.transactencoding = System.Text.Encoding.GetEncoding(1252)
                Catch ex As Exception
                End Try
            Case 4
                Try
                    transactsettings.transactencoding = System.Text.Encoding.GetEncoding(1250)
                Catch ex As Exception
                End Try
            Case 5
                Try
                    transactsettings.transactencoding = System.Text.Encoding.GetEncoding(852)
                Catch ex As Exception
                End Try
        End Select

        Select Case transactrow.connector
            Case 1 'UDP
                basedataconnectors(deviceid - 1) = New seltanex.UDPDataConnector(deviceid, transactsettings)
                ' UDP opens with an empty host and only the port. TCP below also uses networkname
                ' as the host.
                basedataconnectors(deviceid - 1).Open("", transactrow.networkport)
            Case 2 'TCP
                basedataconnectors(deviceid - 1) = New seltanex.TCPDataConnector(deviceid, transactsettings)
                basedataconnectors(deviceid - 1).Open(transactrow.networkname, transactrow.networkport)
            Case Else
                ' With no connector type, the method leaves before adding handlers, so the slot is
                ' not touched.
                Exit Sub
        End Select

        ' The connector is cast to TextDataConnector to reach the transaction events, so both
        ' connector classes must derive from it.
        AddHandler CType(basedataconnectors(deviceid - 1), seltanex.TextDataConnector).TransactionStart, AddressOf Me.transactionstarthandler
        AddHandler CType(basedataconnectors(deviceid - 1), seltanex.TextDataConnector).TransactionStop, AddressOf Me.transactionstophandler
        AddHandler CType(basedataconnectors(deviceid - 1), seltanex.TextDataConnector).TransactionLine, AddressOf Me.transactionlinehandler

    End Sub


End Class
