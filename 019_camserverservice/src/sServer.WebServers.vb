Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates

Imports solrenor
Imports belnotec
Imports belsarel
Imports zalvatra
Imports privaza
Imports priraren

Partial Public Class sServer
    Inherits ServiceProcess.ServiceBase

    Private Const SWIFTVERSION As String = "1"

#Region "WebServer"

    ''' <summary>
    ''' The web client's server: plain HTTP on SERVERWEBPORT of the SYSTEM table, HTTPS on
    ''' HTTPSPORT when a certificate is found under sslcertificatespath. Files come from
    ''' httprootpath; WebSocket upgrades go to websocketserver, whose paths /control (commands),
    ''' /livemedia (matrix), /replaymedia (recorders) and /api-counter are handled by the status and
    ''' command handlers. The Swift upload server starts with it.
    ''' </summary>
    Private Sub attachstreamingserver()
        Dim tlsport As Integer = 0
        sslcertificate = loadsslcertificate()
        If sslcertificate IsNot Nothing Then tlsport = HTTPSPORT
        ' With forced TLS every plain request is redirected to HTTPS; without a certificate there
        ' is no HTTPS to redirect to.
        streaminghttpcontext = New BasicHTTPContext(atssystem.serverwebport, tlsport, httprootpath, If(serverwebforcetls AndAlso tlsport > 0, "/", ""), sslcertificate)

        websocketserver = New NORTEVIOWebSocketServer
        AddHandler websocketserver.Command, AddressOf websocketcommandhandler
        AddHandler websocketserver.Status1, AddressOf websocketstatus1handler
        AddHandler websocketserver.Status2, AddressOf websocketstatus2handler

        ' Live sockets are fed by the matrix, replay sockets by the recorders through the
        ' interface provider; both send their connection ids through this server.
        If recorderinterfaceprovider Is Nothing Then recorderinterfaceprovider = New MediaInterfaceProvider
        recorderinterfaceprovider.websocketserver = websocketserver
        If basematrix IsNot Nothing Then basematrix.websocketserver = websocketserver

        With streaminghttpcontext
            streaminghttpserver = New ATEASHTTPServer(.httpport, .httpsport, .rootpath, .certificate, .sslpath, False, tlsprotocols)
        End With
        streaminghttpserver.AttachWebSocketServer(websocketserver)
        ' .ahtm pages take their gettext texts from the TEXTS table of data\webclient.db.
        Dim webclientdata As New pelverex.cASQLData
        webclientdata.Open((datapath & "webclient.db").Replace("\"c, Path.DirectorySeparatorChar), False)
        Dim preprocessor As New HyperTextPreprocessor
        preprocessor.AttachData(webclientdata)
        streaminghttpserver.AttachPreprocessor(preprocessor)
        streaminghttpserver.Listen()

        attachswiftserver()
    End Sub

    ''' <summary>
    ''' The first .pfx file (by name) under sslcertificatespath, opened with the password kept in
    ''' ssl.txt. Nothing when there is none or it does not open.
    ''' </summary>
    Private Function loadsslcertificate() As X509Certificate2
        Dim files() As String
        Try
            files = Directory.GetFiles(sslcertificatespath, "*.pfx")
        Catch ex As Exception
            Return Nothing
        End Try
        If files.Length = 0 Then Return Nothing
        Array.Sort(files, StringComparer.OrdinalIgnoreCase)

        sslcertificatepassword.Clear()
        For Each c As Char In readsslpassword()
            sslcertificatepassword.AppendChar(c)
        Next

        Try
            Return New X509Certificate2(files(0), sslcertificatepassword)
        Catch ex As Exception
            writeloginfo("SSL certificate " & Path.GetFileName(files(0)) & " could not be opened: " & ex.Message, EventLogEntryType.Warning)
            Return Nothing
        End Try
    End Function

#End Region

#Region "SwiftServer"

    ''' <summary>
    ''' Swift object store for body-worn cameras on HTTPPORT of server.ini, with the HTTPUSER and
    ''' HTTPPASS credentials, storing under connectpath. Completed media uploads are queued to
    ''' swiftuploadthread.
    ''' </summary>
    Private Sub attachswiftserver()
        swiftserver = New SwiftServer(connectpath, keyhttpport, SWIFTVERSION, keyhttpuser, keyhttppass)
        ' The server's idle sweep reads the timer, so it is set before Listen.
        swiftserver.SetTimer(globaltimer)
        AddHandler swiftserver.CreateDevice, AddressOf swiftcreatedevicehandler
        AddHandler swiftserver.UploadMedia, AddressOf swiftuploadmediahandler

        ' Uploads completed before the last stop are queued again.
        For Each kvp As KeyValuePair(Of String, List(Of String)) In swiftserver.GetMediaFolders()
            For Each subcontainer As String In kvp.Value
                If File.Exists(connectpath & kvp.Key & "\" & subcontainer & "\complete.sid") Then swiftuploadmediahandler(kvp.Key, subcontainer)
            Next
        Next

        swiftuploadthread = New Thread(AddressOf swiftuploadcore)
        swiftuploadthread.IsBackground = True
        swiftuploadthread.Start()

        swiftserver.Listen()
    End Sub

    ''' <summary>
    ''' A camera user is accepted only for a camera id this server holds.
    ''' </summary>
    Private Sub swiftcreatedevicehandler(ByVal deviceid As Short, ByVal name As String, ByVal uid As String, ByRef result As Integer)
        If serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid)).Length = 0 Then result = -1
    End Sub

    Private Sub swiftuploadmediahandler(ByVal maincontainer As String, ByVal subcontainer As String)
        swiftqueuehandle.WaitOne()
        swiftuploadqueue.Enqueue(New String() {maincontainer, subcontainer})
        swiftuploadhandle.Set()
        swiftqueuehandle.Set()
    End Sub

    ''' <summary>
    ''' Takes the completed uploads one at a time; swiftuploadhandle stays set while the queue
    ''' holds items.
    ''' </summary>
    Private Sub swiftuploadcore()
        Do While shutdownflag = 0
            swiftuploadhandle.WaitOne()
            Dim upload() As String = Nothing
            swiftqueuehandle.WaitOne()
            If swiftuploadqueue.Count > 0 Then upload = swiftuploadqueue.Dequeue()
            If swiftuploadqueue.Count = 0 Then swiftuploadhandle.Reset()
            swiftqueuehandle.Set()
            If upload IsNot Nothing Then
                Try
                    swiftuploadstep(upload(0), upload(1))
                Catch ex As Exception
                    writeloginfo("Swift upload " & upload(0) & "/" & upload(1) & " failed: " & ex.Message, EventLogEntryType.Warning)
                End Try
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Records one completed upload: the camera id is the user id of the main container (its
    ''' "<uid>.uid", mapped through the Users container when a user of that name was created),
    ''' the start time the "<starttime>.tid" (milliseconds since 1970) of the sub container. The
    ''' samples of mediacontainer.mp4 go to the camera's recorder as buffered samples, then the sub
    ''' container is removed.
    ''' </summary>
    Private Sub swiftuploadstep(ByVal maincontainer As String, ByVal subcontainer As String)
        Dim mainpath As String = connectpath & maincontainer & "\"
        Dim subpath As String = mainpath & subcontainer & "\"

        Dim uid As String = getswiftcontainervalue(mainpath, "uid")
        Dim devicetext As String = getswiftcontainervalue(connectpath & "Users\" & uid & "\", "uid")
        If devicetext = "" Then devicetext = uid
        Dim deviceid As Short
        If Not CommonShared.ParseValue(devicetext, deviceid) OrElse deviceid < 1 OrElse deviceid > MAXDEVICES Then Return
        If serverdataset.DEVICES.Select("id=" & Converter.ToString(deviceid)).Length = 0 Then Return

        Dim starttext As String = getswiftcontainervalue(subpath, "tid")
        Dim starttime As Long
        If Not CommonShared.ParseValue(starttext, starttime) Then Return
        starttime = convertjavatimestamp(starttime)
        If starttime < 1 Then Return

        Dim recorderid As Integer = getrecordercontext(deviceid, starttime, False, True)
        If recorderid = -1 Then recorderid = 0
        Dim recorder As MediaRecorder = recorders(recorderid)
        If recorder Is Nothing Then Return

        Dim parser As New MP4Parser(deviceid, starttime, True)
        AddHandler parser.ParsedSample, Sub(sample As MediaSample) recorder.QueueSample(sample, 1)
        If parser.ParseFileSync(subpath & "mediacontainer.mp4") Then
            writeloginfo("Swift upload " & maincontainer & "/" & subcontainer & " recorded for camera " & Converter.ToString(deviceid) & ".", EventLogEntryType.Information)
            Try
                Directory.Delete(subpath, True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The name (without extension) of the first "*.extension" file in a container, "" when
    ''' there is none.
    ''' </summary>
    Private Function getswiftcontainervalue(ByVal containerpath As String, ByVal extension As String) As String
        Dim files() As String
        Try
            files = Directory.GetFiles(containerpath, "*." & extension)
        Catch ex As Exception
            Return ""
        End Try
        If files.Length = 0 Then Return ""
        Return Path.GetFileNameWithoutExtension(files(0))
    End Function

#End Region

#Region "DLNA"

    ''' <summary>
    ''' DLNA media server on DLNAPORT, bound to the DLNA address of server.ini (else the first
    ''' IPv4 address of this machine), sharing the channels of SYSTEM2 DLNALIST from the matrix.
    ''' </summary>
    Private Sub attachdlnaserver()
        Dim dlnalist As New DLNAChannelList
        Dim listrows() As MainServerDataSet.SYSTEM2Row = serverdataset.SYSTEM2.Select("variable='DLNALIST'")
        If listrows.Length > 0 Then dlnalist.Import(listrows(0).value, False)

        Dim address As IPAddress = Nothing
        If keydlnaaddressip = "" OrElse Not IPAddress.TryParse(keydlnaaddressip, address) Then address = CommonShared.GetDefaultIPv4Address()

        dlnacoreserver = New DLNAServer
        dlnacoreserver.SetMatrix(basematrix)
        dlnacoreserver.StartServer(address, atssystem.dlnaport, servername, dlnalist)
    End Sub

    Private Sub detachdlnaserver()
        dlnacoreserver.StopServer()
        dlnacoreserver = Nothing
    End Sub

#End Region

End Class
