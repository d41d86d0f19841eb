' Polls a camera's CGI interface for terminal input states and switches its alarm outputs with GET
' requests. Check requests the full I/O listing. The reply comes back through
' cPullIOParser.executedatacallback into inputdatacallback, which turns each "terminal N:
' high/low" line into an input item for metadatacallback. Activate and Deactivate send the nc or
' no command for an output and can queue a reversal after a pulse time. Per-output session
' counters under sessionhandle let a later call of the same kind make an earlier queued reversal
' stale.
Imports System.Web
Imports System.Threading
Imports System.Threading.Timer

Imports belnotec.atsioport
Imports belnotec
Imports solrenor.cConvert


Public Class cPanasonicPullIOParser
    Inherits cPullIOParser

#Region "Constants"

    Private Const CMDCHECKINPUT As String = "/cgi-bin/get_io?command=all"
    Private Const CMDACTIONOUTPUT As String = "/cgi-bin/pioctrl?almtrm="

#End Region

#Region "Private Members"

    Private sessionhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Counters for outputs 1 to 8 at index output - 1. A queued reversal runs only if the counter
    ''' value it was tagged with is still current.
    ''' </summary>
    Private activatesessions(7) As Long
    Private deactivatesessions(7) As Long

#End Region

#Region "Construtors"

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal pullinterval As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, pullinterval)

    End Sub

#End Region

#Region "Public methods"

    Public Overrides Sub Check(ByVal clientcontext As Short, ByVal inputs() As Integer)

        Dim path As String

        ' An empty inputs array means there is nothing to watch, so no request is sent.
        If UBound(inputs) = -1 Then Exit Sub

        'build up path
        path = CMDCHECKINPUT

        ' "CMDCHECKINPUT" is the command name that cPullIOParser.executedatacallback routes to
        ' inputdatacallback.
        executeget(clientcontext, path, "CMDCHECKINPUT", True, Nothing, Nothing, "", "")

    End Sub

    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim item As cOutputState

        ' Sending and bumping the counter under one lock keeps a queued reversal from running
        ' between them.
        sessionhandle.WaitOne()

        activateoutputcore(output, pulse1)

        activatesessions(output - 1) += 1

        ' Integer.MaxValue means no pulse. Otherwise a deactivation tagged with the new count runs
        ' after pulse1 milliseconds.
        If (pulse1 < Integer.MaxValue) Then
            item = New cOutputState
            item.output = output
            item.sessionid = activatesessions(output - 1)
            registerpulse(New WaitOrTimerCallback(AddressOf deactivateoutputcallback), item, pulse1)

        End If

        sessionhandle.Set()

    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

        Dim item As cOutputState

        sessionhandle.WaitOne()

        deactivateoutputcore(output)

        deactivatesessions(output - 1) += 1

        If (pulse1 < Integer.MaxValue) Then
            item = New cOutputState
            item.output = output
            item.sessionid = deactivatesessions(output - 1)
            registerpulse(New WaitOrTimerCallback(AddressOf activateoutputcallback), item, pulse1)

        End If

        sessionhandle.Set()

    End Sub

#End Region

