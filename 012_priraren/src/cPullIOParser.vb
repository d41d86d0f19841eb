' Base for devices that must be polled, driven by two one-shot timers. checktimer calls Check
' after pullinterval, and a reply that is parsed re-arms it, so polls never overlap.
' reconnecttimer is pushed back on each such reply; if replies stop for STANDARDRECONNECTINTERVAL,
' it restarts the cycle. updaterunstatus starts both timers when inputs or counters exist and
' stops them when none remain.
Imports System.Threading
Imports System.Threading.Timer
Imports belnotec.atsioport
Imports belnotec
Imports solrenor.cConvert


Public MustInherit Class cPullIOParser
    Inherits cIOParser

#Region "Private Members"
    Private checktimer As System.Threading.Timer
    Private reconnecttimer As System.Threading.Timer
#End Region

#Region "Constructors"

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal pullinterval As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, pullinterval)

        'timers are initialized to be disabled
        checktimer = New System.Threading.Timer(AddressOf timercallback, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        reconnecttimer = New System.Threading.Timer(AddressOf reconnectcallback, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

    End Sub

#End Region

#Region "Public methods"

    Public Overrides Sub Detach()

        MyBase.Detach()

        checktimer.Dispose()
        reconnecttimer.Dispose()

    End Sub

    Public Overrides Function IsPullModel() As Boolean
        Return True

    End Function

#End Region


#Region "Protected methods"

    Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

    End Sub

    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

        Dim result As Boolean


        Select Case command
            Case "CMDCHECKINPUT"

                ' A False result, as from a parser that reads no inputs, ends here and leaves the
                ' timers unarmed.
                result = inputdatacallback(clientcontext, data, datasize, userdata)

                ' process only input related
                If Not result Then Exit Sub

                ' try to restart if called from Pull timer
                If clientcontext < 0 Then

                    ' reset timer when returning from call
                    checkhandle.WaitOne()

                    If maininputcount > 0 OrElse maincounter > 0 Then

                        checktimer.Change(pullinterval, Timeout.Infinite)
                        ' Pushing the watchdog back on each reply means it fires only after
                        ' STANDARDRECONNECTINTERVAL passes with no parsed reply.
                        reconnecttimer.Change(STANDARDRECONNECTINTERVAL, Timeout.Infinite)

                    End If

                    checkhandle.Set()

                End If

        End Select

    End Sub

    Protected Overrides Sub updaterunstatus()

        Dim active As Boolean

        active = maininputcount > 0 OrElse maincounter > 0

        If active Then
            ' statusrunning makes the timers start or stop only on a change of state, not on every
            ' call.
            If Not statusrunning Then

                statusrunning = True

                checktimer.Change(pullinterval, Timeout.Infinite)
                reconnecttimer.Change(STANDARDRECONNECTINTERVAL, Timeout.Infinite)

            End If
        Else
            If statusrunning Then


                checktimer.Change(Timeout.Infinite, Timeout.Infinite)
                reconnecttimer.Change(Timeout.Infinite, Timeout.Infinite)

                statusrunning = False

            End If
        End If

    End Sub

#End Region

#Region "Private methods"
    Private Sub timercallback(ByVal state As Object)

        checkhandle.WaitOne()
        ' Context -2 marks the check as started by the pull timer.
        Check(-2, maininputs)
        checkhandle.Set()

    End Sub


    Private Sub reconnectcallback(ByVal state As Object)

        checkhandle.WaitOne()

        ' Restarts polling while inputs or counters remain, whether or not the last request was
        ' answered.
        If maininputcount > 0 OrElse maincounter > 0 Then

            checktimer.Change(pullinterval, Timeout.Infinite)
            reconnecttimer.Change(STANDARDRECONNECTINTERVAL, Timeout.Infinite)

        End If

        checkhandle.Set()

    End Sub

#End Region
End Class
