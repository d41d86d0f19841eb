' Holds small shared types for devices and releases. SourceHelper sorts DEVICESOURCE values into
' inclusive ranges and converts between input numbers and sources. PlatformVersion parses version
' text, packs its parts into two comparable numbers and formats them, and PlatformVersionState
' builds a release record on top of its parser. WebpageLoader fetches one URL at a time on
' thread-pool threads: Load queues the work, and a chain of asynchronous callbacks sends any POST
' body, reads the reply into a fixed buffer and raises Loaded. Each end of that chain signals
' closehandle, so Close can wait for it.
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.IO
Imports solrenor

Public Class SourceHelper
    Public Shared Function IsInputSource(ByVal source As DEVICESOURCE) As Boolean
        ' Two separate ranges count as inputs: BASICINPUT1 through BASICINPUT4, and the values after
        ' LPRUSER2 up to BASICINPUT12.
        Return (source >= DEVICESOURCE.BASICINPUT1 AndAlso source <= DEVICESOURCE.BASICINPUT4) OrElse (source > DEVICESOURCE.LPRUSER2 AndAlso source <= DEVICESOURCE.BASICINPUT12)
    End Function

    ''' <summary>
    ''' Returns a 1-based input number for the first range. For the second range it returns the
    ''' distance from LPRUNREGISTERED. GetSourceForInput is the inverse.
    ''' </summary>
    Public Shared Function GetInputForSource(ByVal source As DEVICESOURCE) As Integer
        ' Every value up to BASICINPUT4 takes this branch, including values that are not inputs,
        ' so callers should test IsInputSource first. BASICINPUT1 gives 1.
        If source <= DEVICESOURCE.BASICINPUT4 Then
            Return CInt(source - DEVICESOURCE.BASICINPUT1) + 1
        Else
            Return CInt(source - DEVICESOURCE.LPRUNREGISTERED)
        End If
    End Function

    Public Shared Function GetSourceForInput(ByVal input As Integer) As DEVICESOURCE
        ' Inputs 1 to 4 map onto consecutive values from BASICINPUT1. Higher inputs are added to
        ' LPRUNREGISTERED, so input 5 gives LPRUNREGISTERED + 5 = BASICINPUT5.
        If input <= 4 Then
            Return CType(input + DEVICESOURCE.BASICINPUT1 - 1, DEVICESOURCE)
        Else
            Return CType(input + DEVICESOURCE.LPRUNREGISTERED, DEVICESOURCE)
        End If
    End Function

    Public Shared Function IsComplexSource(ByVal source As DEVICESOURCE) As Boolean
        Return (source >= DEVICESOURCE.COMPLEXFIRST AndAlso source <= DEVICESOURCE.COMPLEXLAST)
    End Function

    Public Shared Function IsPlateSource(ByVal source As DEVICESOURCE) As Boolean
        Return source >= DEVICESOURCE.LPRUNREGISTERED AndAlso source <= DEVICESOURCE.LPRUSER2
    End Function

    Public Shared Function IsUserPlateSource(ByVal source As DEVICESOURCE) As Boolean
        Return source >= DEVICESOURCE.LPRUSER1 AndAlso source <= DEVICESOURCE.LPRUSER2
    End Function

    Public Shared Function IsNeuralSource(ByVal source As DEVICESOURCE) As Boolean
        Return source >= DEVICESOURCE.NEURALFIRST AndAlso source <= DEVICESOURCE.NEURALLAST
    End Function

    ''' <summary>
    ''' On a match, offset receives 50 for the first custom range or 100 for the second. When there
    ''' is no match, offset keeps the caller's value.
    ''' </summary>
    Public Shared Function IsCustomSource(ByVal source As DEVICESOURCE, Optional ByRef offset As Integer = 0) As Boolean
        If source >= DEVICESOURCE.CUSTOMFIRST AndAlso source <= DEVICESOURCE.CUSTOMLAST Then
            offset = 50
            Return True
        ElseIf source >= DEVICESOURCE.CUSTOMFIRST2 AndAlso source <= DEVICESOURCE.CUSTOMLAST2 Then
            offset = 100
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function IsCustomSource(ByVal source As DEVICESOURCE, ByVal code As String, ByVal table As MainAdministratorDataSet.DEVICEEVENTSOURCESDataTable) As Boolean
        Dim offset As Integer
        If Not IsCustomSource(source, offset) Then Return False
        ' The row id is the source value minus the range offset. With no matching row the result
        ' is False; otherwise only the first row's code is compared.
        Dim rows() As MainAdministratorDataSet.DEVICEEVENTSOURCESRow = table.Select("id=" & Converter.ToString(source - offset))
        If rows.Length = 0 Then Return False
        Return rows(0).code = code
    End Function
