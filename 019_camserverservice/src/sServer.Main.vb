Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Numerics
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports belnotec
Imports solrenor
Imports belsarel
Imports zalvatra
Imports Microsoft.Web.Services3
Imports pelbera
Imports selrorex
Imports atsonvif
Imports privaza
Imports jalderex
Imports dalbemex
Imports seltanex
Imports System.IO
Imports System.Threading.Tasks
Imports talrito
Imports pelverex
Imports priraren
Imports System.IO.Compression

Partial Public Class sServer
    Inherits ServiceBase

    ''' <summary>
    ''' Only builds the designer-made members; the service itself does no work until OnStart queues
    ''' delayedstart.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Disposes the designer container only when called from Dispose(), not from a finalizer, and
    ''' always lets the base class finish its own cleanup.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            components?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog()
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'EventLog1
        '
        Me.EventLog1.Log = "NORTEVIO"
        Me.EventLog1.Source = "NORTEVIO Server service"
        '
        'sServer
        '
        Me.AutoLog = False
        Me.CanShutdown = True
        Me.ServiceName = "NORTEVIO Server"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Runs the service only when no other process holds the named update mutex. A zero-timeout
    ''' WaitOne tests the mutex without blocking, and a mutex won that way is released at once, so
    ''' the service never keeps it. If the mutex does not exist, the service starts normally.
    ''' </summary>
    <MTAThread>
    Public Shared Sub Main()
        Dim otherinstance As Mutex = Nothing
        Dim singleflag As Boolean = True
        Try
            ' OpenExisting throws when no mutex of that name exists; the catch turns that into
            ' Nothing, which means "nothing is running" rather than an error.
            otherinstance = Mutex.OpenExisting("Global\NORTEVIO_UPDATE_MUTEX")
        Catch e As Exception
            otherinstance = Nothing
        End Try
        If otherinstance IsNot Nothing Then
            singleflag = False
            Try
                ' Any failure during the wait, for example an exception from WaitOne, counts as
                ' "busy", so the service stays down instead of starting.
                singleflag = otherinstance.WaitOne(0, False)
            Catch ex As Exception
                singleflag = False
            End Try
            If singleflag Then
                otherinstance.ReleaseMutex()
            End If
        End If
        If singleflag Then
            ServiceBase.Run(New ServiceBase() {New sServer()})
        End If
    End Sub

    ''' <summary>
    ''' Holds command-line options as key/value pairs filled by OnStart; keys have their leading
    ''' dashes removed.
    ''' </summary>
    Private commandlinestore As New Dictionary(Of String, String)

    Private WithEvents clientcommander As BaseCommander
    Private WithEvents streaminghttpserver As ATEASHTTPServer

    Private Sub unhandledhandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        Dim e As Exception = CType(args.ExceptionObject, Exception)
        writeloginfo(getexceptiontext("UNHANDLEDEX", e), EventLogEntryType.Error)
    End Sub

    Private Sub unobservedhandler(ByVal sender As Object, ByVal args As UnobservedTaskExceptionEventArgs)
        Dim e As AggregateException = args.Exception
        writeloginfo(getexceptiontext("UNOBSERVEDEX", e), EventLogEntryType.Warning)
    End Sub

    ''' <summary>
    ''' Builds a single log line from the tag, the version string (if known) and the message and
    ''' stack trace. Only the first inner exception is added; deeper nesting is dropped.
    ''' </summary>
    Private Function getexceptiontext(ByVal type As String, ByVal e As Exception) As String
        Dim vr As String = If(systemversion IsNot Nothing, systemversion.ToUserString(True), "")
        Dim txt As String = type & " " & vr & ": " & e.Message & " STACKTRACE: " & e.StackTrace
        If e.InnerException IsNot Nothing Then
            If e.InnerException.Message IsNot Nothing Then
                txt &= (" INNER MESSAGE: " & e.InnerException.Message)
            End If

            If e.InnerException.StackTrace IsNot Nothing Then
                txt &= " INNER STACKTRACE: " & e.InnerException.StackTrace
            End If
        End If

        ' Caps the text at 32766 characters, so a very long trace, say 40000 characters, is cut to
        ' its first 32766 before it reaches the event log.
        If txt.Length > 32766 Then
            txt = txt.Substring(0, 32766)
        End If

        Return txt
    End Function

    <MTAThread>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim lastkey As String = ""
        Dim lastvalue As String = ""
        For i As Integer = 0 To UBound(args)
            If lastkey = "" Then
                ' A token that trims to an empty string leaves lastkey empty, so the token after
                ' it is read as a key again rather than as a value.
                lastkey = args(i).TrimStart("-"c)
            Else
                lastvalue = args(i)
                If Not commandlinestore.ContainsKey(lastkey) Then
                    commandlinestore.Add(lastkey, lastvalue)
                End If
                lastkey = ""
            End If
        Next
        ' The real startup runs on a pool thread, so OnStart returns to the service manager at
        ' once instead of blocking during the database and file checks.
        ThreadPool.QueueUserWorkItem(AddressOf delayedstart)
    End Sub

    ''' <summary>
    ''' OnStop and OnShutdown share one body. Whichever runs first sets shutdownflag from 0 to 1;
    ''' the other then sees 1 and returns, so shutdown work runs at most once.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Dim vr As String = If(systemversion IsNot Nothing, " - " & systemversion.ToUserString(True) & ".", ".")
        If Interlocked.CompareExchange(shutdownflag, 1, 0) = 1 Then
            Return
        End If

        writeloginfo("Service stopping" & vr, EventLogEntryType.Information)
        sharedmutex.ReleaseWait()
        ' startflag is set only after delayedstart passes its checks. A stop before that point
        ' only closes the mail sender and skips the full shutdowncore path.
        If startflag Then
            shutdowncore()
        Else
            mailsender.Close()
        End If

        writeloginfo("Service stopped" & vr, EventLogEntryType.Information)
    End Sub

    Protected Overrides Sub OnShutdown()
        Dim vr As String = If(systemversion IsNot Nothing, " - " & systemversion.ToUserString(True) & ".", ".")
        If Interlocked.CompareExchange(shutdownflag, 1, 0) = 1 Then
            Return
        End If

        writeloginfo("Service stopping" & vr, EventLogEntryType.Information)
        sharedmutex.ReleaseWait()
        If startflag Then
            shutdowncore()
        Else
            mailsender.Close()
        End If

        writeloginfo("Service stopped" & vr, EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Runs under the central lock from start to finish. If the lock cannot be taken it returns
    ''' without unlocking; every other exit calls centralunlock first. The database and file checks
    ''' come before any handler or resource is attached, so a failed check stops the service with
    ''' nothing to tear down.
    ''' </summary>
    Private Sub delayedstart(ByVal state As Object)
        If Not centrallock() Then
            Return
        End If
        If Not checkdbdata() Then
            writeloginfo("Check data failure.", EventLogEntryType.Error)
            centralunlock()
            Me.Stop()
            Return
        End If

        If Not checkfiles() Then
            writeloginfo("Check file failure.", EventLogEntryType.Error)
            centralunlock()
            Me.Stop()
            Return
        End If
        ' From here on, a stop request goes through the full shutdowncore path.
        startflag = True

        ' Process-wide exception handlers are added only after the checks succeed, so crashes and
        ' unobserved task faults after this point are logged through getexceptiontext.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf unhandledhandler
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf unobservedhandler

        SetErrorMode(&H1)

        CommonShared.DiagPath = diagpath
        CommonShared.GetDotNetVersion(dotnetversion)
        ' The TLS protocol choice depends on the detected .NET version, so GetDotNetVersion must
        ' fill dotnetversion before this call.
        tlsprotocols = CommonShared.SetTLSSupport(dotnetversion)

        ServicePointManager.ServerCertificateValidationCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, sslpolicyerrors As Net.Security.SslPolicyErrors) sslpolicyerrors = Net.Security.SslPolicyErrors.None OrElse servercertpolicy = 0
        createneuralhandles()
        attachdbdata()

        ' The result of entering the running state is kept before queries are prepared and temp
        ' folders are cleared.
        iscleanstart = enterrunningstate()

        preparedataqueries()

        cleartempfolders(0)

        readsystem()
        readserverdataset()
        refreshgpusettings()
        refreshservercertstore()
        refreshspecialdates()

        ' Settings come from server.ini in the root folder, with a default given for each key when
        ' it is missing.
        Dim ini As New IniFile(rootpath & "server.ini")
        keyadmin = ini.GetString("ADMIN", "127.0.0.1")
        keymetadatapath = ini.GetString("METADATAPATH", "")
        keywankey = ini.GetString("WANKEY", "")
        keyhttpport = ini.GetInt("HTTPPORT", 8080, 1, 65535)
        keyhttpuser = ini.GetString("HTTPUSER", "root")
        keyhttppass = ini.GetString("HTTPPASS", "pass")
        keyrealtime = ini.GetInt("REALTIME", 0, 0, 1)
        keydecodestrictmode = ini.GetInt("DECODESTRICTMODE", 1, 0, 3)
        keylocalip = ini.GetIPString("LOCALIP", "", False)
        keymulticastsourceip = ini.GetIPString("MULTICASTSOURCEIP", "", False)
        keydlnaaddressip = ini.GetIPString("DLNA", "", True)
        keyforcedserverid = ini.GetShort("FORCEDSERVERID", 0S, 0S, 9999S)
        ' The process priority class is raised only when REALTIME is set to 1.
        If keyrealtime = 1 Then
            SetPriorityClass(System.Diagnostics.Process.GetCurrentProcess().Handle, &H100)
        End If

        Dim languageexists As Boolean = File.Exists(rootpath & "language.ini")
        If languageexists Then
            parselanguagefile()
        End If

        ' A language code not found in keylanguagecodes, including one read from a misspelled
        ' language.ini, falls back to "en".
        Dim keylanguagefound As Boolean = False
        For i As Integer = 0 To keylanguagecodes.Length - 1
            If keylanguagecode = keylanguagecodes(i) Then
                keylanguagefound = True
                Exit For
            End If
        Next i

        If Not keylanguagefound Then
            keylanguagecode = "en"
        End If

        ' Appends the language subfolder to the mail template path, for example "en\". This runs
        ' once per start, after the language code is final.
        mailpath &= keylanguagecode & "\"

        attachspecialtimers()

        attachconnectionprovider1()
        attachthreads()

        checksignal = True
        ' The first tick comes one DATASETINTERVAL after start, and the timer then repeats at that
        ' same interval.
        checktimer = New Threading.Timer(AddressOf checktimercallback, Nothing, DATASETINTERVAL, DATASETINTERVAL)
        Dim vr As String = If(systemversion IsNot Nothing, " - " & systemversion.ToUserString(True) & ".", ".")
        writeloginfo("Service started" & vr, EventLogEntryType.Information)

        gpumanager = New GPUUnitManager(New String() {"C", "A"})
        gpumanager.SetGlobalDecodeStrictMode(keydecodestrictmode)
        ' A gpuusegpu value of 0 lets the manager pick its own GPU list; any other value uses the
        ' configured gpumap.
        If gpuusegpu = 0 Then
            gpumanager.SetBestGPUList()
        Else
            gpumanager.SetGPUList(gpumap)
        End If
        openimageencoder("image/jpeg")
        ' The lock is released before the first direct call to the administrator watchdog. That
        ' call passes Nothing, just as a timer callback with no state would.
        centralunlock()
        administratorwatchdogelapsed(Nothing)
    End Sub

    ''' <summary>
    ''' If language.ini cannot be read, keylanguagecode keeps its previous value; otherwise it
    ''' becomes the whole file text, trimmed and lowercased.
    ''' </summary>
    Private Sub parselanguagefile()
        Dim rawtext As String
        Try
            rawtext = IO.File.ReadAllText(rootpath & "language.ini")
        Catch e As Exception
            Return
        End Try
        keylanguagecode = rawtext.Trim().ToLowerInvariant()
    End Sub

    Private eventimageid As Integer = CommonShared.GetInitialValue(1)
    Private metadataclientcontext As Long = -1

    ''' <summary>
    ''' Forwards each executed function to every connected client. The lock on clientmainstore is
    ''' held for the whole loop, so clients cannot be added or removed while the call is fanned out.
    ''' </summary>
    Private Sub connectionprovider1_FunctionExecute(ByVal sender As Object, ByVal e As FunctionEventArgs) Handles connectionprovider1.FunctionExecute
        SyncLock clientmainstore
            For Each i As BaseClientContext In clientmainstore.Values
                i.ClientInterface.FunctionExecute(e.SessionID, e.FunctionCode, e.Parameters)
            Next i
        End SyncLock

    End Sub

    Private mailsender As New EMailSender
    Private ftpuploader As New cFTPUploader
    Private connectionaeskey() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0,
                                          &H0, &H0, &H0, &H0, &H0}
    Private connectionaesiv() As Byte = {&H31, &HA, &HD8, &H63, &H38, &H93, &H9B, &H2A, &H23, &H82, &H87,
                                         &HB2, &HA6, &H7D, &HB4, &HD6}
    ''' <summary>
    ''' Created signaled, so the first waiter passes and later waiters block until Set, which makes
    ''' this AutoResetEvent act as a one-at-a-time gate.
    ''' </summary>
    Private centralhandle As New AutoResetEvent(True)
    Private eventloghandle As New AutoResetEvent(True)

    Private datasetdueinterval As Integer = -1

    ''' <summary>
    ''' VB array bounds are inclusive, so this holds five recorders (indexes 0 to 4), matching the
    ''' five recorddata entries below.
    ''' </summary>
    Private recorders(4) As MediaRecorder

    Private recordertimehandle As New AutoResetEvent(True)
    Private recorderstates As New Dictionary(Of Short, DeviceRecordingStatus)
    Private recorddata(4) As SQLiteData
    Private atomengine As New MapAtomEngine
    Private streaminghttpcontext As BasicHTTPContext

    Private clientmediareceivers As New Dictionary(Of Long, cTCPServerReceiver)
    Private clientmediahandle As New AutoResetEvent(True)


    Private periodicdatacleaningcounter As Integer = -1
    Private periodictimezonecounter As Integer = -1
    Private periodicspacecheckcounter As Integer = -1
    Private periodicdeviceid As Integer = 1
    ''' <summary>
    ''' Each of these state arrays has two slots, indexes 0 and 1.
    ''' </summary>
    Private spaceerrorstate(1) As Integer
    Private spacewarningstate(1) As Integer
    Private spaceerrornotified(1) As Integer
    Private spacecriticalnotified(1) As Integer
    Private spacedangerousnotified(1) As Integer

    Private complexsourcelist As New SortedList(Of Integer, ComplexEventSource)
    Private complexcounters As New Dictionary(Of Integer, Long)
    Private complexdoms As New Dictionary(Of Integer, String)
    Private multicaststore As New Dictionary(Of Short, Dictionary(Of Long, Integer))

    Private clientmainstore As New Dictionary(Of Long, BaseClientContext)
    Private clienthelpstore As New Dictionary(Of Integer, Long)


    Private sslcertificatepassword As New SecureString

    Private transactionsubscribers As New Dictionary(Of Short, HashSet(Of ConnectContext))
    Private transactionstore As New Dictionary(Of Short, Long)

    Private Class DeviceWarning
        Public frontname As String
        Public text As String
    End Class


    ''' <summary>
    ''' A fixed UTC timestamp for 1 January 1900, stored as a Windows file time.
    ''' </summary>
    Private faketimestamp As Long = New Date(1900, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc).ToFileTimeUtc

    Private objectdatasubscribers As New Dictionary(Of Integer, HashSet(Of ConnectContext))
    Private jsondatasubscribers As New Dictionary(Of Short, Integer)

    Private neuralhandle As AutoResetEvent
    ''' <summary>
    ''' Each GPU slot has seven networks (second index 0 to 6), matching the seven
    ''' neuralinterhandles.
    ''' </summary>
    Private neuralnetworks(NEURALMAXGPUCOUNT - 1, 6) As NeuralNetwork
    Private neuralinputs(NEURALMAXGPUCOUNT - 1) As Integer
    Private neuralintrahandles(NEURALMAXGPUCOUNT - 1) As AutoResetEvent
    Private neuralinterhandles(6) As AutoResetEvent
    Private neuralzonestore As New Dictionary(Of Short, Dictionary(Of Integer, NeuralZone))
    Private neuralsourcestore As New Dictionary(Of Short, Dictionary(Of Integer, NeuralSource))
    Private neuralsourcetypestore As New Dictionary(Of Short, Dictionary(Of Integer, Boolean))
    Private neuraldevicealarmstore As New Dictionary(Of Integer, Long)
    Private neuralopenstore As New Dictionary(Of Short, OpenNetworksContext)

    Private licenseplatestore As New Dictionary(Of String, LicensePlateState)
    Private metadataasyncprovider As New AsyncDataProvider(Of MetaDataState)(AddressOf metadatahandlersync)
    Private objectdataasyncprovider As New AsyncDataProvider(Of ObjectDataState)(AddressOf objectdatahandlersyncneural)
    Private backupstore As New Dictionary(Of Integer, List(Of Short))
    Private dotnetversion(1) As Integer
    Private eventcodestore As New Dictionary(Of String, List(Of DynamicExpression))
    Private centralmetadatastartlist As New SortedList(Of Long, CentralItem)
    Private centralmetadatastoplist As New SortedList(Of Long, CentralItem)
    Private countersubscribers As New Dictionary(Of Integer, HashSet(Of ConnectContext))
    Private counterwebsubscribers As New List(Of Short)
    Private userpolicyparams(5) As Integer
    Private dualloginmap As New Dictionary(Of Long, Long)
    Private swiftuploadqueue As New Queue(Of String())
    Private swiftqueuehandle As New AutoResetEvent(True)
    Private swiftuploadhandle As New ManualResetEvent(False)
    Private edgeuploadqueue As New Queue(Of String)
    Private edgequeuehandle As New AutoResetEvent(True)
    Private edgeuploadhandle As New ManualResetEvent(False)
    ''' <summary>
    ''' The Unix epoch in UTC, used as the base for millisecond-style time values.
    ''' </summary>
    Private ReadOnly javatimebase As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    Private spacechecker As New DiskSpaceChecker

    Private featuresplitdata(NEURALMAXGPUCOUNT - 1) As SQLiteSplitData

    Private objectsearchstore As New Dictionary(Of Short, ObjectSearchContext)
    Private featuresearchstore As New Dictionary(Of Short, FeatureSearchContext)

    Private counterengine As New CounterEngine

    ''' <summary>
    ''' Both throttles are built with the same argument, 2 * 1000 * 1000 = 2,000,000.
    ''' </summary>
    Private transactthrottle As New RequestThrottle(2 * 1000 * 1000)
    Private counterthrottle As New RequestThrottle(2 * 1000 * 1000)
    Private featurelivestore As New Dictionary(Of Short, List(Of FeatureLiveContext))
    Private featuredetectstore As New Dictionary(Of Integer, FeatureDetectContext)
    Private checkplatestore As New SortedList(Of Long, CheckPlateState)
    Private ReadOnly admincertstore As New Dictionary(Of Integer, String)
    Private ReadOnly servercertstore As New Dictionary(Of Integer, String)
    Private ReadOnly certstorelock As New ReaderWriterLockSlim
    Private ReadOnly mobilecameramap As New Dictionary(Of Short, Short)
    Private activeuserguards As New Dictionary(Of Integer, List(Of GuardContext))
    Private activeuserguardevents As New Dictionary(Of Integer, Dictionary(Of Short, EventContext))
    Private activeuserguardcontext As New Dictionary(Of KeyStructure(Of Integer, Short, Integer), Long)
    ''' <summary>
    ''' A lookup by index where -1 means no guard type; only indexes 2, 3 and 6 map to types 0, 1
    ''' and 2.
    ''' </summary>
    Private guardtypemap() As Integer = {-1, -1, 0, 1, -1, -1, 2, -1, -1, -1}
    Private autozonecounters As New Dictionary(Of Integer, Long)

    Private dynamicrealeventstore As New Dictionary(Of Short, List(Of DynamicDataSource))

    Private dynamicfulleventstore As New Dictionary(Of Short, List(Of DynamicDataSource))

    Private specialdaterecordstore As New Dictionary(Of Integer, Integer)
    Private specialdateeventstore As New Dictionary(Of Integer, Integer)

    Private ReadOnly confirmeduserstore As New HashSet(Of Integer)


    ''' <summary>
    ''' The array starts with exactly one empty dictionary, at index 0.
    ''' </summary>
    Private customobjectstore() As Dictionary(Of String, Integer) = {New Dictionary(Of String, Integer)}

    Private ReadOnly servervectorsize As Integer = Vector(Of Single).Count
    ''' <summary>
    ''' True only when the hardware accelerates Vector(Of Single) and its width is above 1 and
    ''' divides 256. For example, 8 lanes gives 256 Mod 8 = 0, so the result is True; 1 lane gives
    ''' False.
    ''' </summary>
    Private ReadOnly servervectorisaccelerated As Boolean = (servervectorsize > 1) AndAlso (256 Mod servervectorsize = 0) AndAlso Vector.IsHardwareAccelerated
End Class
