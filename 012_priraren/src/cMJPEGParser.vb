' Base for MJPEG camera parsers. It forwards stream bytes from the HTTP attach to the subclass's
' mjpegdatacallback and raises SampleReceived for each sample passed to firesample. Two timers
' report stream health. The ping timer, started by Attach, reports every 12 seconds whether any
' sample arrived since the last tick. The optional quality timer, started by WatchQuality,
' compares the frame rate over each 4 seconds with a watched level. Both send results to callbacks
' set by ProvidePingMetaData and ProvideQualityMetaData, and Detach stops both timers before
' detaching the base.
Imports belnotec

Public MustInherit Class cMJPEGParser
    Inherits HTTPParser

    'http cache size
    Private Const HTTPCACHESIZE As Integer = 81920

    'metadata
    Private Const PINGINTERVAL As Integer = 12000
    ''' <summary>
    ''' Seconds per quality window, also used to divide the sample count into frames per second.
    ''' PINGINTERVAL above is in milliseconds.
    ''' </summary>
    Private Const QUALITYINTERVAL As Integer = 4

    ''' <summary>
    ''' Second byte of standard JPEG marker codes, each preceded by 0xFF in the stream.
    ''' </summary>
    Private Const M_SOF0 As Byte = &HC0
    Private Const M_SOF1 As Byte = &HC1             ' /* Start Of Frame N */
    Private Const M_SOF2 As Byte = &HC2             ' /* N indicates which compression process */
    Private Const M_SOF3 As Byte = &HC3
    Private Const M_SOF5 As Byte = &HC5             ' /* NB: codes C4 and CC are NOT SOF markers */
    Private Const M_SOF6 As Byte = &HC6
    Private Const M_SOF7 As Byte = &HC7
    Private Const M_SOF9 As Byte = &HC9
    Private Const M_SOF10 As Byte = &HCA
    Private Const M_SOF11 As Byte = &HCB
    Private Const M_SOF13 As Byte = &HCD
    Private Const M_SOF14 As Byte = &HCE
    Private Const M_SOF15 As Byte = &HCF
    Private Const M_SOI As Byte = &HD8          ' /* Start Of Image (beginning of datastream) */
    Private Const M_EOI As Byte = &HD9          ' /* End Of Image (end of datastream) */
    Private Const M_SOS As Byte = &HDA          ' /* Start Of Scan (begins compressed data) */
    Private Const M_DQT As Byte = &HDB
    Private Const M_COM As Byte = &HFE

    'timers
    Private pingtimer As Threading.Timer
    ''' <summary>
    ''' Works as a flag: firesample sets it to 1 and pingcallback resets it to 0.
    ''' </summary>
    Private samplecounter As Integer

    Private qualitytimer As Threading.Timer
    ''' <summary>
    ''' Samples received since the last quality tick.
    ''' </summary>
    Private qualitycounter As Integer
    Private qualitywatchlevel As Integer

    Public Event SampleReceived(ByVal deviceid As Short, ByVal streamindex As Integer, ByVal sample As MediaSample)

    Protected globaltimer As dalbemex.MainTimer

    'sample firing properties
    Protected parserdeviceport As Integer
    Protected parservirtualport As Integer
    Protected parserstreamindex As Integer

    'metadatacallbacks
    Protected metadatapingcallback As MetaDataCallback
    Protected metadataqualitycallback As MetaDataCallback

    Public Sub New(ByVal address As String, _
                   ByVal username As String, _
                   ByVal password As String, _
                   ByVal timeout As Integer, _
                   ByVal usessl As Integer, _
                   ByVal forcereconnect As Boolean, _
                   ByVal deviceid As Short, _
                   ByVal streamindex As Integer, _
                   ByVal callback As DeviceCertificateCallback, _
                   ByVal timer As dalbemex.MainTimer, _
                   ByVal deviceport As Integer, _
                   ByVal virtualport As Integer)

        'base processing
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, forcereconnect, deviceid, callback)

        'set properties

        Me.globaltimer = timer
        Me.parserdeviceport = deviceport
        Me.parservirtualport = virtualport
        Me.parserstreamindex = streamindex
    End Sub

    ''' <summary>
    ''' The ping timer's first tick comes one full PINGINTERVAL after attaching, which gives samples
    ''' time to arrive before the first report.
    ''' </summary>
    Public Overrides Sub Attach()
        'setup metadata for ping
        pingtimer = New Threading.Timer(AddressOf pingcallback, Nothing, PINGINTERVAL, PINGINTERVAL)

        'start processing
        MyBase.Attach()
    End Sub

    Public Overrides Sub Detach()
        'ping
        If Not pingtimer Is Nothing Then
            ' Stopping the timer before disposing it keeps it from firing again. Clearing the
            ' field lets a later Attach or WatchQuality create a fresh one.
            pingtimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            pingtimer.Dispose()
            pingtimer = Nothing
        End If

        'quality
        If Not qualitytimer Is Nothing Then
            qualitytimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            qualitytimer.Dispose()
            qualitytimer = Nothing
        End If

        'detach
        MyBase.Detach()

    End Sub

    Public MustOverride Sub InjectCustomParams(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)

    Public Sub ProvidePingMetaData(ByVal datacallback As MetaDataCallback)
        'assign the datacallback
        metadatapingcallback = datacallback

    End Sub

    Public Sub ProvideQualityMetaData(ByVal datacallback As MetaDataCallback)
        'assign the datacallback
        metadataqualitycallback = datacallback

    End Sub

    ''' <summary>
    ''' A level of zero or less stops quality reporting. A positive level starts the timer only if
    ''' it is not already running, so repeated calls just change the watched level.
    ''' </summary>
    Public Sub WatchQuality(ByVal level As Integer)
        'set rating
        qualitywatchlevel = level

        If level > 0 Then
            If qualitytimer Is Nothing Then
                qualitytimer = New Threading.Timer(AddressOf qualitycallback, Nothing, QUALITYINTERVAL * 1000, QUALITYINTERVAL * 1000)
            End If
        Else
            If Not qualitytimer Is Nothing Then
                qualitytimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                qualitytimer.Dispose()
                qualitytimer = Nothing
            End If
        End If
    End Sub

    Protected Overrides Sub attachdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
        Me.mjpegdatacallback(state, data, datasize)
    End Sub

    Protected Overrides Sub executedatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub

    Protected MustOverride Sub mjpegdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

    Protected Sub firesample(ByVal deviceid As Short, ByVal streamindex As Integer, ByVal sample As MediaSample)
        'increment the count
        samplecounter = 1
        ' The cap keeps the counter from overflowing when no quality timer is running to reset it.
        If qualitycounter < Int32.MaxValue - 1000 Then qualitycounter += 1

        RaiseEvent SampleReceived(deviceid, streamindex, sample)
    End Sub

    Private Sub pingcallback(ByVal state As Object)
        Dim item As PingItem

        ' Example: at 10 samples per second, samplecounter is 1 at each tick and the report is
        ' good. If no sample arrives for a whole 12-second window, the report is failed.
        If samplecounter = 0 Then
            'failed
            item = MetaItem.FromPingData(1, 0, 2)
        Else
            'good
            item = MetaItem.FromPingData(1, 1, 2)
        End If

        'send to core
        Dim list As New MetaItemList
        list.Add(item)

        'send to core
        If Not metadatapingcallback Is Nothing Then
            ' Delivery is skipped when no callback was provided, but samplecounter is still reset
            ' below, so each report covers only the last window.
            metadatapingcallback.Invoke(-1, Me.parserdeviceid, list)
        End If

        'reset counter
        samplecounter = 0

    End Sub

    Private Sub qualitycallback(ByVal state As Object)
        Dim item As QualityItem

        ' The division is floating point: 30 samples in 4 seconds gives 7.5, which is good for
        ' level 7 but not for level 8.
        If (qualitycounter / QUALITYINTERVAL) >= qualitywatchlevel Then
            'good
            item = MetaItem.FromQualityData(1, qualitywatchlevel)
        Else
            'not good
            item = MetaItem.FromQualityData(0, qualitywatchlevel)
        End If

        'send to core
        Dim list As New MetaItemList
        list.Add(item)

        'send to core
        If Not metadataqualitycallback Is Nothing Then
            ' Delivery is skipped when no callback was provided, but the counter is still reset
            ' afterwards, so each window counts from zero.
            metadataqualitycallback.Invoke(-1, Me.parserdeviceid, list)
        End If

        'reset counter
        qualitycounter = 0

    End Sub

End Class
