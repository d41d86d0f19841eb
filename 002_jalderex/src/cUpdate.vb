' Runs the update of installed components: it downloads a package through FileDownloader and
' passes its completion on as Downloaded, writes a default target directory into an MSI package,
' and silently installs or removes MSI products. It also shuts down running components before
' files are replaced. FinalizeObservers waits on each known observer mutex, and FinalizeServer
' asks the service control manager to stop the server service. When a wait runs out, either method
' falls back to killing processes by name through the native atsTerminateProcessID. Each public
' MSI method first sets the installer's internal UI to none, so no dialogs appear, and both
' Finalize methods end with a fixed three-second pause.
Imports System.Threading
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.ServiceProcess

Public Class cUpdate
    Public Event Downloaded(ByVal result As Integer)
    Public Const MASTERCLOSEMESSAGE1 = &H8001
    Public Const MASTERCLOSEMESSAGE2 = &H8002
    Public Const MASTERCLOSEMESSAGE3 = &H8003
    Public Const UPDATEMUTEXNAME = "Global\NORTEVIO_UPDATE_MUTEX"
    Public Const OBSERVERMUTEXNAME396 = "NORTEVIO_OBSERVER_MUTEX"
    Public Const OBSERVERMUTEXNAME400 = "Global\NORTEVIO_OBSERVER_MUTEX_400"
    Public Const OBSERVERMUTEXNAME401 = "Global\NORTEVIO_OBSERVER_MUTEX_401"
    Public Const OBSERVERMUTEXNAME402 = "Global\NORTEVIO_OBSERVER_MUTEX_402"
    Public Const OBSERVERMUTEXNAME403 = "Global\NORTEVIO_OBSERVER_MUTEX_403"
    Public Const OBSERVERMUTEXNAME404 = "Global\NORTEVIO_OBSERVER_MUTEX_404"
    Public Const OBSERVERMUTEXNAME410 = "Global\NORTEVIO_OBSERVER_MUTEX_410"
    Public Const OBSERVERMUTEXNAME415 = "Global\NORTEVIO_OBSERVER_MUTEX_415"
    Public Const OBSERVERMUTEXNAME416 = "Global\NORTEVIO_OBSERVER_MUTEX_416"
    Public Const OBSERVERMUTEXNAMEFINAL = "Global\NORTEVIO_OBSERVER_MUTEX_FINAL"
    ''' <summary>
    ''' FinalizeObservers probes every entry in order, because a running observer may hold any of
    ''' these names. The first name has no Global\ prefix, so it resolves in the caller's session
    ''' namespace rather than the global one.
    ''' </summary>
    Private observermutexnames() As String = New String() {OBSERVERMUTEXNAME396, OBSERVERMUTEXNAME400, OBSERVERMUTEXNAME401, OBSERVERMUTEXNAME402, OBSERVERMUTEXNAME403, OBSERVERMUTEXNAME404, OBSERVERMUTEXNAME410, OBSERVERMUTEXNAME415, OBSERVERMUTEXNAME416, OBSERVERMUTEXNAMEFINAL}
    Public Const OBSERVERMUTEXNAMEACTUAL = OBSERVERMUTEXNAMEFINAL
    Public Const SERVERPRODUCTCODE = "{3C4ED9EA-82A5-4C20-9D7F-D6F516F622FF}"
    Public Const OBSERVERPRODUCTCODE504 = "{F8187396-3EE4-4077-B0AE-DD10658D0DF9}"
    Public Const OBSERVERPRODUCTCODEACTUAL = OBSERVERPRODUCTCODE504
    Public Const SERVERMSINAME32 As String = "camserver_service_setup.msi"
    Public Const OBSERVERMSINAME32 As String = "observer_setup.msi"
    Public Const SERVERMSINAME64 As String = "camserver_service_setup_64.msi"
    Public Const OBSERVERMSINAME64 As String = "observer_setup_64.msi"
    Public Const ADMINISTRATORMSINAME As String = "administrator_service_setup.msi"
    ''' <summary>
    ''' Because the field is declared WithEvents, downloader_Downloaded handles its event, and each
    ''' assignment in StartDownloadingUpdate moves that handler to the new instance.
    ''' </summary>
    Private WithEvents downloader As FileDownloader
    ''' <summary>
    ''' The values follow the Windows Installer install-state codes; only ABSENT is used here, to
    ''' uninstall a product.
    ''' </summary>
    Private Enum INSTALLSTATE
        INSTALLSTATE_LOCAL = 3
        INSTALLSTATE_ABSENT = 2
        INSTALLSTATE_SOURCE = 4
        INSTALLSTATE_DEFAULT = 5
        INSTALLSTATE_ADVERTISED = 1
    End Enum
    Private Enum MSIDBOPEN
        MSIDBOPEN_READONLY = 0
        MSIDBOPEN_TRANSACT = 1
        MSIDBOPEN_DIRECT = 2
        MSIDBOPEN_CREATE = 3
        MSIDBOPEN_CREATEDIRECT = 4
    End Enum
    Private Enum INSTALLUILEVEL
        INSTALLUILEVEL_NOCHANGE = 0 ' UI level is unchanged
        INSTALLUILEVEL_DEFAULT = 1 ' Default UI is used
        INSTALLUILEVEL_NONE = 2 ' Completely silent installation
        INSTALLUILEVEL_BASIC = 3 ' Simple progress and error handling
        INSTALLUILEVEL_REDUCED = 4 ' Authored UI, wizard dialogs suppressed
        INSTALLUILEVEL_FULL = 5 ' Authored UI with wizards, progress, errors
        INSTALLUILEVEL_ENDDIALOG = &H80 ' Display success/failure dialog at end of install
        INSTALLUILEVEL_PROGRESSONLY = &H40 ' Display only progress dialog
        INSTALLUILEVEL_HIDECANCEL = &H20 ' Do not display the cancel button in basic UI
        INSTALLUILEVEL_SOURCERESONLY = &H100 ' Force display of source resolution even if quiet
    End Enum

    ''' <summary>
    ''' Windows Installer returns 0 for success, and InstallProduct and both Remove methods hand
    ''' these codes back to the caller unchanged.
    ''' </summary>
    Private Declare Ansi Function MsiInstallProduct Lib "msi.dll" Alias "MsiInstallProductA" (ByVal szPackagePath As String, ByVal szCommandLine As String) As UInt32
    Private Declare Ansi Function MsiSetInternalUI Lib "msi.dll" (ByVal dwUILevel As INSTALLUILEVEL, ByVal phWnd As IntPtr) As INSTALLUILEVEL
    Private Declare Ansi Function MsiConfigureProduct Lib "msi.dll" Alias "MsiConfigureProductA" (ByVal szProduct As String, ByVal iInstallLevel As Integer, ByVal eInstallState As INSTALLSTATE) As UInt32
    Private Declare Ansi Function MsiOpenDatabase Lib "msi.dll" Alias "MsiOpenDatabaseA" (ByVal szDatabasePath As String, ByVal szPersist As IntPtr, ByRef phDatabase As IntPtr) As UInt32
    Private Declare Ansi Function MsiCloseHandle Lib "msi.dll" (ByVal hAny As IntPtr) As UInt32
    Private Declare Ansi Function MsiDatabaseOpenView Lib "msi.dll" Alias "MsiDatabaseOpenViewA" (ByVal hDatabase As IntPtr, ByVal szQuery As String, ByRef phView As IntPtr) As UInt32
    Private Declare Ansi Function MsiViewExecute Lib "msi.dll" (ByVal hView As IntPtr, ByVal hRecord As IntPtr) As UInt32
    Private Declare Ansi Function MsiViewClose Lib "msi.dll" (ByVal hView As IntPtr) As UInt32
    Private Declare Ansi Function MsiDatabaseCommit Lib "msi.dll" (ByVal hDatabase As IntPtr) As UInt32

    <DllImport("atssupport.dll", EntryPoint:="atsTerminateProcessID", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function atsTerminateProcessID(ByVal id As Integer) As Integer
    End Function

    Private Const MSIINSTALL As String = "ACTION=INSTALL"
    Private Const MSIREMOVE As String = "REMOVE=ALL"

    ''' <summary>
    ''' This value is in seconds: it becomes 90000 ms for the mutex wait and a 90-second timeout for
    ''' stopping the service.
    ''' </summary>
    Private Const SERVICEINTERVAL = 90

    ''' <summary>
    ''' If no download has started, the function falls through and returns 0, the default value of
    ''' Long.
    ''' </summary>
    Public Function GetDownloadedBytes() As Long
        If Not downloader Is Nothing Then
            Return downloader.DownloadedBytes
        End If
    End Function

    Public Sub StartDownloadingUpdate(ByVal remotelink As String, ByVal localpath As String)
        downloader = New FileDownloader(remotelink, localpath)
        downloader.Start()
    End Sub

    Public Sub CancelDownload()
        If downloader IsNot Nothing Then
            downloader.Close()
        End If
    End Sub

    Public Sub MSIWriteDefaultPath(ByVal msipackage As String, ByVal path As String)
        Dim hDatabase As IntPtr
        Dim hView As IntPtr
        Dim strSQL As String
        Dim hResult As UInt32
        ' Single quotes are doubled to form a valid SQL literal, so C:\It's\ becomes 'C:\It''s\'.
        ' Only the CustomAction row named DIRCA_TARGETDIR is changed.
        strSQL = "UPDATE CustomAction SET Target='" + path.Replace("'", "''") + "' WHERE Action='DIRCA_TARGETDIR'"
        MsiSetInternalUI(INSTALLUILEVEL.INSTALLUILEVEL_NONE, IntPtr.Zero)
        ' Direct mode writes to the package file itself, so the change stays in the MSI on disk
        ' once it is committed.
        hResult = MsiOpenDatabase(msipackage, New IntPtr(MSIDBOPEN.MSIDBOPEN_DIRECT), hDatabase)
        hResult = MsiDatabaseOpenView(hDatabase, strSQL, hView)
        hResult = MsiViewExecute(hView, IntPtr.Zero)
        ' The view is closed before the commit, and both handles are released only after it.
        hResult = MsiViewClose(hView)
        hResult = MsiDatabaseCommit(hDatabase)
        hResult = MsiCloseHandle(hView)
        hResult = MsiCloseHandle(hDatabase)
    End Sub

    Public Function InstallProduct(ByVal msipackage As String) As Integer
        MsiSetInternalUI(INSTALLUILEVEL.INSTALLUILEVEL_NONE, IntPtr.Zero)
        ' ACTION=INSTALL runs a normal install of the package at the given path.
        Return CInt(MsiInstallProduct(msipackage, MSIINSTALL))
    End Function

    Public Function RemoveProductByPackage(ByVal msipackage As String) As Integer
        MsiSetInternalUI(INSTALLUILEVEL.INSTALLUILEVEL_NONE, IntPtr.Zero)
        Return CInt(MsiInstallProduct(msipackage, MSIREMOVE))
    End Function

    Public Function RemoveProductByCode(ByVal productcode As String) As Integer
        MsiSetInternalUI(INSTALLUILEVEL.INSTALLUILEVEL_NONE, IntPtr.Zero)
        ' An install level of 0 selects the default level, and the ABSENT state uninstalls the
        ' product identified by its product code.
        Return CInt(MsiConfigureProduct(productcode, 0, INSTALLSTATE.INSTALLSTATE_ABSENT))
    End Function

    Public Sub FinalizeObservers()
        Dim open As Boolean
        Dim waiting As Boolean
        Dim m As Mutex
        Dim errorhappened As Boolean = False
        For i As Integer = 0 To UBound(observermutexnames)
            m = Nothing
            open = True

            Try
                ' OpenExisting throws when no mutex has that name; the name is then skipped.
                m = Mutex.OpenExisting(observermutexnames(i))
            Catch ex As Exception
                open = False
            End Try
            If Not open Then
                Continue For
            End If

            waiting = False
            Dim waitingerror As Boolean = False
            Try
                ' Gaining the mutex within 90000 ms shows that its holder has released it. The
                ' mutex is released again immediately afterwards.
                waiting = m.WaitOne(SERVICEINTERVAL * 1000, False)
            Catch ex As AbandonedMutexException
                waitingerror = True
                m.ReleaseMutex()
            Catch ex As Exception
                waitingerror = True
            End Try
            If waiting Then
                m.ReleaseMutex()
            End If
            m.Close()
            ' Only a plain timeout sets errorhappened. For example, if WaitOne returns False after
            ' 90 s with no exception, the event is logged when its source exists, and the
            ' termination step below runs.
            If Not waitingerror And Not waiting Then
                errorhappened = True
                If EventLog.SourceExists("NORTEVIO Observer client") Then
                    Try
                        EventLog.WriteEntry("NORTEVIO Observer client", "The NORTEVIO Observer process must be terminated because the observer mutex is still alive. " + observermutexnames(i), EventLogEntryType.Error)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next

        ' A single timeout on any name is enough for every process named observer to be
        ' terminated, not only the one holding that mutex.
        If errorhappened Then
            Dim processes As Process()
            Try
                processes = Process.GetProcessesByName("observer")
            Catch ex As Exception
                GoTo Finish
            End Try

            ' When no process matches, UBound returns -1 and the loop body never runs.
            For i As Integer = 0 To UBound(processes)
                atsTerminateProcessID(processes(i).Id)
            Next
        End If
Finish:
        ' Reached on every path, including after a failed process lookup.
        Thread.Sleep(3000)
    End Sub

    Public Sub FinalizeServer()
        Dim cntr As New ServiceProcess.ServiceController
        Dim aborted As Boolean = False
        Try
            ' Setting ServiceName does not check whether the service exists.
            cntr.ServiceName = "NORTEVIO Server"
        Catch ex As Exception
            GoTo Finish
        End Try
        Try
            ' Reading ServiceType queries the service control manager and throws when the service
            ' is not installed, so the method jumps straight to cleanup.
            Dim kind As ServiceType = cntr.ServiceType
        Catch ex As Exception
            GoTo Finish
        End Try

        Try
            ' Stop can throw, for example when the service is already stopped. That is ignored
            ' because the wait below decides the outcome.
            cntr.Stop()
        Catch ex As Exception

        End Try
        Try
            ' WaitForStatus throws a timeout exception if the service has not reached Stopped
            ' within 90 s, and that marks the stop as aborted.
            cntr.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(SERVICEINTERVAL))
        Catch ex As Exception
            aborted = True
        End Try
        If aborted Then
            If EventLog.SourceExists("NORTEVIO Server service") Then
                Try
                    EventLog.WriteEntry("NORTEVIO Server service", "The NORTEVIO Server Service process must be terminated because the SCM was not able to stop the service.", EventLogEntryType.Error)
                Catch ex As Exception

                End Try
            End If
            Dim processes As Process()
            Try
                processes = Process.GetProcessesByName("camserver_service")
            Catch ex As Exception
                GoTo Finish
            End Try

            For i As Integer = 0 To UBound(processes)
                atsTerminateProcessID(processes(i).Id)
            Next
        End If
Finish:
        ' Close releases the controller on every path, including the early jumps to Finish.
        cntr.Close()

        Thread.Sleep(3000)
    End Sub

    ''' <summary>
    ''' Passes the downloader's result code on to subscribers without changing it.
    ''' </summary>
    Private Sub downloader_Downloaded(result As Integer) Handles downloader.Downloaded
        RaiseEvent Downloaded(result)
    End Sub

End Class


''' <summary>
''' Plain data holder with public fields and no behaviour of its own.
''' </summary>
Public Class cUpdateState
    Public executable As String
    Public commandline As String
    Public username As String
    Public password As String
    Public domain As String
End Class