End Class

Public Class cSendState
    Public socket As Socket
    Public data() As Byte
    Public sent As Integer
End Class

Public Class cDrive
    Public letter As String
    Public total As Long
    Public free As Long
End Class

Public Class PlatformVersion
    Implements IComparable(Of PlatformVersion)

    Public Shared Operator <(ByVal version1 As PlatformVersion, ByVal version2 As PlatformVersion) As Boolean
        ' CompareTo returns only -1, 0 or 1, so each operator tests exact values. A Nothing right
        ' operand counts as smaller, while a Nothing left operand throws.
        Return version1.CompareTo(version2) = -1
    End Operator

    Public Shared Operator <=(ByVal version1 As PlatformVersion, ByVal version2 As PlatformVersion) As Boolean
        ' "< 1" accepts -1 or 0, which means less than or equal.
        Return version1.CompareTo(version2) < 1
    End Operator

    Public Shared Operator >(ByVal version1 As PlatformVersion, ByVal version2 As PlatformVersion) As Boolean
        Return version1.CompareTo(version2) = 1
    End Operator

    Public Shared Operator >=(ByVal version1 As PlatformVersion, ByVal version2 As PlatformVersion) As Boolean
        Return version1.CompareTo(version2) > -1
    End Operator

    Public Shared Operator =(ByVal version1 As PlatformVersion, ByVal version2 As PlatformVersion) As Boolean
        Return version1.CompareTo(version2) = 0
    End Operator

    Public Shared Operator <>(ByVal version1 As PlatformVersion, ByVal version2 As PlatformVersion) As Boolean
        Return version1.CompareTo(version2) <> 0
    End Operator

    ''' <summary>
    ''' Compares only major and minor, ignoring modification and build. 5.3.0 ^ 5.2.9 is True, but
    ''' 5.2.9 ^ 5.2.1 is False.
    ''' </summary>
    Public Shared Operator ^(ByVal version1 As PlatformVersion, ByVal version2 As PlatformVersion) As Boolean
        Return 1000000 * version1.versionmajor + 1000 * version1.versionminor > 1000000 * version2.versionmajor + 1000 * version2.versionminor
    End Operator

    Private versionmajor As Integer
    Private versionminor As Integer
    Private versionmodification As Integer
    Private versionbuild As Integer

    Private shortversionnumber As Integer
    ''' <summary>
    ''' Both packed numbers are kept in step by getversionnumbercore, which each constructor calls.
    ''' </summary>
    Private longversionnumber As Long

    Public Sub New(ByVal major As Integer, ByVal minor As Integer, ByVal modification As Integer)
        versionmajor = major
        versionminor = minor
        versionmodification = modification
        versionbuild = 0
        getversionnumbercore()
    End Sub

    Public Sub New(ByVal major As Integer, ByVal minor As Integer, ByVal modification As Integer, ByVal build As Integer)
        versionmajor = major
        versionminor = minor
        versionmodification = modification
        versionbuild = build
        getversionnumbercore()
    End Sub

    ''' <summary>
    ''' Uses the short number, so build is ignored. A version 3.4.5 gives 3004005, and Check(3, 4,
    ''' 0) compares it with 3004000 and returns True.
    ''' </summary>
    Public Function Check(ByVal major As Integer, ByVal minor As Integer, ByVal modification As Integer) As Boolean
        Dim versionnumber As Integer = 1000000 * major + 1000 * minor + modification
        Return shortversionnumber >= versionnumber
    End Function

    ''' <summary>
    ''' Uses the long number, so the build decides between equal major.minor.modification values.
    ''' Nothing sorts below any version.
    ''' </summary>
    Public Function CompareTo(ByVal other As PlatformVersion) As Integer Implements System.IComparable(Of PlatformVersion).CompareTo
        If other Is Nothing Then
            Return 1
        End If
        If longversionnumber < other.longversionnumber Then
            Return -1
        ElseIf longversionnumber > other.longversionnumber Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Shared Function FromPath(ByVal path As String) As PlatformVersion
        ' Takes the last "version-" in the path; 8 is the length of that marker.
        ' "…/version-3-4-5.txt" becomes "3-4-5" and then version 3.4.5.0. A path without a ".txt"
        ' ending returns Nothing.
        Dim pos As Integer = path.LastIndexOf("version-")
        If pos = -1 Then Return Nothing
        path = path.Substring(pos + 8)
        If Not path.EndsWith(".txt") Then Return Nothing
        path = path.Substring(0, path.Length - 4)
        Return FromString(path, "-"c)
    End Function

    Public Shared Function FromString(ByVal versionstring As String, Optional ByVal separator As Char = "."c) As PlatformVersion
        ' In VB a Nothing string equals "", so a Nothing argument also returns Nothing here.
        If versionstring = "" Then Return Nothing

        Dim versions() As String = versionstring.Split(separator)
        Dim items As Integer = versions.Length
        ' One to four parts are accepted, and any part left out stays 0.
        If items > 4 Then Return Nothing
        Dim major As Short, minor As Short, modification As Short, build As Short
        If Not CommonShared.ParseValue(versions(0), major) Then Return Nothing
        If items > 1 AndAlso Not CommonShared.ParseValue(versions(1), minor) Then Return Nothing
        If items > 2 AndAlso Not CommonShared.ParseValue(versions(2), modification) Then Return Nothing
        If items > 3 AndAlso Not CommonShared.ParseValue(versions(3), build) Then Return Nothing

        ' These limits keep each part inside its slot of the packed numbers. With major at most
        ' 999, shortversionnumber stays at or below 999999999, which is inside Integer range.
        If major > 999 Then Return Nothing
        If minor > 999 Then Return Nothing
        If modification > 999 Then Return Nothing
        If build > 9999 Then Return Nothing

        Return New PlatformVersion(major, minor, modification, build)
    End Function

    ''' <summary>
    ''' Index 0 is major through 3 for build; any other index gives 0.
    ''' </summary>
    Public Function GetVersionNumber(ByVal index As Integer) As Integer
        Select Case index
            Case 0 : Return versionmajor
            Case 1 : Return versionminor
            Case 2 : Return versionmodification
            Case 3 : Return versionbuild
            Case Else : Return 0
        End Select
    End Function

    Public Function GetShortVersionNumber() As Integer
        Return shortversionnumber
    End Function

    Public Function GetLongVersionNumber() As Long
        Return longversionnumber
    End Function

    ''' <summary>
    ''' Omits the build, and the separator can be chosen.
    ''' </summary>
    Public Function ToCoreString(Optional ByVal c As Char = "."c) As String
        Return Converter.ToString(versionmajor) & c & Converter.ToString(versionminor) & c & Converter.ToString(versionmodification)
    End Function

    Public Function ToUserString(Optional ByVal addoldbuild As Boolean = True) As String
        If versionmajor > 20 Then
            Return "20" & Converter.ToString(versionmajor) & " R" & Converter.ToString(versionminor) & " M" & Converter.ToString(versionmodification)
        Else
            Dim s As String = Converter.ToString(versionmajor) & "." & Converter.ToString(versionminor) & "." & Converter.ToString(versionmodification)
            If addoldbuild AndAlso versionbuild > 0 Then
                s &= "." & Converter.ToString(versionbuild)
            End If
            Return s
        End If
    End Function

    Private Sub getversionnumbercore()
        shortversionnumber = 1000000 * versionmajor + 1000 * versionminor + versionmodification
        longversionnumber = 10000000000L * versionmajor + 10000000L * versionminor + 10000L * versionmodification + CLng(versionbuild)
    End Sub
End Class

Public Class PlatformVersionState
    Public version As PlatformVersion
    Public releasedate As String
    Public hashes() As String

    ''' <summary>
    ''' Expects exactly five "|" fields: a dotted version, a release date kept as text, and three
    ''' hashes prefixed "HASHCZ-", "HASHEN-" and "HASHDE-" in that order.
    ''' "1.2.3|d|HASHCZ-a|HASHEN-b|HASHDE-c" gives hashes a, b and c. A bad version, a wrong prefix
    ''' or an empty hash returns Nothing.
    ''' </summary>
    Public Shared Function FromString(ByVal data As String) As PlatformVersionState
        Dim items() As String = data.Split("|"c)
        If items.Length <> 5 Then Return Nothing
        Dim state As New PlatformVersionState
        state.version = PlatformVersion.FromString(items(0), "."c)
        If state.version Is Nothing Then Return Nothing
        state.releasedate = items(1)
        If Not items(2).StartsWith("HASHCZ-") OrElse Not items(3).StartsWith("HASHEN-") OrElse Not items(4).StartsWith("HASHDE-") Then Return Nothing
        state.hashes = New String(2) {}
        state.hashes(0) = items(2).Substring(7)
        state.hashes(1) = items(3).Substring(7)
        state.hashes(2) = items(4).Substring(7)
        If state.hashes(0).Length = 0 OrElse state.hashes(1).Length = 0 OrElse state.hashes(2).Length = 0 Then Return Nothing
        Return state
    End Function
End Class

Public Class MainDeviceType
    ''' <summary>
    ''' Special brand ids start at SPECIALBRANDFIRST, which shares the value 200 with SPECIALCAPT.
    ''' </summary>
    Public Const SPECIALBRANDFIRST As Integer = 200
    Public Const SPECIALCAPT As Integer = 200
    Public Const SPECIALAWBS As Integer = 201
    Public Const SPECIALFILE As Integer = 202

    Public typename As String
    Public autptz As Integer
    Public ports As Integer
    Public brandid As Integer
    Public inputs As Integer
    Public outputs As Integer
    Public audiomode As Integer
    Public friendname As String
    Public customstreams As Integer
    Public autotracking As Integer
    Public patrolling As Integer
    Public relativezoom As Integer
    Public fakevideo As Integer
    Public virtualports As Integer
    Public sharedtypeid As Integer
    Public authtype As Integer
    Public options As Integer
    Public mediaservice As Integer
    Public hybridbrandid As Integer

