' Holds one connected client's identity, login data and computed access rights, and answers
' permission questions for it. A client is built from either a commander state or a web socket,
' which sets protocoltype to 1 or 2. UpdateSecurity has to run before the permission getters
' return anything useful. It resolves the user's fixed or scheduled group from the user table and
' loads the global rights and per-device restriction rows into private PermissionContext objects,
' which the Get methods and PrepareDeviceTable then read. Admin sections are a separate bit mask
' built from a flag string.
Imports System.Text
Imports solrenor
Public Class BaseClientContext
    ''' <summary>
    ''' One set of rights. It has common flags indexed by SecurityCommon.CommonPermissions (18
    ''' slots), camera flags indexed by CameraPermissions (19 slots), and the priority, record limit
    ''' and protect level values. One instance holds the global rights, and one more exists for each
    ''' restricted device.
    ''' </summary>
    Private Class PermissionContext
        Public commonpermission(17) As Boolean
        Public camerapermission(18) As Boolean
        Public ptzpriority As Integer
        Public recordlimit As Integer
        Public talkpriority As Integer
        Public protectlevel As Integer
    End Class
    ''' <summary>
    ''' 1 when built from a commander state, 2 when built from a web socket; only the constructors
    ''' set it.
    ''' </summary>
    Public protocoltype As Integer
    Public clientstate As solrenor.BaseCommanderState
    Public clientcontext As Short
    Public websocket As StateWebSocket
    Public username As String
    Public userid As Integer
    Public userinternalid As Long
    Public userplainpassword As String
    Public useradminsection As ADMINSECTION
    Public userplatform As String
    Public userversion As String
    Public usershortversion As Integer
    Public dualloginuserid As Integer
    Public dualloginuserinternalid As Long
    ''' <summary>
    ''' Set by UpdateSecurity from bit 0 of the group's eyes value, while dualdownload comes from
    ''' bit 1. When set, GetCameraPermission refuses the matching right unless dualloginmap holds
    ''' this user's internal id.
    ''' </summary>
    Public dualpreview As Boolean
    Public dualdownload As Boolean
    Public webdatadownload As Integer
    Public mfaonetimetoken As String
    Public mfatokenexpiration As Date
    Public mfaaction As String
    Public mfamethod As Integer
    Public mfadata As String
    Public randomtoken As String
    Public stabletoken As String
    Public remotelogtimestamp As Long
    ''' <summary>
    ''' Rights used for every device while devicedictionary is empty.
    ''' </summary>
    Private globalpermission As New PermissionContext
    ''' <summary>
    ''' Per-device rights keyed by device id. Once it has any entry, devices missing from it are
    ''' denied and get fallback values instead of the global ones.
    ''' </summary>
    Private devicedictionary As New Dictionary(Of Short, PermissionContext)
    Public Sub New(ByVal state As solrenor.BaseCommanderState, ByVal name As String, ByVal id As Integer, ByVal internalid As Long, ByVal password As String, ByVal platform As String, ByVal version As String, ByVal adminsection As String)
        Me.protocoltype = 1
        Me.clientstate = state
        Me.clientcontext = state.context
        Me.username = name
        Me.userid = id
        Me.userinternalid = internalid
        Me.userplainpassword = password
        Me.userplatform = platform
        Me.userversion = version
        If version <> "" Then
            ' The version is parsed only when non-empty, so an empty string leaves
            ' usershortversion at 0.
            Me.usershortversion = PlatformVersion.FromString(version, "."c).GetShortVersionNumber()
        End If
        updateadminsectionscore(adminsection)
    End Sub

    ''' <summary>
    ''' Web socket constructor: no commander state or context is kept and userversion is set empty,
    ''' so usershortversion stays 0.
    ''' </summary>
    Public Sub New(ByVal socket As StateWebSocket, ByVal name As String, ByVal id As Integer, ByVal internalid As Long, ByVal password As String, ByVal platform As String, ByVal adminsection As String)
        Me.protocoltype = 2
        Me.websocket = socket
        Me.username = name
        Me.userid = id
        Me.userinternalid = internalid
        Me.userplainpassword = password
        Me.userplatform = platform
        Me.userversion = ""
        updateadminsectionscore(adminsection)
    End Sub

    ''' <summary>
    ''' Passes function requests on to this client (see ClientFunctionInterface).
    ''' </summary>
    Public ReadOnly Property ClientInterface As ClientFunctionInterface
        Get
            ' A new ClientFunctionInterface wraps this context on every read, so two reads never
            ' give the same instance.
            Return New ClientFunctionInterface(Me)
        End Get
    End Property

    Public Sub UpdateAdminSections(ByVal adminsection As String)
        updateadminsectionscore(adminsection)
    End Sub
    ''' <summary>
    ''' Resolves the group in effect for this user, matching the row on id only. A positive fixed
    ''' groupid wins; otherwise the dynamic group list is used for the given day and quarter slot. A
    ''' missing user, or a row whose dynamicgroupids is "EMPTY", gives 0.
    ''' </summary>
    Public Function GetUserGroup(ByVal usertable As MainAdministratorDataSet.USERSDataTable,
                                 ByVal dayindex As Integer, ByVal quarterindex As Integer,
                                 ByVal dynamicschedules As Dictionary(Of Integer, Integer)) As Integer
        Dim groupid As Integer
        Dim userrows As MainAdministratorDataSet.USERSRow() = usertable.Select("id=" + Converter.ToString(Me.userid))
        If userrows.Length = 0 Then
            groupid = 0
        Else
            If userrows(0).groupid > 0 Then
                groupid = userrows(0).groupid
            Else
                If userrows(0).dynamicgroupids = "EMPTY" Then
                    groupid = 0
                Else
                    groupid = getuserdynamicgroupforrow(userrows(0), dayindex, quarterindex, dynamicschedules)
                End If
            End If
        End If
        Return groupid
    End Function
    ''' <summary>
    ''' Same lookup as GetUserGroup but skips the fixed groupid, so it returns the scheduled group
    ''' even when a positive groupid is set. UpdateSecurity calls it whenever the row has a dynamic
    ''' group list.
    ''' </summary>
    Public Function GetUserDynamicGroup(ByVal usertable As MainAdministratorDataSet.USERSDataTable,
                                        ByVal dayindex As Integer, ByVal quarterindex As Integer,
                                        ByVal dynamicschedules As Dictionary(Of Integer, Integer)) As Integer
        Dim groupid As Integer
        Dim userrows As MainAdministratorDataSet.USERSRow() = usertable.Select("id=" + Converter.ToString(Me.userid))
        If userrows.Length = 0 Then
            groupid = 0
        Else
            If userrows(0).dynamicgroupids = "EMPTY" Then
                groupid = 0
            Else
                groupid = getuserdynamicgroupforrow(userrows(0), dayindex, quarterindex, dynamicschedules)
            End If
        End If
        Return groupid
    End Function
    ''' <summary>
    ''' dynamicgroupids is a space-separated list of group ids, and the chosen position must exist
    ''' in it or indexing throws. With a stored schedule, the digit at [dayindex][quarterindex] is
    ''' the position. Without one, position 1 is used when dynamicschedules contains the negated
    ''' groupid, else position 0. Example: list "4 9", groupid -3 and key 3 present gives position
    ''' 1, group 9.
    ''' </summary>
    Private Function getuserdynamicgroupforrow(ByVal userrow As MainAdministratorDataSet.USERSRow, ByVal dayindex As Integer, ByVal quarterindex As Integer,
                                               ByVal dynamicschedules As Dictionary(Of Integer, Integer)) As Integer
        Dim groupid As Integer
        Dim dynamicgroups As String() = userrow.dynamicgroupids.Split(New Char() {" "c})
        If userrow.dynamicgroupschedule <> "EMPTY" Then
            Dim dynamicgroupindex As Integer = Converter.ToInteger(convertgrouptoschedule(userrow.dynamicgroupschedule)(dayindex)(quarterindex))
            groupid = Converter.ToInteger(dynamicgroups(dynamicgroupindex))
        Else
            Dim dynamicgroupindex As Integer = If(dynamicschedules.ContainsKey(-userrow.groupid), 1, 0)
            groupid = Converter.ToInteger(dynamicgroups(dynamicgroupindex))
        End If
        Return groupid
    End Function
    ''' <summary>
    ''' Decodes a Base64 weekly schedule into seven day strings of 96 digits. Each byte covers one
    ''' hour and is split into four 2-bit values, high bits first, so every digit is 0 to 3;
    ''' dayindex 0–6 and quarterindex 0–95 index the result. Example: byte 0x1B (00 01 10 11)
    ''' appends "0123". The decoded data must hold at least 168 bytes.
    ''' </summary>
    Private Function convertgrouptoschedule(ByVal group As String) As String()
        Dim builders As StringBuilder() = New StringBuilder(6) {}
        Dim groups As String() = New String(6) {}
        Dim index As Integer
        Dim buffer As Byte() = Convert.FromBase64String(group)
        For idx As Integer = 0 To 6
            builders(idx) = New StringBuilder
            For hour As Integer = 0 To 23
                builders(idx).Append(Converter.ToString(CByte(buffer(index) >> 6)))
                builders(idx).Append(Converter.ToString(CByte(buffer(index) >> 4) And &H3))
                builders(idx).Append(Converter.ToString(CByte(buffer(index) >> 2) And &H3))
                builders(idx).Append(Converter.ToString(CByte(buffer(index) >> 0) And &H3))
                index += 1
            Next
            groups(idx) = builders(idx).ToString
        Next
        Return groups
    End Function
    ''' <summary>
    ''' Reads only the global flags, since there are no per-device common rights. UpdateSecurity
    ''' fills only slot 16, so every other slot reads False.
    ''' </summary>
    Public Function GetCommonPermission(ByVal permission As SecurityCommon.CommonPermissions) As Boolean
        Dim granted As Boolean = globalpermission.commonpermission(CInt(permission))
        Return granted
    End Function
    ''' <summary>
    ''' Dual preview and dual download are refused first unless dualloginmap contains this user's
    ''' internal id. After that, the global flag applies while no restrictions are loaded. Otherwise
    ''' the device's own flag applies, and unlisted devices are denied.
    ''' </summary>
    Public Function GetCameraPermission(ByVal deviceid As Short, ByVal permission As SecurityCommon.CameraPermissions,
                                        ByVal dualloginmap As Dictionary(Of Long, Long)) As Boolean
        Dim granted As Boolean
        If Me.dualpreview AndAlso permission = SecurityCommon.CameraPermissions.RECORDPREVIEW Then
            If Not dualloginmap.ContainsKey(Me.userinternalid) Then
                Return False
            End If
        End If
        If Me.dualdownload AndAlso permission = SecurityCommon.CameraPermissions.RECORDDOWNLOAD Then
            If Not dualloginmap.ContainsKey(Me.userinternalid) Then
                Return False
            End If
        End If
        If devicedictionary.Count = 0 Then
            granted = globalpermission.camerapermission(CInt(permission))
        Else
            Dim devicepermission As PermissionContext = Nothing
            If devicedictionary.TryGetValue(deviceid, devicepermission) Then
                granted = devicepermission.camerapermission(CInt(permission))
            Else
                granted = False
            End If
        End If
        Return granted
    End Function
    ''' <summary>
    ''' All four value getters follow one pattern: the global value while no restrictions are
    ''' loaded, otherwise the device's value. An unlisted device gets PTZ priority 1 here.
    ''' </summary>
    Public Function GetCameraPTZPriority(ByVal deviceid As Short) As Integer
        Dim ptzpriority As Integer
        If devicedictionary.Count = 0 Then
            ptzpriority = globalpermission.ptzpriority
        Else
            Dim devicepermission As PermissionContext = Nothing
            If devicedictionary.TryGetValue(deviceid, devicepermission) Then
                ptzpriority = devicepermission.ptzpriority
            Else
                ptzpriority = 1
            End If
        End If
        Return ptzpriority
    End Function
    Public Function GetCameraTalkPriority(ByVal deviceid As Short) As Integer
        Dim talkpriority As Integer
        If devicedictionary.Count = 0 Then
            talkpriority = globalpermission.talkpriority
        Else
            Dim devicepermission As PermissionContext = Nothing
            If devicedictionary.TryGetValue(deviceid, devicepermission) Then
                talkpriority = devicepermission.talkpriority
            Else
                talkpriority = 1
            End If
        End If
        Return talkpriority
    End Function
    ''' <summary>
    ''' An unlisted device gets a record limit of 0. The PTZ, talk and protect level getters fall
    ''' back to 1 instead.
    ''' </summary>
    Public Function GetCameraRecordLimit(ByVal deviceid As Short) As Integer
        Dim recordlimit As Integer
        If devicedictionary.Count = 0 Then
            recordlimit = globalpermission.recordlimit
        Else
            Dim devicepermission As PermissionContext = Nothing
            If devicedictionary.TryGetValue(deviceid, devicepermission) Then
                recordlimit = devicepermission.recordlimit
            Else
                recordlimit = 0
            End If
        End If
        Return recordlimit
    End Function
    Public Function GetCameraProtectLevel(ByVal deviceid As Short) As Integer
        Dim protectlevel As Integer
        If devicedictionary.Count = 0 Then
            protectlevel = globalpermission.protectlevel
        Else
            Dim devicepermission As PermissionContext = Nothing
            If devicedictionary.TryGetValue(deviceid, devicepermission) Then
                protectlevel = devicepermission.protectlevel
            Else
                protectlevel = 1
            End If
        End If
        Return protectlevel
    End Function
    ''' <summary>
    ''' Rebuilds all rights from scratch for the given day and quarter slot. Flags, device
    ''' restrictions and dual flags are cleared first, so a user not found leaves every flag False.
    ''' When the resolved group row exists, its rights and values replace the user's own, and its
    ''' restrictions are looked up under a shifted user id.
    ''' </summary>
    Public Sub UpdateSecurity(ByVal usertable As MainAdministratorDataSet.USERSDataTable,
                              ByVal usergrouptable As MainAdministratorDataSet.USERGROUPDataTable,
                              ByVal restrictiontable As MainServerDataSet.RESTRICTIONSDataTable,
                              ByVal dayindex As Integer, ByVal quarterindex As Integer,
                              ByVal dynamicschedules As Dictionary(Of Integer, Integer))
        Dim groupid As Integer
        Dim rights, restrictionstr As String
        For index As Integer = 0 To globalpermission.commonpermission.Length - 1
            globalpermission.commonpermission(index) = False
        Next
        For index As Integer = 0 To globalpermission.camerapermission.Length - 1
            globalpermission.camerapermission(index) = False
        Next
        devicedictionary.Clear()
        Me.dualpreview = False
        Me.dualdownload = False

        ' Matches both id and internalid, which is stricter than the group lookups that match id
        ' only.
        Dim userrows As MainAdministratorDataSet.USERSRow() = usertable.Select("id=" + Converter.ToString(Me.userid) + " AND internalid=" + Converter.ToString(Me.userinternalid))
        If userrows.Length = 0 Then
            Return
        End If

        ' A dynamic list takes precedence over the fixed groupid here, whereas GetUserGroup
        ' prefers a positive fixed groupid.
        If userrows(0).dynamicgroupids <> "EMPTY" Then
            groupid = GetUserDynamicGroup(usertable, dayindex, quarterindex, dynamicschedules)
        Else
            groupid = userrows(0).groupid
        End If

        ' Starts empty so that groupid 0, or a group id missing from the table, falls back to the
        ' user's own rights.
        Dim usergrouprows As MainAdministratorDataSet.USERGROUPRow() = New MainAdministratorDataSet.USERGROUPRow() {}
        If groupid > 0 Then
            usergrouprows = usergrouptable.Select("id=" + Converter.ToString(groupid))
        End If
        If usergrouprows.Length = 0 Then
            restrictionstr = "userinternalid=" + Converter.ToString(Me.userinternalid) + " AND userid=" + Converter.ToString(Me.userid)
            rights = userrows(0).rights
            globalpermission.ptzpriority = userrows(0).mptzpriority
            globalpermission.recordlimit = userrows(0).recordlimit
            globalpermission.talkpriority = userrows(0).talkpriority
            globalpermission.protectlevel = userrows(0).protectlevel
        Else
            ' Group restrictions are stored with userid set to the group id plus 1000000. For
            ' example, group 5 is looked up as userid 1000005 together with the group's
            ' internalid.
            restrictionstr = "userinternalid=" + Converter.ToString(usergrouprows(0).internalid) + " AND userid=" + Converter.ToString(usergrouprows(0).id + 1000000)
            rights = usergrouprows(0).rights
            globalpermission.ptzpriority = usergrouprows(0).mptzpriority
            globalpermission.recordlimit = usergrouprows(0).recordlimit
            globalpermission.talkpriority = usergrouprows(0).talkpriority
            globalpermission.protectlevel = usergrouprows(0).protectlevel
            ' Bit 0 turns on dualpreview and bit 1 turns on dualdownload; for example, eyes 2 sets
            ' only dualdownload. Users without a group keep both off.
            Dim eyes As Integer = usergrouprows(0).eyes
            If eyes > 0 Then
                Me.dualpreview = (eyes And 1) = 1
                Me.dualdownload = ((eyes >> 1) And 1) = 1
            End If
        End If
        Dim restrictionrows As MainServerDataSet.RESTRICTIONSRow() = restrictiontable.Select(restrictionstr, "")
        ' rights is a string of '0'/'1' characters, and the global layout needs at least 38 of
        ' them. Only common slot 16 is filled, from position 37.
        globalpermission.commonpermission(16) = rights(37) = "1"c

        ' The global rights string uses a different layout from restriction rows, so camera slots
        ' read scattered positions. For example, slot 2 reads position 3 and slot 9 reads position
        ' 17.
        globalpermission.camerapermission(0) = rights(0) = "1"c
        globalpermission.camerapermission(1) = rights(1) = "1"c
        globalpermission.camerapermission(2) = rights(3) = "1"c
        globalpermission.camerapermission(3) = rights(4) = "1"c
        globalpermission.camerapermission(4) = rights(5) = "1"c
        globalpermission.camerapermission(5) = rights(9) = "1"c
        globalpermission.camerapermission(6) = rights(13) = "1"c
        globalpermission.camerapermission(7) = rights(7) = "1"c
        globalpermission.camerapermission(8) = rights(8) = "1"c
        globalpermission.camerapermission(9) = rights(17) = "1"c
        globalpermission.camerapermission(10) = rights(22) = "1"c
        globalpermission.camerapermission(11) = rights(23) = "1"c
        globalpermission.camerapermission(12) = rights(24) = "1"c
        globalpermission.camerapermission(13) = rights(27) = "1"c
        globalpermission.camerapermission(14) = rights(28) = "1"c
        globalpermission.camerapermission(15) = rights(29) = "1"c
        globalpermission.camerapermission(16) = rights(30) = "1"c
        globalpermission.camerapermission(17) = rights(32) = "1"c
        globalpermission.camerapermission(18) = rights(36) = "1"c

        ' Each restriction row becomes a per-device PermissionContext. Its rights string follows
        ' camera slot order except that slots 5–8 read positions 7, 8, 5 and 6, so each row needs
        ' at least 19 characters. Two rows for the same device make Dictionary.Add throw.
        For index As Integer = 0 To restrictionrows.Length - 1
            rights = restrictionrows(index).rights
            Dim permission As New PermissionContext
            permission.camerapermission(0) = rights(0) = "1"c
            permission.camerapermission(1) = rights(1) = "1"c
            permission.camerapermission(2) = rights(2) = "1"c
            permission.camerapermission(3) = rights(3) = "1"c
            permission.camerapermission(4) = rights(4) = "1"c
            permission.camerapermission(5) = rights(7) = "1"c
            permission.camerapermission(6) = rights(8) = "1"c
            permission.camerapermission(7) = rights(5) = "1"c
            permission.camerapermission(8) = rights(6) = "1"c
            permission.camerapermission(9) = rights(9) = "1"c
            permission.camerapermission(10) = rights(10) = "1"c
            permission.camerapermission(11) = rights(11) = "1"c
            permission.camerapermission(12) = rights(12) = "1"c
            permission.camerapermission(13) = rights(13) = "1"c
            permission.camerapermission(14) = rights(14) = "1"c
            permission.camerapermission(15) = rights(15) = "1"c
            permission.camerapermission(16) = rights(16) = "1"c
            permission.camerapermission(17) = rights(17) = "1"c
            permission.camerapermission(18) = rights(18) = "1"c
            permission.ptzpriority = restrictionrows(index).ptzpriority
            permission.recordlimit = restrictionrows(index).recordlimit
            permission.talkpriority = restrictionrows(index).talkpriority
            permission.protectlevel = restrictionrows(index).protectlevel
            devicedictionary.Add(CShort(restrictionrows(index).deviceid), permission)
        Next
    End Sub
    ''' <summary>
    ''' Refills clientdevicetable with the server devices this client may see, meaning camera slot 0
    ''' is granted. Each copied row gets the applicable PTZ priority and record limit. The returned
    ''' dictionary holds each included device id with value 0. It reads UpdateSecurity's results, so
    ''' that must run first.
    ''' </summary>
    Public Function PrepareDeviceTable(ByVal serverdevicetable As MainServerDataSet.DEVICESDataTable,
                                       ByVal clientdevicetable As WebServerDataSet.DEVICESDataTable) As Dictionary(Of Short, Integer)
        Dim permission As PermissionContext = Nothing
        ' This local dictionary shadows the field of the same name; the field is reached through
        ' Me.
        Dim devicedictionary As New Dictionary(Of Short, Integer)
        clientdevicetable.Clear()
        For Each devicerow As MainServerDataSet.DEVICESRow In serverdevicetable
            ' With no restrictions loaded, the global rights decide for every device.
            If Me.devicedictionary.Count = 0 Then
                If globalpermission.camerapermission(0) Then
                    Dim newdevicerow As WebServerDataSet.DEVICESRow = clientdevicetable.NewDEVICESRow
                    newdevicerow.id = devicerow.id
                    newdevicerow.name = devicerow.name
                    newdevicerow.address = devicerow.address
                    newdevicerow.port = devicerow.port
                    newdevicerow.ptz = devicerow.ptz
                    newdevicerow.audiomode = devicerow.audiomode
                    newdevicerow.audiodeviceid = devicerow.audiodeviceid
                    newdevicerow.detailoffset = devicerow.detailoffset
                    newdevicerow.recordoffset = devicerow.recordoffset
                    newdevicerow.permission = ""
                    newdevicerow.ptzpriority = globalpermission.ptzpriority
                    newdevicerow.recordlimit = globalpermission.recordlimit
                    clientdevicetable.AddDEVICESRow(newdevicerow)
                    devicedictionary.Add(CShort(newdevicerow.id), 0)
                End If
            Else
                ' With restrictions loaded, devices that have no entry are left out entirely.
                If Me.devicedictionary.TryGetValue(CShort(devicerow.id), permission) Then
                    If permission.camerapermission(0) Then
                        Dim newdevicerow As WebServerDataSet.DEVICESRow = clientdevicetable.NewDEVICESRow
                        newdevicerow.id = devicerow.id
                        newdevicerow.name = devicerow.name
                        newdevicerow.address = devicerow.address
                        newdevicerow.port = devicerow.port
                        newdevicerow.ptz = devicerow.ptz
                        newdevicerow.audiomode = devicerow.audiomode
                        newdevicerow.audiodeviceid = devicerow.audiodeviceid
                        newdevicerow.detailoffset = devicerow.detailoffset
                        newdevicerow.recordoffset = devicerow.recordoffset
                        newdevicerow.permission = ""
                        newdevicerow.ptzpriority = permission.ptzpriority
                        newdevicerow.recordlimit = permission.recordlimit
                        clientdevicetable.AddDEVICESRow(newdevicerow)
                        devicedictionary.Add(CShort(newdevicerow.id), 0)
                    End If
                End If
            End If
        Next
        Return devicedictionary
    End Function
    ''' <summary>
    ''' True only when every bit in section is set, so a combined mask requires all of its sections.
    ''' </summary>
    Public Function IsAdminFor(ByVal section As ADMINSECTION) As Boolean
        Return (Me.useradminsection And section) = section
    End Function

    ''' <summary>
    ''' Compares the whole mask with zero; an empty admin string leaves the mask 0, giving False.
    ''' </summary>
    Public Function IsAdminForAny() As Boolean
        Return Me.useradminsection > 0
    End Function
    ''' <summary>
    ''' Reads the first eight characters of a non-empty string, so a shorter non-empty string
    ''' throws. A '1' at position i sets bit 1 &lt;&lt; i, then ANY is ORed in. Example: "10100000"
    ''' sets bits 0 and 2 (value 5) plus ANY. An empty string leaves the mask 0.
    ''' </summary>
    Private Sub updateadminsectionscore(ByVal adminsection As String)
        Me.useradminsection = 0
        If adminsection <> "" Then
            For i As Integer = 0 To 7
                If adminsection(i) = "1"c Then
                    Dim section As ADMINSECTION = CType(CInt(1) << i, ADMINSECTION)
                    Me.useradminsection = Me.useradminsection Or section
                End If
            Next
            Me.useradminsection = Me.useradminsection Or belnotec.ADMINSECTION.ANY
        End If
    End Sub
End Class
