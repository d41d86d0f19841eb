Imports belnotec
Imports System.IO
Imports System.Threading
Imports dalbemex

Public Class FileParser
    Public Event SampleReceived(ByVal deviceid As Short, streamindex As Integer, sample As MediaSample)

    Private Const MBSIZE As Long = 1024 * 1024
    Private Const GBSIZE As Long = 1024 * 1024 * 1024
    Private Const SECOND As Long = 10000000

    Private globaltimer As MainTimer

    Private parserdeviceid As Short
    Private parserstreamindex As Integer          'ATS device - video stream number (channel) [1-4]
    Private parseraddress As String               'hostname / IP
    Private parserusessl As Integer               'use SSL (ATS port) [0/1]
    Private parserpassword As String              'user password
    Private parserallowaudio As Boolean           'allow audio streaming? [1/0]
    Private parserfolder As String                'containing folder
    Private parserfilelist As New List(Of String) 'files to play
    ''' <summary>
    ''' A value of -1 means no file is open, which makes the thread rescan the folder and choose a
    ''' file on its next pass.
    ''' </summary>
    Private parserfileindex As Integer = -1       'index (-1 = no playback)
    Private parserfilename As String              'filename
    Private parserfiletype As Integer             '0 - ATS / 1 - MP4
    Private parserthread As Thread
    Private parsercloseflag As Integer            '1 - close was requested
    Private parserclosehandle As New ManualResetEvent(False)
    ''' <summary>
    ''' Pause is 1 while paused. Skip is -1 for previous, 1 for next and 0 for none; the thread
    ''' clears skip once a file opens or the folder is empty.
    ''' </summary>
    Private controlpauseflag As Integer
    Private controlskipflag As Integer
    '*****************************************************************************************************

    Sub New(timer As MainTimer, deviceid As Short, streamindex As Integer, address As String, usessl As Integer, password As String, allowaudio As Boolean)
        globaltimer = timer
        parserdeviceid = deviceid
        parserstreamindex = streamindex
        parseraddress = address
        parserusessl = usessl
        parserpassword = password
        parserallowaudio = allowaudio
    End Sub

    Public Shared Function Detect(address As String, mustexist As Boolean) As Boolean
        'file URI should be file://....
        If Not address.StartsWith("file://", StringComparison.OrdinalIgnoreCase) Then Return False
        address = address.Substring(7)

        'minimal path length
        If address.Length < 3 Then Return False

        'file should not have a relative path (i.e. dots)
        Dim fullpath As String
        Try
            fullpath = Path.GetFullPath(address)
        Catch ex As Exception
            Return False
        End Try
        If address <> fullpath Then Return False

        'optionally check if the folder exists
        If Not mustexist Then Return True
        Return Directory.Exists(address)
    End Function

    '*****************************************************************************************************

    Public Sub Attach()
        ' With the SSL setting above zero, or an address Detect rejects, no thread is started and
        ' no samples are ever raised.
        If parserusessl > 0 Then Return
        If Not Detect(parseraddress, False) Then Return

        parserfolder = parseraddress.Substring(7)
        parsercloseflag = 0
        ' Without this reset, the idle wait in a new thread would return at once if an earlier
        ' Detach had set the event.
        parserclosehandle.Reset()
        parserthread = New Thread(AddressOf parserthreadwork)
        parserthread.Start()
    End Sub

    Public Sub Detach()
        ' A repeated Detach returns here. The thread exits only when no file is open and it sees
        ' the close flag or the signalled event.
        If parsercloseflag = 1 Then Return
        parsercloseflag = 1
        parserclosehandle.[Set]()
        If parserthread IsNot Nothing Then
            parserthread.Join()
        End If
        ' Clearing the name makes the next Attach start at the first file in the list instead of
        ' stepping from the last one played.
        parserfilename = ""
    End Sub

    ''' <summary>
    ''' Previous and next both also clear pause, so skipping always resumes playback.
    ''' </summary>
    Public Sub Control(code As Integer)
        'backup code (0 - previous / 1 - pause / 2 - resume / 3 - next )
        Select Case code
            Case 0
                controlskipflag = -1
                controlpauseflag = 0
            Case 1
                controlpauseflag = 1
            Case 2
                controlpauseflag = 0
            Case 3
                controlskipflag = 1
                controlpauseflag = 0
        End Select
    End Sub

    ''' <summary>
    ''' Each pass either selects and opens a file, when the index is -1, or handles one sample from
    ''' the open parser, then sleeps 2 ms.
    ''' </summary>
    Private Sub parserthreadwork()
        Dim iparser As IFileParser = Nothing            'general parser
        Dim sample As MediaSample = Nothing             'parse sample
        Dim globalabsolute As Long                      'global (currrent) absolute time
        Dim sampleabsolute As Long                      'backup absolute time
        Dim samplerelative As Long                      'sample relative timestamp
        Dim shift As Long                               'relative timeshift

        Do While True
            If parserfileindex = -1 Then

                'exit if requested
                If parsercloseflag = 1 Then Exit Do

                'load fresh media file list
                collectfiles()

                'select new file (and skip if necessary)
                If parserfilelist.Count > 0 Then
                    Dim previous As String = parserfilename
                    parserfileindex = 0
                    parserfilename = parserfilelist(0)
                    parserfiletype = If(parserfilename.EndsWith("ats", StringComparison.OrdinalIgnoreCase), 0, 1)
                    ' Take the list [a, b, c] with previous c and skip 1: the index is 3, which
                    ' equals Count, so it wraps to 0. With previous a and skip -1, the index is
                    ' -1, which becomes the last entry. If previous was removed from the folder,
                    ' IndexOf gives -1, so next lands on index 0.
                    If previous <> "" Then
                        Dim skip As Integer = If(controlskipflag = 0, 1, controlskipflag)
                        Dim index As Integer = parserfilelist.IndexOf(previous) + skip
                        If index < 0 Then index = parserfilelist.Count - 1
                        If index = parserfilelist.Count Then index = 0
                        parserfileindex = index
                        parserfilename = parserfilelist(index)
                        parserfiletype = If(parserfilename.EndsWith("ats", StringComparison.OrdinalIgnoreCase), 0, 1)
                    End If
                    Select Case parserfiletype
                        Case 0 : iparser = New FileReplayEngine(Nothing, parserdeviceid, parserpassword, parserallowaudio)
                        Case 1 : iparser = New MP4Parser(parserdeviceid, 1, parserallowaudio)
                    End Select
                    ' On failure the skip flag is kept, and the failed file becomes previous on
                    ' the next pass, so selection steps past it in the same direction.
                    If iparser.ParseFileAsync(parserfilename) Then
                        controlskipflag = 0
                    Else
                        parserfileindex = -1
                    End If
                Else
                    controlskipflag = 0
                End If

                'if no playback possible, then idle and repeat lookup
                If parserfileindex = -1 Then

                    'idle for 2 seconds
                    If parserclosehandle.WaitOne(2000) Then Exit Do
                    Continue Do
                End If
            End If

            'move to next sample
            Dim nextfile As Boolean = (controlskipflag <> 0) OrElse (parsercloseflag = 1)
            ' A sample that was not yet due stays held across passes and is checked again; a new
            ' one is fetched only when nothing is held, the held one is special, or the file must
            ' change.
            If sample Is Nothing OrElse sample.specialcontrol OrElse nextfile Then sample = iparser.GetNextSample(nextfile)

            'if no sample (EOF), then next file
            If sample Is Nothing Then
                parserfileindex = -1
                ' Zero marks the timing as unanchored, so the first sample of the next file
                ' re-anchors it.
                samplerelative = 0

                'skip if special
            ElseIf sample.specialcontrol Then

                'copy relative samples ('.mp4' does not have the relative timestamps)
            Else
                If sample.relativetimestamp < 0 Then
                    sample.relativetimestamp = sample.absolutetimestamp
                    ' The value is written as 8 bytes in the machine's byte order at buffer offset
                    ' 18, where updatesampletime also stores the relative time.
                    Buffer.BlockCopy(BitConverter.GetBytes(sample.relativetimestamp), 0, sample.samplebuffer, 18, 8)
                End If

                'update configured sample times (if running in time)
                globalabsolute = globaltimer.GetRelativeTimeStamp()
                If controlpauseflag = 0 Then

                    'initialize relative time (first sample)
                    If samplerelative = 0 Then
                        sampleabsolute = globaltimer.GetAbsoluteTimeStamp()
                        samplerelative = sample.absolutetimestamp
                        ' For example, with the timer at 5,000,000 and a first sample at
                        ' 1,000,000, shift is 4,000,000. A sample at 3,000,000 is then due when
                        ' the timer reaches 7,000,000, and its new absolute time is the anchor
                        ' plus 2,000,000.
                        shift = globalabsolute - samplerelative
                    End If

                    'send in sync according to represented stream time
                    If sample.absolutetimestamp + shift <= globalabsolute Then
                        Dim newabsolute As Long = sampleabsolute + sample.absolutetimestamp - samplerelative
                        updatesampletime(sample, newabsolute, globalabsolute)
                        RaiseEvent SampleReceived(parserdeviceid, parserstreamindex, sample)
                        ' A sample that is not yet due keeps its reference, so the loop waits 2 ms
                        ' and tests it again.
                        sample = Nothing
                    End If

                    'reset relative time (during pause)
                Else
                    ' Unanchoring while paused makes resume re-anchor to the current timer instead
                    ' of sending every held-back sample in a burst.
                    samplerelative = 0
                End If
            End If

            'sample interval
            Thread.Sleep(2)
        Loop
    End Sub

    ''' <summary>
    ''' Keeps the fields and the raw buffer consistent: the absolute time goes at offset 6 and the
    ''' relative time at offset 18, 8 bytes each.
    ''' </summary>
    Private Sub updatesampletime(sample As MediaSample, absolutetime As Long, relativetime As Long)
        sample.absolutetimestamp = absolutetime
        sample.relativetimestamp = relativetime
        Buffer.BlockCopy(BitConverter.GetBytes(absolutetime), 0, sample.samplebuffer, 6, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(relativetime), 0, sample.samplebuffer, 18, 8)
    End Sub

    ''' <summary>
    ''' Runs each time no file is open, so files added to or removed from the folder are picked up
    ''' between plays. The suffix test has no dot, so any name ending in ats or mp4 qualifies. Files
    ''' whose length cannot be read are skipped, as are mp4 files of 3 GB or more. Sorting fixes the
    ''' playback order and the wraparound used when selecting.
    ''' </summary>
    Private Sub collectfiles()
        parserfilelist.Clear()
        If Not Directory.Exists(parserfolder) Then Return

        'collect files
        Dim files() As String
        Dim size As Long
        Try
            files = Directory.GetFiles(parserfolder)
        Catch ex As Exception
            Return
        End Try

        'file selection ('.ats' and/or '.mp4' <3GB)
        For i = 0 To files.Length - 1
            Try
                size = FileLen(files(i))
            Catch ex As Exception
                Continue For
            End Try
            If files(i).EndsWith("ats", StringComparison.OrdinalIgnoreCase) Then parserfilelist.Add(files(i))
            If files(i).EndsWith("mp4", StringComparison.OrdinalIgnoreCase) AndAlso size < 3 * GBSIZE Then parserfilelist.Add(files(i))
        Next

        'sort file list
        parserfilelist.Sort()
    End Sub

End Class
