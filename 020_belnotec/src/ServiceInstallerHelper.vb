Imports System.Runtime.InteropServices

Public Class ServiceInstallerHelper

    Private Const STANDARD_RIGHTS_REQUIRED As UInteger = &HF0000

    Private Const SC_MANAGER_CONNECT As UInteger = &H1
    Private Const SC_MANAGER_CREATE_SERVICE As UInteger = &H2
    Private Const SC_MANAGER_ENUMERATE_SERVICE As UInteger = &H4
    Private Const SC_MANAGER_LOCK As UInteger = &H8
    Private Const SC_MANAGER_QUERY_LOCK_STATUS As UInteger = &H10
    Private Const SC_MANAGER_MODIFY_BOOT_CONFIG As UInteger = &H20
    ''' <summary>
    ''' Equals STANDARD_RIGHTS_REQUIRED combined with all six SC_MANAGER bits above, &amp;H3F.
    ''' </summary>
    Private Const SC_MANAGER_ALL_ACCESS As UInteger = &HF003F
    Private Const SERVICE_QUERY_CONFIG As UInteger = &H1
    Private Const SERVICE_CHANGE_CONFIG As UInteger = &H2
    Private Const SERVICE_QUERY_STATUS As UInteger = &H4
    Private Const SERVICE_ENUMERATE_DEPENDENTS As UInteger = &H8
    Private Const SERVICE_START As UInteger = &H10
    Private Const SERVICE_STOP As UInteger = &H20
    Private Const SERVICE_PAUSE_CONTINUE As UInteger = &H40
    Private Const SERVICE_INTERROGATE As UInteger = &H80
    Private Const SERVICE_USER_DEFINED_CONTROL As UInteger = &H100
    ''' <summary>
    ''' The standard required rights plus all nine service rights, &amp;HF01FF; it includes
    ''' SERVICE_CHANGE_CONFIG, which ChangeServiceConfig2 needs.
    ''' </summary>
    Private Const SERVICE_ALL_ACCESS As UInteger = (STANDARD_RIGHTS_REQUIRED Or SERVICE_QUERY_CONFIG Or SERVICE_CHANGE_CONFIG Or
                                                    SERVICE_QUERY_STATUS Or SERVICE_ENUMERATE_DEPENDENTS Or SERVICE_START Or
                                                    SERVICE_STOP Or SERVICE_PAUSE_CONTINUE Or SERVICE_INTERROGATE Or
                                                    SERVICE_USER_DEFINED_CONTROL)
    ''' <summary>
    ''' Info level telling ChangeServiceConfig2 that lpInfo is a SERVICE_FAILURE_ACTIONS structure.
    ''' </summary>
    Private Const SERVICE_CONFIG_FAILURE_ACTIONS As UInteger = &H2

    ''' <summary>
    ''' Matches the native SC_ACTION: action type, then delay in milliseconds.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SC_ACTION
        Public Type As Integer
        Public Delay As UInteger
    End Structure

    ''' <summary>
    ''' Three SC_ACTION values back to back, so its unmanaged copy has the layout of a native array
    ''' of three actions.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SC_ACTION_ALL
        Public action1 As SC_ACTION
        Public action2 As SC_ACTION
        Public action3 As SC_ACTION
    End Structure

    ''' <summary>
    ''' Matches the native structure; lpsaActions must point to cActions actions in unmanaged
    ''' memory.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SERVICE_FAILURE_ACTIONS
        Public dwResetPeriod As UInteger
        Public lpRebootMsg As IntPtr
        Public lpCommand As IntPtr
        Public cActions As UInteger
        Public lpsaActions As IntPtr
    End Structure

    ''' <summary>
    ''' The A entry points take ANSI strings, so the service name is marshalled as an ANSI string.
    ''' </summary>
    <DllImport("Advapi32.dll", EntryPoint:="OpenSCManagerA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function OpenSCManager(lpMaschineName As IntPtr, lpDatabaseName As IntPtr, dwDesiredAccess As UInteger) As IntPtr
    End Function

    <DllImport("Advapi32.dll", EntryPoint:="OpenServiceA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function OpenService(hSCManager As IntPtr, <MarshalAs(UnmanagedType.LPStr)> lpServiceName As String, dwDesiredAccess As UInteger) As IntPtr
    End Function

    <DllImport("Advapi32.dll", EntryPoint:="CloseServiceHandle", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function CloseServiceHandle(hSCObject As IntPtr) As Integer
    End Function

    <DllImport("Advapi32.dll", EntryPoint:="ChangeServiceConfig2A", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function ChangeServiceConfig2(hService As IntPtr, dwInfoLevel As UInteger, ByRef lpInfo As SERVICE_FAILURE_ACTIONS) As Integer
    End Function

    <DllImport("Kernel32.dll", EntryPoint:="GetLastError", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function GetLastError() As UInteger
    End Function

    ''' <summary>
    ''' Sets the first, second and later failures to restart the service after 30 seconds when
    ''' autorestart is True, or to take no action when it is False. Returns 0 on success, -1 if the
    ''' service manager can't be opened, -2 if the service can't be opened and -3 if the change is
    ''' refused.
    ''' </summary>
    Public Shared Function SetAutoRestartOnEveryFailure(servicename As String, autorestart As Boolean) As Integer

        'Opens the service control manager using all access rights
        Dim hSCM As IntPtr = OpenSCManager(IntPtr.Zero, IntPtr.Zero, SC_MANAGER_ALL_ACCESS)
        If hSCM = IntPtr.Zero Then
            Return -1
        End If

        'Opens the selected service handle for "Change Config" right
        Dim hService As IntPtr = OpenService(hSCM, servicename, SERVICE_ALL_ACCESS)
        If hService = IntPtr.Zero Then
            ' The manager handle is closed here because the return skips the cleanup at the end.
            CloseServiceHandle(hSCM)
            Return -2
        End If

        Dim restartActions As SC_ACTION_ALL
        restartActions = New SC_ACTION_ALL()
        restartActions.action1.Type = If(autorestart, 1, 0) ' SC_ACTION_RESTART = 1
        ' 30000 milliseconds is 30 seconds.
        restartActions.action1.Delay = 30000
        restartActions.action2.Type = If(autorestart, 1, 0) ' SC_ACTION_RESTART = 1
        restartActions.action2.Delay = 30000
        restartActions.action3.Type = If(autorestart, 1, 0) ' SC_ACTION_RESTART = 1
        restartActions.action3.Delay = 30000

        'We use this to avoid compatibility problems
        Dim lpSA As IntPtr
        ' The actions are copied to unmanaged memory because the native structure holds only a
        ' pointer to them; the block must stay allocated until ChangeServiceConfig2 returns.
        lpSA = Marshal.AllocHGlobal(Marshal.SizeOf(Of SC_ACTION_ALL)(restartActions))
        Marshal.StructureToPtr(Of SC_ACTION_ALL)(restartActions, lpSA, False)

        'Service failure actions structure
        Dim sfaActions As SERVICE_FAILURE_ACTIONS
        sfaActions = New SERVICE_FAILURE_ACTIONS()
        ' 86400 seconds is 24 hours.
        sfaActions.dwResetPeriod = 60 * 60 * 24 'Period after which to reset failure count to zero if no failures occur, in seconds
        sfaActions.lpRebootMsg = IntPtr.Zero
        sfaActions.lpCommand = IntPtr.Zero
        sfaActions.cActions = 3 'Number of failure action
        sfaActions.lpsaActions = lpSA

        'Change Service Configuration (set Auto Restart On Failure)
        Dim errorcode As Integer = ChangeServiceConfig2(hService, SERVICE_CONFIG_FAILURE_ACTIONS, sfaActions)
        ' The native call returns nonzero on success; that is turned into this method's 0 or -3.
        If errorcode = 0 Then
            errorcode = -3
        Else
            errorcode = 0
        End If

        'Clean up, free memory 
        Marshal.FreeHGlobal(lpSA)
        ' The unmanaged actions are freed only after the call, then the service handle is closed
        ' before the manager it was opened from.
        CloseServiceHandle(hService)
        CloseServiceHandle(hSCM)
        Return errorcode

    End Function

End Class
