Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates

Imports solrenor
Imports belnotec
Imports belsarel
Imports zalvatra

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
            If upload IsNot Nothing Then swiftuploadstep(upload(0), upload(1))
        Loop
    End Sub

    Private Sub swiftuploadstep(ByVal maincontainer As String, ByVal subcontainer As String)
        ' TODO
    End Sub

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
