''' <summary>
''' Splits incoming text into frames and raises typed events from them. A subclass reads from its
''' transport and passes each chunk to parsetextdata, along with a TextReadState it keeps across
''' calls. That method buffers characters between matching brackets. It sends each closed [...]
''' frame to parseateasmessage and each closed {...} frame to parsejsonmessage. Bracket frames whose
''' first word is NORTEVIO are routed by the context given to the constructor: administrator
''' commands raise the event, video wall and user events, and server commands raise the server event
''' and meta events. A field that fails to parse or falls outside the fixed limits makes the message
''' drop silently.
''' </summary>
Public MustInherit Class APIBaseReceiver
    Protected Enum READTYPE
        NONE
        NORTEVIO
        JSON
    End Enum

    ''' <summary>
    ''' Holds one partly read frame between calls: the kind of frame, how many opening brackets of
    ''' that kind are still unclosed, and the text collected so far. Reset returns it to idle and
    ''' empties the buffer.
    ''' </summary>
    Protected Class TextReadState
        Public readtype As READTYPE
        Public readopen As Integer
        Public readdata As New Text.StringBuilder

        Public Sub Reset()
            readtype = READTYPE.NONE
            readopen = 0
            readdata.Clear()
        End Sub
    End Class

    Public Event APIAdministratorEvent(ByVal status As Integer, ByVal maincode As Integer, ByVal code As Integer)
    Public Event APIAdministratorVideoWall(ByVal monitor As Integer, ByVal submonitor As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal wallid As Integer, ByVal streamid As Integer)
    Public Event APIAdministratorUser(ByVal action As String, ByVal userid As Integer)
    Public Event APIServerEvent(ByVal status As Integer, ByVal deviceid As Short, ByVal eventcode As String, ByVal eventdata As String)
    Public Event APIServerMeta(ByVal deviceid As Short, ByVal time As Long, ByVal eventcode As String, ByVal metadata As String)
    Public Event APIJsonObject(ByVal json As String)

    Protected Const BUFFERSIZE As Integer = 1024
    ''' <summary>
    ''' Limit on buffered frame text, checked by parsetextdata.
    ''' </summary>
    Protected Const MAXSIZE As Integer = 5120

    ''' <summary>
    ''' Longest event or meta code accepted; a longer code drops the message.
    ''' </summary>
    Private Const MAXCODELENGTH As Integer = 20

    ''' <summary>
    ''' Absolute meta times are Windows file times (100 ns ticks since 1601 UTC) and must lie
    ''' between the start of the year 2000 and the start of the year 3000.
    ''' </summary>
    Private MINABSOLUTETIMESTAMP As Long = New Date(2000, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc).ToFileTimeUtc
    Private MAXABSOLUTETIMESTAMP As Long = New Date(3000, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc).ToFileTimeUtc
    ''' <summary>
    ''' Largest relative meta time: 30 days in milliseconds, 2,592,000,000.
    ''' </summary>
    Private MAXTIMEOFFSET As Long = New TimeSpan(30, 0, 0, 0).TotalMilliseconds

    ''' <summary>
    ''' Set once in the constructor; it decides whether NORTEVIO commands are read as administrator
    ''' or server commands.
    ''' </summary>
    Private apicontext As APISERVERCONTEXT

    Public Sub New(ByVal context As APISERVERCONTEXT)
        apicontext = context
    End Sub

    Public MustOverride Function Open(ByVal openparams() As Object) As Integer
    Public MustOverride Sub Close()

    Protected Sub parsetextdata(ByVal state As TextReadState, ByVal newdata As String)
        Dim c As Char

        ' The size check runs once per call, before the new text is read, so a frame can grow past
        ' MAXSIZE within one chunk. It is then discarded at the start of the next call, together
        ' with that call's whole chunk.
        If (state.readdata.Length > MAXSIZE) Then
            state.Reset()
            Return
        End If

        For i As Integer = 0 To newdata.Length - 1
            c = newdata.Chars(i)
            Select Case state.readtype
                ' While idle, every character other than an opening bracket or brace is skipped,
                ' so text between frames is lost.
                Case READTYPE.NONE
                    Select Case c
                        Case "["
                            state.readtype = READTYPE.NORTEVIO
                            state.readopen = 1
                            state.readdata.Append(c)
                        Case "{"
                            state.readtype = READTYPE.JSON
                            state.readopen = 1
                            state.readdata.Append(c)
                    End Select
                ' Only square brackets are counted here; braces are kept as plain text. "ab[X [Y]
                ' Z]c" yields the single frame "[X [Y] Z]", and the trailing c is skipped.
                Case READTYPE.NORTEVIO
                    state.readdata.Append(c)
                    Select Case c
                        Case "["
                            state.readopen += 1
                        Case "]"
                            state.readopen -= 1
                            If (state.readopen = 0) Then
                                ' The frame is parsed before Reset clears the buffer, so the rest
                                ' of the same chunk can start a new frame.
                                Me.parseateasmessage(state.readdata.ToString)
                                state.Reset()
                            End If
                    End Select
                ' Same as the bracket case, but counting only curly braces.
                Case READTYPE.JSON
                    state.readdata.Append(c)
                    Select Case c
                        Case "{"
                            state.readopen += 1
                        Case "}"
                            state.readopen -= 1
                            If (state.readopen = 0) Then
                                Me.parsejsonmessage(state.readdata.ToString)
                                state.Reset()
                            End If
                    End Select
            End Select
        Next
    End Sub

    Private Sub parseateasmessage(ByVal message As String)
        ' The text always starts with "[" and ends with "]" here, so stripping one character from
        ' each end is safe. "[NORTEVIO EVENT START 3 7]" splits into NORTEVIO, EVENT, START, 3, 7.
        message = message.Substring(1, message.Length - 2).Trim
        If (message = "") Then Return

        ' Runs of spaces collapse because empty entries are dropped, and fewer than two words
        ' cannot name a command. Only a first word of NORTEVIO, in any letter case, is acted on,
        ' and any context other than the two listed ignores the message.
        Dim resultvalues() As String = message.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If (resultvalues.Length < 2) Then Return
        Select Case resultvalues(0).ToUpperInvariant
            Case "NORTEVIO"
                Select Case apicontext
                    Case APISERVERCONTEXT.ADMINISTRATOR
                        Call Me.administratorexternalcommand(resultvalues)
                    Case APISERVERCONTEXT.SERVER
                        Call Me.serverexternalcommand(resultvalues)
                End Select
            Case Else
        End Select
    End Sub

    Private Sub parsejsonmessage(ByVal message As String)
        ' Rejects "{}" and anything shorter; every other frame is raised as raw text without being
        ' parsed.
        If (message.Length < 3) Then Return
        RaiseEvent APIJsonObject(message)
    End Sub

    ''' <summary>
    ''' Checks the words one by one and raises a single event only when every field passes; any
    ''' failure returns without raising anything.
    ''' </summary>
    Private Sub administratorexternalcommand(ByVal values() As String)
        'NORTEVIO EVENT START xxx xxx 
        'NORTEVIO EVENT STOP xxx xxx 
        'NORTEVIO USER xxx xxx 
        'NORTEVIO VIDEOWALL xxx xxx xxx [xxx [xxx [xxx]]] 

        Select Case values(1).ToUpperInvariant
            Case "EVENT"
                ' Needs exactly five words. "[NORTEVIO EVENT STOP 4 12]" raises status 0, main
                ' code 4 and code 12; a zero main code or code is refused.
                If (UBound(values) <> 4) Then Return
                If (values(2).ToUpperInvariant <> "START" AndAlso values(2).ToUpperInvariant <> "STOP") Then Return
                Dim status As Integer = If(values(2).ToUpperInvariant = "START", 1, 0)
                Dim maincode As Integer
                If (Not CommonShared.ParseValue(values(3), maincode) OrElse maincode = 0) Then Return
                Dim code As Integer
                If (Not CommonShared.ParseValue(values(4), code) OrElse code = 0) Then Return

                RaiseEvent APIAdministratorEvent(status, maincode, code)
            Case "VIDEOWALL"
                Dim monitor As Integer
                Dim submonitor As Integer
                Dim inserverid As Short
                Dim indeviceid As Short
                Dim inwallid As Integer = 1
                Dim iswebsocket As Integer

                ' Takes five to eight words. With exactly five, the numbers are monitor, server
                ' and device, and submonitor stays 0. With more, submonitor follows the monitor,
                ' and a wall id and a flag may follow the device; the wall defaults to 1.
                If (UBound(values) < 4 OrElse UBound(values) > 7) Then Return
                ' Monitor must be 1 to 192.
                If (Not CommonShared.ParseValue(values(2), monitor) OrElse monitor = 0 OrElse monitor > (4 * 48)) Then Return
                If (UBound(values) = 4) Then
                    If (Not CommonShared.ParseValue(values(3), inserverid)) Then Return
                    If (Not CommonShared.ParseValue(values(4), indeviceid)) Then Return
                Else
                    If (Not CommonShared.ParseValue(values(3), submonitor) OrElse submonitor > 16) Then Return
                    If (Not CommonShared.ParseValue(values(4), inserverid) OrElse Not CommonShared.ParseValue(values(5), indeviceid)) Then Return
                    If (UBound(values) >= 6 AndAlso Not CommonShared.ParseValue(values(6), inwallid)) Then Return
                    If (UBound(values) >= 7 AndAlso Not CommonShared.ParseValue(values(7), iswebsocket)) Then Return
                End If

                ' These upper limits apply to both forms, and the flag may only be 0 or 1.
                If (inserverid > 9999 OrElse indeviceid > 999 OrElse inwallid > 1000) Then Return
                If (iswebsocket > 1) Then Return
                ' Flag 0 stays 0 and flag 1 becomes 101. "[NORTEVIO VIDEOWALL 5 2 10 3 1 1]" raises
                ' monitor 5, submonitor 2, server 10, device 3, wall 1, stream 101.
                If (iswebsocket > 0) Then iswebsocket = 100 + iswebsocket

                RaiseEvent APIAdministratorVideoWall(monitor, submonitor, inserverid, indeviceid, inwallid, iswebsocket)

            Case "USER"

                ' Needs exactly four words. The action word is passed on upper-cased without being
                ' checked against any list, and user id 0 is refused.
                If (UBound(values) = 3) Then
                    Dim inaction As String = values(2).ToUpperInvariant
                    Dim inuserid As Integer
                    If (Not CommonShared.ParseValue(values(3), inuserid)) Then Return
                    If (inuserid = 0) Then Return
                    RaiseEvent APIAdministratorUser(inaction, inuserid)
                End If

            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' EVENT takes a start or stop word, a device id, a code and optional text; META takes a device
    ''' id, a time, a code and optional text. Words after the code are rejoined with single spaces
    ''' and cut to 200 characters.
    ''' </summary>
    Private Sub serverexternalcommand(ByVal values() As String)

        Select Case values(1).ToUpperInvariant
            Case "EVENT"
                ' "[NORTEVIO EVENT START 12 door open front]" raises status 1, device 12, code
                ' DOOR and data "open front".
                If (UBound(values) < 4) Then Return
                Dim inparameter As String = ""
                For i As Integer = 5 To UBound(values)
                    inparameter &= values(i) & " "
                Next
                inparameter = inparameter.TrimEnd
                If (values(2).ToUpperInvariant <> "START" AndAlso values(2).ToUpperInvariant <> "STOP") Then Return
                Dim status As Integer = If(values(2).ToUpperInvariant = "START", 1, 0)
                Dim indeviceid As Short
                ' Device id must be 1 to 999.
                If (Not CommonShared.ParseValue(values(3), indeviceid) OrElse indeviceid = 0 OrElse indeviceid > 999) Then Return
                If (values(4).Length > MAXCODELENGTH) Then Return
                Dim incode As String = values(4).ToUpperInvariant
                If (inparameter.Length > 200) Then inparameter = inparameter.Substring(0, 200)
                RaiseEvent APIServerEvent(status, indeviceid, incode, inparameter)
            Case "META"
                If (UBound(values) < 4) Then Return
                Dim inmetadata As String = ""
                For i As Integer = 5 To UBound(values)
                    inmetadata &= values(i) & " "
                Next
                inmetadata = inmetadata.TrimEnd
                Dim indeviceid As Short

                If (Not CommonShared.ParseValue(values(2), indeviceid) OrElse indeviceid = 0 OrElse indeviceid > 999) Then Return
                Dim inrelativetime As Boolean
                ' A leading minus marks a relative time. It is removed before parsing, so "-500"
                ' parses as 500, and a lone "-" drops the message.
                If (values(3).StartsWith("-")) Then
                    inrelativetime = True
                    values(3) = values(3).Substring(1)
                    If (values(3).Length = 0) Then Return
                End If
                Dim intime As Long
                If (Not CommonShared.ParseValue(values(3), intime)) Then Return
                ' Zero counts as relative, so it passes the offset check and is raised as 0.
                If (intime = 0) Then inrelativetime = True

                ' Absolute values are checked against the file time range. Relative values up to
                ' MAXTIMEOFFSET are negated, so "-500" is raised as -500 and the sign of the
                ' raised time separates the two kinds.
                If (Not inrelativetime) Then
                    'No relative time
                    If (intime < MINABSOLUTETIMESTAMP) Then Return
                    If (intime > MAXABSOLUTETIMESTAMP) Then Return
                Else
                    'RelativeTime
                    If (intime > MAXTIMEOFFSET) Then Return
                    intime = -intime
                End If

                If (values(4).Length > MAXCODELENGTH) Then Return
                Dim incode As String = values(4).ToUpperInvariant
                If (inmetadata.Length > 200) Then inmetadata = inmetadata.Substring(0, 200)
                RaiseEvent APIServerMeta(indeviceid, intime, incode, inmetadata)
            Case Else
                Return
        End Select
    End Sub

End Class
