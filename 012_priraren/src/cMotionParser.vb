''' <summary>
''' Owns up to five motion parser cores for one device, chosen by brand and version, and passes the
''' metadata callback on to them. AttachAll builds and attaches the cores. Brand 1 gets one core per
''' motion window row, in slot windowid-1. Brand 2 gets a single core in slot 0: the byte-level
''' parser for version 0 or the text parser for version 1. New cores take the callback stored by the
''' last ProvideMetaData call, which also updates cores already present. DetachAll detaches and
''' clears every slot.
''' </summary>
Public Class cMotionParser

    Public Const AXISDEFAULTLEFT As Integer = 500
    Public Const AXISDEFAULTTOP As Integer = 500
    Public Const AXISDEFAULTRIGHT As Integer = 9499
    Public Const AXISDEFAULTBOTTOM As Integer = 9499
    Public Const AXISDEFAULTSENSITIVITY As Integer = 90
    Public Const AXISDEFAULTHISTORY As Integer = 90
    Public Const AXISDEFAULTOBJECTSIZE As Integer = 15

    Private Const MAXCOREPARSERS As Integer = 5

    ''' <summary>
    ''' Slot index is window id minus one, so window ids run from 1 to 5.
    ''' </summary>
    Private motioncoreparsers(MAXCOREPARSERS - 1) As cMotionParserCore
    Private address As String
    Private username As String
    Private password As String
    Private timeout As Integer
    Private usessl As Integer
    Private deviceid As Short
    Private deviceport As Integer
    Private metadatacallback As belnotec.MetaDataCallback

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)

        Me.address = address
        Me.username = username
        Me.password = password
        Me.timeout = timeout
        Me.usessl = usessl
        Me.deviceid = deviceid
        Me.deviceport = deviceport

    End Sub

    ''' <summary>
    ''' Stores the callback for cores created later and pushes it to every existing core.
    ''' </summary>
    Public Sub ProvideMetaData(ByVal datacallback As belnotec.MetaDataCallback)

        metadatacallback = datacallback
        For i As Integer = 0 To MAXCOREPARSERS - 1
            If motioncoreparsers(i) IsNot Nothing Then
                motioncoreparsers(i).ProvideMetaData(datacallback)
            End If
        Next

    End Sub

    ''' <summary>
    ''' A brand other than 1 or 2, or a brand 2 version other than 0 or 1, attaches nothing.
    ''' </summary>
    Public Sub AttachAll(ByVal brandid As Integer, ByVal version As Integer, ByVal motionwindowrows() As belnotec.cServerDataSet.MOTIONWINDOWSRow)

        Select Case brandid

            Case 1
                Dim axisparser As cAxisMotionParserCore
                Dim windowid As Integer
                For i As Integer = 0 To UBound(motionwindowrows)
                    windowid = motionwindowrows(i).windowid
                    axisparser = New cAxisMotionParserCore(address, username, password, timeout, usessl, deviceid, deviceport)
                    axisparser.ProvideMetaData(metadatacallback)
                    axisparser.MetaDataID = windowid
                    axisparser.SetMotionParameters(motionwindowrows(i).left, motionwindowrows(i).top, motionwindowrows(i).right, motionwindowrows(i).bottom, motionwindowrows(i).sensitivity, motionwindowrows(i).history, motionwindowrows(i).objectsize)
                    ' A core already in the slot is detached before the new one replaces it.
                    If motioncoreparsers(windowid - 1) IsNot Nothing Then
                        motioncoreparsers(windowid - 1).Detach()
                    End If
                    motioncoreparsers(windowid - 1) = axisparser
                    motioncoreparsers(windowid - 1).Attach()
                Next

            Case 2
                Dim iqeyeparser As cIQeyeMotionParserCore
                Dim iqeyeparser4 As cIQeyeMotionParserCore4
                If version = 0 Then
                    iqeyeparser4 = New cIQeyeMotionParserCore4(address, username, password, timeout, usessl, deviceid, deviceport)
                    iqeyeparser4.ProvideMetaData(metadatacallback)
                    iqeyeparser4.MetaDataID = 0
                    iqeyeparser4.SetMotionParameters()
                    motioncoreparsers(0) = iqeyeparser4
                    motioncoreparsers(0).Attach()
                End If
                If version = 1 Then
                    iqeyeparser = New cIQeyeMotionParserCore(address, username, password, timeout, usessl, deviceid, deviceport)
                    iqeyeparser.ProvideMetaData(metadatacallback)
                    iqeyeparser.MetaDataID = 0
                    iqeyeparser.SetMotionParameters()
                    motioncoreparsers(0) = iqeyeparser
                    motioncoreparsers(0).Attach()
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Each slot is set to Nothing, whether or not it held a core.
    ''' </summary>
    Public Sub DetachAll()

        For i As Integer = 0 To MAXCOREPARSERS - 1
            If motioncoreparsers(i) IsNot Nothing Then
                motioncoreparsers(i).Detach()
            End If
            motioncoreparsers(i) = Nothing
        Next

    End Sub

End Class
