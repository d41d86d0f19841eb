Imports System.Threading

''' <summary>
''' Polls a camera's inputs and alarms over HTTP and switches its outputs. Every request carries the
''' NOBSESS cookie, which a timer fetches again every 5 minutes.
''' </summary>
Public Class cSanyoPullIOParser
    Inherits cPullIOParser

    Const CMDNOBSESS As String = "/index.html"
    Const CMDCHECKINPUT As String = "/liveimg.cgi?pol=1"
    Const CMDACTIONOUTPUTOFF As String = "/cgi-bin/opecmd.cgi?ope=53&num=0&port="
    Const CMDACTIONOUTPUTON As String = "/cgi-bin/opecmd.cgi?ope=53&num=1&port="
    ''' <summary>
    ''' The first fetch runs 100 ms after construction, then every 300000 ms.
    ''' </summary>
    Const NOBSESSGETINTERVAL1 As Integer = 100
    Const NOBSESSGETINTERVAL2 As Integer = 300000 '5 minutes
    ''' <summary>
    ''' Reply length is FOOTERSIZE plus one block per enabled alarm type. Inputdatacallback treats a
    ''' reply of any other length as the camera's NOBSESS page.
    ''' </summary>
    Const FOOTERSIZE As Integer = 48
    Const MOTIONSIZE As Integer = 32
    Const FACESIZE As Integer = 32
    Const ANALYTICSSIZE As Integer = 2

    Dim sessionhandle As New AutoResetEvent(True) 'set this one to issue a command
    Dim nobsesshandle As New AutoResetEvent(True) 'use this when accessing the nobsessvalue
    Dim nobsesstimerhandle As New AutoResetEvent(True) 'use this when accessing the nobsesstimer
    ''' <summary>
    ''' One counter per output, indexes 0 to 7, so outputs must be 1 to 8. Any other number throws
    ''' IndexOutOfRangeException in Activate or Deactivate.
    ''' </summary>
    Dim activatesessions(7) As Long
    Dim deactivatesessions(7) As Long
    Dim nobsessvalue As String
    Dim nobsesstimer As New System.Threading.Timer(AddressOf nobsesstimercallback, Nothing, Timeout.Infinite, Timeout.Infinite)
    Dim maxinputs As Integer

    Dim pollincludemotion As Boolean
    Dim pollincludeface As Boolean
    Dim pollincludeanalytics As Boolean
    Dim pollurl As String
    Dim pollingsize As Integer

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Int16, ByVal inputs As Integer, ByVal includemotion As Boolean, ByVal includeface As Boolean, ByVal includeanalytics As Boolean, ByVal pullinterval As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, pullinterval)

        'init
        maxinputs = inputs

        'setup poll url and expected size
        pollincludemotion = includemotion
        pollincludeface = includeface
        pollincludeanalytics = includeanalytics
        pollurl = CMDCHECKINPUT
        ' Example: motion, face and analytics all enabled gives 48 + 32 + 32 + 2 = 114 bytes.
        pollingsize = FOOTERSIZE
        If includemotion Then
            pollurl = pollurl + "&motion=1"
            pollingsize = pollingsize + MOTIONSIZE
        End If
        If includeface Then
            pollurl = pollurl + "&face=1"
            pollingsize = pollingsize + FACESIZE
        End If
        If includeanalytics Then
            pollurl = pollurl + "&analytics=1"
            pollingsize = pollingsize + ANALYTICSSIZE
        End If

        'start periodic NOBSESS update
        nobsesstimer.Change(NOBSESSGETINTERVAL1, NOBSESSGETINTERVAL2) 'first time, wait a bit until the HTTP worker thread has started/initialized
    End Sub

    Public Overrides Sub Detach()
        'util call that stops/cleans up any used resources
        'detach should not trigger any callbacks

        'stop periodic NOBSESS update
        nobsesstimerhandle.WaitOne()
        ' The handle is taken first so inputdatacallback cannot reschedule the timer while it is
        ' being disposed. Setting it to Nothing makes later reschedules skip.
        nobsesstimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        nobsesstimer.Dispose()
        nobsesstimer = Nothing
        nobsesstimerhandle.Set()

        MyBase.Detach()
    End Sub

    Public Overrides Sub Check(ByVal clientcontext As Int16, ByVal inputs() As Integer)
        'request to (re)confirm the current state
        'the most impotant/only for digital inputs, always reports all input values, even if not requested
        'outputs are reported if changed

        Dim customheaders As Net.WebHeaderCollection
        customheaders = getcustomheaders()
        ' Without a cookie no request is sent, so polling does nothing until the timer has stored
        ' one.
        If customheaders Is Nothing Then
            Exit Sub
        End If

        'start HTTP request
        Dim theurl As String
        theurl = pollurl

        executeget(clientcontext, theurl, "CMDCHECKINPUT", True, Nothing, customheaders, "", "")
    End Sub

    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = System.Int32.MaxValue)
        'set output
        'pulse time can be supported if done in the driver

        Dim customheaders As Net.WebHeaderCollection
        customheaders = getcustomheaders()
        If customheaders Is Nothing Then
            Exit Sub
        End If

        'activate output
        sessionhandle.WaitOne()
        activateoutputcore2(customheaders, output, pulse1)

        'manual pulsing
        Dim state As cOutputState
        ' The counter rises even without a pulse, so any later Activate voids a pending pulse end.
        ' Example: Activate(2, 1000) sets the counter to 1, and Activate(2) 500 ms later sets it
        ' to 2. The callback holding 1 then skips the switch-off.
        activatesessions(output - 1) += 1
        If pulse1 < Int32.MaxValue Then
            state = New cOutputState
            state.output = output
            state.sessionid = activatesessions(output - 1)
            ' The event is never set, so the callback runs once, on a pool thread, after pulse1
            ' ms. Int32.MaxValue means no pulse.
            startpulse(AddressOf deactivateoutputcallback, state, pulse1)
        End If
        sessionhandle.Set()
    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = System.Int32.MaxValue)
        'set output
        'pulse time can be supported if done in the driver

        Dim customheaders As Net.WebHeaderCollection
        customheaders = getcustomheaders()
        If customheaders Is Nothing Then
            Exit Sub
        End If

        'start HTTP session
        sessionhandle.WaitOne()
        deactivateoutputcore2(customheaders, output)

        'manual pulsing
        Dim state As cOutputState
        ' Mirrors Activate: any later Deactivate voids a pending timed switch-on.
        deactivatesessions(output - 1) += 1
        If pulse1 < Int32.MaxValue Then
            state = New cOutputState
            state.output = output
            state.sessionid = deactivatesessions(output - 1)
            startpulse(AddressOf activateoutputcallback, state, pulse1)
        End If
        sessionhandle.Set()
    End Sub

    Protected Overrides Sub onexecuteresult(ByVal clientcontext As Int16, ByVal command As String, ByVal result As Integer, ByVal userdata As Object, ByVal httpstatus As Integer, ByVal response As System.Net.HttpWebResponse)

        'ignore the outcome of the command
        If command <> "CMDACTIONNOBSESS" Then
            Exit Sub
        End If

        Dim newnobsess As String

        'NOBSESS retrieved, attempting to obtain the new value
        If response Is Nothing Then
            Exit Sub
        End If
        Try
            newnobsess = response.Headers("Set-Cookie")
        Catch ex As Exception
            Exit Sub
        End Try
        If newnobsess Is Nothing Then
            Exit Sub
        End If

        'prep string
        newnobsess = newnobsess.Trim()

        ' Example: "NOBSESS=abc; path=/" yields "abc"; 8 is the length of "NOBSESS=". A header
        ' without ';' or with an empty value keeps the previous cookie.
        If newnobsess.StartsWith("NOBSESS=", StringComparison.OrdinalIgnoreCase) Then
            'valid NOBSESS header found

            Dim pos As Integer
            pos = newnobsess.IndexOf(";"c)
            If pos = -1 Then
                Exit Sub
            End If

            'obtain value of NOBSESS
            newnobsess = newnobsess.Substring(8, pos - 8).Trim()
            If newnobsess = "" Then
                Exit Sub
            End If

            'set the nobsess value
            nobsesshandle.WaitOne()
            nobsessvalue = newnobsess
            nobsesshandle.Set()
        End If
    End Sub

    Protected Overrides Function inputdatacallback(ByVal clientcontext As Int16, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean
        'if NOBSESS value is not available or no longer correct then the camera responds with a NOBSESS HTML page
        'the first is not really valid, so acquire a NOBSESS
        'acquiring the NOBSESS after 5 minutes is optional, but recommended
        If datasize <> pollingsize Then
            nobsesstimerhandle.WaitOne()
            ' Nothing once Detach has run.
            If Not nobsesstimer Is Nothing Then
                nobsesstimer.Change(500, NOBSESSGETINTERVAL2) 'on first GET wait a bit before obtaining the NOBSESS value (to account for duplicate GET issue)
            End If
            nobsesstimerhandle.Set()
            Return False
        End If

        Dim metadata As belnotec.MetaItemList
        Dim i As Integer

        'the first byte contains DIN data
        metadata = New belnotec.MetaItemList
        Dim inputdata As Byte
        ' Byte 33 of the footer holds the inputs: bit i is input i + 1.
        inputdata = data(33)
        Dim input As Integer
        ' isbitset masks the bit number to 0 to 7, so with more than 8 inputs, input 9 repeats
        ' input 1.
        For i = 0 To maxinputs - 1
            input = i + 1
            Dim inputitem As belnotec.InputItem
            inputitem = belnotec.MetaItem.FromInputData(input, (isbitset(inputdata, i)))
            metadata.Add(inputitem)
        Next
        If metadata.Count > 0 Then
            ' Inputs are reported with the caller's context. The alarms below use -1.
            metadatacallback.Invoke(clientcontext, deviceid, metadata, Nothing)
        End If

        'the next byte(s) contain the alarm data
        If pollincludemotion Then
            '00000002 00000000
            Dim motion As Boolean = False
            Dim motion32 As UInt32
            ' Eight 32-bit words at bytes 48 to 79. Any nonzero word means motion. Each word is
            ' only compared with zero, so byte order does not matter.
            For i = 0 To 7
                motion32 = BitConverter.ToUInt32(data, (FOOTERSIZE + i * 4))
                If motion32 > 0 Then
                    motion = True
                    Exit For
                End If
            Next
            metadata = New belnotec.MetaItemList
            Dim deviceitem As belnotec.DeviceMotionItem
            deviceitem = belnotec.MetaItem.FromDeviceMotionData(1, (motion), 1)
            metadata.Add(deviceitem)
            metadatacallback.Invoke(-1, deviceid, metadata, Nothing)
        End If

        If pollincludeface Then
            '00000000 00000000
            Dim face As Boolean = False
            Dim face32 As UInt32
            For i = 0 To 7
                ' Eight words after the motion block, if present, any nonzero means a face.
                face32 = BitConverter.ToUInt32(data, FOOTERSIZE + If(pollincludemotion, MOTIONSIZE, 0) + i * 4)
                If face32 > 0 Then
                    face = True
                    Exit For
                End If
            Next
            metadata = New belnotec.MetaItemList
            Dim analyticsitem As belnotec.AnalyticsItem
            analyticsitem = belnotec.MetaItem.FromAnalyticsData(31, (face))
            metadata.Add(analyticsitem)
            metadatacallback.Invoke(-1, deviceid, metadata, Nothing)
        End If

        If pollincludeanalytics Then
            '0000
            Dim obturbox As Byte
            Dim tvvideodetect As Byte
            ' The last two bytes of the reply, any nonzero value sets the alarm.
            obturbox = data(pollingsize - ANALYTICSSIZE)
            tvvideodetect = data(pollingsize - ANALYTICSSIZE + 1)
            metadata = New belnotec.MetaItemList
            Dim analyticsitem As belnotec.AnalyticsItem
            analyticsitem = belnotec.MetaItem.FromAnalyticsData(21, (obturbox > 0))
            metadata.Add(analyticsitem)
            metadatacallback.Invoke(-1, deviceid, metadata, Nothing)
            metadata = New belnotec.MetaItemList
            analyticsitem = belnotec.MetaItem.FromAnalyticsData(20, (tvvideodetect > 0))
            metadata.Add(analyticsitem)
            metadatacallback.Invoke(-1, deviceid, metadata, Nothing)
        End If

        Return True
    End Function

    Private Sub activateoutputcore2(ByVal customheaders As Net.WebHeaderCollection, ByVal output As Integer, Optional ByVal pulse1 As Integer = Int32.MaxValue)
        'starts a HTTP connection and switches on the output
        Dim theurl As String
        theurl = CMDACTIONOUTPUTON
        ' Camera ports are zero-based: output 1 becomes port=0.
        theurl = theurl + solrenor.cConvert.ToString(output - 1)
        executeget(-2, theurl, "CMDACTIONOUTPUT", False, Nothing, customheaders, "", "")

        'NOTE: does not keep the connection open beyond the GET
    End Sub

    Private Sub deactivateoutputcore2(ByVal customheaders As Net.WebHeaderCollection, ByVal output As Integer)
        'starts a HTTP connection and switches off the output
        Dim theurl As String
        theurl = CMDACTIONOUTPUTOFF
        theurl = theurl + solrenor.cConvert.ToString(output - 1)
        executeget(-2, theurl, "CMDACTIONOUTPUT", False, Nothing, customheaders, "", "")

        'NOTE: does not keep the connection open beyond the GET
    End Sub

    Private Sub deactivateoutputcallback(ByVal [state] As Object, ByVal timedOut As Boolean)
        Dim customheaders As Net.WebHeaderCollection
        customheaders = getcustomheaders()
        If customheaders Is Nothing Then
            Exit Sub
        End If

        'get the parameters
        Dim cstate As cOutputState = CType(state, cOutputState)
        Dim output As Integer = cstate.output

        'deactivate the output
        sessionhandle.WaitOne()
        If cstate.sessionid = activatesessions(output - 1) Then 'only deactivate if the output is not activated afterwards again
            deactivateoutputcore2(customheaders, output)
        End If
        sessionhandle.Set()
    End Sub

    Private Sub activateoutputcallback(ByVal [state] As Object, ByVal timedOut As Boolean)
        Dim customheaders As Net.WebHeaderCollection
        customheaders = getcustomheaders()
        If customheaders Is Nothing Then
            Exit Sub
        End If

        'get the parameters
        Dim cstate As cOutputState = CType(state, cOutputState)
        Dim output As Integer = cstate.output

        'activate the output
        sessionhandle.WaitOne()
        If cstate.sessionid = deactivatesessions(output - 1) Then 'only activate if the output is not deactivated afterwards again
            activateoutputcore2(customheaders, output, Int32.MaxValue)
        End If
        sessionhandle.Set()
    End Sub

    Private Function getcustomheaders() As Net.WebHeaderCollection
        Dim customheaders As Net.WebHeaderCollection = Nothing

        ' In VB, Nothing also equals "", so no header is built until a value has been stored.
        nobsesshandle.WaitOne()
        If nobsessvalue <> "" Then
            customheaders = New Net.WebHeaderCollection
            customheaders.Add(Net.HttpRequestHeader.Cookie, "NOBSESS=" + nobsessvalue + ";")
        End If
        nobsesshandle.Set()

        Return customheaders
    End Function

    ''' <summary>
    ''' Sends no cookie header, since this request is what obtains one.
    ''' </summary>
    Private Sub nobsesstimercallback(ByVal state As Object)
        'initiated by timer
        Dim theurl As String = CMDNOBSESS

        'start HTTP request
        executeget(-2, theurl, "CMDACTIONNOBSESS", False, Nothing, Nothing, "", "")

        'NOTE: does not keep the connection open beyond the GET
        'In the onexecuteresult function the new NOBSESS value is obtained from the response
    End Sub

    Private Sub startpulse(ByVal callback As WaitOrTimerCallback, ByVal state As Object, ByVal pulse1 As Integer)
        Dim waitevent As New ManualResetEvent(False)
        Dim registration As RegisteredWaitHandle = Nothing
        SyncLock waitevent
            registration = ThreadPool.RegisterWaitForSingleObject(waitevent, Sub(s As Object, t As Boolean)
                                                                                 SyncLock waitevent
                                                                                     registration.Unregister(Nothing)
                                                                                 End SyncLock
                                                                                 waitevent.Close()
                                                                                 callback(s, t)
                                                                             End Sub, state, pulse1, True)
        End SyncLock
    End Sub

    Private Function isbitset(ByVal b As Byte, ByVal bit As Integer) As Boolean

        ' Example: b = &H05, bit 2 gives 5 >> 2 = 1, And 1 = 1, so True.
        bit = bit And 7 'only allow bits 0 - 7
        Dim vb As Byte
        Dim vr As Byte

        vb = b >> bit
        vr = vb And 1

        Return (vr = 1)
    End Function

End Class
