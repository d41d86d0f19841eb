' Gathers shared helpers used across the program: packing and unpacking integer event source ids
' for devices, external objects and time sources, deriving IPv4 multicast groups and port offsets
' per device stream, checking RSA-signed license keys, building media type byte blocks, and small
' parsing, file, logging and random utilities. Every member is Shared, so the class is used
' without an instance. Two AutoResetEvent objects act as process-wide locks: one serializes
' LogToFile, the other guards the single cryptographic generator behind the Random methods.
' Dispose releases that generator, so it belongs after the last random request. The
' Get*EventSource encoders and the Parse*EventSource decoders must be kept in step, because the
' Is* checks tell the three kinds apart purely by numeric range.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading

Imports solrenor
Imports pelverex
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Security
Imports System.Security.Authentication

Public Class CommonShared
    'SYSTEM section
    Public Shared UnixDate As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' Read once when the class is first used; later changes to the processor count are not
    ''' reflected.
    ''' </summary>
    Public Shared CPUCount As Integer = Environment.ProcessorCount
    Public Shared DiagPath As String = ""

    'MTS section
    ''' <summary>
    ''' Bit 7 of a byte: the RTP version 2 bits of the first header byte.
    ''' </summary>
    Public Const B10000000 As Byte = &H80
    Public Const MAXSERVERS As Integer = 9999
    Public Const MAXFULLSERVERS As Integer = 999
    ''' <summary>
    ''' Servers with ids below 1000 get this many device slots in the event source encoding; servers
    ''' from 1000 up use MAXDEVICESPERSERVERREAL3 instead.
    ''' </summary>
    Public Const MAXDEVICESPERSERVERBASE As Integer = 999
    Public Const MAXDEVICESPERSERVERREAL1 As Integer = 256
    Public Const MAXDEVICESPERSERVERREAL2 As Integer = 200
    Public Const MAXDEVICESPERSERVERREAL3 As Integer = 128
    ''' <summary>
    ''' Width of the per-device source field in device event ids: every device occupies 256
    ''' consecutive values.
    ''' </summary>
    Public Const MAXDEVICESOURCES As Integer = 256
    Public Const MAXDEVICECUSTOMSOURCES As Integer = 100
    Public Const MAXOBJECTS As Integer = 10000
    ''' <summary>
    ''' Object ids are multiplied by MAXELEMENTS + 1 = 100 when external event ids are built, so
    ''' element ids must stay within 0 to 99.
    ''' </summary>
    Public Const MAXELEMENTS As Integer = 99
    ''' <summary>
    ''' Time event ids reserve 250 values per server; ParseTimeEventSource expects time ids from 1
    ''' to 250.
    ''' </summary>
    Public Const MAXTIMESOURCESPERSERVER As Integer = 250
    Public Const MAXINPUTS As Integer = 8
    Public Const MAXOUTPUTS As Integer = 8
    Public Const MAXUSERGROUPS As Integer = 2000
    Public Const MAXFACEGROUPS As Integer = 1000

    Public Const STARTRTPPORT As Integer = 22200

    'USER section
    Public Const DEFAULTUSERPERMISSIONS450 As String = "11111101110011111001111000010"
    ''' <summary>
    ''' Each longer default repeats the previous string and appends characters, so existing
    ''' positions keep their values and new positions are added only at the end.
    ''' </summary>
    Public Const DEFAULTUSERPERMISSIONS460 As String = "1111110111001111100111100001011"
    Public Const DEFAULTUSERPERMISSIONS501 As String = "11111101110011111001111000010110"
    Public Const DEFAULTUSERPERMISSIONS504 As String = "111111011100111110011110000101100"
    Public Const DEFAULTUSERPERMISSIONS510 As String = "1111110111001111100111100001011000"
    Public Const DEFAULTUSERPERMISSIONS513 As String = "11111101110011111001111000010110000"
    Public Const DEFAULTUSERPERMISSIONS515 As String = "111111011100111110011110000101100000"
    Public Const DEFAULTUSERPERMISSIONS517 As String = "1111110111001111100111100001011000000"
    Public Const DEFAULTUSERPERMISSIONS2411 As String = "11111101110011111001111000010110000000"
    Public Const DEFAULTUSERPERMISSIONS2421 As String = "111111011100111110011110000101100000000"

    'DEVICE section
    Public Const DEFAULTDEVICEPERMISSIONS450 As String = "111111111010010"
    ''' <summary>
    ''' As with the user defaults, each device default is the previous string with characters
    ''' appended at the end.
    ''' </summary>
    Public Const DEFAULTDEVICEPERMISSIONS460 As String = "11111111101001011"
    Public Const DEFAULTDEVICEPERMISSIONS504 As String = "111111111010010110"
    Public Const DEFAULTDEVICEPERMISSIONS517 As String = "1111111110100101100"

    'NA section
    Public Const NANUMERIC As Integer = -2147483648
    ''' <summary>
    ''' NANUMERIC above equals Integer.MinValue, the smallest Integer, so it cannot collide with any
    ''' non-negative value.
    ''' </summary>
    Public Const NASTRING As String = "##NA"

    'LICENSE section
    Private Const VIDEOINFOSIZE As Integer = 88
    ''' <summary>
    ''' Lengths of the blocks built by CreateLongMediaTypeData and CreateShortMediaTypeData; the 88
    ''' above is the length of the trailing block written from offset 64 of the long form, which
    ''' ends exactly at 152.
    ''' </summary>
    Private Const MEDIATYPELONGDATASIZE As Integer = 152
    Private Const MEDIATYPESHORTDATASIZE As Integer = 10
    ''' <summary>
    ''' Written at offset 0 of the long media type block; the GUID on the next line goes at offset
    ''' 44.
    ''' </summary>
    Private Shared mediatypevideoguid As New Guid(CType(1935960438, UInteger), CType(0, UShort), CType(16, UShort), CType(128, Byte), CType(0, Byte), CType(0, Byte), CType(170, Byte), CType(0, Byte), CType(56, Byte), CType(155, Byte), CType(113, Byte))
    Private Shared videoinfoguid As New Guid(CType(89694080, UInteger), CType(50006, UShort), CType(4558, UShort), CType(191, Byte), CType(1, Byte), CType(0, Byte), CType(170, Byte), CType(0, Byte), CType(85, Byte), CType(89, Byte), CType(90, Byte))
    ''' <summary>
    ''' A decoded main key is 12 data bytes plus a 128-byte signature; an add-on key is 16 data
    ''' bytes plus the same 128-byte signature.
    ''' </summary>
    Public Const LICENSEKEYSIZE As Integer = 140
    Public Const LICENSEKEYSIZEADD As Integer = 144
    ''' <summary>
    ''' Reserved password value that IsPasswordCompatibleWithPolicy accepts regardless of length or
    ''' strength when the caller allows reserved values.
    ''' </summary>
    Public Const AUTOLOGINPLACE As String = "auto-tobeloaded-123"

    'EVENTS section
    Public Const EVENTRESETINTERVAL As Integer = 20

    ''' <summary>
    ''' The event source id space is split by range: 1 to 1,000,000,000 is device, above that up to
    ''' 1,100,000,000 is external, and anything higher is time.
    ''' </summary>
    Private Const EXTERNALEVENTOFFSET As Integer = 1000000000
    Private Const TIMEEVENTOFFSET As Integer = 1100000000

    'OTHERS section
    Public Const NEURALPIXELOFFSET As Integer = 2000
    Public Const ATEASVASTREAMOFFSET As Integer = 100

    ''' <summary>
    ''' Created signaled, so the first WaitOne passes; LogToFile sets it again on every return path,
    ''' which turns it into a lock across threads.
    ''' </summary>
    Shared loghandle As New AutoResetEvent(True)

    'crypto random number generator
    Shared globalrandom As RandomNumberGenerator = RandomNumberGenerator.Create()
    'mutex to protect the generator
    Shared globalrandomhandle As New AutoResetEvent(True)

    ''' <summary>
    ''' Releases the shared generator; any Random method called afterwards works on a disposed
    ''' object.
    ''' </summary>
    Public Shared Sub Dispose()
        globalrandom.Dispose()
    End Sub

    ''' <summary>
    ''' Accepts only non-negative numbers. A parse failure returns False with result 0, as TryParse
    ''' leaves it, and a negative value is reset to 0 and also returns False. The Integer and Long
    ''' overloads below follow the same rule.
    ''' </summary>
    Public Shared Function ParseValue(ByVal input As String, ByRef result As Short) As Boolean
        If Not Short.TryParse(input, result) Then Return False
        If result < 0 Then result = 0 : Return False
        Return True
    End Function
    Public Shared Function ParseValue(ByVal input As String, ByRef result As Integer) As Boolean
        If Not Integer.TryParse(input, result) Then Return False
        If result < 0 Then result = 0 : Return False
        Return True
    End Function
    Public Shared Function ParseValue(ByVal input As String, ByRef result As Long) As Boolean
        If Not Long.TryParse(input, result) Then Return False
        If result < 0 Then result = 0 : Return False
        Return True
    End Function

    ''' <summary>
    ''' Appends one timestamped line to log.txt inside path and creates the folder if needed. The
    ''' path is joined by plain concatenation, so it must end with a directory separator. Any
    ''' failure drops the message silently.
    ''' </summary>
    Public Shared Sub LogToFile(ByVal path As String, ByVal message As String)
        ' Held until the end so that two threads never open log.txt at once; each early return
        ' below sets it again first.
        loghandle.WaitOne()
        Dim logwriter As StreamWriter

        'check if the directory exists
        If Directory.Exists(path) = False Then
            Try
                Directory.CreateDirectory(path)
            Catch ex As Exception
                loghandle.Set()
                Return
            End Try
        End If

        Try
            logwriter = New StreamWriter(path & "log.txt", True)
        Catch ex As Exception
            loghandle.Set()
            Return
        End Try

        ' The prefix uses local time in day.month.year order with a 24-hour clock and seconds.
        message = Format(Now, "dd.MM.yyyy HH:mm:ss") & " " & message

        Try
            logwriter.WriteLine(message)
        Catch ex As Exception
        End Try

        ' The writer is opened and closed on each call, so nothing stays open between messages.
        Try
            logwriter.Close()
        Catch ex As Exception
        End Try
        loghandle.Set()
    End Sub

