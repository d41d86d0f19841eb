' Dispatches administrator commands that arrive as arrays of string fields to the service's
' handler methods. The array is walked by position: index 2 picks a category, index 3 usually
' picks an action, and the fields after that are converted with Converter and passed to one
' handle… method. The whole dispatch runs between centrallock and centralunlock, and only while
' the sender reports a server connection. Whether the command was accepted goes back through the
' ByRef valid flag, which turns False only when parsing or a handler throws.
Imports pelverex
Imports solrenor
Imports belnotec
Imports atscomputer
Imports jalderex
Imports System.Web.Services
Imports atsexchange
Imports atsansasqlnet
Imports System.Xml
Imports Microsoft.Web.Services3.Messaging
Imports System.Net
Imports zalvatra
Imports atsonvif
Imports atssmtp
Imports System.Net.Mail
Imports System.Net.Mime
Imports talrito
Imports privaza
Imports System.Security.Cryptography
Imports pelbera
Imports drasario
Imports coreadbfs
Imports atsperson
Imports dalbemex
Imports atsexport
Imports atsmetadata
Imports seltanex
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports atsthirdparty
Imports atsftp
Imports atslt
Imports atsedge
Imports talrito.Methods
Imports atsai

Partial Public Class sServer
	Inherits System.ServiceProcess.ServiceBase

	''' <summary>
	''' Routes one administrator command to its handler. values holds the command already split into
	''' fields, and valid tells the caller whether it was processed without an exception. A category
	''' or action that matches no Case does nothing and still leaves valid True.
	''' </summary>
	Private Sub administratorcommandhandler(sender As BaseCommander, values() As String, state As BaseCommanderState, servercontext As Short, ByRef valid As Boolean)
		' Set before the lock check, so valid is also True when the lock is not taken or the
		' server is not connected.
		valid = True
		' When centrallock returns False, nothing below runs and centralunlock is not called,
		' because only a successful lock is paired with an unlock.
		If centrallock() Then
			' A command that arrives while the sender is not connected is not parsed; control
			' drops to the unlock at the end of the method.
			If sender.ServerConnected Then
				' The Try covers field access and conversion as well as the handler call. A
				' message shorter than its layout throws IndexOutOfRangeException here, for
				' example an "autobackup" without values(5), and ends in the Catch.
				Try
				' Fields 0 and 1 are not read in this method; field 2 is the category and field 3
				' is normally the action or sub-command.
				Dim category As String = values(2)
				Select Case category
					Case "system"
						Dim action As String = values(3)
						Select Case action
							Case "identification"
								' Fields 4 to 7 are required for identification; the fields after
								' them are optional and keep their defaults when the message is
								' shorter.
								Dim name As String = values(4)
								Dim id As Short = Converter.ToShort(values(5))
								Dim guid As Integer = Converter.ToInteger(values(6))
								Dim publicid As String = values(7)
								Dim platform As Integer = 0
								Dim architecture As Integer = 0
								Dim memorytotal As Long = 0
								Dim uid As String = ""
								Dim edition As Integer = 0
								Dim hasip As Boolean = False
								Dim hasipv6 As Boolean = False
								Dim gpucount As Integer = 0
								Dim centervision As String = ""
								Dim cudaversion As String = ""
								Dim coreportcompat As Integer = 0
								Dim web As Integer = 0
								Dim desktop As Integer = 0
								Dim centervisionlite As Integer = 0
								Dim centervisionact As Integer = 0
								Dim centervisiondevice As Integer = 0
								' Each guard tests UBound, the highest index present. For example,
								' an array with UBound 16 fills platform through gpucount, while
								' centervision and cudaversion stay "" and the later counters stay
								' 0.
								If UBound(values) >= 8 Then
									platform = Converter.ToInteger(values(8))
									architecture = Converter.ToInteger(values(9))
								End If
								' memorytotal is taken from index 11. Index 10 is not read in this
								' branch.
								If UBound(values) >= 11 Then
									memorytotal = Converter.ToLong(values(11))
								End If
								If UBound(values) >= 12 Then
									uid = values(12)
								End If
								If UBound(values) >= 13 Then
									edition = Converter.ToInteger(values(13))
								End If
								If UBound(values) >= 14 Then
									hasip = Converter.ToBool(values(14))
								End If
								If UBound(values) >= 15 Then
									hasipv6 = Converter.ToBool(values(15))
								End If
								If UBound(values) >= 16 Then
									gpucount = Converter.ToInteger(values(16))
								End If
								' centervision and cudaversion are read as a pair, so a message
								' whose last index is 17 leaves both empty.
								If UBound(values) >= 18 Then
									centervision = values(17)
									cudaversion = values(18)
								End If
								If UBound(values) >= 19 Then
									coreportcompat = Converter.ToInteger(values(19))
								End If
								If UBound(values) >= 20 Then
									web = Converter.ToInteger(values(20))
								End If
								If UBound(values) >= 21 Then
									desktop = Converter.ToInteger(values(21))
								End If
								If UBound(values) >= 22 Then
									centervisionlite = Converter.ToInteger(values(22))
								End If
								If UBound(values) >= 23 Then
									centervisionact = Converter.ToInteger(values(23))
								End If
								If UBound(values) >= 24 Then
									centervisiondevice = Converter.ToInteger(values(24))
								End If
								' Every optional value the message did not carry reaches the
								' handler as its default ("", 0 or False), so the handler sees one
								' fixed signature whatever the sender's field count.
								handlesystemidentification(name, id, guid, publicid, platform, architecture, memorytotal, uid, edition, hasip, hasipv6, gpucount, centervision, cudaversion, coreportcompat, web, desktop, centervisionlite, centervisionact, centervisiondevice)
							Case "close"
								' The context short selects what close acts on; restart below uses
								' the same single-field layout.
								Dim context As Short = Converter.ToShort(values(4))
								handlesystemclose(context)
							Case "restart"
								Dim context As Short = Converter.ToShort(values(4))
								handlesystemrestart(context)
							Case "time"
								Dim time As Long = Converter.ToLong(values(4))
								handlesystemtime(time)
							Case "autobackup"
								' hour and minute are passed as converted, with no range check at
								' this point.
								Dim hour As Integer = Converter.ToInteger(values(4))
								Dim minute As Integer = Converter.ToInteger(values(5))
								handlesystemautobackup(hour, minute)
							' cloud has its own sub-action at index 4, so its arguments start at
							' index 5. Only "createconnection" is recognised, and any other name
							' is ignored.
							Case "cloud"
								Dim name As String = values(4)
								Select Case name
									Case "createconnection"
										Dim serverid As Long = Converter.ToLong(values(5))
										Dim protocol As Integer = Converter.ToInteger(values(6))
										handlesystemcloudcreateconnection(serverid, protocol)
								End Select
							Case "license"
								' Fields 4 to 10 are required for a license command; gpucount at
								' index 11 is optional and defaults to 0.
								Dim name As String = values(4)
								Dim softwarekey As String = values(5)
								Dim hardwarekey As String = values(6)
								Dim serialnumber As String = values(7)
								Dim bootsignature As String = values(8)
								Dim uid As String = values(9)
								Dim edition As Integer = Converter.ToInteger(values(10))
								Dim gpucount As Integer = 0
								If UBound(values) >= 11 Then
									gpucount = Converter.ToInteger(values(11))
								End If
								handlesystemlicense(name, softwarekey, hardwarekey, serialnumber, bootsignature, uid, edition, gpucount)
						End Select
					Case "dataset"
						Dim command As String = values(3)
						Select Case command
							Case "get"
								' The dataset type sits at index 4. For "administrator" the locale
								' at index 5 is forwarded.
								Dim type2 As String = values(4)
								Select Case type2
									Case "administrator"
										Dim locale As String = values(5)
										Dim userid = values(6)
										handledatasetgetadministrator(locale)
								End Select
						End Select
					Case "heartbeat"
						Dim action As String = values(3)
						Select Case action
							Case "start"
								Dim context As Short = Converter.ToShort(values(4))
								handleheartbeatstart(context)
							Case "stop"
								Dim context As Short = Converter.ToShort(values(4))
								handleheartbeatstop(context)
						End Select
					Case "objectdata"
						Dim action As String = values(3)
						Select Case action
							Case "target"
								' The target info at index 8 is passed as a raw string; only the
								' numeric fields before it are converted here.
								Dim context As Short = Converter.ToShort(values(4))
								Dim classtype As Short = Converter.ToShort(values(5))
								Dim objectid As Integer = Converter.ToInteger(values(6))
								Dim viewid As Integer = Converter.ToInteger(values(7))
								Dim targetinfo = values(8)
								handleobjectdatatarget(context, classtype, objectid, viewid, targetinfo)
						End Select
					Case "device"
						Dim action As String = values(3)
						Select Case action
							Case "removebatch"
								' guids at index 5 is passed as one string, so any list it holds
								' is split by the handler, not here.
								Dim context As Short = Converter.ToShort(values(4))
								Dim guids = values(5)
								Dim userid = Converter.ToInteger(values(6))
								handleadmindeviceremovebatch(context, guids, userid)
							Case "import"
								Dim context As Short = Converter.ToShort(values(4))
								Dim xml As String = values(5)
								handleadmindeviceimport(context, xml)
							Case "add"
								' The event object id is converted to Long here, while the
								' eventdevice commands below convert their id to Integer.
								Dim eventobjectid As Long = Converter.ToLong(values(4))
								Dim resetcontext As Short = Converter.ToShort(values(5))
								Dim name As String = values(6)
								Dim host As String = values(7)
								Dim publicid As String = values(8)
								Dim type As Short = Converter.ToShort(values(9))
								Dim userid = Converter.ToInteger(values(10))
								handleadmindeviceadd(eventobjectid, resetcontext, name, host, publicid, type, userid)
							Case "delete"
								' Unlike "add", delete identifies the device by a collection id
								' plus its type and device context.
								Dim collectionid As Long = Converter.ToLong(values(4))
								Dim type As Short = Converter.ToShort(values(5))
								Dim devicecontext As Short = Converter.ToShort(values(6))
								handleadmindevicedelete(collectionid, type, devicecontext)
							Case "setup"
								' setup needs fields up to index 12. userid and parameters stay
								' strings, while removebatch and add above convert userid to
								' Integer.
								Dim id As Long = Converter.ToLong(values(4))
								Dim type As Short = Converter.ToShort(values(5))
								Dim context As Short = Converter.ToShort(values(6))
								Dim model As String = values(7)
								Dim title As String = values(8)
								Dim options As String = values(9)
								Dim configuration As String = values(10)
								Dim userid = values(11)
								Dim parameters = values(12)
								handleadmindevicesetup(id, type, context, model, title, options, configuration, userid, parameters)
						End Select
					Case "eventdevice"
						' Every eventdevice action carries the event device id at index 4,
						' converted to Integer.
						Dim action As String = values(3)
						Select Case action
							Case "remove"
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim userid = values(5)
								handleeventdeviceremove(id, userid)
							Case "ptz"
								Dim id As Integer = Converter.ToInteger(values(4))
								' pan and tilt are converted to Short while zoom is an Integer, so
								' a pan or tilt value outside the Short range cannot pass through
								' this path.
								Dim pan As Short = Converter.ToShort(values(5))
								Dim tilt As Short = Converter.ToShort(values(6))
								Dim zoom As Integer = Converter.ToInteger(values(7))
								Dim userid = values(8)
								handleeventdeviceptz(id, pan, tilt, zoom, userid)
							Case "output"
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim channel As Short = Converter.ToShort(values(5))
								Dim type As Short = Converter.ToShort(values(6))
								Dim outputstate As Short = Converter.ToShort(values(7))
								' The three interval fields and repeat are passed unchanged to the
								' handler, which decides how an output is pulsed from them.
								Dim settlinginterval As Integer = Converter.ToInteger(values(8))
								Dim openinterval As Integer = Converter.ToInteger(values(9))
								Dim closeinterval As Integer = Converter.ToInteger(values(10))
								Dim repeat As Integer = Converter.ToInteger(values(11))
								Dim userid = values(12)
								handleeventdeviceoutput(id, channel, type, outputstate, settlinginterval, openinterval, closeinterval, repeat, userid)
							Case "mail"
								' The mail layout runs from index 4 to index 17. The credentials
								' and message text are passed as raw strings, and only the port,
								' flags, level and courier index are converted.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim context As Short = Converter.ToShort(values(5))
								Dim port As Short = Converter.ToShort(values(6))
								Dim address As String = values(7)
								Dim ssl As Short = Converter.ToShort(values(8))
								Dim auth As Short = Converter.ToShort(values(9))
								Dim username As String = values(10)
								Dim password As String = values(11)
								Dim mailsender As String = values(12)
								Dim recipient As String = values(13)
								Dim message As String = values(14)
								Dim embed As Boolean = Converter.ToBool(values(15))
								Dim minimumlevel As Integer = Converter.ToInteger(values(16))
								Dim courierindex As Integer = Converter.ToInteger(values(17))
								handleeventdevicemail(id, context, port, address, ssl, auth, username, password, mailsender, recipient, message, embed, minimumlevel, courierindex)
							Case "url"
								' The url layout needs 25 fields (indexes 0 to 24). The metadata,
								' SSL and proxy settings stay strings, and only id, context,
								' method, minimum level and courier index are converted.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim context As Short = Converter.ToShort(values(5))
								Dim method As Short = Converter.ToShort(values(6))
								Dim address As String = values(7)
								Dim username As String = values(8)
								Dim password As String = values(9)
								Dim contenttype As String = values(10)
								Dim content As String = values(11)
								Dim header As String = values(12)
								Dim proxy As String = values(13)
								Dim authentication As String = values(14)
								Dim domain As String = values(15)
								Dim sslvalidation As String = values(16)
								Dim sslcertificate As String = values(17)
								Dim contentmetadata As String = values(18)
								Dim headermetadata As String = values(19)
								Dim proxymetadata As String = values(20)
								Dim minimumlevel As Integer = Converter.ToInteger(values(21))
								Dim courierindex As Integer = Converter.ToInteger(values(22))
								Dim userid = values(23)
								Dim iddlls = values(24)
								handleeventdeviceurl(id, context, method, address, username, password, contenttype, content, header, proxy, authentication, domain, sslvalidation, sslcertificate, contentmetadata, headermetadata, proxymetadata, minimumlevel, courierindex, userid, iddlls)
							Case "reset"
								' The port is kept as a string here, which leaves its meaning to
								' the handler for each reset type.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim context As Short = Converter.ToShort(values(5))
								Dim type As Short = Converter.ToShort(values(6))
								Dim port As String = values(7)
								Dim userid = values(8)
								handleeventdevicereset(id, context, type, port, userid)
							Case "add"
								' For eventdevice add, the type and port fields stay strings,
								' unlike the numeric type used by device add.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim name As String = values(5)
								Dim type As String = values(6)
								Dim address As String = values(7)
								Dim port As String = values(8)
								Dim command As String = values(9)
								Dim userid = values(10)
								handleeventdeviceadd(id, name, type, address, port, command, userid)
						End Select
					Case "event"
						' "event" has no action field: index 3 is already the event object id, and
						' the fields run through index 15.
						Dim eventobjectid As Integer = Converter.ToInteger(values(3))
						Dim time As DateTime = Converter.ToDate(values(4))
						Dim context As Integer = Converter.ToInteger(values(5))
						Dim client = values(6)
						Dim type As Integer = Converter.ToInteger(values(7))
						Dim [class] As Integer = Converter.ToInteger(values(8))
						Dim description = values(9)
						Dim origin = values(10)
						Dim param1 = values(11)
						Dim param2 = values(12)
						Dim flags As Integer = Converter.ToInteger(values(13))
						Dim description2 = values(14)
						Dim processversion = values(15)
						' deviceid, propid and devicesource are outputs of the parse call below.
						' deviceid is also reused by the time-source parse.
						Dim deviceid As Short
						Dim propid As Short
						Dim devicesource As DEVICESOURCE
						' When the event object id names a device source whose device id equals
						' serverrealid, the event is not passed on to handleevent.
						If CommonShared.IsEventSourceDevice(eventobjectid) Then
							CommonShared.ParseDeviceEventSource(eventobjectid, deviceid, propid, devicesource)
							If deviceid = serverrealid Then
								' Exit Select leaves the category Select, not just this If, so
								' handleevent is skipped. Control still reaches centralunlock
								' after the Try, so the lock is released.
								Exit Select
							End If
						End If
						Dim timeid As Integer
						' Time sources get the same test. A device-source check that did not match
						' leaves deviceid overwritten here by the time-source parse.
						If CommonShared.IsEventSourceTime(eventobjectid) Then
							CommonShared.ParseTimeEventSource(eventobjectid, deviceid, timeid)
							If deviceid = serverrealid Then
								Exit Select
							End If
						End If
						' Events that come in through this command path always pass 0, False and
						' False as the last three arguments.
						handleevent(eventobjectid, time, context, client, type, [class], description, origin, description2, param1, param2, flags, processversion, 0, False, False)
					Case "eventex"
						' The only eventex action is "confirm", which forwards a token string.
						Dim action As String = values(3)
						Select Case action
							Case "confirm"
								Dim token = values(4)
								handleeventexconfirm(token)
						End Select
					Case "eventlist"
						' The sort direction is forwarded as the raw field text, not converted to
						' a Boolean.
						Dim ascending = values(3)
						handleeventlist(ascending)
					Case "metadata"
						Dim action As String = values(3)
						Select Case action
							Case "centralize"
								' centralize identifies the camera by a Long guid and the device
								' metadata record by an Integer.
								Dim cameraguid As Long = Converter.ToLong(values(4))
								Dim devicemetadataid As Integer = Converter.ToInteger(values(5))
								handlemetadatacentralize(cameraguid, devicemetadataid)
							Case "export"
								Dim cameraguid As Long = Converter.ToLong(values(4))
								Dim filename = values(5)
								Dim pattern = values(6)
								Dim token = values(7)
								Dim start As Long = Converter.ToLong(values(8))
								Dim [end] As Long = Converter.ToLong(values(9))
								Dim offset As Integer = Converter.ToInteger(values(10))
								Dim length As Integer = Converter.ToInteger(values(11))
								Dim userid = values(12)
								' The leading -1 is fixed for exports requested through this path.
								' start and end are Long, while offset and length are Integer.
								handlemetadataexport(-1, cameraguid, filename, pattern, token, start, [end], offset, length, userid)
						End Select
					Case "lpr"
						Dim action As String = values(3)
						Select Case action
							Case "check"
								' check takes both a Long camera guid and an Integer camera id,
								' plus format, token and pattern strings.
								Dim cameraguid As Long = Converter.ToLong(values(4))
								Dim format = values(5)
								Dim cameraid As Integer = Converter.ToInteger(values(6))
								Dim token = values(7)
								Dim pattern = values(8)
								handlelprcheck(cameraguid, format, cameraid, token, pattern)
							Case "plate"
								Dim id As Integer = Converter.ToInteger(values(4))
								handlelprplate(id)
						End Select
					Case "server"
						Dim action As String = values(3)
						Select Case action
							Case "update"
								' The update layout reads indexes 4 to 8 and 11 to 15, and it
								' throws if any index up to 15 is missing. Fields 9 and 10 are not
								' read, and only id, platform, version, host, port, serverport and
								' the terminal server port go to the handler.
								Dim id As Short = Converter.ToShort(values(4))
								Dim platform = values(5)
								Dim version = values(6)
								Dim host = values(7)
								Dim port As Integer = Converter.ToInteger(values(8))
								Dim serverport As Integer = Converter.ToInteger(values(11))
								Dim serverssl As Boolean = Converter.ToBool(values(12))
								Dim servercentralize = values(13)
								Dim serverdcomport = values(14)
								Dim terminalserverport As Integer = Converter.ToInteger(values(15))
								handleserverupdate(id, platform, version, host, port, serverport, terminalserverport)
							Case "update2"
								' update2 carries only the server id and terminal server port, at
								' indexes 4 and 5.
								Dim id As Short = Converter.ToShort(values(4))
								Dim terminalserverport As Integer = Converter.ToInteger(values(5))
								handleserverupdate2(id, terminalserverport)
						End Select
					Case "deviceeventsource"
						Dim action As String = values(3)
						Select Case action
							Case "add"
								' add and edit share the id, name and type layout; only add also
								' reads options at index 7.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim name = values(5)
								Dim type = values(6)
								Dim options = values(7)
								handledeviceeventsourceadd(id, name, type, options)
							Case "remove"
								Dim id As Integer = Converter.ToInteger(values(4))
								handledeviceeventsourceremove(id)
							Case "edit"
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim name = values(5)
								Dim type = values(6)
								handledeviceeventsourceedit(id, name, type)
						End Select
					Case "object"
						Dim action As String = values(3)
						Select Case action
							Case "remove"
								' Object removal needs only the Integer id at index 4.
								Dim id As Integer = Converter.ToInteger(values(4))
								handleobjectremove(id)
						End Select
					Case "objectelement"
						Dim action As String = values(3)
						Select Case action
							Case "remove"
								Dim id As Integer = Converter.ToInteger(values(4))
								' Removing an object element also needs the controller id at index
								' 5.
								Dim controllerid As Integer = Converter.ToInteger(values(5))
								handleobjectelementremove(id, controllerid)
						End Select
					Case "dynamicschedule"
						Dim action As String = values(3)
						Select Case action
							Case "update"
								' The True passed to the handler is fixed for updates that arrive
								' here. updateall instead forwards the names field unconverted.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim userid As Integer = Converter.ToInteger(values(5))
								handledynamicscheduleupdate(id, userid, True)
							Case "updateall"
								Dim names = values(4)
								handledynamicscheduleupdateall(names)
						End Select
					Case "cluster"
						Dim action As String = values(3)
						Select Case action
							Case "failover"
								' The cluster server id is a Short. failover also forwards the
								' request id as a string.
								Dim id As Short = Converter.ToShort(values(4))
								Dim requestid = values(5)
								handleclusterfailover(id, requestid)
							Case "resume"
								Dim id As Short = Converter.ToShort(values(4))
								handleclusterresume(id)
						End Select
					Case "timesource"
						Dim action As String = values(3)
						Select Case action
							Case "remove"
								' The time source is addressed by the server short and an Integer
								' id.
								Dim server As Short = Converter.ToShort(values(4))
								Dim id As Integer = Converter.ToInteger(values(5))
								handleadmintimesourceremove(server, id)
						End Select
					Case "custombutton"
						Dim action As String = values(3)
						Select Case action
							Case "run"
								' userid is converted to Long here, while several other categories
								' use Integer for the same field name.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim userid As Long = Converter.ToLong(values(5))
								Dim userrole As Integer = Converter.ToInteger(values(6))
								Dim buttoncontext As Integer = Converter.ToInteger(values(7))
								handlecustombuttonrun(id, userid, userrole, buttoncontext)
						End Select
					Case "user"
						' Each user action has its own field layout starting at index 4; the ones
						' that take several values are documented below.
						Dim action As String = values(3)
						Select Case action
							Case "confirm"
								Dim token = values(4)
								Dim locale = values(5)
								handleuserconfirm(token, locale)
							Case "add"
								' user add needs fields through index 14. name, password, email
								' and phone stay strings; the rest are converted to numbers.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim userid As Long = Converter.ToLong(values(5))
								Dim name = values(6)
								Dim password = values(7)
								Dim email = values(8)
								Dim rights As Integer = Converter.ToInteger(values(9))
								Dim rightsg As Integer = Converter.ToInteger(values(10))
								Dim phone = values(11)
								Dim auth As Integer = Converter.ToInteger(values(12))
								Dim track As Integer = Converter.ToInteger(values(13))
								Dim server As Integer = Converter.ToInteger(values(14))
								handleuseradd(id, userid, name, password, email, rights, rightsg, phone, auth, track, server)
							Case "remove"
								Dim name = values(4)
								handleuserremove(name)
							Case "resetpassword"
								Dim name = values(4)
								handleuserresetpassword(name)
							Case "updatepassword"
								' tr is a Long passed beside the new password.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim password = values(5)
								Dim tr As Long = Converter.ToLong(values(6))
								handleuserupdatepassword(id, password, tr)
							Case "ldap"
								' ldap has a second-level action at index 4, so its argument is at
								' index 5. Only "remove" is recognised.
								Dim action2 As String = values(4)
								Select Case action2
									Case "remove"
										Dim url = values(5)
										handleuserldapremove(url)
								End Select
							Case "addgroup"
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim userid As Long = Converter.ToLong(values(5))
								Dim name = values(6)
								Dim manage = values(7)
								handleuseraddgroup(id, userid, name, manage)
							Case "removegroup"
								Dim id As Integer = Converter.ToInteger(values(4))
								handleuserremovegroup(id)
							Case "rights"
								' rights and rightsgroup share the layout up to index 10, and
								' rightsgroup adds the group at index 11.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim userid As Long = Converter.ToLong(values(5))
								Dim name = values(6)
								Dim rights As Integer = Converter.ToInteger(values(7))
								Dim camera As Integer = Converter.ToInteger(values(8))
								Dim key As Integer = Converter.ToInteger(values(9))
								Dim password As Integer = Converter.ToInteger(values(10))
								handleuserrights(id, userid, name, rights, camera, key, password)
							Case "rightsgroup"
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim userid As Long = Converter.ToLong(values(5))
								Dim name = values(6)
								Dim rights As Integer = Converter.ToInteger(values(7))
								Dim camera As Integer = Converter.ToInteger(values(8))
								Dim key As Integer = Converter.ToInteger(values(9))
								Dim password As Integer = Converter.ToInteger(values(10))
								Dim group As Integer = Converter.ToInteger(values(11))
								handleuserrightsgroup(id, userid, name, rights, camera, key, password, group)
							Case "updategroup"
								' In updategroup, id stays a string while groupid is converted to
								' Integer.
								Dim id = values(4)
								Dim userid As Long = Converter.ToLong(values(5))
								Dim groupid As Integer = Converter.ToInteger(values(6))
								Dim method = values(7)
								Dim name = values(8)
								handleuserupdategroup(id, userid, groupid, method, name)
							Case "adminsection"
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim userid As Long = Converter.ToLong(values(5))
								Dim section = values(6)
								handleuseradminsection(id, userid, section)
							Case "profile"
								' profile passes its id as a string, and profilegroup converts its
								' id to Integer.
								Dim id = values(4)
								Dim name = values(5)
								Dim preferences = values(6)
								handleuserprofile(id, name, preferences)
							Case "profilegroup"
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim name = values(5)
								Dim preferences = values(6)
								handleuserprofilegroup(id, name, preferences)
							Case "duallogin"
								Dim method = values(4)
								handleuserduallogin(method)
							Case "authorization"
								' authorization converts userid and countdown and forwards the
								' mode unchanged.
								Dim userid As Integer = Converter.ToInteger(values(4))
								Dim mode = values(5)
								Dim countdown As Integer = Converter.ToInteger(values(6))
								handleuserauthorization(userid, mode, countdown)
							Case "name"
								Dim userid As Integer = Converter.ToInteger(values(4))
								Dim name = values(5)
								handleusername(userid, name)
							Case "namegroup"
								Dim userid As Integer = Converter.ToInteger(values(4))
								Dim name = values(5)
								handleusernamegroup(userid, name)
						End Select
					Case "system2"
						Dim command As String = values(3)
						Select Case command
							Case "set"
								' system2 set forwards both id and value as raw strings, leaving
								' their meaning and conversion to the handler.
								Dim id = values(4)
								Dim value = values(5)
								handlesystem2set(id, value)
						End Select
					Case "smtp"
						Dim action As String = values(3)
						Select Case action
							Case "add"
								' add and update share one layout, indexes 4 to 10, with the port
								' converted to Integer. delete needs only the id.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim host As String = values(5)
								Dim name As String = values(6)
								Dim username As String = values(7)
								Dim password As String = values(8)
								Dim address As String = values(9)
								Dim port As Integer = Converter.ToInteger(values(10))
								handlesmtpadd(id, host, name, username, password, address, port)
							Case "update"
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim host As String = values(5)
								Dim name As String = values(6)
								Dim username As String = values(7)
								Dim password As String = values(8)
								Dim address As String = values(9)
								Dim port As Integer = Converter.ToInteger(values(10))
								handlesmtpupdate(id, host, name, username, password, address, port)
							Case "delete"
								Dim id As Integer = Converter.ToInteger(values(4))
								handlesmtpdelete(id)
						End Select
					Case "cert"
						Dim action As String = values(3)
						Select Case action
							Case "add"
								' The certificate date is converted to Long, and the file name and
								' password are forwarded as strings.
								Dim id As Integer = Converter.ToInteger(values(4))
								Dim name As String = values(5)
								Dim subject As String = values(6)
								Dim [date] As Long = Converter.ToLong(values(7))
								Dim filename As String = values(8)
								Dim password As String = values(9)
								handlecertadd(id, name, subject, [date], filename, password)
							Case "delete"
								Dim id As Integer = Converter.ToInteger(values(4))
								handlecertdelete(id)
						End Select
					Case "policy"
						Dim action As String = values(3)
						Select Case action
							Case "user"
								' Policy commands nest twice: the policy type at index 3, then its
								' action at index 4, so the fields start at index 5.
								Dim action2 As String = values(4)
								Select Case action2
									Case "update"
										Dim id As Integer = Converter.ToInteger(values(5))
										Dim length As Integer = Converter.ToInteger(values(6))
										Dim uppercase As Integer = Converter.ToInteger(values(7))
										Dim lowercase As Integer = Converter.ToInteger(values(8))
										Dim numbers As Integer = Converter.ToInteger(values(9))
										Dim symbols As Integer = Converter.ToInteger(values(10))
										' minimumdays stays a string while the other policy fields
										' are converted to Integer.
										Dim minimumdays As String = values(11)
										Dim compositionvalue As Integer = Converter.ToInteger(values(12))
										Dim comparisonlevel As Integer = Converter.ToInteger(values(13))
										handlepolicyuserupdate(id, length, uppercase, lowercase, numbers, symbols, minimumdays, compositionvalue, comparisonlevel)
								End Select
						End Select
					Case "adminemail"
						Dim action As String = values(3)
						Select Case action
							Case "centralize"
								' The event condition is a Short, and the event code and delay are
								' Integers.
								Dim eventcondition As Short = Converter.ToShort(values(4))
								Dim eventcode As Integer = Converter.ToInteger(values(5))
								Dim delay As Integer = Converter.ToInteger(values(6))
								handleadminemailcentralize(eventcondition, eventcode, delay)
						End Select
					Case "face"
						Dim action As String = values(3)
						Select Case action
							Case "detect"
								' The face id field is converted to Long. The first argument to
								' the handler is Nothing on this path.
								Dim name As Long = Converter.ToLong(values(4))
								Dim context As Short = Converter.ToShort(values(5))
								Dim threshold As Integer = Converter.ToInteger(values(6))
								Dim data As String = values(7)
								Dim format As String = values(8)
								Dim userid As Integer = Converter.ToInteger(values(9))
								handlefacedetect(Nothing, name, context, threshold, data, format, userid)
						End Select
					Case "guard"
						Dim action As String = values(3)
						Select Case action
							Case "table"
								' guard table forwards the user id and the raw guard channel
								' field.
								Dim userid As Integer = Converter.ToInteger(values(4))
								Dim guardchannel = values(5)
								handleguardtable(userid, guardchannel)
						End Select
					Case "eventchannel"
						Dim action As String = values(3)
						Select Case action
							Case "open"
								' open needs fields through index 10. The RTSP uri and credentials
								' are forwarded as strings.
								Dim userid As Integer = Converter.ToInteger(values(4))
								Dim eventobjectid As Integer = Converter.ToInteger(values(5))
								Dim cameraid As Integer = Converter.ToInteger(values(6))
								Dim password = values(7)
								Dim rtspuri = values(8)
								Dim rtspusername = values(9)
								Dim rtsppassword = values(10)
								handleeventchannelopen(userid, eventobjectid, cameraid, password, rtspuri, rtspusername, rtsppassword)
							Case "close"
								Dim userid As Integer = Converter.ToInteger(values(4))
								handleeventchannelclose(userid)
							Case "setup"
								Dim userid As Integer = Converter.ToInteger(values(4))
								' setup forwards the guard channel field as one string, so any
								' list it holds is handled by the handler.
								Dim guardchannels = values(5)
								handleeventchannelsetup(userid, guardchannels)
						End Select
					Case "customobject"
						Dim action = values(3)
						Select Case action
							Case "addorupdate"
								' addorupdate keeps the id and JSON as strings and converts the
								' object id and form section id to Integer.
								Dim objectid As Integer = Converter.ToInteger(values(4))
								Dim id = values(5)
								Dim json = values(6)
								Dim formsectionid As Integer = Converter.ToInteger(values(7))
								handlecustomobjectaddorupdate(objectid, id, json, formsectionid)
							Case "remove"
								Dim objectid As Integer = Converter.ToInteger(values(4))
								handlecustomobjectremove(objectid)
						End Select
				End Select
				Catch
					' A command whose handler throws is invalid: the link ends, the service goes on.
					valid = False
				End Try
				' Reached after both a normal dispatch and the Catch, so the lock is released even
				' when a handler throws.
				centralunlock()
				' The Return skips the unlock below, so a connected command unlocks exactly once.
				Return
			End If
			' Only the not-connected path reaches this line; it releases the lock that centrallock
			' took.
			centralunlock()
		End If
	End Sub
End Class
