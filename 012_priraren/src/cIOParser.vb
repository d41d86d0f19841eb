''' <summary>
''' Holds the state shared by pull-type I/O parsers. There is a table of watched inputs and a usage
''' counter, both changed under checkhandle, and after a change updaterunstatus is called so
''' subclasses can react. cOutputState carries an output number and a session count to pulse timers,
''' so they can tell whether a later call has superseded them. Subclasses supply Check, Activate,
''' Deactivate and the reply handler.
''' </summary>
Public Class cOutputState

    Public output As Integer
    Public token As String
    ''' <summary>
    ''' Copy of the per-output call counter taken when a pulse is scheduled.
    ''' </summary>
    Public sessionid As Long

End Class

Public MustInherit Class cIOParser

    Inherits cHTTPParser

    Private Const HTTPCACHESIZE As Integer = 1024

    Protected deviceid As Short
    Protected pullinterval As Integer
    ''' <summary>
    ''' Slot n-1 holds n when input n is watched and 0 otherwise, so inputs run from 1 to 8;
    ''' maininputcount is the number of nonzero slots.
    ''' </summary>
    Protected maininputs(7) As Integer
    Protected maininputcount As Integer
    Protected maincounter As Integer
    Protected statusrunning As Boolean
    ''' <summary>
    ''' Starts signalled and is used as a non-reentrant lock around the input table and usage
    ''' counter.
    ''' </summary>
    Protected checkhandle As New Threading.AutoResetEvent(True)

    Public MustOverride Function IsPullModel() As Boolean

    Public MustOverride Sub Check(ByVal clientcontext As Short, ByVal inputs() As Integer)

    Public MustOverride Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

    Public MustOverride Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

    Protected MustOverride Function inputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal pullinterval As Integer)

        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False)

        Me.deviceid = deviceid
        Me.pullinterval = pullinterval

    End Sub

    Public Overrides Sub Attach()

    End Sub

    ''' <summary>
    ''' Clears every watched input and the usage count, then lets the subclass update its run status
    ''' while the lock is still held.
    ''' </summary>
    Public Overrides Sub Detach()

        checkhandle.WaitOne()

        For i As Integer = 0 To 7
            maininputs(i) = 0
        Next
        maininputcount = 0

        maincounter = 0

        updaterunstatus()

        checkhandle.Set()

    End Sub

    ''' <summary>
    ''' Counts only real changes. Adding an input that is already watched, or removing one that is
    ''' not, leaves maininputcount alone. For example, adding {2, 2} to an empty table sets slot 1
    ''' and counts 1; the second 2 finds the slot already equal and is skipped. updaterunstatus runs
    ''' only if something changed.
    ''' </summary>
    Public Sub UpdateInputs(ByVal addinputlist As Generic.List(Of Integer), ByVal removeinputlist As Generic.List(Of Integer))

        Dim updateflag As Boolean

        checkhandle.WaitOne()

        For i As Integer = 0 To addinputlist.Count - 1
            If maininputs(addinputlist(i) - 1) <> addinputlist(i) Then
                maininputs(addinputlist(i) - 1) = addinputlist(i)
                maininputcount += 1
                updateflag = True
            End If
        Next
        For i As Integer = 0 To removeinputlist.Count - 1
            If maininputs(removeinputlist(i) - 1) <> 0 Then
                maininputs(removeinputlist(i) - 1) = 0
                maininputcount -= 1
                updateflag = True
            End If
        Next
        If updateflag Then
            updaterunstatus()
        End If

        checkhandle.Set()

    End Sub

    Public Sub AddUsage()

        checkhandle.WaitOne()
        maincounter = (maincounter + 1)
        updaterunstatus()
        checkhandle.Set()

    End Sub

    Public Sub RemoveUsage()

        checkhandle.WaitOne()
        ' Keeps the counter from going below zero on extra calls.
        If maincounter > 0 Then maincounter = (maincounter - 1)
        updaterunstatus()
        checkhandle.Set()

    End Sub

    ''' <summary>
    ''' Called with checkhandle held; the base version does nothing.
    ''' </summary>
    Protected Overridable Sub updaterunstatus()

    End Sub


End Class