End Class

Public Class WebpageLoader

    ''' <summary>
    ''' result is 0 with the ASCII text when at least one byte arrived, and otherwise -1 with "".
    ''' Failures inside Load raise this on the caller's thread; every other outcome raises it on a
    ''' thread-pool thread.
    ''' </summary>
    Public Event Loaded(ByVal result As Integer, ByVal data As String)

    ''' <summary>
    ''' 153600 bytes is 150 KiB. Longer replies are cut at this size but still reported as success.
    ''' </summary>
    Private Const MAXWEBSIZE As Integer = 153600
    ''' <summary>
    ''' Milliseconds allowed for each single read before the stream is closed.
    ''' </summary>
    Private Const READTIMEOUT As Integer = 20000

    Private requestsource As Uri
    Private requesting As Boolean
    Private request As HttpWebRequest
    Private requeststream As Stream
    Private response As HttpWebResponse
    Private responsestream As Stream
    Private postdata() As Byte

    ''' <summary>
    ''' Allocated once and reused by every load; receivesize counts the valid bytes.
    ''' </summary>
    Private receivedata(MAXWEBSIZE - 1) As Byte
    Private receivesize As Integer

    Private resultcode As Integer

    ''' <summary>
    ''' Starts signalled, so Close(True) returns at once when no load has run. Load resets it, and
    ''' each end of the callback chain sets it again.
    ''' </summary>
    Private closehandle As New Threading.ManualResetEvent(True)

    Public Sub New()
    End Sub

    Public Sub Load(ByVal url As String, ByVal postdatatext As String)
        ' A Load made while another is running is ignored and raises no event.
        If requesting Then Return

        ' Prepare request
        requesting = True
        ' An invalid URL reports -1 at once. closehandle is still signalled here, so a waiting
        ' Close does not block.
        Try
            requestsource = New Uri(url)
        Catch ex As UriFormatException
            resultcode = -1
            loadcallback()
            Return
        End Try

        Try
            ' CType throws when the created request is not an HttpWebRequest, and that case is
            ' reported as -1 as well.
            request = CType(WebRequest.Create(requestsource), HttpWebRequest)
        Catch ex As Exception
            resultcode = -1
            loadcallback()
            Return
        End Try

        request.ServicePoint.ConnectionLimit = 100
        ' Non-empty post text turns the request into a form POST whose body is the ASCII bytes of
        ' that text.
        If postdatatext <> "" Then
            postdata = Encoding.ASCII.GetBytes(postdatatext)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = postdata.Length
        End If

        ' Start asynchronous request
        receivesize = 0
        response = Nothing
        responsestream = Nothing
        closehandle.Reset()
        ' Without a body, the chain goes straight to the response; with one, it first writes the
        ' request stream.
        If postdata Is Nothing Then
            ThreadPool.QueueUserWorkItem(AddressOf continueloadingsimple, request)
        Else
            ThreadPool.QueueUserWorkItem(AddressOf continueloadingadvanced, request)
        End If
    End Sub

    ''' <summary>
    ''' Closing the streams or aborting the request makes the pending asynchronous call fail. Its
    ''' error path then raises Loaded and sets closehandle, which is what the wait below ends on.
    ''' </summary>
    Public Sub Close(ByVal wait As Boolean)
        If requesting Then
            ' Force close
            safecleanup()
        End If
        If wait Then
            ' Wait for closure
            closehandle.WaitOne()
        End If
    End Sub

    Private Sub loadcallback()
        ' requesting is cleared before the event, so the handler already sees the loader as idle.
        If resultcode < 0 OrElse receivesize = 0 Then
            requesting = False
            RaiseEvent Loaded(-1, "")
        Else
            ' Encoding.ASCII turns bytes above 127 into '?'.
            Dim content As String = Encoding.ASCII.GetString(receivedata, 0, receivesize)
            requesting = False
            RaiseEvent Loaded(0, content)
        End If
    End Sub

    ''' <summary>
    ''' Success continues in responsecallback. Any failure to start closes an attached error
    ''' response, and then the shared tail reports -1 and signals closehandle.
    ''' </summary>
    Private Sub continueloadingsimple(ByVal state As Object)
        Try
            request.BeginGetResponse(AddressOf responsecallback, request)
        Catch exweb As WebException
            If exweb.Response IsNot Nothing Then
                Try
                    exweb.Response.Close()
                Catch
                End Try
            End If
            GoTo geterror
        Catch
            GoTo geterror
        End Try
        Return
