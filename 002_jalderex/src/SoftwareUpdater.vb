' Handles update tasks: downloading a package through FileDownloader, running Windows Installer
' packages with no UI, and shutting down the observer and server processes. Download progress is
' polled with GetDownloadedBytes, and the downloader's result is re-raised as this class's own
' Downloaded event. The install and removal methods wrap msi.dll and return its error code, 0 on
' success. FinalizeObservers and FinalizeServer each wait up to SERVICEINTERVAL seconds for an
' orderly stop before ending processes by name, and both pause three seconds before returning.
Imports System
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Diagnostics

Public Class SoftwareUpdater

    'i/ enums and definitions
    Private Enum INSTALLUILEVEL
        ''' <summary>
        ''' Base UI levels are 0 to 5, and the larger powers of two are flags OR-ed onto one; for
        ''' example, BASIC (3) with PROGRESSONLY (64) gives 67. Only NONE is used here.
        ''' </summary>
        INSTALLUILEVEL_NOCHANGE = 0
        INSTALLUILEVEL_DEFAULT = 1
        INSTALLUILEVEL_NONE = 2
        INSTALLUILEVEL_BASIC = 3
        INSTALLUILEVEL_REDUCED = 4
        INSTALLUILEVEL_FULL = 5
        INSTALLUILEVEL_ENDDIALOG = 128
        INSTALLUILEVEL_PROGRESSONLY = 64
        INSTALLUILEVEL_HIDECANCEL = 32
        INSTALLUILEVEL_SOURCERESONLY = 256
    End Enum

    Private Enum INSTALLSTATE
        ''' <summary>
        ''' Target states for MsiConfigureProduct; ABSENT uninstalls the product.
        ''' </summary>
        INSTALLSTATE_LOCAL = 3
        INSTALLSTATE_ABSENT = 2
        INSTALLSTATE_SOURCE = 4
        INSTALLSTATE_DEFAULT = 5
        INSTALLSTATE_ADVERTISED = 1
    End Enum

    Private Enum MSIDBOPEN
        ''' <summary>
        ''' Open modes for MsiOpenDatabase, passed through its persist pointer argument.
        ''' </summary>
        MSIDBOPEN_READONLY = 0
        MSIDBOPEN_TRANSACT = 1
        MSIDBOPEN_DIRECT = 2
        MSIDBOPEN_CREATE = 3
        MSIDBOPEN_CREATEDIRECT = 4

    End Enum

    'ii/ API imports
    <DllImport("msi.dll", SetLastError:=True, CharSet:=CharSet.Ansi)>
    Private Shared Function MsiInstallProduct(<MarshalAs(UnmanagedType.LPStr)> _
        ByVal packagepath As String, ByVal commandline As String) As UInt32
    End Function

    <DllImport("msi.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function MsiSetInternalUI(ByVal uilevel As INSTALLUILEVEL, _
       ByVal hwnd As System.IntPtr) As INSTALLUILEVEL
    End Function

    <DllImport("msi.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function MsiConfigureProduct(<MarshalAs(UnmanagedType.LPStr)> _
        ByVal product As String, ByVal installlevel As Integer, _
        ByVal installstate As INSTALLSTATE) As UInt32
    End Function

    ''' <summary>
    ''' The database handle comes back through the ByRef argument; such handles are released with
    ''' MsiCloseHandle.
    ''' </summary>
    <DllImport("msi.dll", SetLastError:=True, CharSet:=CharSet.Ansi)>
    Private Shared Function MsiOpenDatabase(<MarshalAs(UnmanagedType.LPStr)> _
        ByVal databasepath As String, ByVal persist As IntPtr, ByRef database As IntPtr) As UInt32
    End Function

    <DllImport("msi.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function MsiCloseHandle(ByVal any As IntPtr) As UInt32
    End Function

    <DllImport("msi.dll", SetLastError:=True, CharSet:=CharSet.Ansi)>
    Private Shared Function MsiDatabaseOpenView(ByVal database As IntPtr, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal query As String, ByRef view As IntPtr) As UInt32
    End Function

    <DllImport("msi.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function MsiViewExecute(ByVal view As IntPtr, ByVal record As IntPtr) As UInt32
    End Function

    <DllImport("msi.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function MsiViewClose(ByVal view As IntPtr) As UInt32
    End Function

    <DllImport("msi.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function MsiDatabaseCommit(ByVal database As IntPtr) As UInt32
    End Function

    ''' <summary>
    ''' Cdecl entry point taking a process id; FinalizeObservers and FinalizeServer ignore its
    ''' return value.
    ''' </summary>
    <DllImport("atssupport.dll", SetLastError:=False, CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function atsTerminateProcessID(ByVal id As Integer) As Integer
    End Function

    'iii/ consts
    Public Const MASTERCLOSEMESSAGE1 = 32769
    Public Const MASTERCLOSEMESSAGE2 = 32770
    Public Const MASTERCLOSEMESSAGE3 = 32771
    ''' <summary>
    ''' The Global\ prefix puts the mutex in the machine-wide namespace, so processes in other
    ''' sessions, such as services, see the same object.
    ''' </summary>
    Public Const UPDATEMUTEXNAME = "Global\NORTEVIO_UPDATE_MUTEX"
    Public Const OBSERVERMUTEXNAME = "Global\NORTEVIO_OBSERVER_MUTEX"
    Public Const SERVERPRODUCTCODE = "{3C4ED9EA-82A5-4C20-9D7F-D6F516F622FF}"
    Public Const OBSERVERPRODUCTCODE2614 = "{136FE811-7EB7-464E-9D6B-8840E0C5B924}"
    ''' <summary>
    ''' Points at the 2614 code, so callers using the CURRENT name follow any change to this one
    ''' line.
    ''' </summary>
    Public Const OBSERVERPRODUCTCODECURRENT = OBSERVERPRODUCTCODE2614
    Public Const SERVERMSINAME64 = "camserver_service_setup_64.msi"
    Public Const OBSERVERMSINAME64 = "observer_setup_64.msi"
    Public Const ADMINISTRATORMSINAME = "administrator_service_setup.msi"
    Public Const MAPSDISTNAME = "maps-dist.zip"

    'iv/ fields
    Private Const MSIINSTALL = "ACTION=INSTALL"
    Private Const MSIREMOVE = "REMOVE=ALL"
    ''' <summary>
    ''' Used both as the 90000 ms mutex wait and as the 90-second service stop timeout.
    ''' </summary>
    Private Const SERVICEINTERVAL = 90 'Seconds
    ''' <summary>
    ''' WithEvents binds downloader_Downloaded to whichever instance is assigned, so replacing the
    ''' field moves the handler to the new downloader.
    ''' </summary>
    Private WithEvents downloader As FileDownloader
    Public Event Downloaded(result As Integer)

    'v/ methods
    Public Function GetDownloadedBytes() As Long
        ' Returns 0 until a download has been started; after that it returns the latest
        ' downloader's count, which its worker may still be updating.
        If downloader IsNot Nothing Then Return downloader.DownloadedBytes
        Return 0
    End Function

    Public Sub StartDownloadingUpdate(remotelink As String, localpath As String)
        ' Any previous downloader is not closed here; only the new one's events are forwarded.
        downloader = New FileDownloader(remotelink, localpath)
        downloader.Start()
    End Sub

    Public Sub CancelDownload()
        ' Blocks until the worker thread ends; once the download has already finished, it does
        ' nothing.
        If downloader IsNot Nothing Then downloader.Close()
    End Sub

    Public Function InstallProduct(msipackage As String, targetpath As String) As Integer
        Dim rVal As UInt32
        Dim strExec As String

        ' Sets the process-wide UI level to None so the install runs silently; the previous level
        ' it returns is discarded.
        MsiSetInternalUI(INSTALLUILEVEL.INSTALLUILEVEL_NONE, New System.IntPtr())

        ' For example, targetpath C:\Apps gives ACTION=INSTALL TARGETDIR="C:\Apps"; the quotes
        ' keep paths with spaces intact, and an empty targetpath leaves only ACTION=INSTALL.
        strExec = MSIINSTALL & If(targetpath <> "", " TARGETDIR=" & Chr(34) & targetpath & Chr(34), "")

        ' The Windows Installer error code, 0 for success, is converted to Integer on return.
        rVal = MsiInstallProduct(msipackage, strExec)
        Return rVal
    End Function

    Public Function RemoveProductByPackage(msipackage As String) As Integer
        Dim rVal As UInt32

        MsiSetInternalUI(INSTALLUILEVEL.INSTALLUILEVEL_NONE, New System.IntPtr())
        ' REMOVE=ALL uninstalls every feature of the product described by the package.
        rVal = MsiInstallProduct(msipackage, MSIREMOVE)
        Return rVal
    End Function

    Public Function RemoveProductByCode(productcode As String) As Integer
        Dim rVal As UInt32

        MsiSetInternalUI(INSTALLUILEVEL.INSTALLUILEVEL_NONE, New System.IntPtr())
        ' Install level 0 is the default level; with the ABSENT state this uninstalls the product
        ' named by its product-code GUID.
        rVal = MsiConfigureProduct(productcode, 0, INSTALLSTATE.INSTALLSTATE_ABSENT)
        Return rVal
    End Function

    Public Sub FinalizeObservers()
        Dim mtx As Mutex = Nothing
        Dim eobserver As Process() = Nothing
        Dim flag_openmutex As Boolean = True
        Dim flag_terminate As Boolean
        Dim flag_waiterror As Boolean
        Dim waitresult As Boolean

        Try
            ' If the observer mutex does not exist, no observer holds it and nothing is
            ' terminated.
            mtx = Mutex.OpenExisting(OBSERVERMUTEXNAME)
        Catch ex As Exception
            flag_openmutex = False
        End Try

        If flag_openmutex Then
            Try
                ' Waits up to 90 s to take the mutex, for example until an observer still holding
                ' it releases it.
                waitresult = mtx.WaitOne(SERVICEINTERVAL * 1000, False)
            Catch ex As AbandonedMutexException
                ' An abandoned mutex is now owned by this thread, so it is released below.
                waitresult = True
            Catch ex As Exception
                ' Any other failed wait skips termination.
                flag_waiterror = True
            End Try

            ' Taking ownership is only a probe, so the mutex is released at once.
            If waitresult Then mtx.ReleaseMutex()
            ' Only a plain timeout, not a wait error, leads to logging and forced termination.
            If flag_waiterror = False AndAlso waitresult = False Then
                flag_terminate = True
                If EventLog.SourceExists("NORTEVIO Observer client") Then
                    Try
                        EventLog.WriteEntry("NORTEVIO Observer client", _
                        "The NORTEVIO Observer process must be terminated because the observer mutex is still alive.", _
                        EventLogEntryType.Error)
                    Catch ex As Exception

                    End Try
                End If
            End If

            mtx.Close()
        End If

        If flag_terminate Then
            'here need to terminate explicitly all the processes
            Try
                ' Every process named observer is ended, with no check of which session or user
                ' owns it.
                eobserver = Process.GetProcessesByName("observer")
            Catch ex As Exception
                GoTo endfunc
            End Try

            For i = 0 To eobserver.Length - 1
                atsTerminateProcessID(eobserver(i).Id)
            Next
        End If

endfunc:

        ' Reached on the normal path and the GoTo jump alike, giving ended processes time to exit.
        Thread.Sleep(3000)
    End Sub

    Public Sub FinalizeServer()

        Dim econtrols As Process() = Nothing
        Dim flag_terminate As Boolean
        Dim controller As New ServiceController

        Try
            controller.ServiceName = "NORTEVIO Server"
            ' Reading ServiceType forces a lookup of the service, which throws when it is not
            ' installed; the stop is then skipped.
            Dim servicetype = controller.ServiceType
        Catch ex As Exception
            GoTo endfunc
        End Try

        Try
            ' Stop throws when the service is already stopped or cannot accept the request; the
            ' wait below still decides the outcome.
            controller.Stop()

        Catch ex As Exception

        End Try

        Try
            ' Throws a timeout exception if Stopped is not reached within 90 s, which leads to
            ' forced termination.
            controller.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(SERVICEINTERVAL))
        Catch ex As Exception
            flag_terminate = True
        End Try

        If flag_terminate Then
            'here need to terminate explicitly all the processes
            If EventLog.SourceExists("NORTEVIO Server service") Then
                Try
                    EventLog.WriteEntry("NORTEVIO Server service", _
                    "The NORTEVIO Server Service process must be terminated because the SCM was not able to stop the service.", _
                    EventLogEntryType.Error)
                Catch ex As Exception
                End Try
            End If
            Try
                econtrols = Process.GetProcessesByName("camserver_service")
            Catch ex As Exception
                GoTo endfunc
            End Try

            For i = 0 To econtrols.Length - 1
                atsTerminateProcessID(econtrols(i).Id)
            Next
        End If

endfunc:
        ' The controller is closed on both paths, including when the service was not found.
        controller.Close()
        Thread.Sleep(3000)
    End Sub

    Private Sub downloader_Downloaded(result As Integer) Handles downloader.Downloaded
        ' Runs on the downloader's worker thread, so subscribers to this event are called there
        ' too.
        RaiseEvent Downloaded(result)
    End Sub


End Class