#Region "Protected methods"

    Protected Overrides Function inputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean

        Dim text As String = System.Text.Encoding.ASCII.GetString(data, 0, datasize)
        Dim lines() As String

        ' Splits on CR LF and drops empty entries. An empty reply returns True, so the pull timer
        ' is still re-armed.
        lines = text.Split(New String() {vbNewLine}, StringSplitOptions.RemoveEmptyEntries)

        If UBound(lines) = -1 Then Return True

        Dim itemlist As New belnotec.MetaItemList()
        Dim value As Integer
        Dim high As Integer

        For i = 0 To UBound(lines)
            Dim lineparts() As String = lines(i).Split(New Char() {":"c})
            ' Only lines with exactly one colon are read.
            If UBound(lineparts) = 1 Then
                ' clean value
                lineparts(0) = lineparts(0).Trim()

                If lineparts(0).StartsWith("terminal ", StringComparison.OrdinalIgnoreCase) Then

                    ' Drops the nine characters of "terminal " so that only the number is parsed;
                    ' "terminal 2: low" gives value 2.
                    lineparts(0) = lineparts(0).Substring(9)

                    If belnotec.cCommon.ParseValue(lineparts(0), value) Then
                        Select Case value
                            ' Terminal numbers above 8 match no case and are skipped.
                            Case Is <= 8
                                lineparts(1) = lineparts(1).Trim()

                                Select Case lineparts(1).ToLowerInvariant
                                    ' The level is inverted: "high" becomes 0 and "low" becomes 1,
                                    ' so "terminal 2: low" yields FromInputData(2, 1). Any other
                                    ' text skips the line.
                                    Case "high"
                                        high = 0
                                    Case "low"
                                        high = 1
                                    Case Else
                                        Continue For
                                End Select

                                Dim item As belnotec.InputItem = belnotec.MetaItem.FromInputData(value, high)

                                itemlist.Add(item)

                        End Select

                    End If
                End If
            End If


        Next

        ' metadatacallback is called only when at least one line was parsed.
        If itemlist.Count > 0 Then
            metadatacallback.Invoke(clientcontext, deviceid, itemlist, Nothing)

        End If

        ' Every path through the parse returns True, so polling continues.
        Return True

    End Function

#End Region

#Region "Private methods"
    Private Sub activateoutputcore(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        Dim path As String

        ' "nc" activates and "no" deactivates. Output 1 sends no terminal number; higher outputs
        ' add almtrmno, so output 3 gives "/cgi-bin/pioctrl?almtrm=nc&almtrmno=3".
        path = CMDACTIONOUTPUT + "nc"

        ' Add sub
        If output > 1 Then
            path = path + "&almtrmno=" + solrenor.cConvert.ToString(output)

        End If

        executeget(-2, path, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")

    End Sub

    Private Sub deactivateoutputcore(ByVal output As Integer)

        Dim path As String

        path = CMDACTIONOUTPUT + "no"

        ' Add sub
        If output > 1 Then
            path = path + "&almtrmno=" + solrenor.cConvert.ToString(output)

        End If

        executeget(-2, path, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")

    End Sub

    Private Sub deactivateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

        Dim item As cOutputState
        Dim output As Integer

        item = DirectCast(state, cOutputState)
        output = item.output

        sessionhandle.WaitOne()

        ' Deactivates only if no Activate for this output followed the one that queued this pulse.
        If item.sessionid = activatesessions(output - 1) Then
            deactivateoutputcore(output)
        End If

        sessionhandle.Set()

    End Sub

    Private Sub activateoutputcallback(ByVal state As Object, ByVal timedOut As Boolean)

        Dim item As cOutputState
        Dim output As Integer

        item = DirectCast(state, cOutputState)
        output = item.output

        sessionhandle.WaitOne()

        If item.sessionid = deactivatesessions(output - 1) Then
            activateoutputcore(output)
        End If

        sessionhandle.Set()

    End Sub

    Private Sub registerpulse(ByVal callback As WaitOrTimerCallback, ByVal item As cOutputState, ByVal pulse1 As Integer)

        Dim singlehandle As New System.Threading.ManualResetEvent(False)
        Dim registration As RegisteredWaitHandle = Nothing

        ' The wait registration and its event are released once the pulse callback has run.
        SyncLock singlehandle
            ' The event is never set, so the wait ends once by timing out after pulse1
            ' milliseconds. The lambda captures registration. Its SyncLock pairs with the one
            ' around registering, so a wait that times out early blocks until registration is
            ' assigned. Here the callback runs before the wait is unregistered.
            registration = ThreadPool.RegisterWaitForSingleObject(singlehandle, Sub(state As Object, timedOut As Boolean)
                                                                                    callback.Invoke(state, timedOut)
                                                                                    SyncLock singlehandle
                                                                                        registration.Unregister(Nothing)
                                                                                    End SyncLock
                                                                                    singlehandle.Close()
                                                                                End Sub, item, pulse1, True)
        End SyncLock

    End Sub


#End Region

End Class