geterror:
        resultcode = -1
        loadcallback()
        closehandle.Set()
    End Sub

    ''' <summary>
    ''' If the request stream cannot be requested, the chain falls back to asking for the response
    ''' directly.
    ''' </summary>
    Private Sub continueloadingadvanced(ByVal state As Object)
        Try
            request.BeginGetRequestStream(AddressOf requestcallback, request)
        Catch
            continueloadingsimple(request)
        End Try
    End Sub

    ''' <summary>
    ''' Each outcome here, including a failed write, ends in continueloadingsimple, so a write
    ''' failure does not stop the response from being requested.
    ''' </summary>
    Private Sub requestcallback(ByVal ar As IAsyncResult)
        Dim queryfailed As Boolean
        Try
            requeststream = request.EndGetRequestStream(ar)
        Catch
            continueloadingsimple(request)
            Return
        End Try

        Try
            requeststream.Write(postdata, 0, postdata.Length)
        Catch
            queryfailed = True
        End Try

        Try
            requeststream.Close()
        Catch
        End Try

        If queryfailed Then
            continueloadingsimple(request)
            Return
        End If

        continueloadingsimple(request)
    End Sub

    Private Sub responsecallback(ByVal ar As IAsyncResult)
        Try
            ' HTTP error statuses arrive as WebException. Their response is closed unread and the
            ' load ends as a failure.
            response = CType(request.EndGetResponse(ar), HttpWebResponse)
        Catch exweb As WebException
            If exweb.Response IsNot Nothing Then
                Try
                    exweb.Response.Close()
                Catch
                End Try
            End If
            GoTo geterror
        Catch
            GoTo geterror
        End Try

        Dim readfailed As Boolean
        Dim readstarted As Boolean
        Try
            responsestream = response.GetResponseStream()
        Catch
            readfailed = True
        End Try

        If Not readfailed Then
            Dim asyncresult As IAsyncResult
            Try
                ' The first read fills the buffer from its start. The registered wait runs
                ' readtimercallback after READTIMEOUT ms if the read is still pending; that
                ' callback closes the stream, which ends the read.
                asyncresult = responsestream.BeginRead(receivedata, 0, MAXWEBSIZE, AddressOf readcallback, responsestream)
            Catch
                asyncresult = Nothing
                ' readstarted is set here when BeginRead throws, and it sends the code into the
                ' failure branch below.
                readstarted = True
            End Try
            If Not readstarted Then
                ThreadPool.RegisterWaitForSingleObject(asyncresult.AsyncWaitHandle, AddressOf readtimercallback, responsestream, READTIMEOUT, True)
            End If
        End If

        ' A stream that could not be opened or read from closes the response and reports -1.
        If readfailed OrElse readstarted Then
            Try
                response.Close()
            Catch
            End Try

            resultcode = -1
            loadcallback()
            closehandle.Set()
        End If
        Return
