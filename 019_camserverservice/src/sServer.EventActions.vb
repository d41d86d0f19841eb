' Maintains the event action tables of the in-memory administrator dataset (EVENTDEVICES,
' EVENTPTZ, EVENTOUTPUT, EVENTMAIL, EVENTURL, EVENTRESET), whose rows are keyed by an event source
' id. A non-negative eventsourceid addresses one event source directly. In the remove, mail, URL
' and device-add handlers, a negative eventsourceid marks an alarm definition. For those, the
' negated value is parsed by ParseDeviceEventSource into a server id and a device source. Each
' entry of the comma-separated deviceids list is then turned into its own source id by
' GetDeviceEventSource, so one call fans out over several devices. The PTZ, output and reset
' handlers store eventsourceid unchanged. The add handlers number new rows as one more than the id
' of the last row that Select returns, and the device handlers keep EVENTDEVICES positions
' numbered 1..n per source.
Imports belnotec.FileHelper
Imports solrenor
Imports belnotec
Imports pelverex
Imports talrito
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports dalbemex
Imports System.Runtime.InteropServices
Imports belnotec.CommonShared
Imports System.Linq
Imports belnotec.XmlCommon
Imports pelbera

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' With a non-negative eventsourceid, removes every row carrying that id from all six event
    ''' tables, and deviceids plays no part. With a negative one, only the EVENTDEVICES, EVENTMAIL
    ''' and EVENTURL rows of the listed devices are removed, and each affected source has its device
    ''' positions renumbered.
    ''' </summary>
    Private Sub handleeventdeviceremove(ByVal eventsourceid As Integer, ByVal deviceids As String)
        If eventsourceid >= 0 Then
            ' Matching rows are collected into an array before any are removed, so the removals do
            ' not disturb the loop. For an empty result UBound returns -1, and the loop body never
            ' runs.
            Dim eventdevicerows As belnotec.MainAdministratorDataSet.EVENTDEVICESRow() = administratordataset.EVENTDEVICES.Select("eventsourceid=" & Converter.ToString(eventsourceid))
            For index As Integer = 0 To UBound(eventdevicerows)
                administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(eventdevicerows(index))
            Next

            Dim eventptzrows As belnotec.MainAdministratorDataSet.EVENTPTZRow() = administratordataset.EVENTPTZ.Select("eventsourceid=" & Converter.ToString(eventsourceid))
            For index As Integer = 0 To UBound(eventptzrows)
                administratordataset.EVENTPTZ.RemoveEVENTPTZRow(eventptzrows(index))
            Next

            Dim eventoutputrows As belnotec.MainAdministratorDataSet.EVENTOUTPUTRow() = administratordataset.EVENTOUTPUT.Select("eventsourceid=" & Converter.ToString(eventsourceid))
            For index As Integer = 0 To UBound(eventoutputrows)
                administratordataset.EVENTOUTPUT.RemoveEVENTOUTPUTRow(eventoutputrows(index))
            Next

            Dim eventmailrows As belnotec.MainAdministratorDataSet.EVENTMAILRow() = administratordataset.EVENTMAIL.Select("eventsourceid=" & Converter.ToString(eventsourceid))
            For index As Integer = 0 To UBound(eventmailrows)
                administratordataset.EVENTMAIL.RemoveEVENTMAILRow(eventmailrows(index))
            Next

            Dim eventurlrows As belnotec.MainAdministratorDataSet.EVENTURLRow() = administratordataset.EVENTURL.Select("eventsourceid=" & Converter.ToString(eventsourceid))
            For index As Integer = 0 To UBound(eventurlrows)
                administratordataset.EVENTURL.RemoveEVENTURLRow(eventurlrows(index))
            Next

            ' The row array type is inferred here, but the pattern is the same as for the other
            ' five tables.
            Dim eventresetrows = administratordataset.EVENTRESET.Select("eventsourceid=" & Converter.ToString(eventsourceid))
            For index As Integer = 0 To UBound(eventresetrows)
                administratordataset.EVENTRESET.RemoveEVENTRESETRow(eventresetrows(index))
            Next
        Else
            ' remove only the altered devices
            Dim ids() As String = deviceids.Split(","c)
            ' serverid and devicesource come from the parsed source. The deviceid filled in by the
            ' parse is overwritten by each entry of the list.
            Dim serverid As Short
            Dim deviceid As Short
            Dim devicesource As DEVICESOURCE
            ' Negating turns the alarm-definition marker back into the positive encoded source id
            ' that ParseDeviceEventSource expects.
            ParseDeviceEventSource(-eventsourceid, serverid, deviceid, devicesource)
            For Each deviceidstr In ids
                Dim bval As Boolean = True
                ' bval is set back to True before every conversion, so the result of one entry
                ' does not carry over to the next.
                deviceid = Converter.ToShort(deviceidstr, bval)
                ' Every device in the list gets its own source id, built from the shared server id
                ' and device source plus that device's id.
                Dim sid As Integer = GetDeviceEventSource(serverid, deviceid, devicesource)

                ' The server and device conditions are appended to each filter, so only rows for
                ' this exact device under sid are deleted. For example, sid 5, serverid 2 and
                ' deviceid 7 give the filter "eventsourceid=5 AND serverid=2 AND deviceid=7".
                Dim rowselection As String = " AND serverid=" & Converter.ToString(serverid) & " AND deviceid=" & Converter.ToString(deviceid)

                Dim eventdevicerows As belnotec.MainAdministratorDataSet.EVENTDEVICESRow() = administratordataset.EVENTDEVICES.Select("eventsourceid=" & Converter.ToString(sid) & rowselection)
                For index As Integer = 0 To UBound(eventdevicerows)
                    administratordataset.EVENTDEVICES.RemoveEVENTDEVICESRow(eventdevicerows(index))
                Next

                Dim eventmailrows As belnotec.MainAdministratorDataSet.EVENTMAILRow() = administratordataset.EVENTMAIL.Select("eventsourceid=" & Converter.ToString(sid) & rowselection)
                For index As Integer = 0 To UBound(eventmailrows)
                    administratordataset.EVENTMAIL.RemoveEVENTMAILRow(eventmailrows(index))
                Next

                Dim eventurlrows As belnotec.MainAdministratorDataSet.EVENTURLRow() = administratordataset.EVENTURL.Select("eventsourceid=" & Converter.ToString(sid) & rowselection)
                For index As Integer = 0 To UBound(eventurlrows)
                    administratordataset.EVENTURL.RemoveEVENTURLRow(eventurlrows(index))
                Next

                ' The remaining device rows of this source are reselected in position order and
                ' numbered from 1, which closes the gap left by the removal. For example,
                ' positions 1, 3 and 4 become 1, 2 and 3.
                eventdevicerows = administratordataset.EVENTDEVICES.Select("eventsourceid=" & Converter.ToString(sid), "[position]")
                For index As Integer = 0 To UBound(eventdevicerows)
                    eventdevicerows(index).position = CShort(index + 1)
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Appends a single preset row. eventsourceid is stored exactly as passed, with no
    ''' alarm-definition fan-out.
    ''' </summary>
    Private Sub handleeventdeviceptz(ByVal eventsourceid As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal presetid As Integer, ByVal deviceids As String)
        ' Selecting all rows with no filter gives the row used to derive the next id. On an empty
        ' table the id starts at 1. If the last returned row has id 12, the new row gets id 13.
        Dim eventptzrows As belnotec.MainAdministratorDataSet.EVENTPTZRow() = administratordataset.EVENTPTZ.Select
        Dim row As Integer
        If eventptzrows.Length = 0 Then
            row = 1
        Else
            row = eventptzrows(eventptzrows.Length - 1).id + 1
        End If

        Dim eventptzrow As belnotec.MainAdministratorDataSet.EVENTPTZRow = administratordataset.EVENTPTZ.NewEVENTPTZRow
        eventptzrow.id = row
        eventptzrow.eventsourceid = eventsourceid
        eventptzrow.serverid = serverid
        eventptzrow.deviceid = deviceid
        eventptzrow.presetid = presetid
        administratordataset.EVENTPTZ.AddEVENTPTZRow(eventptzrow)
    End Sub

    ''' <summary>
    ''' Appends one output row with its pulse values and object and element ids. Like the PTZ
    ''' handler, it stores eventsourceid unchanged.
    ''' </summary>
    Private Sub handleeventdeviceoutput(ByVal eventsourceid As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal output As Short, ByVal pulse1 As Integer, ByVal pulse2 As Integer, ByVal objectid As Integer, ByVal elementid As Integer, ByVal deviceids As String)
        ' this is only single output device
        Dim eventoutputrows As belnotec.MainAdministratorDataSet.EVENTOUTPUTRow() = administratordataset.EVENTOUTPUT.Select
        ' The new id follows the same rule as the other add handlers: 1 on an empty table,
        ' otherwise the last returned row's id plus one.
        Dim row As Integer
        If eventoutputrows.Length = 0 Then
            row = 1
        Else
            row = eventoutputrows(eventoutputrows.Length - 1).id + 1
        End If

        Dim eventoutputrow As belnotec.MainAdministratorDataSet.EVENTOUTPUTRow = administratordataset.EVENTOUTPUT.NewEVENTOUTPUTRow
        eventoutputrow.id = row
        eventoutputrow.eventsourceid = eventsourceid
        eventoutputrow.serverid = serverid
        eventoutputrow.deviceid = deviceid
        eventoutputrow.output = output
        eventoutputrow.pulse1 = pulse1
        eventoutputrow.pulse2 = pulse2
        eventoutputrow.objectid = objectid
        eventoutputrow.elementid = elementid
        administratordataset.EVENTOUTPUT.AddEVENTOUTPUTRow(eventoutputrow)
    End Sub

    ''' <summary>
    ''' For a regular source, adds one mail row for the given server and device. For an alarm
    ''' definition, adds one row per listed device under that device's own source id. Only the
    ''' recipient, the snapshot settings, sendonstop and smtp are written to the rows.
    ''' </summary>
    Private Sub handleeventdevicemail(ByVal eventsourceid As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal addressto As String, ByVal snapshotnumber As Short, ByVal snapshotdelay As Short, ByVal smtpserver As String, ByVal addressfrom As String, ByVal username As String, ByVal password As String, ByVal deviceids As String, ByVal sendonstop As Boolean, ByVal tls As Integer, ByVal smtp As Integer)
        ' A negative id selects the per-device branch below.
        Dim alarmdefinition As Boolean = eventsourceid < 0

        Dim eventmailrows As belnotec.MainAdministratorDataSet.EVENTMAILRow() = administratordataset.EVENTMAIL.Select
        Dim row As Integer
        If eventmailrows.Length = 0 Then
            row = 1
        Else
            ' This base id is used directly by a single insert, or counted upward in the
            ' per-device loop.
            row = eventmailrows(eventmailrows.Length - 1).id + 1
        End If

        If Not alarmdefinition Then
            Dim eventmailrow As belnotec.MainAdministratorDataSet.EVENTMAILRow = administratordataset.EVENTMAIL.NewEVENTMAILRow
            eventmailrow.id = row
            eventmailrow.eventsourceid = eventsourceid
            eventmailrow.serverid = serverid
            eventmailrow.deviceid = deviceid
            eventmailrow.addressto = addressto
            eventmailrow.snapshotnumber = snapshotnumber
            eventmailrow.snapshotdelay = snapshotdelay
            ' The Boolean flag is stored as the number 1 or 0 in the row.
            eventmailrow.sendonstop = If(sendonstop, 1, 0)
            eventmailrow.smtp = smtp
            administratordataset.EVENTMAIL.AddEVENTMAILRow(eventmailrow)
        Else
            Dim ids() As String = deviceids.Split(","c)
            Dim sourceid As Integer = -eventsourceid
            Dim deviceid_2 As Short
            Dim devicesource As DEVICESOURCE
            ' Both values are filled in by ParseDeviceEventSource. Only serverid_3 and
            ' devicesource are used afterwards, since device ids come from the list.
            Dim serverid_3 As Short = 0
            Dim deviceid_3 As Short = 0
            ParseDeviceEventSource(sourceid, serverid_3, deviceid_3, devicesource)
            For Each deviceidstr In ids
                Dim bval As Boolean = True
                deviceid_2 = Converter.ToShort(deviceidstr, bval)
                Dim sid As Integer = GetDeviceEventSource(serverid_3, deviceid_2, devicesource)
                Dim eventmailrow As belnotec.MainAdministratorDataSet.EVENTMAILRow = administratordataset.EVENTMAIL.NewEVENTMAILRow
                eventmailrow.id = row
                eventmailrow.eventsourceid = sid
                ' In this branch the server id comes from the parsed source, not from the serverid
                ' argument.
                eventmailrow.serverid = serverid_3
                eventmailrow.deviceid = deviceid_2
                eventmailrow.addressto = addressto
                eventmailrow.snapshotnumber = snapshotnumber
                eventmailrow.snapshotdelay = snapshotdelay
                eventmailrow.sendonstop = If(sendonstop, 1, 0)
                eventmailrow.smtp = smtp
                administratordataset.EVENTMAIL.AddEVENTMAILRow(eventmailrow)
                ' Incrementing gives each inserted row a distinct id. For example, a base of 8
                ' with deviceids "3,4" yields rows 8 and 9.
                row += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the mail handler. The ten HTTP URLs, four FTP URLs and the FTP
    ''' count, delay and name are copied unchanged into one row, or into one row per listed device
    ''' for an alarm definition.
    ''' </summary>
    Private Sub handleeventdeviceurl(ByVal eventsourceid As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal httpurl0 As String, ByVal httpurl1 As String, ByVal httpurl2 As String, ByVal httpurl3 As String, ByVal httpurl4 As String, ByVal httpurl5 As String, ByVal httpurl6 As String, ByVal httpurl7 As String, ByVal httpurl8 As String, ByVal httpurl9 As String, ByVal ftpurl0 As String, ByVal ftpurl1 As String, ByVal ftpurl2 As String, ByVal ftpurl3 As String, ByVal ftpnumber As Integer, ByVal ftpdelay As Integer, ByVal ftpname As String, ByVal deviceids As String)
        Dim alarmdefinition As Boolean = eventsourceid < 0

        Dim eventurlrows As belnotec.MainAdministratorDataSet.EVENTURLRow() = administratordataset.EVENTURL.Select
        Dim row As Integer
        If eventurlrows.Length = 0 Then
            row = 1
        Else
            ' The id is derived before branching so that both branches share one numbering rule.
            row = eventurlrows(eventurlrows.Length - 1).id + 1
        End If

        If Not alarmdefinition Then
            Dim eventurlrow As belnotec.MainAdministratorDataSet.EVENTURLRow = administratordataset.EVENTURL.NewEVENTURLRow
            eventurlrow.id = row
            eventurlrow.eventsourceid = eventsourceid
            eventurlrow.serverid = serverid
            eventurlrow.deviceid = deviceid

            eventurlrow.url0 = httpurl0
            eventurlrow.url1 = httpurl1
            eventurlrow.url2 = httpurl2
            eventurlrow.url3 = httpurl3
            eventurlrow.url4 = httpurl4
            eventurlrow.url5 = httpurl5
            eventurlrow.url6 = httpurl6
            eventurlrow.url7 = httpurl7
            eventurlrow.url8 = httpurl8
            eventurlrow.url9 = httpurl9
            eventurlrow.ftpurl0 = ftpurl0
            eventurlrow.ftpurl1 = ftpurl1
            eventurlrow.ftpurl2 = ftpurl2
            eventurlrow.ftpurl3 = ftpurl3
            eventurlrow.ftpnumber = ftpnumber
            eventurlrow.ftpdelay = ftpdelay
            eventurlrow.ftpname = ftpname
            administratordataset.EVENTURL.AddEVENTURLRow(eventurlrow)
        Else
            Dim ids() As String = deviceids.Split(","c)
            Dim sourceid As Integer = -eventsourceid
            Dim deviceid_2 As Short
            Dim devicesource As DEVICESOURCE
            Dim serverid_3 As Short = 0
            Dim deviceid_3 As Short = 0
            ' As in the mail handler, the negated id yields the server and device source shared by
            ' every listed device.
            ParseDeviceEventSource(sourceid, serverid_3, deviceid_3, devicesource)
            For Each deviceidstr In ids
                Dim bval As Boolean = True
                deviceid_2 = Converter.ToShort(deviceidstr, bval)
                ' Each device's rows are stored under its own source id, not under the alarm
                ' definition's id.
                Dim sid As Integer = GetDeviceEventSource(serverid_3, deviceid_2, devicesource)
                Dim eventurlrow As belnotec.MainAdministratorDataSet.EVENTURLRow = administratordataset.EVENTURL.NewEVENTURLRow
                eventurlrow.id = row
                eventurlrow.eventsourceid = sid
                eventurlrow.serverid = serverid_3
                eventurlrow.deviceid = deviceid_2
                eventurlrow.url0 = httpurl0
                eventurlrow.url1 = httpurl1
                eventurlrow.url2 = httpurl2
                eventurlrow.url3 = httpurl3
                eventurlrow.url4 = httpurl4
                eventurlrow.url5 = httpurl5
                eventurlrow.url6 = httpurl6
                eventurlrow.url7 = httpurl7
                eventurlrow.url8 = httpurl8
                eventurlrow.url9 = httpurl9
                eventurlrow.ftpurl0 = ftpurl0
                eventurlrow.ftpurl1 = ftpurl1
                eventurlrow.ftpurl2 = ftpurl2
                eventurlrow.ftpurl3 = ftpurl3
                eventurlrow.ftpnumber = ftpnumber
                eventurlrow.ftpdelay = ftpdelay
                eventurlrow.ftpname = ftpname
                administratordataset.EVENTURL.AddEVENTURLRow(eventurlrow)
                ' This keeps the ids consecutive across the rows added in this call.
                row += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends a single reset row holding the resetline text for the given server and device, with
    ''' eventsourceid stored as passed.
    ''' </summary>
    Private Sub handleeventdevicereset(ByVal eventsourceid As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal resetline As String, ByVal deviceids As String)
        Dim eventresetrows As belnotec.MainAdministratorDataSet.EVENTRESETRow() = administratordataset.EVENTRESET.Select
        Dim row As Integer
        If eventresetrows.Length = 0 Then
            row = 1
        Else
            ' The id is 1 on an empty table, otherwise one more than the last returned row's id.
            row = eventresetrows(eventresetrows.Length - 1).id + 1
        End If

        Dim eventresetrow As belnotec.MainAdministratorDataSet.EVENTRESETRow = administratordataset.EVENTRESET.NewEVENTRESETRow
        eventresetrow.id = row
        eventresetrow.eventsourceid = eventsourceid
        eventresetrow.serverid = serverid
        eventresetrow.deviceid = deviceid
        eventresetrow.resetline = resetline
        administratordataset.EVENTRESET.AddEVENTRESETRow(eventresetrow)
    End Sub

    ''' <summary>
    ''' For a regular source, builds one EVENTDEVICES row per entry of the parallel lists, with
    ''' position following list order. For an alarm definition, inserts one row at the top position
    ''' of each listed device's own source.
    ''' </summary>
    Private Sub handleeventdeviceadd(ByVal eventsourceid As Integer, ByVal servers As String, ByVal devices As String, ByVal alarmviews As String, ByVal recordviews As String, ByVal deviceids As String, ByVal lockdatas As String)
        Dim alarmdefinition As Boolean = eventsourceid < 0
        ' The lists are read index by index in the loop below, so each one must have at least as
        ' many entries as the server list.
        Dim serverstr() As String = StringHelper.SafeSplit(0, servers)
        Dim devicestr() As String = StringHelper.SafeSplit(0, devices)
        Dim alarmviewstr() As String = StringHelper.SafeSplit(0, alarmviews)
        Dim recordviewstr() As String = StringHelper.SafeSplit(0, recordviews)
        Dim lockdatastr() As String = StringHelper.SafeSplit(0, lockdatas)
        Dim bval As Boolean
        If Not alarmdefinition Then
            ' Entry i of every list describes the same device. Position is i+1, so the first entry
            ' gets position 1.
            For i As Integer = 0 To UBound(serverstr)
                bval = True
                Dim serverid As Short = Converter.ToShort(serverstr(i), bval)
                bval = True
                ' Each conversion starts with bval set to True, matching the pattern used
                ' elsewhere in this class.
                Dim deviceid As Short = Converter.ToShort(devicestr(i), bval)
                bval = True
                Dim alarmview As Integer = Converter.ToInteger(alarmviewstr(i), bval)
                bval = True
                Dim recordview As Integer = Converter.ToInteger(recordviewstr(i), bval)
                Dim lockdata As String = lockdatastr(i)

                Dim eventdevicesrow As belnotec.MainAdministratorDataSet.EVENTDEVICESRow = administratordataset.EVENTDEVICES.NewEVENTDEVICESRow
                eventdevicesrow.eventsourceid = eventsourceid
                eventdevicesrow.position = CShort(i + 1)
                eventdevicesrow.serverid = serverid
                eventdevicesrow.deviceid = deviceid
                eventdevicesrow.alarmview = alarmview
                eventdevicesrow.recordview = recordview
                eventdevicesrow.lockdata = lockdata
                ' No id is assigned to this row, unlike the rows built by the other add handlers.
                administratordataset.EVENTDEVICES.AddEVENTDEVICESRow(eventdevicesrow)
            Next
        Else
            ' Only the first alarmview, recordview and lockdata entries are read. Every listed
            ' device receives those same values.
            Dim ids() As String = deviceids.Split(","c)
            Dim sourceid As Integer = -eventsourceid
            Dim serverid_2 As Short
            Dim deviceid_2 As Short
            Dim devicesource As DEVICESOURCE
            Dim deviceid_3 As Short = 0
            ' Only the server id and device source from the parse are used later. deviceid_3
            ' receives the parsed device but is not read afterwards.
            ParseDeviceEventSource(sourceid, serverid_2, deviceid_3, devicesource)

            bval = True
            Dim alarmview As Integer = Converter.ToInteger(alarmviewstr(0), bval)
            bval = True
            Dim recordview As Integer = Converter.ToInteger(recordviewstr(0), bval)
            Dim lockdata As String = lockdatastr(0)

            For Each deviceidstr In ids
                bval = True
                deviceid_2 = Converter.ToShort(deviceidstr, bval)
                ' The new row belongs to this device's own source, so positions are adjusted
                ' within that source only.
                Dim sid As Integer = GetDeviceEventSource(serverid_2, deviceid_2, devicesource)
                ' Existing rows are sorted by position, and each is set to its index plus 2, which
                ' moves them all down one place. For example, positions 1 and 2 become 2 and 3,
                ' which frees position 1 for the new row.
                Dim eventdevicerows As belnotec.MainAdministratorDataSet.EVENTDEVICESRow() = administratordataset.EVENTDEVICES.Select("eventsourceid=" & Converter.ToString(sid), "[position]")
                For i As Integer = eventdevicerows.Length - 1 To 0 Step -1
                    eventdevicerows(i).position = CShort(i + 2)
                Next

                Dim eventdevicesrow As belnotec.MainAdministratorDataSet.EVENTDEVICESRow = administratordataset.EVENTDEVICES.NewEVENTDEVICESRow
                eventdevicesrow.eventsourceid = sid
                ' The new device is always placed first in the source's list.
                eventdevicesrow.position = 1
                eventdevicesrow.serverid = serverid_2
                eventdevicesrow.deviceid = deviceid_2
                eventdevicesrow.alarmview = alarmview
                eventdevicesrow.recordview = recordview
                eventdevicesrow.lockdata = lockdata
                administratordataset.EVENTDEVICES.AddEVENTDEVICESRow(eventdevicesrow)
            Next
        End If

    End Sub
End Class
