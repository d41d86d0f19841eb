Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Security.Principal
Imports Microsoft.Win32

Public Class ProjectInstaller

    Dim key As RegistryKey
    Const DESCRIPTION As String = "NORTEVIO Camera Server Service"

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' Add initialization code after the call to InitializeComponent

    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)

        Dim AssemblyFolder As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        ' Keeps the executable path up to and including its last backslash, so server.ini is
        ' looked up beside the assembly.
        Dim base2 As String = AssemblyFolder.Substring(0, AssemblyFolder.LastIndexOf("\"c) + 1)
        AssemblyFolder = base2 + "server.ini"
        Try
            Environment.SetEnvironmentVariable("CUDA_​DEVICE_​ORDER", "", EnvironmentVariableTarget.Machine)
        Catch ex As Exception
        End Try
        Try
            ' PCI_BUS_ID makes CUDA number GPUs in bus order, and it is set machine-wide.
            Environment.SetEnvironmentVariable("CUDA_DEVICE_ORDER", "PCI_BUS_ID", EnvironmentVariableTarget.Machine)
        Catch ex As Exception
        End Try

        Dim config As New belnotec.IniFile(AssemblyFolder)
        Dim username As String = config.GetString("SERVICEUSER", "")
        Dim password As String = config.GetString("SERVICEPASSWORD", "")
        ' do my custome work here.
        If username <> "" AndAlso password <> "" Then
            ' A name without a domain gets ".\", which marks an account on the local machine.
            If username.IndexOf("\"c) = -1 Then
                username = ".\" + username
            End If
            ' A password that is not wrapped in brackets is treated as plaintext; it is encrypted,
            ' bracketed and written back to server.ini.
            If Not password.StartsWith("[") OrElse Not password.EndsWith("]") Then
                password = "[" + solrenor.MainCrypt.EncryptStringToString(password, Nothing, Nothing) + "]"
                config.SetString("SERVICEPASSWORD", password)
                config.Write(AssemblyFolder)
            End If
            ' The Length > 2 check skips an empty "[]" so an empty string is never decrypted.
            If password.StartsWith("[") AndAlso password.EndsWith("]") AndAlso password.Length > 2 Then

                password = solrenor.MainCrypt.DecryptStringToString(password.Substring(1, password.Length - 2), Nothing, Nothing)

                ' The account has to be set before MyBase.Install, which creates the service with
                ' it.
                Me.ServiceProcessInstaller1.Account = ServiceAccount.User
                Me.ServiceProcessInstaller1.Username = username
                Me.ServiceProcessInstaller1.Password = password

            End If
        End If
        MyBase.Install(stateSaver)

        Try
            ' If the service key cannot be opened, both the description and the auto-restart
            ' setting are skipped.
            key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\NORTEVIO Server", True)
        Catch ex As Exception
            Exit Sub
        End Try

        Try
            key.SetValue("Description", DESCRIPTION)
        Catch ex As Exception
        End Try

        key.Close()

        belnotec.ServiceInstallerHelper.SetAutoRestartOnEveryFailure("NORTEVIO Server", True)


    End Sub

    ''' <summary>
    ''' Stops the service first, waiting up to 30 seconds; errors from stopping or from the wait
    ''' timing out are ignored, and uninstall goes on.
    ''' </summary>
    Protected Overrides Sub OnBeforeUninstall(ByVal savedstate As System.Collections.IDictionary)

        MyBase.OnBeforeUninstall(savedstate)

        Dim sc As New ServiceProcess.ServiceController()
        Try
            sc.ServiceName = "NORTEVIO Server"
        Catch ex As Exception
            GoTo finish
        End Try
        Try
            sc.Stop()
        Catch ex As Exception
        End Try
        Try
            sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
        Catch ex As Exception
        End Try
        Threading.Thread.Sleep(250)

finish:
        sc.Close()

    End Sub

End Class
