' Logs a user on through the Win32 batch logon and runs the calling thread under that account
' until Unimpersonate is called. Impersonate gets a token, wraps it in a WindowsIdentity, then
' starts impersonation. The token, identity and context fields are state shared with
' Unimpersonate, which undoes and releases them. IsAdministrator checks the identity held between
' those two calls.
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Runtime.ConstrainedExecution
Imports System.Security
Imports System.Security.Principal
Public Class Impersonator

    ' Declare win32 functions
    Const LOGON32_PROVIDER_DEFAULT As UInt32 = 0
    Const LOGON32_LOGON_INTERACTIVE As UInt32 = 2
    Const LOGON32_LOGON_BATCH As UInt32 = 4

    Private Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As String, _
    ByVal lpszDomain As String, _
    ByVal lpszPassword As String, _
    ByVal dwLogonType As UInt32, _
    ByVal dwLogonProvider As UInt32, _
    ByRef phToken As IntPtr) _
    As Boolean


    Private Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) _
    As Boolean

    ' Declare others
    Private token As IntPtr = IntPtr.Zero
    Private identity As WindowsIdentity = Nothing
    Private context As WindowsImpersonationContext = Nothing
    Private impersonated As Boolean = False

    ' Impersonate: Open new security context
    <PermissionSetAttribute(SecurityAction.Demand, Name:="FullTrust")> _
    Public Function Impersonate(ByVal username As String, ByVal password As String, ByVal domain As String) As Boolean
        impersonated = False
        token = IntPtr.Zero

        ' LogonUser fills token by reference. A False result means no handle was created, so
        ' nothing needs closing here.
        If (LogonUser(username, domain, password, LOGON32_LOGON_BATCH, LOGON32_PROVIDER_DEFAULT, token) = False) Then
            Return False
        End If

        Try
            identity = New WindowsIdentity(token)
        Catch ex As Exception
            ' Each failure path closes the token handle before returning False, so no handle is
            ' left open.
            CloseHandle(token)
            Return False
        End Try

        Try
            context = identity.Impersonate()
        Catch ex As Exception
            CloseHandle(token)
            identity.Dispose()
            identity = Nothing
            Return False
        End Try

        ' The flag is set only after both steps succeed. Unimpersonate does nothing unless it is
        ' True.
        impersonated = True
        Return True
    End Function

    ' Unimpersonate: Close security context
    <PermissionSetAttribute(SecurityAction.Demand, Name:="FullTrust")> _
    Public Sub Unimpersonate()
        If (impersonated) Then
            Try
                ' Errors from Undo are swallowed so that the token, context and identity below are
                ' still released.
                context.Undo()
            Catch ex As Exception
            End Try

            If (token <> IntPtr.Zero) Then
                CloseHandle(token)
            End If

            context.Dispose()
            identity.Dispose()
            identity = Nothing
            impersonated = False
        End If
    End Sub

    ' IsAdministrator: Determine if the impersonated user has administrative privileges
    Public Function IsAdministrator() As Boolean
        Dim wip As WindowsPrincipal

        ' If we are impersonating, use WindowsIdentity to determine the level of privilege of the user
        If (identity IsNot Nothing) Then
            ' While identity is set, the role check applies to the logged-on account rather than
            ' to the process user.
            wip = New WindowsPrincipal(identity)
            Return wip.IsInRole(WindowsBuiltInRole.Administrator)
        End If

        ' No impersonation... user doesn't have administrative privileges
        Return False
    End Function
End Class