#Region "GetMulticast"
    ''' <summary>
    ''' Returns two IPv4 multicast addresses for one device stream. Main streams (index 0) reserve
    ''' three consecutive offsets per device in three bands: devices 1 to 328 from 239.194, 329 to
    ''' 400 from 239.139, and above 400 from 239.1. Other streams reserve two offsets per device
    ''' from 239.76. In either case only the first two offsets are returned.
    ''' </summary>
    Public Shared Function GetMulticastAddressesIPv4(ByVal serverid As Short, ByVal deviceid As Short, ByVal streamindex As Integer) As String()
        Dim result(1) As String

        If streamindex = 0 Then
            If deviceid <= 328 Then
                For i As Integer = 0 To 1
                    result(i) = getmulticastaddressipv4core(194, (serverid - 1) * 328 * 3 + (deviceid - 1) * 3 + i)
                Next
            ElseIf deviceid <= 400 Then
                For i As Integer = 0 To 1
                    ' Device ids are rebased to 1 at 329, so server 1, device 329 maps to offset 0
                    ' of the 139 band.
                    result(i) = getmulticastaddressipv4core(139, (serverid - 1) * 72 * 3 + (deviceid - 328 - 1) * 3 + i)
                Next
            Else
                For i As Integer = 0 To 1
                    ' Each server owns 1599 devices times 3 offsets in this band.
                    result(i) = getmulticastaddressipv4core(1, (serverid - 1) * 1599 * 3 + (deviceid - 400 - 1) * 3 + i)
                Next
            End If
        Else
            For i As Integer = 0 To 1
                ' Every stream other than index 0 uses this band with the same formula, so two
                ' different non-zero stream indexes of one device get the same addresses.
                result(i) = getmulticastaddressipv4core(76, (serverid - 1) * 999 * 2 + (deviceid - 1) * 2 + i)
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Turns a linear offset into the last three octets. The lower two octets each run from 1 to
    ''' 254, so 0 and 255 never appear, and the second octet is start plus the number of whole
    ''' 254*254 blocks. Example: offset 300 gives second octet start, third 300\254+1 = 2 and fourth
    ''' 300-254+1 = 47.
    ''' </summary>
    Private Shared Function getmulticastaddressipv4core(ByVal start As Integer, ByVal offset As Integer) As String
        Dim one As Integer = 239
        Dim two As Integer
        Dim three As Integer
        Dim four As Integer

        ' Two integer divisions equal one division by 254*254 = 64516, which counts the whole
        ' blocks of third and fourth octet pairs.
        two = offset \ 254 \ 254
        two += start

        three = offset - (two - start) * 254 * 254
        three \= 254
        three += 1

        four = offset - (two - start) * 254 * 254 - (three - 1) * 254
        four += 1

        Return Converter.ToString(one) & "." & Converter.ToString(two) & "." & Converter.ToString(three) & "." & Converter.ToString(four)
    End Function

    ''' <summary>
    ''' Stream 0 spaces devices 3 apart, other streams space them 2 apart from 4000, and streamfps
    ''' is then added. Example: device 5 with fps 1 gives 16 on stream 0 and 4011 otherwise.
    ''' streamfps must stay below the spacing (0-2 or 0-1) so that offsets of neighbouring devices
    ''' do not overlap.
    ''' </summary>
    Public Shared Function GetMulticastPortOffset(ByVal deviceid As Short, ByVal streamindex As Integer, ByVal streamfps As Integer) As Integer
        If streamindex = 0 Then
            Return deviceid * 3 + streamfps
        Else
            Return 4000 + deviceid * 2 + streamfps
        End If
    End Function