geterror:
        resultcode = -1
        loadcallback()
        closehandle.Set()
    End Sub

    Private Sub readcallback(ByVal ar As IAsyncResult)
        Dim readcount As Integer = 0
        Try
            ' A failed EndRead, including one caused by the timeout closing the stream, counts as
            ' 0 bytes and ends the load with what was already received.
            readcount = responsestream.EndRead(ar)
        Catch
        End Try
        receivesize += readcount
        Dim freespace As Integer = MAXWEBSIZE - receivesize

        ' The load ends at the end of the stream or with a full buffer. Reads of 100000 and then
        ' 53600 bytes leave freespace at 0 and finish, and any further bytes are dropped.
        ' resultcode 0 still yields -1 in loadcallback when nothing was received.
        If readcount = 0 OrElse freespace = 0 Then
            Try
                responsestream.Close()
            Catch
            End Try
            resultcode = 0
            loadcallback()
            closehandle.Set()
            Return
        End If

        Dim asyncresult As IAsyncResult
        Dim readfailed As Boolean
        Try
            ' Each read appends at receivesize and is limited to freespace, so it never writes
            ' past the buffer.
            asyncresult = responsestream.BeginRead(receivedata, receivesize, freespace, AddressOf readcallback, responsestream)
        Catch
            asyncresult = Nothing
            readfailed = True
        End Try
        If Not readfailed Then
            ThreadPool.RegisterWaitForSingleObject(asyncresult.AsyncWaitHandle, AddressOf readtimercallback, responsestream, READTIMEOUT, True)
        End If

        ' If the next read cannot start, the bytes received so far are reported as a success.
        If readfailed Then
            Try
                responsestream.Close()
            Catch
            End Try
            resultcode = 0
            loadcallback()
            closehandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' Once a response exists, only its stream and the response are closed; before that, the
    ''' request stream is closed and the request aborted. Exceptions from each step are ignored.
    ''' </summary>
    Private Sub safecleanup()
        If response IsNot Nothing Then
            If responsestream IsNot Nothing Then
                Try
                    responsestream.Close()
                Catch
                End Try
            End If
            Try
                response.Close()
            Catch
            End Try
        ElseIf request IsNot Nothing Then
            If requeststream IsNot Nothing Then
                Try
                    requeststream.Close()
                Catch
                End Try
            End If
            Try
                request.Abort()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' timedout is False when the read finished first, and then nothing is closed. The wait was
    ''' registered to run only once.
    ''' </summary>
    Private Sub readtimercallback(ByVal state As Object, ByVal timedout As Boolean)
        If timedout Then
            Dim s As Stream = CType(state, Stream)
            Try
                s.Close()
            Catch
            End Try
        End If
    End Sub
End Class
