' Downloads completed recordings from an Axis camera's SD card into local files and hands the
' files on for upload. The file also holds a bounded lookup map for atom indexes. A timer requests
' the camera's recording list whenever no work is pending. The parsed and sorted list is then
' worked through one recording at a time: an RTSP parser streams the recording, its samples are
' written to .tmp files of about 60 seconds each, and at the stop time a DELETE request goes to
' the camera. The DELETE result renames the files to .dat, raises UploadMedia and starts the next
' recording. The timer, the HTTP callbacks, thread-pool work and sample events touch shared state
' only after edgemutex.TryEnter and currenthandle.WaitOne; a callback that cannot enter drops its
' work.
Imports System.IO
Imports System.Xml
Imports System.Threading
Imports dalbemex
Imports priraren
Imports selrorex
Imports belnotec
Imports solrenor

''' <summary>
''' Maps a (device, atom) pair to the lowest index seen for it, with -1 meaning unmapped. The map
''' holds at most MAXELEMENTS keys and evicts the oldest-inserted keys in batches of REMOVEELEMENTS.
''' None of the methods lock internally, so callers must bracket them with Lock and Unlock.
''' </summary>
Public Class MapAtomEngine
    Const MAXELEMENTS As Integer = 40000
    Const REMOVEELEMENTS As Integer = 1000
    ''' <summary>
    ''' Every key is enqueued exactly once, when it is added. Keys leave only through eviction or
    ''' Clear. This keeps mapqueue and mapstore holding the same set of keys.
    ''' </summary>
    Private mapstore As New Dictionary(Of Long, Integer)
    Private mapqueue As New Queue(Of Long)
    ''' <summary>
    ''' Created signalled, so the first WaitOne passes. Each Lock must be paired with one Unlock,
    ''' otherwise later callers block forever.
    ''' </summary>
    Private lockhandle As New AutoResetEvent(True)
    Public Sub Lock()
        lockhandle.WaitOne()
    End Sub
    Public Sub Unlock()
        lockhandle.Set()
    End Sub
    Public Sub Clear()
        mapstore.Clear()
        mapqueue.Clear()
    End Sub
    ''' <summary>
    ''' Inserts the key, or lowers the stored index. For example, deviceid 3 and atomid 5 give key 3
    ''' * 2^32 + 5 = 12884901893. If 10 is stored, index 7 replaces it but index 12 does not. A
    ''' stored -1 is always replaced.
    ''' </summary>
    Public Sub MapAtom(atomid As Integer, deviceid As Short, index As Integer)
        Dim x As Integer
        Dim key As Long = (CLng(deviceid) << 32) Or atomid
        If mapstore.TryGetValue(key, x) Then
            If x >= 0 AndAlso index >= x Then Return
            mapstore(key) = index
        Else
            ' When the map is full, the 1000 oldest-inserted keys are dropped before adding, even
            ' if they were recently updated. This brings 40000 entries down to 39000.
            If mapstore.Count >= MAXELEMENTS Then
                For i As Integer = 0 To REMOVEELEMENTS - 1
                    mapstore.Remove(mapqueue.Dequeue())
                Next
            End If
            mapstore.Add(key, index)
            mapqueue.Enqueue(key)
        End If
    End Sub
    ''' <summary>
    ''' Unlike MapAtom, this never adds a key. It only lowers an existing index or revives one
    ''' marked -1.
    ''' </summary>
    Public Sub RemapAtom(atomid As Integer, deviceid As Short, index As Integer)
        Dim x As Integer
        Dim key As Long = (CLng(deviceid) << 32) Or atomid
        If mapstore.TryGetValue(key, x) AndAlso (x < 0 OrElse index < x) Then
            mapstore(key) = index
        End If
    End Sub
    ''' <summary>
    ''' Marks the key unmapped only when the stored index is at or above index. A key already at -1
    ''' is left alone unless index is also negative.
    ''' </summary>
    Public Sub UnmapAtom(atomid As Integer, deviceid As Short, index As Integer)
        Dim x As Integer
        Dim key As Long = (CLng(deviceid) << 32) Or atomid
        If mapstore.TryGetValue(key, x) AndAlso index <= x Then
            mapstore(key) = -1
        End If
    End Sub
    ''' <summary>
    ''' Unmaps every entry whose index is at or above index. Keys are collected first so the
    ''' dictionary is not modified while it is being enumerated.
    ''' </summary>
    Public Sub UnmapAtoms(index As Integer)
        Dim keylist As New List(Of Long)
        For Each item In mapstore
            If index <= item.Value Then keylist.Add(item.Key)
        Next
        For i As Integer = 0 To keylist.Count - 1
            mapstore(keylist(i)) = -1
        Next
    End Sub
    ''' <summary>
    ''' Returns -1 both for a key that was never mapped or was evicted and for one marked unmapped,
    ''' so callers cannot tell these cases apart.
    ''' </summary>
    Public Function GetAtom(atomid As Integer, deviceid As Short) As Integer
        Dim x As Integer
        Dim key As Long = (CLng(deviceid) << 32) Or atomid
        If Not mapstore.TryGetValue(key, x) Then
            x = -1
        End If
        Return x
    End Function