#End Region

    ''' <summary>
    ''' Compares count bytes element by element and stops at the first difference; count 0 returns
    ''' True, and ranges past either array's end throw.
    ''' </summary>
    Public Shared Function CompareBuffers(ByVal source As Byte(), ByVal sourcestart As Integer, ByVal destination As Byte(), ByVal destinationstart As Integer, ByVal count As Integer) As Boolean
        For i As Integer = 0 To count - 1
            If source(sourcestart + i) <> destination(destinationstart + i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Packs server, device and source into one id. Servers below 1000 use 999 device slots of 256
    ''' sources each; from 1000 on, servers are rebased to 0 and use 128 slots above 260,000,000.
    ''' Example: server 2, device 3, source 4 gives 255,744 + 512 + 4 = 256,260. The lower band
    ''' peaks at 255,488,255, below 260,000,000, which is what lets ParseDeviceEventSource pick the
    ''' band.
    ''' </summary>
    Public Shared Function GetDeviceEventSource(ByVal serverid As Short, ByVal deviceid As Short, ByVal devicesourceid As DEVICESOURCE) As Integer
        If serverid < MAXFACEGROUPS Then
            Return ((serverid - 1) * MAXDEVICESPERSERVERBASE * MAXDEVICESOURCES) + ((deviceid - 1) * MAXDEVICESOURCES) + devicesourceid
        Else
            Return 260000000 + ((serverid - MAXFACEGROUPS) * MAXDEVICESPERSERVERREAL3 * MAXDEVICESOURCES) + ((deviceid - 1) * MAXDEVICESOURCES) + devicesourceid
        End If
    End Function

    ''' <summary>
    ''' Example: object 7, element 3 gives 1,000,000,703; element ids above 99 would spill into the
    ''' next object.
    ''' </summary>
    Public Shared Function GetExternalEventSource(ByVal objectid As Integer, ByVal elementid As Integer) As Integer
        Return (objectid * (MAXELEMENTS + 1)) + elementid + EXTERNALEVENTOFFSET
    End Function

    ''' <summary>
    ''' Example: server 2, time 250 gives 250 + 250 + 1,100,000,000 = 1,100,000,500.
    ''' </summary>
    Public Shared Function GetTimeEventSource(ByVal serverid As Short, ByVal timeid As Integer) As Integer
        Return ((serverid - 1) * MAXTIMESOURCESPERSERVER) + timeid + TIMEEVENTOFFSET
    End Function


    ''' <summary>
    ''' The range checks mirror the offsets. The value 1,000,000,000 itself (object 0, element 0)
    ''' falls in the device range, and 0 (server 1, device 1, source 0) falls in no range at all.
    ''' </summary>
    Public Shared Function IsEventSourceDevice(ByVal eventsourceid As Integer) As Boolean
        Return (eventsourceid > 0) And (eventsourceid <= EXTERNALEVENTOFFSET)
    End Function

    Public Shared Function IsEventSourceExternal(ByVal eventsourceid As Integer) As Boolean
        Return (eventsourceid > EXTERNALEVENTOFFSET) And (eventsourceid <= TIMEEVENTOFFSET)
    End Function

    Public Shared Function IsEventSourceTime(ByVal eventsourceid As Integer) As Boolean
        Return (eventsourceid > TIMEEVENTOFFSET)
    End Function


    ''' <summary>
    ''' Inverse of GetDeviceEventSource, choosing the band by the same 260,000,000 boundary.
    ''' Example: 256,260 \ 255,744 = 1 gives server 2; the remainder 516 gives device 516\256+1 = 3
    ''' and source 4.
    ''' </summary>
    Public Shared Sub ParseDeviceEventSource(ByVal eventsourceid As Integer, ByRef serverid As Short, ByRef deviceid As Short, ByRef devicesourceid As DEVICESOURCE)
        Dim temp_serverid As Integer
        Dim temp_deviceid As Integer
        Dim temp_devicesourceid As Integer

        If eventsourceid < 260000000 Then
            temp_serverid = eventsourceid \ (MAXDEVICESPERSERVERBASE * MAXDEVICESOURCES)
            Dim temp As Integer = eventsourceid - (temp_serverid * MAXDEVICESPERSERVERBASE * MAXDEVICESOURCES)
            temp_deviceid = temp \ MAXDEVICESOURCES
            temp_devicesourceid = temp - (temp_deviceid * MAXDEVICESOURCES)
            serverid = temp_serverid + 1
            deviceid = temp_deviceid + 1
            devicesourceid = temp_devicesourceid
        Else
            ' In the upper band servers are counted from 1000, matching the encoder's subtraction
            ' of MAXFACEGROUPS.
            eventsourceid -= 260000000
            temp_serverid = eventsourceid \ (MAXDEVICESPERSERVERREAL3 * MAXDEVICESOURCES)
            Dim temp As Integer = eventsourceid - (temp_serverid * MAXDEVICESPERSERVERREAL3 * MAXDEVICESOURCES)
            temp_deviceid = temp \ MAXDEVICESOURCES
            temp_devicesourceid = temp - (temp_deviceid * MAXDEVICESOURCES)
            serverid = temp_serverid + 1000
            deviceid = temp_deviceid + 1
            devicesourceid = temp_devicesourceid
        End If
    End Sub

    ''' <summary>
    ''' Example: 1,000,000,703 gives temp 703, then object 7 and element 3.
    ''' </summary>
    Public Shared Sub ParseExternalEventSource(ByVal eventsourceid As Integer, ByRef objectid As Integer, ByRef elementid As Integer)
        Dim temp As Integer = eventsourceid - EXTERNALEVENTOFFSET
        objectid = temp \ (MAXELEMENTS + 1)
        elementid = temp - (objectid * (MAXELEMENTS + 1))
    End Sub

    Public Shared Sub ParseTimeEventSource(ByVal eventsourceid As Integer, ByRef serverid As Short, ByRef timeid As Integer)
        Dim temp As Integer = eventsourceid - TIMEEVENTOFFSET
        ' Subtracting 1 before dividing keeps time ids 1 to 250 with one server; an id encoded
        ' with time id 0 would decode as time 250 of the previous server. Example: temp 500 gives
        ' 499\250 = 1, so server 2 and time 500-250 = 250.
        Dim temp_serverid = (temp - 1) \ MAXTIMESOURCESPERSERVER
        serverid = temp_serverid + 1
        timeid = temp - (temp_serverid * MAXTIMESOURCESPERSERVER)
    End Sub


    ''' <summary>
    ''' Compares dotted versions. It returns 0 when the strings are identical and 2 when the system
    ''' version is higher. Otherwise it returns 1, which covers a higher client version and also
    ''' versions that are numerically equal but written differently, such as 1.2.3 and 1.2.03. Only
    ''' the first three parts count; fewer than three parts or a non-numeric part throws.
    ''' </summary>
    Public Shared Function CheckVersion(ByVal systemversion As String, ByVal version As String) As Integer
        If systemversion = version Then Return 0

        Dim systemsplit() As String = systemversion.Split(CType(".", Char))
        Dim clientsplit() As String = version.Split(CType(".", Char))
        Dim systemnumbers(2) As Long
        Dim clientnumbers(2) As Long

        For i As Integer = 0 To 2
            systemnumbers(i) = CType(systemsplit(i), Long)
            clientnumbers(i) = CType(clientsplit(i), Long)
        Next

        ' Each part gets four decimal digits, for example 1.2.3 becomes 100,020,003; parts of
        ' 10000 or more overlap the next field.
        Dim systemversioncombined As Long = systemnumbers(0) * 10000 * 10000 + systemnumbers(1) * 10000 + systemnumbers(2)
        Dim clientversioncombined As Long = clientnumbers(0) * 10000 * 10000 + clientnumbers(1) * 10000 + clientnumbers(2)

        If systemversioncombined > clientversioncombined Then Return 2
        Return 1
    End Function

    ''' <summary>
    ''' Creates or opens a named mutex whose access rule grants the world SID, meaning every
    ''' account, full control, so processes running under different accounts can open it. The
    ''' calling thread does not own it initially.
    ''' </summary>
    Public Shared Function CreateNeutralMutex(ByVal name As String) As Mutex
        Dim mao As New MutexAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), MutexRights.FullControl, AccessControlType.Allow)
        Dim sa As New MutexSecurity()
        sa.AddAccessRule(mao)

        Dim onlycreated As Boolean

        Return New Mutex(False, name, onlycreated, sa)
    End Function

    ''' <summary>
    ''' Null, empty, or any character outside 0-9 and A-F in either case returns False.
    ''' </summary>
    Public Shared Function IsHex(ByVal input As String) As Boolean
        If input Is Nothing OrElse input = "" Then Return False

        Dim bigInput As String = input.ToUpperInvariant
        For i As Integer = 0 To bigInput.Length - 1
            Select Case bigInput.Chars(i)
                Case "0"c To "9"c, "A"c To "F"c
                Case Else : Return False
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Converts the two hex characters at startindex into one byte, high nibble first; for example
    ''' "3f" gives 3*16+15 = 63. Non-hex characters are not rejected because Val yields 0 for them,
    ''' so check with IsHex first. Fewer than two characters from startindex throws.
    ''' </summary>
    Public Shared Function FromHex(ByVal input As String, Optional ByVal startindex As Integer = 0) As Byte
        Dim first As Integer
        Dim second As Integer

        Dim c0 As Char = Char.ToUpperInvariant(input.Chars(startindex))
        Dim c1 As Char = Char.ToUpperInvariant(input.Chars(startindex + 1))

        Select Case c0
            Case "A"c : first = 10
            Case "B"c : first = 11
            Case "C"c : first = 12
            Case "D"c : first = 13
            Case "E"c : first = 14
            Case "F"c : first = 15
            Case Else : first = Val(c0)
        End Select
        Select Case c1
            Case "A"c : second = 10
            Case "B"c : second = 11
            Case "C"c : second = 12
            Case "D"c : second = 13
            Case "E"c : second = 14
            Case "F"c : second = 15
            Case Else : second = Val(c1)
        End Select

        Return CType(first * 16 + second, Byte)
    End Function


    ''' <summary>
    ''' Reads a Windows file time (100-nanosecond units since 1601 UTC) and converts it to local
    ''' time. The date is packed as year*65536 + month*256 + day, so packed days compare in calendar
    ''' order.
    ''' </summary>
    Public Shared Sub ConvertTimestamp(ByVal timestamp As Long, ByRef day As Integer, ByRef hour As Integer, ByRef minute As Integer)
        Dim data As DateTime = DateTime.FromFileTimeUtc(timestamp)
        data = data.ToLocalTime

        day = data.Year << 16
        day = day Or (data.Month << 8)
        day = day Or data.Day

        hour = data.Hour
        minute = data.Minute
    End Sub

    ''' <summary>
    ''' Same as the overload above, with seconds added.
    ''' </summary>
    Public Shared Sub ConvertTimestamp(ByVal timestamp As Long, ByRef day As Integer, ByRef hour As Integer, ByRef minute As Integer, ByRef second As Integer)
        Dim data As DateTime = DateTime.FromFileTimeUtc(timestamp)
        data = data.ToLocalTime

        day = data.Year << 16
        day = day Or (data.Month << 8)
        day = day Or data.Day

        hour = data.Hour
        minute = data.Minute
        second = data.Second
    End Sub

    ''' <summary>
    ''' Packs the given value as it stands, with no zone conversion, in the same year/month/day
    ''' layout as ConvertTimestamp.
    ''' </summary>
    Public Shared Sub ConvertLocalDate(ByVal localdate As DateTime, ByRef day As Integer, ByRef hour As Integer, ByRef minute As Integer)
        day = localdate.Year << 16
        day = day Or (localdate.Month << 8)
        day = day Or localdate.Day

        hour = localdate.Hour
        minute = localdate.Minute
    End Sub

    ''' <summary>
    ''' Same as the overload above, with seconds added.
    ''' </summary>
    Public Shared Sub ConvertLocalDate(ByVal localdate As DateTime, ByRef day As Integer, ByRef hour As Integer, ByRef minute As Integer, ByRef second As Integer)
        day = localdate.Year << 16
        day = day Or (localdate.Month << 8)
        day = day Or localdate.Day

        hour = localdate.Hour
        minute = localdate.Minute
        second = localdate.Second
    End Sub



    Public Shared Function GetLicensedNumber(ByVal serverdataset As MainServerDataSet, ByVal version As Integer, Optional ByRef isabwsfree As Boolean = False) As Integer
        Dim addresslist As New Dictionary(Of String, List(Of Integer))
        Dim presentcount As Integer
        Dim abwscount As Integer

        For i As Integer = 0 To serverdataset.DEVICES.Count - 1
            Dim baseaddress As String = serverdataset.DEVICES(i).address.ToLowerInvariant

            'check if address is abws
            If baseaddress.StartsWith("abws://") Then
                'it must not be counted
                abwscount += 1
                Continue For
            End If

            If version > 0 Then baseaddress = GetBaseAddress(baseaddress)

            If version > 1 Then
                ' From version 2 on, a usessl value other than 0 or 443 is appended like a port,
                ' so the same host reached on a different TLS port counts separately.
                Dim tl As Integer = serverdataset.DEVICES(i).usessl
                If tl > 0 AndAlso tl <> 443 Then
                    baseaddress &= ":" & Converter.ToString(tl)
                End If
            End If

            Dim port As Short = serverdataset.DEVICES(i).port
            ' From version 3 on, every port becomes 1, so each distinct base address counts once
            ' regardless of its port.
            If version > 2 Then port = 1

            If addresslist.ContainsKey(baseaddress) Then
                If Not addresslist.Item(baseaddress).Contains(port) Then
                    addresslist.Item(baseaddress).Add(port)
                    presentcount += 1
                End If
            Else
                addresslist.Add(baseaddress, New List(Of Integer))
                addresslist.Item(baseaddress).Add(port)
                presentcount += 1
            End If
        Next

        ' Example: 5 abws devices cost ((5-1)\4)+1 = 2 units, and isabwsfree is True because 5 Mod
        ' 4 = 1 leaves room in the last group. 4 devices cost 1 unit with isabwsfree False. With
        ' none, isabwsfree keeps the caller's value.
        If abwscount > 0 Then
            presentcount += (((abwscount - 1) \ 4) + 1)
            isabwsfree = (abwscount Mod 4) > 0
        End If

        Return presentcount
    End Function

    ''' <summary>
    ''' Parallel tables: index i of each flag array describes customprotocolschemes(i), so adding a
    ''' scheme means adding one entry to all four arrays. The schemes flagged special are all seven
    ''' characters long, which GetBaseAddress depends on.
    ''' </summary>
    Private Shared customprotocolschemes() As String = {"[atsm]", "rtsp://", "capt://", "abws://", "file://"}
    Private Shared customprotocolisspecial() As Integer = {0, 0, 1, 1, 1}
    Private Shared customprotocolislocked() As Integer = {0, 0, 0, 1, 0}
    Private Shared customprotocolisuser() As Integer = {1, 0, 0, 1, 0}

    Public Shared Function IsCustomProtocol(ByVal address As String) As Integer
        For i As Integer = 0 To customprotocolschemes.Length - 1
            If address.StartsWith(customprotocolschemes(i), StringComparison.OrdinalIgnoreCase) Then
                If i = 0 Then Return 1
                Return 2
            End If
        Next

        Return 0
    End Function

    Public Shared Function IsCustomProtocolSpecial(ByVal address As String) As Boolean
        For i As Integer = 0 To customprotocolschemes.Length - 1
            If customprotocolisspecial(i) = 0 Then Continue For
            If address.StartsWith(customprotocolschemes(i), StringComparison.OrdinalIgnoreCase) Then Return True
        Next

        Return False
    End Function

    Public Shared Function IsCustomProtocolLocked(ByVal address As String) As Boolean
        For i As Integer = 0 To customprotocolschemes.Length - 1
            If customprotocolislocked(i) = 0 Then Continue For
            If address.StartsWith(customprotocolschemes(i), StringComparison.OrdinalIgnoreCase) Then Return True
        Next

        Return False
    End Function

    Public Shared Function IsCustomProtocolUser(ByVal address As String) As Boolean
        For i As Integer = 0 To customprotocolschemes.Length - 1
            If customprotocolisuser(i) = 0 Then Continue For
            If address.StartsWith(customprotocolschemes(i), StringComparison.OrdinalIgnoreCase) Then Return True
        Next

        Return False
    End Function

    Public Shared Function GetBaseAddress(ByVal address As String) As String
        If IsCustomProtocolSpecial(address) Then
            Return address.Substring(7)
        ElseIf address.StartsWith("rtsp://", StringComparison.OrdinalIgnoreCase) Then
            Dim temp As String = address.Substring(7)
            Dim index As Integer = temp.IndexOf(CType("/", Char))
            If index > -1 Then temp = temp.Substring(0, index)
            Return temp
        End If

        Return address
    End Function

    ''' <summary>
    ''' ReDim replaces whatever array the caller passed with a new 152-byte block, and the block's
    ''' length is returned. Layout: GUID at 0, 0/1/1 at 32/36/40, a second GUID at 44 and the size
    ''' 88 at 60. The 88-byte block from 64 holds width and height three times (72/76, 88/92,
    ''' 116/120), the bitrate at 96 and constants elsewhere. Integers are written in machine byte
    ''' order.
    ''' </summary>
    Public Shared Function CreateLongMediaTypeData(ByRef mediatypedata As Byte(), ByVal videotype As SAMPLEVIDEOTYPE, ByVal videowidth As Integer, ByVal videoheight As Integer,
                                                   Optional ByVal bitrate As Integer = 10000000) As Integer
        ReDim mediatypedata(MEDIATYPELONGDATASIZE - 1)

        'media type setup
        Buffer.BlockCopy(mediatypevideoguid.ToByteArray(), 0, mediatypedata, 0, 16)
        ' Only one byte of the 16 bytes from offset 16 is set, so videotype must fit in a byte;
        ' the remaining bytes stay zero from ReDim.
        mediatypedata(16) = videotype
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16, 4)

        Buffer.BlockCopy(BitConverter.GetBytes(1), 0, mediatypedata, 16 + 16 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(1), 0, mediatypedata, 16 + 16 + 4 + 4, 4)

        'video subtype setup
        Buffer.BlockCopy(videoinfoguid.ToByteArray(), 0, mediatypedata, 16 + 16 + 4 + 4 + 4, 16)
        Buffer.BlockCopy(BitConverter.GetBytes(VIDEOINFOSIZE), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16, 4)

        'video info
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4, 4)

        Buffer.BlockCopy(BitConverter.GetBytes(videowidth), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(videoheight), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4, 4)

        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4, 4)

        Buffer.BlockCopy(BitConverter.GetBytes(videowidth), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(videoheight), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4, 4)

        ' The bitrate is 10,000,000 when the caller omits it.
        Buffer.BlockCopy(BitConverter.GetBytes(bitrate), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4, 4)

        Buffer.BlockCopy(BitConverter.GetBytes(0L), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(40), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8, 4)

        Buffer.BlockCopy(BitConverter.GetBytes(videowidth), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(videoheight), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4 + 4, 4)

        Buffer.BlockCopy(BitConverter.GetBytes(CType(1, Short)), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4 + 4 + 4, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(CType(24, Short)), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4 + 4 + 4 + 2, 2)

        ' Offsets 128 to 151 are written as zeros explicitly, although ReDim has already cleared
        ' them.
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4 + 4 + 4 + 2 + 2, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4 + 4 + 4 + 2 + 2 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4 + 4 + 4 + 2 + 2 + 4 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4 + 4 + 4 + 2 + 2 + 4 + 4 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4 + 4 + 4 + 2 + 2 + 4 + 4 + 4 + 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(0), 0, mediatypedata, 16 + 16 + 4 + 4 + 4 + 16 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 4 + 8 + 4 + 4 + 4 + 2 + 2 + 4 + 4 + 4 + 4 + 4, 4)

        Return MEDIATYPELONGDATASIZE
    End Function

    ''' <summary>
    ''' Compact 10-byte form: videotype as a 16-bit value at 0, width at 2 and height at 6, in
    ''' machine byte order; ParseShortMediaTypeData reads the same offsets back.
    ''' </summary>
    Public Shared Function CreateShortMediaTypeData(ByRef mediatypedata As Byte(), ByVal videotype As SAMPLEVIDEOTYPE, ByVal videowidth As Integer, ByVal videoheight As Integer) As Integer
        ReDim mediatypedata(MEDIATYPESHORTDATASIZE - 1)

        Buffer.BlockCopy(BitConverter.GetBytes(CType(videotype, Short)), 0, mediatypedata, 0, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(videowidth), 0, mediatypedata, 2, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(videoheight), 0, mediatypedata, 6, 4)

        Return MEDIATYPESHORTDATASIZE
    End Function

    ''' <summary>
    ''' Needs at least 10 bytes; the caller's array is only read, not resized.
    ''' </summary>
    Public Shared Sub ParseShortMediaTypeData(ByVal mediatypedata As Byte(), ByRef videotype As SAMPLEVIDEOTYPE, ByRef videowidth As Integer, ByRef videoheight As Integer)
        videotype = BitConverter.ToInt16(mediatypedata, 0)
        videowidth = BitConverter.ToInt32(mediatypedata, 2)
        videoheight = BitConverter.ToInt32(mediatypedata, 6)
    End Sub

    ''' <summary>
    ''' Splits a trailing :port off an address. The last colon counts only if it follows the last
    ''' ']', so bracketed IPv6 such as [::1]:8080 gives 8080 while [::1] gives 0. A port that does
    ''' not parse, is negative or exceeds 65535 returns 0 and leaves cleanaddress as the full input.
    ''' Example: host:8080 gives 8080 and host.
    ''' </summary>
    Public Shared Function GetNetworkPort(ByVal baseaddress As String, ByRef cleanaddress As String) As Integer
        cleanaddress = baseaddress

        Dim indexlast As Integer = baseaddress.LastIndexOf(CType(":", Char))
        Dim squarelast As Integer = baseaddress.LastIndexOf(CType("]", Char))

        Dim portmodificator As Boolean = False
        If indexlast > -1 Then portmodificator = ((squarelast = -1) OrElse (indexlast > squarelast))

        If portmodificator = False Then Return 0

        Dim parsedport As Integer
        If ParseValue(baseaddress.Substring(indexlast + 1), parsedport) Then
            If parsedport <= 65535 Then
                cleanaddress = baseaddress.Substring(0, indexlast)
            Else
                parsedport = 0
            End If
        End If

        Return parsedport
    End Function

    ''' <summary>
    ''' Checks a main license key and fills the outputs only when every test passes. The key is a
    ''' three-letter prefix, ATS or BTS and case-sensitive, followed by Base64 that must decode to
    ''' exactly 140 bytes: 12 data bytes followed by their 128-byte signature.
    ''' </summary>
    Public Shared Function ValidateLicenseKey(ByVal key As String, ByRef edition As Integer, ByRef devices As Integer, ByRef clients As Integer, ByRef type As String, ByRef systemid As Integer) As Boolean
        Dim xmlpublickey As String = "<RSAKeyValue><Modulus>2/wtxRpzRVKexjTjGfnN/T1EXUeCA1ZoKCzA3OEsdWUTanV0IbnmNSw6cLp1SyBHqAbqRUTEyePQE7Q0i5fZ5Bdr40BDhILhuMHPTUl49mzOcno2ngEqqzzSZaqNGnQIGB3pT/o06WHffPnsNIAvdXhAVdAhMCPhUsjqtacZ40s=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
        If key = "EMPTY" Then Return False

        Dim istrial As Boolean = key.StartsWith("ATS", StringComparison.Ordinal)
        Dim isfull As Boolean = key.StartsWith("BTS", StringComparison.Ordinal)

        If istrial = False AndAlso isfull = False Then Return False

        key = key.Substring(3)
        If key = "" Then Return False

        Dim bytes() As Byte
        Dim datapart(11) As Byte
        Dim signaturepart(MAXDEVICESPERSERVERREAL3 - 1) As Byte

        Try
            bytes = Convert.FromBase64String(key)
        Catch ex As Exception
            Return False
        End Try

        If bytes.Length <> LICENSEKEYSIZE Then Return False

        Buffer.BlockCopy(bytes, 0, datapart, 0, 12)
        ' The 128-byte signature length is taken from MAXDEVICESPERSERVERREAL3.
        Buffer.BlockCopy(bytes, 12, signaturepart, 0, MAXDEVICESPERSERVERREAL3)

        ' The first three data bytes must repeat the prefix in lowercase, which ties the signed
        ' data to the key type.
        If istrial AndAlso (datapart(0) <> Asc("a") OrElse datapart(1) <> Asc("t") OrElse datapart(2) <> Asc("s")) Then Return False
        If isfull AndAlso (datapart(0) <> Asc("b") OrElse datapart(1) <> Asc("t") OrElse datapart(2) <> Asc("s")) Then Return False

        Dim hash As Byte()
        Dim rsaverifier As RSACryptoServiceProvider

        ' The SHA-1 hash of the 12 data bytes is checked against the signature with the embedded
        ' RSA public key, so any altered data byte fails here.
        Dim hashverifier As New SHA1CryptoServiceProvider
        hash = hashverifier.ComputeHash(datapart)
        rsaverifier = New RSACryptoServiceProvider
        rsaverifier.FromXmlString(xmlpublickey)

        Dim correctversion As Boolean = rsaverifier.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA1"), signaturepart)
        hashverifier.Clear()
        rsaverifier.Clear()

        If correctversion = False Then Return False

        ' Data layout after the three marker bytes: edition at 3 (0 to 2), device count as UInt16
        ' at 4, client count as UInt16 at 6 and system id as Int32 at 8, all in machine byte
        ' order.
        If datapart(3) > 2 Then Return False

        Dim tempedition As Byte = datapart(3)
        Dim tempdevices As UShort = BitConverter.ToUInt16(datapart, 4)
        Dim tempclients As UShort = BitConverter.ToUInt16(datapart, 6)
        Dim tempsystemid As Integer = BitConverter.ToInt32(datapart, 8)

        If tempdevices < 0 OrElse tempclients < 0 Then Return False
        ' Edition 0 allows at most 16 devices and 2 clients, and edition 1 at most 64 devices;
        ' edition 2 has no limit here. A system id of 0 is refused.
        If tempedition = 0 AndAlso tempdevices > 16 Then Return False
        If tempedition = 0 AndAlso tempclients > 2 Then Return False
        If tempedition = 1 AndAlso tempdevices > 64 Then Return False
        If tempsystemid = 0 Then Return False

        type = If(istrial, "FULL", "TRIAL")
        edition = tempedition
        devices = tempdevices
        clients = tempclients
        systemid = tempsystemid

        Return True
    End Function

    ''' <summary>
    ''' Example: edition 1 with 3 clients and 20 devices gives PROFESSIONAL LB 20; an edition
    ''' outside 0 to 2 yields only the device number.
    ''' </summary>
    Public Shared Function GetLicenseText(ByVal edition As Integer, ByVal devices As Integer, ByVal clients As Integer) As String
        Dim result As String = ""

        Select Case edition
            Case 0 : result = "HOME "
            Case 1
                Select Case clients
                    Case 2 : result = "PROFESSIONAL LA "
                    Case 3 : result = "PROFESSIONAL LB "
                    Case Else : result = "PROFESSIONAL "
                End Select
            Case 2 : result = "UNLIMITED "
        End Select
        result &= Converter.ToString(devices)

        Return result
    End Function

    ''' <summary>
    ''' Checks an add-on key. addon must be three characters and is matched case-sensitively against
    ''' the start of key. The Base64 rest must then decode to 144 bytes: 16 data bytes plus a
    ''' 128-byte signature, verified as in ValidateLicenseKey.
    ''' </summary>
    Public Shared Function ValidateLicenseKeyAdd(ByVal addon As String, ByVal key As String, ByRef devices As Integer, ByRef productkey As String) As Boolean
        Dim xmlpublickey As String = "<RSAKeyValue><Modulus>2/wtxRpzRVKexjTjGfnN/T1EXUeCA1ZoKCzA3OEsdWUTanV0IbnmNSw6cLp1SyBHqAbqRUTEyePQE7Q0i5fZ5Bdr40BDhILhuMHPTUl49mzOcno2ngEqqzzSZaqNGnQIGB3pT/o06WHffPnsNIAvdXhAVdAhMCPhUsjqtacZ40s=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

        key.ToUpperInvariant()
        If key.StartsWith(addon, StringComparison.Ordinal) = False Then Return False

        key = key.Substring(3)
        If key = "" Then Return False

        Dim bytes() As Byte
        Dim datapart(15) As Byte
        Dim signaturepart(MAXDEVICESPERSERVERREAL3 - 1) As Byte

        Try
            bytes = Convert.FromBase64String(key)
        Catch ex As Exception
            Return False
        End Try

        If bytes.Length <> LICENSEKEYSIZEADD Then Return False

        Buffer.BlockCopy(bytes, 0, datapart, 0, 16)
        Buffer.BlockCopy(bytes, 16, signaturepart, 0, MAXDEVICESPERSERVERREAL3)

        addon = addon.ToLowerInvariant()
        ' Data bytes 0 to 2 must spell the add-on name in lowercase.
        If datapart(0) <> Asc(addon.Chars(0)) OrElse datapart(1) <> Asc(addon.Chars(1)) OrElse datapart(2) <> Asc(addon.Chars(2)) Then Return False

        Dim hashverifier As New SHA1CryptoServiceProvider
        Dim hash() As Byte = hashverifier.ComputeHash(datapart)
        Dim rsaverifier As New RSACryptoServiceProvider
        rsaverifier.FromXmlString(xmlpublickey)

        If rsaverifier.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA1"), signaturepart) = False Then
            hashverifier.Clear()
            rsaverifier.Clear()
            Return False
        End If

        hashverifier.Clear()
        rsaverifier.Clear()

        ' Byte 3 is the device count and must be 1 to 64. A zero count still writes 0 to devices
        ' before returning False. Bytes 4 to 7 are not read.
        If datapart(3) > 64 Then Return False

        devices = datapart(3)
        If devices = 0 Then Return False

        ' Bytes 8 to 15 become an eight-character product key, one character per byte.
        Dim keysb As New StringBuilder(16)
        For i As Integer = 0 To 7
            Dim ch As Char = Chr(datapart(8 + i))
            keysb.Append(ch)
        Next
        productkey = keysb.ToString()

        Return True
    End Function

    ''' <summary>
    ''' Mirrors the low 24 bits of systemid (bit 0 becomes bit 23 and so on), keeps the top byte and
    ''' adds ATEASOFFSET; GetInternalID undoes this. Example: systemid 1 becomes 8,388,608, and
    ''' adding 120,140,606 gives 128,529,214.
    ''' </summary>
    Public Shared Function GetATEASID(ByVal systemid As Integer) As Integer
        Const ATEASOFFSET As Integer = 120140606

        Dim systemidbytes As Byte() = BitConverter.GetBytes(systemid)
        Dim base As New BitArray(systemidbytes)
        Dim reversed As New BitArray(24)

        For i As Integer = 0 To 7
            reversed(23 - i) = base(0 + i)
            reversed(15 - i) = base(8 + i)
            reversed(7 - i) = base(16 + i)
        Next
        ' A 24-bit BitArray copies into only the first three bytes, which is why the fourth byte
        ' keeps its original value.
        reversed.CopyTo(systemidbytes, 0)

        Return ATEASOFFSET + BitConverter.ToInt32(systemidbytes, 0)
    End Function

    ''' <summary>
    ''' Subtracts the offset first, then applies the same 24-bit mirror, which is its own inverse:
    ''' 128,529,214 gives 8,388,608 and then 1.
    ''' </summary>
    Public Shared Function GetInternalID(ByVal ateasid As Integer) As Integer
        Const ATEASOFFSET As Integer = 120140606

        Dim systemidbytes As Byte() = BitConverter.GetBytes(ateasid - ATEASOFFSET)
        Dim base As New BitArray(systemidbytes)
        Dim reversed As New BitArray(24)

        For i As Integer = 0 To 7
            reversed(0 + i) = base(23 - i)
            reversed(8 + i) = base(15 - i)
            reversed(16 + i) = base(7 - i)
        Next
        reversed.CopyTo(systemidbytes, 0)

        Return BitConverter.ToInt32(systemidbytes, 0)
    End Function

    ''' <summary>
    ''' param1 is the minimum length, and param2 = 1 demands IsStrongPassword; other param2 values
    ''' skip that check. With allowreserved set, the AUTOLOGINPLACE value passes before any rule is
    ''' applied.
    ''' </summary>
    Public Shared Function IsPasswordCompatibleWithPolicy(ByVal password As String, ByVal param1 As Integer, ByVal param2 As Integer, ByVal allowreserved As Boolean) As Boolean
        If password = "" Then Return False
        If allowreserved AndAlso password = AUTOLOGINPLACE Then Return True
        If password.Length < param1 Then Return False
        If param2 = 1 AndAlso IsStrongPassword(password) = False Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Needs at least one lowercase letter, one uppercase letter and one digit as classed by the
    ''' Char methods, so letters outside ASCII count too; empty input fails.
    ''' </summary>
    Public Shared Function IsStrongPassword(ByVal password As String) As Boolean
        Dim lower As Boolean
        Dim upper As Boolean
        Dim digit As Boolean
        For i As Integer = 0 To password.Length - 1
            lower = lower OrElse Char.IsLower(password.Chars(i))
            upper = upper OrElse Char.IsUpper(password.Chars(i))
            digit = digit OrElse Char.IsDigit(password.Chars(i))
        Next

        If lower AndAlso upper AndAlso digit Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Seconds elapsed since a fixed UTC instant, multiplied by power and converted to Long; for
    ''' example 1.5 seconds with the default 100 gives 150. The result is never below 1, even when
    ''' the clock is set before that instant.
    ''' </summary>
    Public Shared Function GetInitialValue(Optional ByVal power As Integer = 100) As Long
        Dim sourcedate As New DateTime(2010, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim targetdate As DateTime = DateTime.UtcNow()
        Dim result As Long = CType(targetdate.Subtract(sourcedate).TotalSeconds * power, Long)
        If result < 1 Then result = 1
        Return result
    End Function


    ''' <summary>
    ''' Picks the first IPv4 unicast address in interface enumeration order that is neither loopback
    ''' nor link-local (169.254.x.x). It returns IPAddress.Any when there is none or enumeration
    ''' fails. Interfaces whose properties throw are skipped.
    ''' </summary>
    Public Shared Function GetDefaultIPv4Address() As System.Net.IPAddress
        Dim networkinterfaces() As NetworkInterface
        Try
            networkinterfaces = NetworkInterface.GetAllNetworkInterfaces()
        Catch ex As Exception
            Return IPAddress.Any
        End Try

        For i As Integer = 0 To networkinterfaces.Length - 1
            Dim properties As UnicastIPAddressInformationCollection

            Try
                properties = networkinterfaces(i).GetIPProperties().UnicastAddresses
            Catch ex As Exception
                Continue For
            End Try

            For Each item As UnicastIPAddressInformation In properties
                If item.Address Is Nothing Then Continue For
                If item.Address.AddressFamily <> Sockets.AddressFamily.InterNetwork Then Continue For
                If IPAddress.IsLoopback(item.Address) Then Continue For
                If item.Address.ToString().StartsWith("169.254.") Then Continue For

                Return item.Address
            Next
        Next

        Return IPAddress.Any
    End Function

    ''' <summary>
    ''' Each Random method takes globalrandomhandle before touching the generator and sets it
    ''' afterwards, so calls from several threads are serialized. Here two bytes are drawn and the
    ''' first is returned.
    ''' </summary>
    Public Shared Function RandomGetByte() As Byte
        Dim buffer(1) As Byte

        globalrandomhandle.WaitOne()
        globalrandom.GetBytes(buffer)
        globalrandomhandle.Set()

        Return buffer(0)
    End Function

    ''' <summary>
    ''' Only the low two of four bytes are filled, so on a little-endian machine the result runs
    ''' from 0 to 65535.
    ''' </summary>
    Public Shared Function RandomGetInt2() As Integer
        Dim buffer(3) As Byte

        globalrandomhandle.WaitOne()
        globalrandom.GetBytes(buffer, 0, 2)
        Dim result As Integer = BitConverter.ToInt32(buffer, 0)
        globalrandomhandle.Set()

        Return result
    End Function

    ''' <summary>
    ''' Three bytes are filled, giving 0 to 16,777,215 on a little-endian machine, because ToInt32
    ''' reads bytes 0 to 3 and byte 3 stays zero.
    ''' </summary>
    Public Shared Function RandomGetInt3() As Integer
        Dim buffer(4) As Byte

        globalrandomhandle.WaitOne()
        globalrandom.GetBytes(buffer, 0, 3)
        Dim result As Integer = BitConverter.ToInt32(buffer, 0)
        globalrandomhandle.Set()

        Return result
    End Function

    ''' <summary>
    ''' Clearing the sign bit keeps the result between 0 and Long.MaxValue.
    ''' </summary>
    Public Shared Function RandomGetInt8() As Long
        Dim buffer(7) As Byte

        globalrandomhandle.WaitOne()
        globalrandom.GetBytes(buffer, 0, 8)
        Dim result As ULong = BitConverter.ToUInt64(buffer, 0)
        globalrandomhandle.Set()

        If result > Long.MaxValue Then result = result And Long.MaxValue

        Return result
    End Function

    ''' <summary>
    ''' Returns a value from 0 to maximum - 1 without bias by rejecting draws. Example: maximum 10
    ''' gives parts 1,677,721 and max 16,777,210; the six draws from 16,777,210 up are retried, and
    ''' 16,777,209 \ 1,677,721 = 9. maximum must be 1 to 16,777,215: 0 divides by zero, and a larger
    ''' value makes max 0 so the loop never ends.
    ''' </summary>
    Public Shared Function RandomGetIntMax(ByVal maximum As Integer) As Integer
        Dim parts As Integer = 16777215 \ maximum
        Dim max As Integer = parts * maximum
        Dim value As Integer

        Do
            value = RandomGetInt3()
        Loop While value >= max

        Return value \ parts
    End Function

    ''' <summary>
    ''' Fills the whole buffer while holding the lock.
    ''' </summary>
    Public Shared Sub RandomGetBytes(ByVal buffer As Byte())
        globalrandomhandle.WaitOne()
        globalrandom.GetBytes(buffer)
        globalrandomhandle.Set()
    End Sub

    ''' <summary>
    ''' Encodes 200 random bytes as Base64, which always gives 268 characters.
    ''' </summary>
    Public Shared Function RandomGetToken() As String
        Dim buffer(MAXDEVICESPERSERVERREAL2 - 1) As Byte
        CommonShared.RandomGetBytes(buffer)
        Return Convert.ToBase64String(buffer)
    End Function

    ''' <summary>
    ''' Writes the major and minor file version of the core library that holds Integer into
    ''' version(0) and version(1). The array needs at least two elements and is left untouched if
    ''' the lookup fails; SetTLSSupport reads the same two elements.
    ''' </summary>
    Public Shared Sub GetDotNetVersion(ByVal version As Integer())
        Dim v As System.Diagnostics.FileVersionInfo
        Try
            v = System.Diagnostics.FileVersionInfo.GetVersionInfo(GetType(Integer).Assembly.Location)
        Catch ex As Exception
            Return
        End Try

        version(0) = v.FileMajorPart
        version(1) = v.FileMinorPart
    End Sub

    ''' <summary>
    ''' TLS 1.0 is always enabled. With version(0) &gt;= 4 and version(1) &gt;= 5, TLS 1.1 and 1.2
    ''' are added, and with a minor version of 8 or more the raw flag value 12288 is ORed in as
    ''' well. The set is applied process-wide through ServicePointManager and also returned as
    ''' SslProtocols.
    ''' </summary>
    Public Shared Function SetTLSSupport(ByVal version As Integer()) As SslProtocols
        Dim proto As SecurityProtocolType = SecurityProtocolType.Tls
        Dim sslproto As SslProtocols = SslProtocols.Tls
        If version(0) >= 4 Then
            If version(1) >= 5 Then
                proto = proto Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                sslproto = sslproto Or SslProtocols.Tls11 Or SslProtocols.Tls12
            End If
            If version(1) >= 8 Then
                proto = proto Or CType(12288, SecurityProtocolType)
                sslproto = sslproto Or CType(12288, SslProtocols)
            End If
        End If

        ServicePointManager.SecurityProtocol = proto
        Return sslproto
    End Function

    ''' <summary>
    ''' Returns "" when the file cannot be opened or read, is empty, or is longer than maxsize
    ''' characters (default 10240); the whole file is read before the length check.
    ''' </summary>
    Public Shared Function ReadTextFile(ByVal filename As String, Optional ByVal maxsize As Integer = 10240) As String
        Dim sr As StreamReader
        Try
            sr = New StreamReader(filename)
        Catch ex As Exception
            Return ""
        End Try

        Dim content As String
        Try
            content = sr.ReadToEnd
        Catch ex As Exception
            content = ""
        End Try
        Try
            sr.Close()
        Catch ex As Exception
        End Try

        If content = "" OrElse content.Length > maxsize Then Return ""
        Return content
    End Function

    ''' <summary>
    ''' Returns Nothing when the file cannot be opened, its length is 0 or unknown, it exceeds
    ''' maxsize bytes, or a single Read returns fewer bytes than the length; otherwise it returns
    ''' the full content.
    ''' </summary>
    Public Shared Function ReadBinaryFile(ByVal filename As String, Optional ByVal maxsize As Integer = 10240) As Byte()
        Dim fs As FileStream
        Try
            fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch
            Return Nothing
        End Try

        Dim len As Long
        Try
            len = fs.Length
        Catch
        End Try
        If len = 0 OrElse len > maxsize Then
            Try
                fs.Close()
            Catch
            End Try
            Return Nothing
        End If

        Dim temp As Integer = CType(len, Integer)
        Dim buffer(temp - 1) As Byte
        Dim count As Integer
        Try
            count = fs.Read(buffer, 0, temp)
        Catch
        End Try
        Try
            fs.Close()
        Catch
        End Try

        If count < temp Then Return Nothing
        Return buffer
    End Function

    ''' <summary>
    ''' A non-empty videoformat on the device's DEVICEPROP row wins: each digit 1 to 5 present
    ''' switches on mjpeg, mpeg4, h264, h265 and av1 in that order, so "13" means mjpeg and h264.
    ''' Otherwise the media type rows of the device type decide, after one redirect through
    ''' sharedtypeid. An unknown type returns Nothing.
    ''' </summary>
    Public Shared Function GetVideoFormatSupport(ByVal deviceid As Short, ByVal devicetypeid As Integer, ByVal serverdataset As MainServerDataSet, ByVal admindataset As MainAdministratorDataSet) As VideoFormatSupport
        Dim devicepropsrow() As MainServerDataSet.DEVICEPROPRow = serverdataset.DEVICEPROP.Select("id=" & Converter.ToString(deviceid))
        If devicepropsrow.Length > 0 AndAlso devicepropsrow(0).videoformat <> "" Then
            Dim videoformatstring As String = devicepropsrow(0).videoformat
            Dim result As VideoFormatSupport
            result.mjpeg = videoformatstring.Contains("1")
            result.mpeg4 = videoformatstring.Contains("2")
            result.h264 = videoformatstring.Contains("3")
            result.h265 = videoformatstring.Contains("4")
            result.av1 = videoformatstring.Contains("5")
            Return result
        Else
            Dim devicetypesrow() As MainAdministratorDataSet.DEVICETYPESRow = admindataset.DEVICETYPES.Select("id=" & Converter.ToString(devicetypeid))
            If devicetypesrow.Length = 0 Then Return Nothing
            ' Only one level of sharing is followed; the shared type's own sharedtypeid is not
            ' consulted.
            If devicetypesrow(0).sharedtypeid > 0 Then devicetypeid = devicetypesrow(0).sharedtypeid
            Dim typemediatypesrow() As MainAdministratorDataSet.DEVICETYPEMEDIATYPESRow = admindataset.DEVICETYPEMEDIATYPES.Select("devicetypeid=" & Converter.ToString(devicetypeid))
            Dim result As New VideoFormatSupport
            For i As Integer = 0 To typemediatypesrow.Length - 1
                If typemediatypesrow(i).mediatypeid = 1 Then result.mjpeg = True
                If typemediatypesrow(i).mediatypeid = 2 Then result.mpeg4 = True
                If typemediatypesrow(i).mediatypeid = 3 Then result.h264 = True
                If typemediatypesrow(i).mediatypeid = 4 Then result.h265 = True
                If typemediatypesrow(i).mediatypeid = 5 Then result.av1 = True
            Next
            Return result
        End If
    End Function

    ''' <summary>
    ''' Makes the same decision as the overload above, but the caller supplies the format string
    ''' instead of it being looked up.
    ''' </summary>
    Public Shared Function GetVideoFormatSupport(ByVal devicetypeid As Integer, ByVal videoformat As String, ByVal admindataset As MainAdministratorDataSet) As VideoFormatSupport
        If videoformat <> "" Then
            Dim result As VideoFormatSupport
            result.mjpeg = videoformat.Contains("1")
            result.mpeg4 = videoformat.Contains("2")
            result.h264 = videoformat.Contains("3")
            result.h265 = videoformat.Contains("4")
            result.av1 = videoformat.Contains("5")
            Return result
        Else
            Dim devicetypesrow() As MainAdministratorDataSet.DEVICETYPESRow = admindataset.DEVICETYPES.Select("id=" & Converter.ToString(devicetypeid))
            If devicetypesrow.Length = 0 Then Return Nothing
            If devicetypesrow(0).sharedtypeid > 0 Then devicetypeid = devicetypesrow(0).sharedtypeid
            Dim typemediatypesrow() As MainAdministratorDataSet.DEVICETYPEMEDIATYPESRow = admindataset.DEVICETYPEMEDIATYPES.Select("devicetypeid=" & Converter.ToString(devicetypeid))
            Dim result As New VideoFormatSupport
            For i As Integer = 0 To typemediatypesrow.Length - 1
                If typemediatypesrow(i).mediatypeid = 1 Then result.mjpeg = True
                If typemediatypesrow(i).mediatypeid = 2 Then result.mpeg4 = True
                If typemediatypesrow(i).mediatypeid = 3 Then result.h264 = True
                If typemediatypesrow(i).mediatypeid = 4 Then result.h265 = True
                If typemediatypesrow(i).mediatypeid = 5 Then result.av1 = True
            Next
            Return result
        End If
    End Function
End Class
