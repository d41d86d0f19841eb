Imports System.IO
Imports System.Threading
Imports belnotec
Imports pelverex
Imports jalderex
Imports solrenor

''' <summary>
''' The system commands of the clients (restrictions, backup, restore, GPU settings, system code)
''' and of the administrator (restart, server update, software update).
''' </summary>
Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    Private Const QUERYRESTRICTIONINSERT As Integer = 9100
    Private Const QUERYRESTRICTIONDELETE As Integer = 9101
    Private Const QUERYSYSTEM2SET As Integer = 9102
    Private Const UPDATEPACKAGENAME As String = "update.pkg"

    Private restrictqueriesprepared As Boolean
    Private system2queryprepared As Boolean

#Region " client system commands "
    ''' <summary>
    ''' The camera restrictions of one user: the six lists (comma separated, one entry per camera)
    ''' are device ids, rights, PTZ priorities, record limits, talk priorities and protect levels;
    ''' they replace the user's earlier restrictions.
    ''' </summary>
    Private Sub handlesystemrestrict(ByVal clientcontext As Short, ByVal userid As Integer, ByVal userinternalid As Long, ByVal deviceids As String, ByVal rights As String, ByVal ptzpriorities As String, ByVal recordlimits As String, ByVal talkpriorities As String, ByVal protectlevels As String)
        Dim devicelist() As String = deviceids.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim rightlist() As String = rights.Split(","c)
        Dim ptzlist() As String = ptzpriorities.Split(","c)
        Dim limitlist() As String = recordlimits.Split(","c)
        Dim talklist() As String = talkpriorities.Split(","c)
        Dim protectlist() As String = protectlevels.Split(","c)

        If Not restrictqueriesprepared Then
            serverdata.PrepareQuery(QUERYRESTRICTIONDELETE, "DELETE FROM RESTRICTIONS WHERE userinternalid=?")
            serverdata.PrepareQuery(QUERYRESTRICTIONINSERT, "INSERT INTO RESTRICTIONS(userinternalid,userid,deviceid,rights,ptzpriority,recordlimit,talkpriority,protectlevel) VALUES(?,?,?,?,?,?,?,?)")
            restrictqueriesprepared = True
        End If

        serverdata.EnsureAtomicStart()
        serverdata.RunOnce(QUERYRESTRICTIONDELETE, userinternalid)
        Dim stored As New HashSet(Of Integer)
        For i As Integer = 0 To devicelist.Length - 1
            Dim deviceid As Integer = Converter.ToInteger(devicelist(i), True)
            If deviceid < 1 OrElse deviceid > MAXDEVICES OrElse Not stored.Add(deviceid) Then Continue For
            serverdata.RunOnce(QUERYRESTRICTIONINSERT, userinternalid, userid, deviceid, listitem(rightlist, i),
                               Converter.ToInteger(listitem(ptzlist, i), True), Converter.ToInteger(listitem(limitlist, i), True),
                               Converter.ToInteger(listitem(talklist, i), True), Converter.ToInteger(listitem(protectlist, i), True))
        Next
        serverdata.EnsureAtomicStop(True)

        refreshserverdataset("RESTRICTIONS", "userinternalid", "")
        updateusercontextsecurity(userinternalid)
        clientcommander.SendCommand(New String() {"system", "restrictresult", "ok", Converter.ToString(userinternalid)}, clientcontext)
    End Sub

    Private Shared Function listitem(ByVal list() As String, ByVal index As Integer) As String
        If index < list.Length Then Return list(index)
        Return ""
    End Function

    ''' <summary>
    ''' The configuration of this server (the server data set as XML) for the client to keep.
    ''' </summary>
    Private Sub handlesystembackup(ByVal clientcontext As Short)
        Dim writer As New StringWriter()
        serverdataset.WriteXml(writer, XmlWriteMode.IgnoreSchema)
        clientcommander.SendCommand(New String() {"system", "backupresult", Converter.ToString(serverrealid), writer.ToString()}, clientcontext)
        writeloginfo("Configuration backup sent to a client.", EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Restores a configuration written by handlesystembackup: the tables named in tables (comma
    ''' separated; all when empty) take the rows of the backup. The devices restart with the new
    ''' rows at the next start of the service.
    ''' </summary>
    Private Sub handlesystemrestore(ByVal clientcontext As Short, ByVal backupxml As String, ByVal tables As String)
        Dim restored As New MainServerDataSet
        Try
            restored.EnforceConstraints = False
            restored.ReadXml(New StringReader(backupxml), XmlReadMode.IgnoreSchema)
        Catch e As Exception
            writeloginfo("Configuration restore: " & e.Message, EventLogEntryType.Warning)
            clientcommander.SendCommand(New String() {"system", "restoreresult", "fail"}, clientcontext)
            Return
        End Try

        Dim selected As New HashSet(Of String)(tables.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries), StringComparer.OrdinalIgnoreCase)
        Dim removed As New List(Of DataTable)
        For Each table As DataTable In restored.Tables
            If selected.Count > 0 AndAlso Not selected.Contains(table.TableName) Then removed.Add(table)
        Next
        removed.ForEach(Sub(t As DataTable) t.Clear())

        serverdata.EnsureAtomicStart()
        For Each table As DataTable In restored.Tables
            If selected.Count > 0 AndAlso Not selected.Contains(table.TableName) Then Continue For
            serverdata.RunOnce("DELETE FROM " & table.TableName)
        Next
        serverdata.EnsureAtomicStop(True)
        savedataset(restored)

        ' the tables are loaded again as at the start: rows matched by their keys, the same filters
        readserverdataset()
        refreshspecialdates()
        refreshgpusettings()
        refreshservercertstore()
        writeloginfo("Configuration restored by a client.", EventLogEntryType.Information)
        clientcommander.SendCommand(New String() {"system", "restoreresult", "ok"}, clientcontext)
    End Sub

    ''' <summary>
    ''' Stores the GPU use (0: the best GPUs, else the list gpumap) and applies it now when apply is
    ''' set.
    ''' </summary>
    Private Sub handlesystemgpuupdate(ByVal clientcontext As Short, ByVal usegpu As Integer, ByVal map As String, ByVal apply As Boolean)
        setserversystemvalue("USEGPU", Converter.ToString(usegpu))
        setserversystemvalue("GPUMAP", map)
        refreshserverdataset("SYSTEM2", "variable", "")
        refreshgpusettings()
        If apply AndAlso gpumanager IsNot Nothing Then
            If gpuusegpu = 0 Then
                gpumanager.SetBestGPUList()
            Else
                gpumanager.SetGPUList(gpumap)
            End If
        End If
        clientcommander.SendCommandToAll(New String() {"system", "gpu", Converter.ToString(gpuusegpu), gpumap})
        clientcommander.SendCommand(New String() {"system", "gpuresult", "ok"}, clientcontext)
    End Sub

    Private Sub setserversystemvalue(ByVal variable As String, ByVal value As String)
        If Not system2queryprepared Then
            serverdata.PrepareQuery(QUERYSYSTEM2SET, "INSERT OR REPLACE INTO SYSTEM2(variable,value) VALUES(?,?)")
            system2queryprepared = True
        End If
        serverdata.RunOnce(QUERYSYSTEM2SET, variable, value)
    End Sub

    ''' <summary>
    ''' A system code typed in by a client goes to the administrator, which checks it; the client
    ''' hears whether it could be sent.
    ''' </summary>
    Private Sub handlesystemcode(ByVal clientcontext As Short, ByVal code As String)
        Dim sent As Boolean
        If administratorcommander IsNot Nothing AndAlso datasetdueinterval <> -1 Then
            administratorcommander.SendCommand(New String() {"system", "code", Converter.ToString(serverrealid), code}, 0, 0, False, 0, Nothing)
            sent = True
        End If
        clientcommander.SendCommand(New String() {"system", "coderesult", If(sent, "sent", "fail")}, clientcontext)
    End Sub
#End Region

#Region " administrator system commands "
    ''' <summary>
    ''' The administrator restarts this server: the service stops with a non-zero exit code, so the
    ''' service manager starts it again.
    ''' </summary>
    Private Sub handlesystemrestart(ByVal serverid As Short)
        If serverid <> servermainid Then Return
        writeloginfo("Restart requested by the administrator.", EventLogEntryType.Information)
        Me.ExitCode = 1
        ThreadPool.QueueUserWorkItem(Sub(state As Object) Me.Stop())
    End Sub

    ''' <summary>
    ''' The administrator's record of a server changed. Its row in the administrator data set takes
    ''' the values it has columns for; for this server a newer version starts the software update
    ''' from the administrator's web port.
    ''' </summary>
    Private Sub handleserverupdate(ByVal serverid As Short, ByVal platform As String, ByVal version As String, ByVal host As String, ByVal port As Integer, ByVal serverport As Integer, ByVal terminalserverport As Integer)
        updateserverrow(serverid, New String() {"platform", "version", "host", "port", "serverport", "terminalserverport"},
                        New Object() {platform, version, host, port, serverport, terminalserverport})
        If serverid <> servermainid OrElse systemversion Is Nothing OrElse String.IsNullOrEmpty(version) Then Return
        Dim newversion As PlatformVersion = PlatformVersion.FromString(version, "."c)
        If newversion IsNot Nothing AndAlso newversion.CompareTo(systemversion) > 0 AndAlso port > 0 Then
            writeloginfo("Version " & version & " offered by the administrator.", EventLogEntryType.Information)
            updateserver(port, False)
        End If
    End Sub

    Private Sub handleserverupdate2(ByVal serverid As Short, ByVal terminalserverport As Integer)
        updateserverrow(serverid, New String() {"terminalserverport"}, New Object() {terminalserverport})
    End Sub

    Private Sub updateserverrow(ByVal serverid As Short, ByVal columns() As String, ByVal values() As Object)
        Dim table As DataTable = administratordataset.SERVERS
        For Each row As DataRow In table.Select("id=" & Converter.ToString(serverid))
            For i As Integer = 0 To columns.Length - 1
                If table.Columns.Contains(columns(i)) Then row(columns(i)) = values(i)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Downloads the software-update package of this server from the administrator (http or https
    ''' on port) into update\update.pkg and installs it.
    ''' </summary>
    Private Sub updateserver(ByVal port As Integer, ByVal tls As Boolean)
        If serverupdater IsNot Nothing Then Return
        Dim link As String = If(tls, HTTPS, HTTP) & keyadmin & ":" & Converter.ToString(port) & "/update/" & SoftwareUpdater.SERVERMSINAME64
        Try
            Directory.CreateDirectory(updatepath)
            serverupdater = New SoftwareUpdater()
            AddHandler serverupdater.Downloaded, AddressOf serverupdaterdownloaded
            writeloginfo("Software update: downloading " & link & ".", EventLogEntryType.Information)
            serverupdater.StartDownloadingUpdate(link, updatepath & UPDATEPACKAGENAME)
        Catch e As Exception
            writeloginfo("Software update: " & e.Message, EventLogEntryType.Error)
            serverupdater = Nothing
            If Not administratorcommander.ServerConnected Then administratorwatchdog.Change(RECONNECTINTERVAL, -1)
        End Try
    End Sub

    Private Sub serverupdaterdownloaded(ByVal result As Integer)
        Dim updater As SoftwareUpdater = serverupdater
        If result <> 0 Then
            writeloginfo("Software update: download failed (" & Converter.ToString(result) & ").", EventLogEntryType.Error)
        Else
            Try
                result = updater.InstallProduct(updatepath & UPDATEPACKAGENAME, "")
                writeloginfo("Software update: install result " & Converter.ToString(result) & ".", If(result = 0, EventLogEntryType.Information, EventLogEntryType.Error))
            Catch e As Exception
                writeloginfo("Software update: " & e.Message, EventLogEntryType.Error)
                result = -1
            End Try
        End If
        RemoveHandler updater.Downloaded, AddressOf serverupdaterdownloaded
        serverupdater = Nothing
        ' a failed download or install dials the administrator again when the link is down (a refusal closed it)
        If result <> 0 AndAlso Not administratorcommander.ServerConnected Then administratorwatchdog.Change(RECONNECTINTERVAL, -1)
    End Sub
#End Region

End Class