End Class

''' <summary>
''' Holds two timestamp fields; no code in this file reads or writes them.
''' </summary>
Public Class EdgeDownloadContext
    Public lasttime As Long
    Public lastseen As Long
End Class

''' <summary>
''' State of one camera recording while it is downloaded. status is 0 while samples are accepted, 1
''' once closed and awaiting the camera's DELETE result, and 2 when finished or abandoned.
''' </summary>
Public Class EdgeRecording
    Implements IComparable(Of EdgeRecording)

    Public Event SampleReceived(sender As EdgeRecording, deviceid As Short, sample As MediaSample)

    Public id As String
    Public starttime As DateTime
    Public stoptime As DateTime
    Public starttimestamp As Long
    Public stoptimestamp As Long
    Public datafile As String
    Public datastream As FileStream
    Public datastart As Long
    Public livetimestamp As Long
    ''' <summary>
    ''' Two slots, indexed by sample.mediatype, holding the latest absolute timestamp received for
    ''' each media type.
    ''' </summary>
    Public sampletimestamps(1) As Long
    ''' <summary>
    ''' Every .tmp file opened for this recording, in order. It is used for renaming on upload and
    ''' for deletion on failure.
    ''' </summary>
    Public filelist As New List(Of String)
    Public status As Integer
    Public WithEvents parser As BaseRTSPParser
    ''' <summary>
    ''' Orders recordings by start time, so List.Sort puts the oldest recording first.
    ''' </summary>
    Function CompareTo(other As EdgeRecording) As Integer Implements IComparable(Of EdgeRecording).CompareTo
        Return starttimestamp.CompareTo(other.starttimestamp)
    End Function
    ''' <summary>
    ''' Re-raises parser samples with this recording attached, so one shared handler can tell which
    ''' recording they belong to.
    ''' </summary>
    Private Sub parser_SampleReceived(deviceid As Short, streamindex As Integer, sample As MediaSample) Handles parser.SampleReceived
        RaiseEvent SampleReceived(Me, deviceid, sample)
    End Sub
End Class

