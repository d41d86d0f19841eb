Imports System.ServiceProcess
Imports solrenor
Imports belnotec
Imports quavetra
Imports pelverex
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports belsarel
Imports privaza
Imports dalbemex
Imports System.Runtime.InteropServices
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports talrito
Imports System.Security.Cryptography
Imports System.DirectoryServices.Protocols
Imports jalderex
Imports System.Configuration.Install
Imports pelbera
Imports System.Data
Imports drasario
Imports atsonvif
Imports System.Linq
Imports seltanex
Imports zalvatra
Imports selrorex
Imports priraren
Imports System.Data.OleDb
Imports System.Management
Imports Microsoft.Web.Services3.Messaging

Partial Public Class sServer
	Inherits ServiceBase

	''' <summary>
	''' Resolves the event source bound to this server's time entry, then deletes every row that
	''' references it from six event action tables. Each Select returns a row array up front, so
	''' removing rows inside the loop does not disturb the iteration. If no row matches, its loop
	''' body does not run.
	''' </summary>
	Private Sub handleadmintimesourceremove(ByVal serverid As Short, ByVal timeid As Integer)
		Dim eventsourceid As Integer
		Dim deviceobject() As MainAdministratorDataSet.EVENTDEVICESRow
		Dim ptzobject() As MainAdministratorDataSet.EVENTPTZRow
		Dim outputobject() As MainAdministratorDataSet.EVENTOUTPUTRow
		Dim mailobject() As MainAdministratorDataSet.EVENTMAILRow
		Dim urlobject() As MainAdministratorDataSet.EVENTURLRow
		Dim resetobject() As MainAdministratorDataSet.EVENTRESETRow
		eventsourceid = CommonShared.GetTimeEventSource(serverid, timeid)
		deviceobject = administratordataset.EVENTDEVICES.Select("eventsourceid=" + Converter.ToString(eventsourceid))
		For f = 0 To deviceobject.Length - 1
			administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(deviceobject(f))
		Next
		ptzobject = administratordataset.EVENTPTZ.Select("eventsourceid=" + Converter.ToString(eventsourceid))
		For f = 0 To ptzobject.Length - 1
			administratordataset.EVENTPTZ.RemoveEVENTPTZRow(ptzobject(f))
		Next
		outputobject = administratordataset.EVENTOUTPUT.Select("eventsourceid=" + Converter.ToString(eventsourceid))
		For f = 0 To outputobject.Length - 1
			administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(outputobject(f))
		Next
		mailobject = administratordataset.EVENTMAIL.Select("eventsourceid=" + Converter.ToString(eventsourceid))
		For f = 0 To mailobject.Length - 1
			administratordataset.EVENTMAIL.RemoveEVENTMAILRow(mailobject(f))
		Next
		urlobject = administratordataset.EVENTURL.Select("eventsourceid=" + Converter.ToString(eventsourceid))
		For f = 0 To urlobject.Length - 1
			administratordataset.EVENTURL.RemoveEVENTURLRow(urlobject(f))
		Next
		resetobject = administratordataset.EVENTRESET.Select("eventsourceid=" + Converter.ToString(eventsourceid))
		For f = 0 To resetobject.Length - 1
			administratordataset.EVENTRESET.RemoveEVENTRESETRow(resetobject(f))
		Next
	End Sub
	''' <summary>
	''' The button code is built from the id, so id 7 matches rows whose code is ATSBUTTON7. The
	''' event is then fired once for each matching row, on every device.
	''' </summary>
	Private Sub handlecustombuttonrun(ByVal userid As Integer, ByVal userinternalid As Long, ByVal id As Integer, ByVal status As Integer)
		Dim code As String
		Dim buttonobject() As MainAdministratorDataSet.DEVICEEVENTSOURCESRow
		Dim source As DEVICESOURCE
		Dim deviceobject() As MainServerDataSet.DEVICESRow
		code = String.Concat("ATSBUTTON", Converter.ToString(id))
		buttonobject = administratordataset.DEVICEEVENTSOURCES.Select("code='" + code.Replace("'", "''") + "'")
		For q = 0 To buttonobject.Length - 1
			' Row ids 1 to 50 map onto the first custom source block and higher ids onto the
			' second. For example, id 3 gives CUSTOMFIRST + 2, and id 51 gives CUSTOMFIRST2 + 0.
			If buttonobject(q).id <= 50 Then
				source = DEVICESOURCE.CUSTOMFIRST + buttonobject(q).id - 1
			Else
				source = DEVICESOURCE.CUSTOMFIRST2 + buttonobject(q).id - 51
			End If
			'Caution : Must be the same list as customeventhandlersource
			deviceobject = serverdataset.DEVICES.Select()
			For a = 0 To deviceobject.Length - 1
				customeventhandlersource(status, deviceobject(a).id, source, 0, "", True, 0, "", "")
			Next
		Next
	End Sub
	''' <summary>
	''' Adds a user row with default settings. The stored password starts as HashHelper.MD5Hash of
	''' the username, the same value handleuserresetpassword writes. Both dynamic group fields start
	''' as the marker "EMPTY", which handleuserremovegroup and handleuserupdategroup test for.
	''' </summary>
	Private Sub handleuseradd(ByVal id As Integer, ByVal internalid As Long, ByVal username As String, ByVal password As String, ByVal group As String, ByVal videowall As Integer, ByVal groupid As Integer, ByVal permission As String, ByVal ptzpriority As Integer, ByVal talkpriority As Integer, ByVal protectlevel As Integer)
		Dim newrow As MainAdministratorDataSet.USERSRow
		newrow = administratordataset.USERS.NewUSERSRow
		newrow.id = id
		newrow.internalid = internalid
		newrow.username = username
		newrow.password = HashHelper.MD5Hash(username)
		newrow.group = group
		newrow.rights = permission
		newrow.mptzpriority = ptzpriority
		newrow.videowall = videowall
		newrow.adminsection = "11110000"
		newrow.groupid = groupid
		newrow.dynamicgroupids = "EMPTY"
		newrow.dynamicgroupschedule = "EMPTY"
		newrow.recordlimit = 0
		newrow.passwordchange = 0
		newrow.authorization = USERAUTHORIZATION.NO
		newrow.interlogin = ""
		newrow.talkpriority = talkpriority
		newrow.protectlevel = protectlevel
		administratordataset.USERS.AddUSERSRow(newrow)
	End Sub
	''' <summary>
	''' userids is a comma-separated id list placed directly inside an IN clause. The user rows and
	''' their profile rows are deleted, but video wall rows are kept and only detached by zeroing
	''' their user, monitor and active fields.
	''' </summary>
	Private Sub handleuserremove(ByVal userids As String)
		Dim userobject() As MainAdministratorDataSet.USERSRow
		Dim profileobject() As MainAdministratorDataSet.USERPROFILESRow
		Dim videowallobject() As MainAdministratorDataSet.VIDEOWALLRow
		userobject = administratordataset.USERS.SelectNO("id IN(" + userids + ")")
		For j = 0 To userobject.Length - 1
			administratordataset.USERS.RemoveUSERSRow(userobject(j))
		Next
		profileobject = administratordataset.USERPROFILES.SelectNO("userid IN(" + userids + ")")
		For j = 0 To profileobject.Length - 1
			administratordataset.USERPROFILES.RemoveUSERPROFILESRow(profileobject(j))
		Next
		videowallobject = administratordataset.VIDEOWALL.SelectNO("userid IN(" + userids + ")")
		For j = 0 To videowallobject.Length - 1
			videowallobject(j).active = 0
			videowallobject(j).userid = 0
			videowallobject(j).usermonitor = 0
		Next
	End Sub
	''' <summary>
	''' Sets the stored password of each listed user back to the hash of that user's own username.
	''' </summary>
	Private Sub handleuserresetpassword(ByVal userids As String)
		Dim userobject() As MainAdministratorDataSet.USERSRow
		userobject = administratordataset.USERS.SelectNO("id IN(" + userids + ")")
		For j = 0 To userobject.Length - 1
			userobject(j).password = HashHelper.MD5Hash(userobject(j).username)
		Next
	End Sub
	''' <summary>
	''' The incoming password is decrypted first, and the decrypted text is stored along with the
	''' change timestamp. An unknown user id changes nothing.
	''' </summary>
	Private Sub handleuserupdatepassword(ByVal userid As Integer, ByVal cryptpassword As String, ByVal timestamp As Long)
		Dim password As String
		Dim userobject() As MainAdministratorDataSet.USERSRow
		password = MainCrypt.DecryptStringToString(cryptpassword, Nothing, Nothing)
		userobject = administratordataset.USERS.Select("id=" + Converter.ToString(userid))
		If userobject.Length > 0 Then
			userobject(0).password = password
			userobject(0).passwordchange = timestamp
		End If
	End Sub
	''' <summary>
	''' Split with no arguments breaks the text on whitespace. Each piece is passed to
	''' handleuserremove as its own id list.
	''' </summary>
	Private Sub handleuserldapremove(ByVal userdata As String)
		Dim data() As String
		data = userdata.Split()
		For a = 0 To data.Length - 1
			handleuserremove(data(a))
		Next
	End Sub
	''' <summary>
	''' New groups get fixed default priorities and protection level, an empty description and a
	''' fixed rights string.
	''' </summary>
	Private Sub handleuseraddgroup(ByVal id As Integer, ByVal internalid As Long, ByVal name As String, ByVal group As String)
		Dim newrow As MainAdministratorDataSet.USERGROUPRow
		newrow = administratordataset.USERGROUP.NewUSERGROUPRow
		newrow.id = id
		newrow.internalid = internalid
		newrow.name = name
		newrow.description = ""
		newrow.group = group
		newrow.mptzpriority = 1
		newrow.recordlimit = 0
		newrow.authorization = USERAUTHORIZATION.NO
		newrow.interlogin = ""
		newrow.talkpriority = 1
		newrow.protectlevel = 1
		newrow.eyes = 0
		newrow.rights = "111111011100111110011110000101100000000"
		administratordataset.USERGROUP.AddUSERGROUPRow(newrow)
	End Sub
	''' <summary>
	''' The order of steps matters here. First the group id is removed from each user's dynamic
	''' list, then static members are moved to group 0, then the group row is deleted, and last its
	''' profile rows are removed.
	''' </summary>
	Private Sub handleuserremovegroup(ByVal groupid As Integer)
		Dim userobject() As MainAdministratorDataSet.USERSRow
		Dim groupobject() As MainAdministratorDataSet.USERGROUPRow
		Dim profileobject() As MainAdministratorDataSet.USERPROFILESRow
		Dim groupids As String
		userobject = administratordataset.USERS.SelectNO()
		For j = 0 To userobject.Length - 1
			groupids = userobject(j).dynamicgroupids
			' Users whose list is the "EMPTY" marker are skipped. The list is written back only
			' when resetgroupid returns True.
			If groupids <> "EMPTY" AndAlso resetgroupid(groupids, Converter.ToString(groupid)) Then
				userobject(j).dynamicgroupids = groupids
			End If
		Next
		userobject = administratordataset.USERS.SelectNO("groupid=" + Converter.ToString(groupid))
		For j = 0 To userobject.Length - 1
			userobject(j).groupid = 0
		Next
		groupobject = administratordataset.USERGROUP.SelectNO("id=" + Converter.ToString(groupid))
		If groupobject.Length > 0 Then
			administratordataset.USERGROUP.RemoveUSERGROUPRow(groupobject(0))
		End If
		' Group profiles are stored under userid 1000000 + group id, as handleuserprofilegroup
		' writes them. For example, group 7 uses 1000007.
		profileobject = administratordataset.USERPROFILES.SelectNO("userid=" + Converter.ToString(1000000 + groupid))
		For j = 0 To profileobject.Length - 1
			administratordataset.USERPROFILES.RemoveUSERPROFILESRow(profileobject(j))
		Next
		' The refresh is called with 0 here, as in handleuserrightsgroup after other group-wide
		' changes.
		updateusercontextsecurity(0)
	End Sub
	''' <summary>
	''' Only the first row matching the id is updated. The live security refresh for the internal id
	''' still runs even when no row was found.
	''' </summary>
	Private Sub handleuserrights(ByVal userid As Integer, ByVal userinternalid As Long, ByVal permission As String, ByVal ptzpriority As Integer, ByVal recordlimit As Integer, ByVal talkpriority As Integer, ByVal protectlevel As Integer)
		Dim userobject() As MainAdministratorDataSet.USERSRow
		userobject = administratordataset.USERS.Select("id=" + Converter.ToString(userid))
		If userobject.Length > 0 Then
			userobject(0).rights = permission
			userobject(0).mptzpriority = ptzpriority
			userobject(0).recordlimit = recordlimit
			userobject(0).talkpriority = talkpriority
			userobject(0).protectlevel = protectlevel
		End If
		updateusercontextsecurity(userinternalid)
	End Sub
	''' <summary>
	''' Copies the same rights and limits onto every static member of the group and onto the group
	''' row itself. Only the group row receives the eyes value.
	''' </summary>
	Private Sub handleuserrightsgroup(ByVal groupid As Integer, ByVal groupinternalid As Long, ByVal permission As String, ByVal ptzpriority As Integer, ByVal recordlimit As Integer, ByVal talkpriority As Integer, ByVal protectlevel As Integer, ByVal eyes As Integer)
		Dim userobject() As MainAdministratorDataSet.USERSRow
		Dim groupobject() As MainAdministratorDataSet.USERGROUPRow
		userobject = administratordataset.USERS.Select("groupid=" + Converter.ToString(groupid))
		For j = 0 To userobject.Length - 1
			userobject(j).rights = permission
			userobject(j).mptzpriority = ptzpriority
			userobject(j).recordlimit = recordlimit
			userobject(j).talkpriority = talkpriority
			userobject(j).protectlevel = protectlevel
		Next
		groupobject = administratordataset.USERGROUP.Select("id=" + Converter.ToString(groupid))
		If groupobject.Length > 0 Then
			groupobject(0).rights = permission
			groupobject(0).mptzpriority = ptzpriority
			groupobject(0).recordlimit = recordlimit
			groupobject(0).talkpriority = talkpriority
			groupobject(0).protectlevel = protectlevel
			groupobject(0).eyes = eyes
		End If
		updateusercontextsecurity(0)
	End Sub
	''' <summary>
	''' Group rights are applied to the users only when they move to an existing static group with
	''' no dynamic groups. In that case only the rights and PTZ priority are copied, while the group
	''' assignment fields are set on every listed user.
	''' </summary>
	Private Sub handleuserupdategroup(ByVal userids As String, ByVal userinternalid As Long, ByVal staticgroupid As Integer, ByVal dynamicgroupids As String, ByVal dynamicgroupschedule As String)
		Dim groupobject() As MainAdministratorDataSet.USERGROUPRow = Nothing
		Dim enforcegroup As Boolean
		Dim userobject() As MainAdministratorDataSet.USERSRow
		If staticgroupid > 0 AndAlso dynamicgroupids = "EMPTY" Then
			groupobject = administratordataset.USERGROUP.SelectNO("id=" + Converter.ToString(staticgroupid))
			If groupobject.Length > 0 Then
				enforcegroup = True
			End If
		End If
		userobject = administratordataset.USERS.SelectNO("id IN(" + userids + ")")
		For j = 0 To userobject.Length - 1
			If enforcegroup Then
				userobject(j).rights = groupobject(0).rights
				userobject(j).mptzpriority = groupobject(0).mptzpriority
			End If
			userobject(j).groupid = staticgroupid
			userobject(j).dynamicgroupids = dynamicgroupids
			userobject(j).dynamicgroupschedule = dynamicgroupschedule
		Next
		' Security is refreshed in a second pass, so that it runs only after every listed row has
		' been updated.
		For j = 0 To userobject.Length - 1
			updateusercontextsecurity(userobject(j).internalid)
		Next
	End Sub
	''' <summary>
	''' A startstop of 1 takes the id off the start list. Any other value takes it off the stop
	''' list.
	''' </summary>
	Private Sub handlemetadatacentralize(ByVal metadataid As Long, ByVal startstop As Integer)
		If startstop = 1 Then
			centralmetadatastartlist.Remove(metadataid)
		Else
			centralmetadatastoplist.Remove(metadataid)
		End If
	End Sub
	''' <summary>
	''' Each policy value is written only if its SYSTEM2 variable row already exists; a missing row
	''' is skipped, not created. After all the values are written, refreshuserpolicyparams runs
	''' once.
	''' </summary>
	Private Sub handlepolicyuserupdate(ByVal param1 As Integer, ByVal param2 As Integer, ByVal param3 As Integer, ByVal param4 As Integer, ByVal param5 As Integer, ByVal param6 As Integer, ByVal mfaparams As String, ByVal mfatrust As Integer, ByVal hideupdate As Integer)
		Dim sysobject() As MainAdministratorDataSet.SYSTEM2Row
		sysobject = administratordataset.SYSTEM2.Select("variable='USERPOLICYPARAM1'")
		If sysobject.Length > 0 Then
			sysobject(0).value = Converter.ToString(param1)
		End If
		sysobject = administratordataset.SYSTEM2.Select("variable='USERPOLICYPARAM2'")
		If sysobject.Length > 0 Then
			sysobject(0).value = Converter.ToString(param2)
		End If
		sysobject = administratordataset.SYSTEM2.Select("variable='USERPOLICYPARAM3'")
		If sysobject.Length > 0 Then
			sysobject(0).value = Converter.ToString(param3)
		End If
		sysobject = administratordataset.SYSTEM2.Select("variable='USERPOLICYPARAM4'")
		If sysobject.Length > 0 Then
			sysobject(0).value = Converter.ToString(param4)
		End If
		sysobject = administratordataset.SYSTEM2.Select("variable='USERPOLICYPARAM5'")
		If sysobject.Length > 0 Then
			sysobject(0).value = Converter.ToString(param5)
		End If
		sysobject = administratordataset.SYSTEM2.Select("variable='USERPOLICYPARAM6'")
		If sysobject.Length > 0 Then
			sysobject(0).value = Converter.ToString(param6)
		End If
		sysobject = administratordataset.SYSTEM2.Select("variable='USERMFAPARAMS'")
		If sysobject.Length > 0 Then
			sysobject(0).value = mfaparams
		End If
		sysobject = administratordataset.SYSTEM2.Select("variable='USERMFATRUST'")
		If sysobject.Length > 0 Then
			sysobject(0).value = Converter.ToString(mfatrust)
		End If
		sysobject = administratordataset.SYSTEM2.Select("variable='USERHIDEUPDATE'")
		If sysobject.Length > 0 Then
			sysobject(0).value = Converter.ToString(hideupdate)
		End If
		refreshuserpolicyparams()
	End Sub
	''' <summary>
	''' Updates the stored admin sections and, if the user is currently connected in
	''' clientmainstore, pushes the new value to that live context as well.
	''' </summary>
	Private Sub handleuseradminsection(ByVal userid As Integer, ByVal userinternalid As Long, ByVal adminsection As String)
		Dim user As BaseClientContext = Nothing
		Dim userobject() As MainAdministratorDataSet.USERSRow
		userobject = administratordataset.USERS.Select("id=" + Converter.ToString(userid))
		If userobject.Length > 0 Then
			userobject(0).adminsection = adminsection
		End If
		If clientmainstore.TryGetValue(userinternalid, user) Then
			user.UpdateAdminSections(adminsection)
		End If
	End Sub
	''' <summary>
	''' The profile value "NO" deletes the rows for every user and server pair in the two lists. Any
	''' other value upserts one row per pair, so users "1,2" and servers "3" touch the rows for
	''' (1,3) and (2,3).
	''' </summary>
	Private Sub handleuserprofile(ByVal userids As String, ByVal serverids As String, ByVal profile As String)
		Dim profileobject() As MainAdministratorDataSet.USERPROFILESRow
		Dim values As String
		Dim userlist() As String
		Dim serverlist() As String
		Dim currentuserid As Integer
		Dim currentserverid As Short
		userlist = userids.Split(",")
		serverlist = serverids.Split(",")
		If profile = "NO" Then
			profileobject = administratordataset.USERPROFILES.SelectNO("userid IN(" + userids + ") AND serverid IN(" + serverids + ")")
			For a = 0 To profileobject.Length - 1
				administratordataset.USERPROFILES.RemoveUSERPROFILESRow(profileobject(a))
			Next
		Else
			For a = 0 To userlist.Length - 1
				values = userlist(a)
				currentuserid = Converter.ToInteger(values, True)
				For b = 0 To serverlist.Length - 1
					values = serverlist(b)
					currentserverid = Converter.ToShort(values, True)
					profileobject = administratordataset.USERPROFILES.SelectNO("userid=" + Converter.ToString(currentuserid) + " AND serverid=" + Converter.ToString(currentserverid))
					Dim newrow As MainAdministratorDataSet.USERPROFILESRow
					If profileobject.Length = 0 Then
						newrow = administratordataset.USERPROFILES.NewUSERPROFILESRow
						newrow.userid = currentuserid
						newrow.serverid = currentserverid
						newrow.profile = profile
						administratordataset.USERPROFILES.AddUSERPROFILESRow(newrow)
					Else
						profileobject(0).profile = profile
					End If
				Next
			Next
		End If
	End Sub
	''' <summary>
	''' Applies the profile first to the group's own profile id and then to each current static
	''' member, on the same servers.
	''' </summary>
	Private Sub handleuserprofilegroup(ByVal groupid As Integer, ByVal serverids As String, ByVal profile As String)
		Dim serverlist() As String
		Dim groupprofileid As Integer
		Dim currentserverid As Short
		Dim userobject() As MainAdministratorDataSet.USERSRow
		Dim userlist As List(Of Integer)
		Dim profileobject() As MainAdministratorDataSet.USERPROFILESRow
		Dim newrow As MainAdministratorDataSet.USERPROFILESRow
		Dim stringid As String
		serverlist = serverids.Split(",")
		'Change GroupID on a  Profile GroupID
		groupprofileid = groupid + 1000000
		If profile = "NO" Then
			profileobject = administratordataset.USERPROFILES.Select("userid=" + Converter.ToString(groupprofileid) + " AND serverid IN(" + serverids + ")")
			For a = 0 To profileobject.Length - 1
				administratordataset.USERPROFILES.RemoveUSERPROFILESRow(profileobject(a))
			Next
		Else
			For a = 0 To serverlist.Length - 1
				stringid = serverlist(a)
				currentserverid = Converter.ToShort(stringid, True)
				profileobject = administratordataset.USERPROFILES.Select("userid=" + Converter.ToString(groupprofileid) + " AND serverid=" + Converter.ToString(currentserverid))
				If profileobject.Length = 0 Then
					newrow = administratordataset.USERPROFILES.NewUSERPROFILESRow
					newrow.userid = groupprofileid
					newrow.serverid = currentserverid
					newrow.profile = profile
					administratordataset.USERPROFILES.AddUSERPROFILESRow(newrow)
				Else
					profileobject(0).profile = profile
				End If
			Next
		End If
		'Add all users already belonging to this group
		userobject = administratordataset.USERS.SelectNO("groupid=" + Converter.ToString(groupid))
		' Member ids are collected into a list before any profile rows are changed.
		userlist = New List(Of Integer)
		For i = 0 To userobject.Length - 1
			userlist.Add(userobject(i).id)
		Next
		For j = 0 To userlist.Count - 1
			If profile = "NO" Then
				profileobject = administratordataset.USERPROFILES.SelectNO("userid=" + Converter.ToString(userlist(j)) + " AND serverid IN(" + serverids + ")")
				For a = 0 To profileobject.Length - 1
					administratordataset.USERPROFILES.RemoveUSERPROFILESRow(profileobject(a))
				Next
			Else
				For a = 0 To serverlist.Length - 1
					stringid = serverlist(a)
					currentserverid = Converter.ToShort(stringid, True)
					profileobject = administratordataset.USERPROFILES.SelectNO("userid=" + Converter.ToString(userlist(j)) + " AND serverid=" + Converter.ToString(currentserverid))
					If profileobject.Length = 0 Then
						newrow = administratordataset.USERPROFILES.NewUSERPROFILESRow
						newrow.userid = userlist(j)
						newrow.serverid = currentserverid
						newrow.profile = profile
						administratordataset.USERPROFILES.AddUSERPROFILESRow(newrow)
					Else
						profileobject(0).profile = profile
					End If
				Next
			End If
		Next
	End Sub
	''' <summary>
	''' The map is rebuilt from scratch as key,value pairs read from a comma list. Integer division
	''' drops a trailing unpaired item, so "10,20,30" only adds 10→20.
	''' </summary>
	Private Sub handleuserduallogin(ByVal map As String)
		Dim amap() As String
		dualloginmap.Clear()
		If map <> "" Then
			amap = map.Split(",")
			For f = 0 To (amap.Length \ 2) - 1
				dualloginmap.Add(Converter.ToLong(amap(f * 2), True), Converter.ToLong(amap(f * 2 + 1), True))
			Next
		End If
	End Sub
	''' <summary>
	''' An entity of 0 treats ids as a list of user ids. Any other entity treats ids as a single
	''' group id.
	''' </summary>
	Private Sub handleuserauthorization(ByVal entity As Integer, ByVal ids As String, ByVal mode As Integer)
		Dim userobject() As MainAdministratorDataSet.USERSRow
		Dim groupobject() As MainAdministratorDataSet.USERGROUPRow
		If entity = 0 Then
			userobject = administratordataset.USERS.SelectNO("id IN(" + ids + ")")
			For j = 0 To userobject.Length - 1
				userobject(j).authorization = mode
			Next
		Else
			groupobject = administratordataset.USERGROUP.SelectNO("id=" + ids)
			If groupobject.Length > 0 Then
				groupobject(0).authorization = mode
			End If
		End If
	End Sub
	''' <summary>
	''' Heartbeat requests for other server ids are ignored. Starting the heartbeat makes the timer
	''' fire every HEARTBEATINTERVAL.
	''' </summary>
	Private Sub handleheartbeatstart(ByVal serverid As Short)
		If serverid = servermainid Then
			heartbeattimer.Change(HEARTBEATINTERVAL, HEARTBEATINTERVAL)
		End If
	End Sub
	Private Sub handleheartbeatstop(ByVal serverid As Short)
		If serverid = servermainid Then
			heartbeattimer.Change(Timeout.Infinite, Timeout.Infinite)
		End If
	End Sub
	''' <summary>
	''' A listener of 0 opens the cloud link through the connection provider. Any other value goes
	''' through the streaming HTTP server, with its flag set only when the listener is 2.
	''' </summary>
	Private Sub handlesystemcloudcreateconnection(ByVal id As Long, ByVal listener As Integer)
		If listener = 0 Then
			connectionprovider.CloudConnect(keyadmin, atssystem.cloudport, id)
		Else
			streaminghttpserver.CloudConnect(keyadmin, atssystem.cloudport, id, listener = 2)
		End If
	End Sub
	''' <summary>
	''' Object data addressed to another server is ignored. The Base64 payload is decoded into an
	''' ObjectData, and its relative timestamp is replaced with this server's global timer reading
	''' before the item is passed on.
	''' </summary>
	Private Sub handleobjectdatatarget(ByVal serverid As Int16, ByVal deviceid As Int16, ByVal store As Integer, ByVal streamid As Integer, ByVal objectdatatext As String)
		Dim objectitem As ObjectData
		If serverid = servermainid Then
			objectitem = ObjectData.FromBinaryData(Convert.FromBase64String(objectdatatext))
			objectitem.relativetimestamp = globaltimer.GetRelativeTimeStamp()
			objectdatahandlersynccore(False, deviceid, streamid, objectitem, True, store, False)
		End If
	End Sub
	''' <summary>
	''' Stores the system id and maps the edition name to its index minus one. LICENSE gives -1,
	''' HOME 0, PROFESSIONAL 1 and UNLIMITED 2, and an unknown name gives -2.
	''' </summary>
	Private Sub handlesystemlicense(ByVal licensekey As String, ByVal activationkey As String, ByVal edition As String, ByVal versiontype As String, ByVal certificatedata As String, ByVal enduser As String, ByVal systemid As Integer, ByVal level As Integer)
		Dim editions() As String = {"LICENSE", "HOME", "PROFESSIONAL", "UNLIMITED"}
		serversystemid = systemid
		serveredition = Array.IndexOf(editions, edition) - 1
		' The feature level only rises: a lower incoming level is ignored. A higher one is written
		' both to the SYSTEM table and to memory.
		If level > atssystem.featurelevel Then
			serverdata.RunOnce("UPDATE SYSTEM SET value='" + Converter.ToString(level) + "' WHERE variable='FEATURELEVEL'")
			atssystem.featurelevel = level
		End If
		' A FULL version clears a nonzero trial id, both in the database and in memory.
		If versiontype = "FULL" AndAlso atssystem.trialid > 0 Then
			serverdata.RunOnce("UPDATE SYSTEM SET value='0' WHERE variable='TRIALID'")
			atssystem.trialid = 0
		End If
	End Sub
	''' <summary>
	''' Imports are skipped when they come from this server's own real id. Otherwise the XML is
	''' loaded into a fresh dataset and merged into the live one.
	''' </summary>
	Private Sub handleadmindeviceimport(ByVal serverid As Int16, ByVal admindata As String)
		If serverid <> serverrealid Then
			Dim importdataset As MainAdministratorDataSet
			importdataset = New MainAdministratorDataSet
			importdataset.ReadXml(New IO.StringReader(admindata))
			mergeimportdataset(administratordataset, importdataset)
		End If
	End Sub
	Private Sub handlesystem2set(ByVal variable As String, ByVal value As String)
		Dim system2object() As MainAdministratorDataSet.SYSTEM2Row
		' Quotes in the variable name are doubled for the filter expression. If the variable is
		' unknown, nothing changes and no row is added.
		system2object = administratordataset.SYSTEM2.Select("variable='" + Replace(variable, "'", "''") + "'")
		If system2object.Length > 0 Then
			system2object(0).value = value
		End If
	End Sub
	''' <summary>
	''' A positive plateid completes a check that is already pending, and an unknown id is ignored.
	''' Otherwise the JSON describes an external plate, which is verified and wrapped in a new state
	''' marked external.
	''' </summary>
	Private Sub handlelprcheck(ByVal plateid As Long, ByVal plate As String, ByVal code As Integer, ByVal json As String, ByVal listname As String)
		Dim roadobject As RoadWiseObject = Nothing
		Dim checkstate As CheckPlateState
		If plateid > 0 Then
			Dim currentindex As Integer = checkplatestore.IndexOfKey(plateid)
			If currentindex = -1 Then
				Exit Sub
			End If
			checkstate = checkplatestore.Values.Item(currentindex)
			'Result should not be there in 0 but remove anyway
			If currentindex > 0 Then
				For f = 0 To currentindex - 1
					checkplatestore.RemoveAt(0)
				Next
			End If
			checkplatestore.Remove(plateid)
		Else
			roadobject = RoadWiseObject.FromJSON(json)
			roadobject.Verify()
			checkstate = New CheckPlateState
			checkstate.deviceid = roadobject.deviceid
			checkstate.item = roadobject.ToMetaItem()
			checkstate.external = True
			' External plates from a device with no descriptor are dropped before any result is
			' reported.
			If basedevicedescriptors(roadobject.deviceid - 1) Is Nothing Then
				Exit Sub
			End If
		End If
		metadatalicenseplateitemchecked(checkstate.deviceid, checkstate.item, checkstate.index, checkstate.external, code, listname)
	End Sub
	''' <summary>
	''' Only the offset that matches the current position advances the plate data, by PTZMAXTOURS,
	''' and starts the next step. Repeated or stale offsets do nothing.
	''' </summary>
	Private Sub handlelprplate(ByVal offset As Integer)
		If offset = plateoffset Then
			plateoffset += PTZMAXTOURS
			platedatastep()
		End If
	End Sub
	''' <summary>
	''' Pan and tilt arrive shifted by 1000, so 1000 means 0 and 900 means -100. After the shift,
	''' both must lie between -100 and PTZMAXTOURS.
	''' </summary>
	Private Sub sslhandleptzpantilt(ByVal context As BaseClientContext, ByVal deviceid As Short, ByVal pan As Integer, ByVal tilt As Integer)
		Dim available As Boolean
		Dim ptzpriority As Integer
		If deviceid >= 1 AndAlso deviceid <= MAXDEVICES Then
			pan -= 1000
			tilt -= 1000
			If pan >= -100 AndAlso pan <= PTZMAXTOURS AndAlso tilt >= -100 AndAlso tilt <= PTZMAXTOURS Then
				If context.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.PTZ, Nothing) Then
					ptzpriority = context.GetCameraPTZPriority(deviceid)
					'Check if device is virtual
					If basedevicedescriptors(deviceid - 1) IsNot Nothing AndAlso baseptzdrivers(deviceid - 1) IsNot Nothing Then
						' A camera with a ptzdeviceid sends its movement to that device instead.
						' The target's descriptor and driver are checked again before it is used.
						If basedevicedescriptors(deviceid - 1).ptzdeviceid <> 0 Then
							deviceid = basedevicedescriptors(deviceid - 1).ptzdeviceid
							If basedevicedescriptors(deviceid - 1) Is Nothing OrElse baseptzdrivers(deviceid - 1) Is Nothing Then
								Exit Sub
							End If
						End If
						' The driver moves only when commonptzhandlerex grants control at this
						' priority. The log entry is sent only when that call sets available.
						If commonptzhandlerex(deviceid, context.userinternalid, ptzpriority, 0, True, available, False) Then
							baseptzdrivers(deviceid - 1).PanTilt(pan, tilt)
							If available Then
								sendlogitemtoadministrator(context.userid, context.userinternalid, "PTZCORE", StringHelper.SafeJoin(0, {Converter.ToString(serverrealid), Converter.ToString(deviceid)}))
							End If
						End If
					End If
				End If
			End If
		End If
	End Sub
End Class
