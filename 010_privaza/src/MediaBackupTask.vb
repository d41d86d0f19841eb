' Describes one backup job for a single server and camera, and steps through it in windows of at
' most half an hour. The constructor sizes the first window to end on the next half-hour or
' full-hour mark, sets its UTC file-time range, picks an encryption key from the task password and
' parses the naming flags. Each Shift moves on to the next aligned window until the whole duration
' is covered. GetFolder and GetFile name the output for the current window, using the names passed
' to SetNames.
Imports solrenor
Imports belnotec
Imports System.Text
Public Class MediaBackupTask
    Public Const BACKUPMINUTES As Integer = 30
    Public Const BACKUPINTERVAL As Integer = 1800
    Public baseserverid As Short
    Public basetaskid As Integer
    Public basetargetpath As String
    Public basetaskpassword As String
    Public basedeviceid As Short
    Public basedownloadstart As Date
    Public basedownloadduration As Integer
    Public baseframerate As Integer
    Public basedaylimit As Integer
    Public basedewarpinfo As String
    Public baseencryptionstatus As Integer
    Public basenaming As String
    ''' <summary>
    ''' UTC file-time bounds of the current window, set by the constructor and by each Shift that
    ''' advances.
    ''' </summary>
    Public firststamp As Long
    Public laststamp As Long
    Public encryptkey As Byte()
    Public progressstartdate As Date
    Public progresslastduration As Integer
    Public progresstotalduration As Integer
    Public writeerror As Boolean
    Public delaytimer As Threading.Timer
    Public servername As String
    Public devicename As String
    Private taskcallback As Action(Of MediaBackupTask)
    Private fullserver As Boolean
    Private fullcamera As Boolean
    Private fullfile As Boolean
    Private folderorder As Integer
    ''' <summary>
    ''' Characters Windows forbids in file names; they are stripped from server and device names
    ''' before those names become path parts.
    ''' </summary>
    Private badchars As Char() = New Char() {"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}
    Public Sub New(ByVal serverid As Short, ByVal taskid As Integer, ByVal targetpath As String, ByVal taskpassword As String,
                   ByVal deviceid As Short, ByVal downloadstart As Date, ByVal downloadduration As Integer, ByVal framerate As Integer,
                   ByVal daylimit As Integer, ByVal dewarpinfo As String, ByVal encryptionstatus As Integer, ByVal naming As String)
        baseserverid = serverid
        basetaskid = taskid
        basetargetpath = targetpath
        basetaskpassword = taskpassword
        basedeviceid = deviceid
        basedownloadstart = downloadstart
        basedownloadduration = downloadduration
        baseframerate = framerate
        basedaylimit = daylimit
        basedewarpinfo = dewarpinfo
        baseencryptionstatus = encryptionstatus
        basenaming = naming
        If Not basetargetpath.EndsWith("\") Then
            basetargetpath &= "\"
        End If
        ' Seconds past the hour set where the first window ends: before the half hour it runs to
        ' :30, otherwise to the full hour. A 10:20:15 start gives 1215 seconds and a 585-second
        ' window, while 10:45:00 gives 2700 and a 900-second window. The whole download duration
        ' then caps the result.
        Dim secondsfirst As Integer = downloadstart.Minute * 60 + downloadstart.Second
        Dim secondsful As Integer
        If secondsfirst < BACKUPINTERVAL Then
            secondsful = BACKUPINTERVAL - secondsfirst
        Else
            secondsful = 3600 - secondsfirst
        End If
        If secondsful > downloadduration Then
            secondsful = downloadduration
        End If
        firststamp = downloadstart.ToUniversalTime.ToFileTimeUtc
        laststamp = downloadstart.AddSeconds(secondsful).ToUniversalTime.ToFileTimeUtc
        progressstartdate = downloadstart
        progresslastduration = secondsful
        progresstotalduration = 0
        ' An empty password gives an empty key. Otherwise status 2, 3 or 4 takes the first, second
        ' or third derived key, matching the slot order the writer fills for the same status.
        Dim passtext As String = MainCrypt.DecryptStringToString(taskpassword, Nothing, Nothing)
        Dim passkeys As Byte()() = New Byte(2)() {}
        If passtext = "" Then
            encryptkey = New Byte() {}
        Else
            HashHelper.GetPasswordKeys(passtext, passkeys)
            Select Case encryptionstatus
                Case 2
                    encryptkey = passkeys(0)
                Case 3
                    encryptkey = passkeys(1)
                Case 4
                    encryptkey = passkeys(2)
            End Select
        End If
        ' The naming text splits on whitespace into four fields, such as "1 0 1 0": the
        ' server-name flag, the camera-name flag, the file-name flag and the folder order. With
        ' fewer than four fields the indexing throws.
        Dim parts As String() = naming.Split()
        fullserver = parts(0) = "1"
        fullcamera = parts(1) = "1"
        fullfile = parts(2) = "1"
        folderorder = Converter.ToInteger(parts(3), True)
    End Sub
    Public Sub SetCallback(ByVal callback As Action(Of MediaBackupTask))
        taskcallback = callback
    End Sub
    Public Sub SetNames(ByVal server As String, ByVal device As String)
        servername = removecharacters(server, badchars)
        devicename = removecharacters(device, badchars)
    End Sub
    Public Sub InvokeCallback()
        If Not taskcallback Is Nothing Then
            taskcallback.Invoke(Me)
        End If
    End Sub
    ''' <summary>
    ''' While writeerror is set it returns True without advancing, so the same window comes up
    ''' again. Otherwise the finished window is added to the total, and False ends the job once the
    ''' duration is covered. If not, the next window starts where the last one ended, capped at 1800
    ''' seconds: a 10:20:15 start with 3600 seconds gives windows of 585, 1800 and 1215 seconds.
    ''' </summary>
    Public Function Shift() As Boolean
        If writeerror Then
            Return True
        End If
        progresstotalduration += progresslastduration
        If progresstotalduration >= basedownloadduration Then
            Return False
        End If
        Dim secondsful As Integer = basedownloadduration - progresstotalduration
        If secondsful > BACKUPINTERVAL Then
            secondsful = BACKUPINTERVAL
        End If
        progressstartdate = progressstartdate.AddSeconds(progresslastduration)
        progresslastduration = secondsful
        firststamp = progressstartdate.ToUniversalTime.ToFileTimeUtc
        laststamp = progressstartdate.AddSeconds(secondsful).ToUniversalTime.ToFileTimeUtc
        Return True
    End Function
    ''' <summary>
    ''' Builds targetpath\S&lt;server&gt;\&lt;device&gt;\&lt;date&gt;\ when folderorder is 0, and
    ''' targetpath\S&lt;server&gt;\&lt;date&gt;\&lt;device&gt;\ otherwise. Names follow the ids only
    ''' when their flag is set and SetNames gave a non-empty value.
    ''' </summary>
    Public Function GetFolder() As String
        Dim serverinfo As String = "S" & Converter.ToString(baseserverid)
        If fullserver Then
            If servername <> "" Then
                serverinfo &= " " & servername
            End If
        End If
        Dim deviceinfo As String = Converter.ToString(basedeviceid)
        If fullcamera Then
            If devicename <> "" Then
                deviceinfo &= " " & devicename
            End If
        End If
        If folderorder = 0 Then
            Return basetargetpath & serverinfo & "\" & deviceinfo & "\" & Format(progressstartdate, "yyyy-MM-dd") & "\"
        Else
            Return basetargetpath & serverinfo & "\" & Format(progressstartdate, "yyyy-MM-dd") & "\" & deviceinfo & "\"
        End If
    End Function
    Public Function GetFile() As String
        Dim namefile As String
        ' The window start is rounded down to its half hour, so a first window starting at
        ' 10:20:15 is named 10-00, while later aligned windows keep their own start, such as
        ' 10-30.
        namefile = Format(New Date(progressstartdate.Year, progressstartdate.Month, progressstartdate.Day, progressstartdate.Hour,
                                   (progressstartdate.Minute \ BACKUPMINUTES) * BACKUPMINUTES, 0, progressstartdate.Kind), "HH-mm")
        If fullfile Then
            namefile &= " S" & Converter.ToString(baseserverid)
            If servername <> "" Then
                namefile &= " " & servername
            End If
            namefile &= " " & Converter.ToString(basedeviceid)
            If devicename <> "" Then
                namefile &= " " & devicename
            End If
        End If
        Return namefile & ".galvefen"
    End Function
    Private Function removecharacters(ByVal source As String, ByVal remove As Char()) As String
        Dim buffer As New StringBuilder
        For i As Integer = 0 To source.Length - 1
            If Array.IndexOf(Of Char)(remove, source(i)) = -1 Then
                buffer.Append(source(i))
            End If
        Next
        Return buffer.ToString
    End Function
End Class