''' <summary>
''' Base for edge storage back ends; derived classes report finished files through fireuploadmedia.
''' </summary>
Public MustInherit Class NativeEdgeStorage
    Public Event UploadMedia(filelist As List(Of String))
    Public Overridable Sub Close()
    End Sub
    Protected Sub fireuploadmedia(filelist As List(Of String))
        RaiseEvent UploadMedia(filelist)
    End Sub
End Class

''' <summary>
''' Edge storage for one camera port. Recordings are handled strictly from the head of
''' currentedgelist, and the list is refilled only when it is empty.
''' </summary>
Public Class AxisEdgeStorage
    Inherits NativeEdgeStorage

    Public globaltimer As MainTimer
    Public spacechecker As DiskSpaceChecker
    ''' <summary>
    ''' Timer period in milliseconds. A list request is sent every third idle tick, i.e. about every
    ''' 45 seconds.
    ''' </summary>
    Private Const PULLINTERVAL As Integer = 15000
    ''' <summary>
    ''' Free-space floor of 2^31 (2147483648). Below it, downloading stops and the local files are
    ''' discarded.
    ''' </summary>
    Private Const SPACERESERVE As Long = 2147483648
    Private Const HTTPCACHESIZE As Integer = 40960
    ''' <summary>
    ''' Ticks of 100 ns, the same unit as ToFileTimeUtc, so 8 * SECOND is eight seconds.
    ''' </summary>
    Private Const SECOND As Long = 10000000
    Private Const PAGELIST As String = "/axis-cgi/record/list.cgi?recordingid=all"
    Private Const PAGEDELETE As String = "/axis-cgi/record/remove.cgi?recordingid="
    Private edgedatapath As String
    Private edgeserverid As Short
    Private edgedeviceid As Short
    Private edgeaddress As String
    Private edgeusername As String
    Private edgepassword As String
    Private edgeusessl As Integer
    Private edgecertificatecallback As DeviceCertificateCallback
    Private edgedeviceport As Integer
    Private edgeallowaudio As Boolean
    Private simpleparser As SimpleHTTPParser
    Private currenthandle As New AutoResetEvent(True)
    Private currentedgelist As New List(Of EdgeRecording)
    Private edgepulltimer As Timer
    Private edgemutex As New CommonSharedMutex
    Private keyframeflag As Boolean
    Private downloadid As Long
    Private refreshcounter As Integer

    Public Sub New(datapath As String, serverid As Short, deviceid As Short, address As String, username As String, password As String,
                  usessl As Integer, callback As DeviceCertificateCallback, deviceport As Integer, allowaudio As Boolean)
        edgedatapath = datapath
        edgeserverid = serverid
        edgedeviceid = deviceid
        edgeaddress = address
        edgeusername = username
        edgepassword = password
        edgeusessl = usessl
        edgecertificatecallback = callback
        edgedeviceport = deviceport
        edgeallowaudio = allowaudio
        simpleparser = New SimpleHTTPParser(edgeaddress, edgeusername, edgepassword, 0, HTTPCACHESIZE, edgeusessl, deviceid, callback)
        AddHandler simpleparser.PageResult, AddressOf pageresulthandler
        AddHandler simpleparser.PageData, AddressOf pagedatahandler
        ' The first tick is staggered by device id so devices do not poll together; for example,
        ' deviceid 7 starts after 5070 ms.
        edgepulltimer = New Timer(AddressOf edgepulltimercallback, Nothing, 5000 + 10 * deviceid, PULLINTERVAL)
    End Sub
    ''' <summary>
    ''' Stops callbacks and the timer, then closes the head recording and deletes its local files.
    ''' The camera copy is not deleted, so it can be fetched again later.
    ''' </summary>
    Public Overrides Sub Close()
        edgemutex.ReleaseWait()
        RemoveHandler simpleparser.PageResult, AddressOf pageresulthandler
        RemoveHandler simpleparser.PageData, AddressOf pagedatahandler
        edgepulltimer.Change(Timeout.Infinite, Timeout.Infinite)
        edgepulltimer.Dispose()
        Dim recording As EdgeRecording = Nothing
        If currentedgelist.Count > 0 Then recording = currentedgelist(0)
        If recording IsNot Nothing Then
            closerecording(recording)
            deletefiles(recording)
        End If
    End Sub
    ''' <summary>
    ''' Runs every PULLINTERVAL as a watchdog for the head recording and as the trigger for list
    ''' refreshes.
    ''' </summary>
    Private Sub edgepulltimercallback(state As Object)
        If edgemutex.TryEnter Then
            currenthandle.WaitOne()
            If currentedgelist.Count > 0 Then
                Dim recording As EdgeRecording = currentedgelist(0)
                ' No sample has arrived for over eight seconds. A recording awaiting its DELETE
                ' result gets the request sent again. Otherwise the stream is closed, and if the
                ' last media-type-0 sample came within four seconds of the stop time, the
                ' recording counts as complete and is deleted on the camera. Failing that, its
                ' files are dropped and the next recording starts.
                If globaltimer.GetRelativeTimeStamp - recording.livetimestamp > 8 * SECOND Then
                    If recording.status = 1 Then
                        simpleparser.GetURL(-2, PAGEDELETE & recording.id, "DELETE", False, recording, False)
                    Else
                        closerecording(recording)
                        If recording.stoptimestamp - recording.sampletimestamps(0) < 4 * SECOND Then
                            simpleparser.GetURL(-2, PAGEDELETE & recording.id, "DELETE", False, recording, False)
                        Else
                            deletefiles(recording)
                            recording.status = 2
                            currentedgelist.RemoveAt(0)
                            If currentedgelist.Count > 0 Then downloadrecording(currentedgelist(0))
                        End If
                    End If
                End If
            End If
            ' The list is requested only while idle. refreshcounter makes this happen on every
            ' third idle tick.
            If currentedgelist.Count = 0 Then
                refreshcounter += 1
                If refreshcounter >= 3 Then
                    refreshcounter = 0
                    simpleparser.GetURL(-2, PAGELIST, "LIST", True, Nothing, False)
                End If
            End If
            currenthandle.Set()
            edgemutex.Leave()
        End If
    End Sub
    Private Sub pageresulthandler(clientcontext As Short, command As String, result As Integer, userdata As Object)
        ' Failed requests are ignored. A DELETE that failed therefore leaves the recording at
        ' status 1 until the watchdog sends it again.
        If result < 0 Then Return
        If Not edgemutex.TryEnter() Then Return
        currenthandle.WaitOne()
        Select Case command
            Case "DELETE"
                pageresultdelete(userdata)
        End Select
        currenthandle.Set()
        edgemutex.Leave()
    End Sub
    Private Sub pagedatahandler(clientcontext As Short, command As String, data As Byte(), datasize As Integer, userdata As Object)
        If Not edgemutex.TryEnter() Then Return
        currenthandle.WaitOne()
        Select Case command
            Case "LIST"
                pagedatalist(clientcontext, data, datasize, userdata)
        End Select
        currenthandle.Set()
        edgemutex.Leave()
    End Sub
    ''' <summary>
    ''' Status 2 means the recording was already finished or abandoned, so a late or repeated DELETE
    ''' result does not upload it twice.
    ''' </summary>
    Private Sub pageresultdelete(recording As EdgeRecording)
        If recording.status = 2 Then Return
        uploadrecording(recording)
    End Sub
    ''' <summary>
    ''' Decodes the list response as UTF-8 and parses it with external resolution disabled. Empty or
    ''' malformed XML is ignored. A parsed list replaces currentedgelist only when nothing is in
    ''' progress, and then the oldest recording starts downloading.
    ''' </summary>
    Private Sub pagedatalist(clientcontext As Short, data As Byte(), datasize As Integer, userdata As Object)
        Dim xmltext As String = Text.Encoding.UTF8.GetString(data, 0, datasize)
        If xmltext.Trim = "" Then Return
        Dim document As New XmlDocument
        document.XmlResolver = Nothing
        Try
            document.LoadXml(xmltext)
        Catch ex As Exception
            Return
        End Try
        Dim recordinglist As List(Of EdgeRecording)
        recordinglist = parserecordings(document)
        If recordinglist Is Nothing Then Return
        recordinglist.Sort()
        If currentedgelist.Count = 0 AndAlso recordinglist.Count > 0 Then
            currentedgelist = recordinglist
            downloadrecording(currentedgelist(0))
        End If
    End Sub
    ''' <summary>
    ''' Expects an optional XML declaration, then a root element named root whose first child is
    ''' recordings. Any other shape returns Nothing. Each recording is kept only if it has diskid
    ''' SD_DISK, status completed, a non-blank id, parseable start and stop times with start before
    ''' stop, and a source equal to edgedeviceport. A missing or empty source counts as 1.
    ''' </summary>
    Private Function parserecordings(document As XmlDocument) As List(Of EdgeRecording)
        Dim xmlnode As XmlNode
        If document.ChildNodes.Count = 0 Then Return Nothing
        If document.ChildNodes(0).Name.ToLowerInvariant = "xml" Then
            If document.ChildNodes.Count < 2 Then Return Nothing
            If document.ChildNodes(1).Name.ToLowerInvariant <> "root" Then Return Nothing
            xmlnode = document.ChildNodes(1)
        Else
            If document.ChildNodes(0).Name.ToLowerInvariant <> "root" Then Return Nothing
            xmlnode = document.ChildNodes(0)
        End If
        If xmlnode.ChildNodes.Count = 0 Then Return Nothing
        If xmlnode.ChildNodes(0).Name.ToLowerInvariant <> "recordings" Then Return Nothing
        xmlnode = xmlnode.ChildNodes(0)
        Dim recordinglist As New List(Of EdgeRecording)(50)
        For i As Integer = 0 To xmlnode.ChildNodes.Count - 1
            Dim recordingnode As XmlNode = xmlnode.ChildNodes(i)
            Dim attribute As XmlNode
            attribute = recordingnode.Attributes.GetNamedItem("diskid")
            Dim idnode As XmlNode
            idnode = recordingnode.Attributes.GetNamedItem("recordingid")
            Dim startnode As XmlNode
            startnode = recordingnode.Attributes.GetNamedItem("starttime")
            Dim stopnode As XmlNode
            stopnode = recordingnode.Attributes.GetNamedItem("stoptime")
            Dim statusnode As XmlNode
            statusnode = recordingnode.Attributes.GetNamedItem("recordingstatus")
            Dim sourcenode As XmlNode
            sourcenode = recordingnode.Attributes.GetNamedItem("source")
            If attribute Is Nothing OrElse idnode Is Nothing OrElse startnode Is Nothing OrElse stopnode Is Nothing OrElse
               statusnode Is Nothing OrElse attribute.Value <> "SD_DISK" OrElse statusnode.Value <> "completed" OrElse idnode.Value = "" OrElse idnode.Value.Trim = "" Then
                Continue For
            End If
            Dim idvalue As String = idnode.Value.Trim
            Dim datetime1 As DateTime, datetime2 As DateTime
            If Not parsedatetimevalue(startnode.Value, datetime1) OrElse Not parsedatetimevalue(stopnode.Value, datetime2) OrElse datetime1 >= datetime2 Then
                Continue For
            End If
            Dim portvalue As Integer = 1
            If sourcenode IsNot Nothing AndAlso sourcenode.Value <> "" Then
                CommonShared.ParseValue(sourcenode.Value, portvalue)
            End If
            If edgedeviceport <> portvalue Then
                Continue For
            End If
            Dim edgerecording As New EdgeRecording
            edgerecording.id = idvalue
            edgerecording.starttime = datetime1
            edgerecording.stoptime = datetime2
            edgerecording.starttimestamp = datetime1.ToFileTimeUtc
            edgerecording.stoptimestamp = datetime2.ToFileTimeUtc
            recordinglist.Add(edgerecording)
            ' Capacity is raised in steps of 50 whenever the list fills.
            If recordinglist.Count = recordinglist.Capacity Then
                With recordinglist
                    .Capacity += 50
                End With
            End If
        Next
        Return recordinglist
    End Function
    ''' <summary>
    ''' Accepts UTC times in the form yyyy-mm-dd[Thh:mm:ss[.fraction]]Z; without a T the time is
    ''' midnight. For example, "2021-03-04T12:30:45.25Z" gives fraction "25" and ticks 25 / 100 *
    ''' SECOND = 2500000, which is a quarter second added after construction.
    ''' </summary>
    Private Function parsedatetimevalue(datetimevalue As String, ByRef result As DateTime) As Boolean
        If datetimevalue = "" Then Return False
        Dim datetimestring As String = datetimevalue.Trim.ToUpperInvariant
        If Not datetimestring.EndsWith("Z", StringComparison.OrdinalIgnoreCase) Then Return False
        ' Removes every trailing Z, so "...ZZ" is also accepted.
        datetimestring = datetimestring.TrimEnd("Z"c)
        Dim pos As Integer
        pos = datetimestring.IndexOf("T", StringComparison.OrdinalIgnoreCase)
        Dim datestring As String, timestring As String
        If pos = -1 Then
            datestring = datetimestring
            timestring = "0:0:0"
        Else
            datestring = datetimestring.Substring(0, pos)
            timestring = datetimestring.Substring(pos + 1)
        End If
        Dim datelist As String()
        datelist = datestring.Split({"-"c}, StringSplitOptions.RemoveEmptyEntries)
        If UBound(datelist) <> 2 Then Return False
        Dim year As Integer, month As Integer, day As Integer
        If Not CommonShared.ParseValue(datelist(0), year) Then Return False
        If Not CommonShared.ParseValue(datelist(1), month) Then Return False
        If Not CommonShared.ParseValue(datelist(2), day) Then Return False
        Dim timelist As String()
        timelist = timestring.Split({":"c}, StringSplitOptions.RemoveEmptyEntries)
        If UBound(timelist) <> 2 Then Return False
        Dim hour As Integer, min As Integer, sec As Integer
        If Not CommonShared.ParseValue(timelist(0), hour) Then Return False
        If Not CommonShared.ParseValue(timelist(1), min) Then Return False
        pos = timelist(2).IndexOf("."c)
        Dim fraction As String
        If pos > -1 Then
            fraction = timelist(2).Substring(pos + 1)
            timelist(2) = timelist(2).Substring(0, pos)
        Else
            fraction = "0"
        End If
        If Not CommonShared.ParseValue(timelist(2), sec) Then Return False
        Dim ticks As Long
        If Not CommonShared.ParseValue(fraction, ticks) Then ticks = 0
        If ticks > 0 Then ticks = CLng(ticks / (10 ^ fraction.Length) * SECOND)
        ' These ranges reject obvious garbage. Impossible dates such as February 30, or year
        ' 10000, still fail in the DateTime constructor and are caught below.
        If year < 2000 OrElse year > 10000 OrElse
            month < 1 OrElse month > 12 OrElse
            day < 1 OrElse day > 31 OrElse
            hour < 0 OrElse hour > 23 OrElse
            min < 0 OrElse min > 59 OrElse
            sec < 0 OrElse sec > 59 Then Return False
        Try
            result = New DateTime(year, month, day, hour, min, sec, 0, DateTimeKind.Utc)
        Catch ex As Exception
            Return False
        End Try
        result = result.AddTicks(ticks)
        Return True
    End Function
    ''' <summary>
    ''' Starts streaming one recording. The livetimestamp reset gives the watchdog eight seconds
    ''' before it steps in, and keyframeflag makes the first file wait for a video keyframe. The
    ''' parser is created on the thread pool and replays from starttimestamp; samples then arrive in
    ''' downloadsamplehandler.
    ''' </summary>
    Private Sub downloadrecording(recording As EdgeRecording)
        recording.livetimestamp = globaltimer.GetRelativeTimeStamp
        keyframeflag = True
        Dim address As String = ""
        Dim port As Integer = CommonShared.GetNetworkPort(edgeaddress, address)
        ' The port from edgeaddress, or 80 if none is given, is passed to the parser separately
        ' from the RTSP port 554.
        If port = 0 Then port = 80
        address = "rtsp://" & address
        address = URLHelper.ComposeAxis(address, recording.id, True)
        AddHandler recording.SampleReceived, AddressOf downloadsamplehandler
        ThreadPool.QueueUserWorkItem(Sub()
                                         If edgemutex.TryEnter() Then
                                             ' A recording the watchdog has closed meanwhile gets no parser.
                                             currenthandle.WaitOne()
                                             If recording.status = 0 Then
                                                 recording.parser = New BaseRTSPParser(1, edgeserverid, edgedeviceid, 0, edgeaddress, address, 554, edgeusername, edgepassword, RTPTransport.RTPOVERRTSP,
                                                                                       0, edgeallowaudio, globaltimer, True, port, edgeusessl, "", False, 0, edgecertificatecallback, False)
                                                 recording.parser.SetRangeTimes(recording.starttimestamp, 0)
                                                 recording.parser.Attach()
                                             End If
                                             currenthandle.Set()
                                             edgemutex.Leave()
                                         End If
                                     End Sub)
    End Sub
    ''' <summary>
    ''' Renames each .tmp file to .dat and raises UploadMedia with those that moved. For example,
    ''' "...\123.tmp" has trailing t, m and p characters trimmed to "...\123." and becomes
    ''' "...\123.dat". Files that cannot be moved are left out. The recording is then finished and
    ''' the next one starts; this assumes the recording is the head of the list.
    ''' </summary>
    Private Sub uploadrecording(recording As EdgeRecording)
        Dim filelist As New List(Of String)
        For i As Integer = 0 To recording.filelist.Count - 1
            Dim filename As String = recording.filelist(i).TrimEnd("tmp") & "dat"
            Try
                If IO.File.Exists(filename) Then IO.File.Delete(filename)
                IO.File.Move(recording.filelist(i), filename)
            Catch ex As Exception
                Continue For
            End Try
            filelist.Add(filename)
        Next
        If filelist.Count > 0 Then
            fireuploadmedia(filelist)
        End If
        recording.status = 2
        currentedgelist.RemoveAt(0)
        If currentedgelist.Count > 0 Then downloadrecording(currentedgelist(0))
    End Sub
    ''' <summary>
    ''' Handles each sample of the head recording. Samples arriving after it was closed are dropped.
    ''' </summary>
    Private Sub downloadsamplehandler(recording As EdgeRecording, deviceid As Short, sample As MediaSample)
        If Not edgemutex.TryEnter Then Return
        currenthandle.WaitOne()
        If recording.status > 0 Then
            currenthandle.Set()
            edgemutex.Leave()
            Return
        End If
        recording.livetimestamp = globaltimer.GetRelativeTimeStamp
        recording.sampletimestamps(sample.mediatype) = sample.absolutetimestamp
        ' datastart starts at 0, so the first sample opens the first file. After that, a new file
        ' begins once a sample is more than 60 seconds past the current file's start.
        If sample.absolutetimestamp - recording.datastart > 60 * SECOND Then
            If recording.datastream IsNot Nothing Then closedatafile(recording)
            recording.datastart = sample.absolutetimestamp
            opendatafile(recording)
            keyframeflag = True
        End If
        ' After each new file, all media type 1 samples and all non-keyframes are dropped until a
        ' video keyframe arrives. This way every file starts with a keyframe.
        If keyframeflag Then
            If sample.mediatype = 1 OrElse Not sample.videokeyframe Then
                currenthandle.Set()
                edgemutex.Leave()
                Return
            End If
            keyframeflag = False
        End If
        ' Reaching the stop time closes the recording and asks the camera to delete it; the
        ' upload follows the delete result. Falling below the free-space reserve or failing a
        ' write discards the local files and keeps the camera copy for a later list.
        Dim doclose As Boolean = sample.absolutetimestamp >= recording.stoptimestamp
        Dim dofail As Boolean = False
        If Not doclose Then
            If spacechecker.GetFreeSpace(edgedatapath, globaltimer.GetAbsoluteTimeStamp) < SPACERESERVE Then
                dofail = True
            Else
                Try
                    recording.datastream.Write(sample.samplebuffer, 0, sample.datasize)
                Catch ex As Exception
                    dofail = True
                End Try
            End If
        End If
        If doclose Then
            closerecording(recording)
            simpleparser.GetURL(-2, PAGEDELETE & recording.id, "DELETE", False, recording, False)
        ElseIf dofail Then
            closerecording(recording)
            deletefiles(recording)
            recording.status = 2
            currentedgelist.RemoveAt(0)
            If currentedgelist.Count > 0 Then downloadrecording(currentedgelist(0))
        End If
        currenthandle.Set()
        edgemutex.Leave()
    End Sub
    ''' <summary>
    ''' Opens the next .tmp file under a per-device folder. downloadid is seeded once from the
    ''' absolute clock and then incremented, which gives each file a new, increasing number. The
    ''' name is added to filelist even if opening fails, so later deletion or renaming still tries
    ''' it.
    ''' </summary>
    Private Sub opendatafile(recording As EdgeRecording)
        Dim datafolder As String = edgedatapath & Converter.ToString(edgedeviceid) & "\"
        If Not Directory.Exists(datafolder) Then
            Try
                Directory.CreateDirectory(datafolder)
            Catch ex As Exception
            End Try
        End If
        If downloadid = 0 Then downloadid = globaltimer.GetAbsoluteTimeStamp
        downloadid += 1
        recording.datafile = datafolder & Converter.ToString(downloadid) & ".tmp"
        Try
            recording.datastream = New FileStream(recording.datafile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
        Catch ex As Exception
        End Try
        recording.filelist.Add(recording.datafile)
    End Sub
    Private Sub closedatafile(recording As EdgeRecording)
        Try
            recording.datastream?.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Status 1 stops further samples and makes the watchdog resend DELETE instead of restarting.
    ''' The parser is detached and the current file closed, but the files are kept.
    ''' </summary>
    Private Sub closerecording(recording As EdgeRecording)
        RemoveHandler recording.SampleReceived, AddressOf downloadsamplehandler
        recording.status = 1
        recording.parser?.Detach(False)
        closedatafile(recording)
    End Sub
    ''' <summary>
    ''' Delete errors are ignored, so a locked or missing file does not stop the rest.
    ''' </summary>
    Private Sub deletefiles(recording As EdgeRecording)
        For Each filefullname As String In recording.filelist
            Try
                IO.File.Delete(filefullname)
            Catch ex As Exception
            End Try
        Next
    End Sub
End Class
