Imports System.Threading
Imports belnotec

Public Class cTour

    Private Structure sAction
        Dim presetid As Integer
        Dim presettype As Integer
        Dim speed As Integer
        Dim delay As Integer
    End Structure

    Public Event Action(deviceid As Short, presetid As Integer, presettype As Integer, speed As Integer)

    Public tourid As Integer
    Public tourdeviceid As Short
    Public tourresumetime As Integer
    Public tourrandom As Integer

    Private actionlist As List(Of sAction) = New List(Of sAction)
    Private actionindex As Integer
    Private tourtimer As Timer

    Private foreverbreakcounter As Integer
    ''' <summary>
    ''' Starts signalled and serves as a lock. Every path that calls WaitOne must call Set before
    ''' leaving, or later calls block forever.
    ''' </summary>
    Private tourhandle As New AutoResetEvent(True)

    Public Sub New()
        ' Starts at -1 so the first sequential step selects index 0.
        actionindex = -1
    End Sub

    Public Sub Open(id As Integer, deviceid As Short, resumetime As Integer, random As Integer, touractionrows As cServerDataSet.TOURACTIONSRow(), paused As Boolean)
        tourhandle.WaitOne()

        tourid = id
        tourdeviceid = deviceid
        tourresumetime = resumetime
        tourrandom = random
        ' The timer is created stopped. When paused is True it stays stopped until Resume.
        tourtimer = New System.Threading.Timer(AddressOf timercallback, actionlist, Timeout.Infinite, Timeout.Infinite)

        If UBound(touractionrows) = -1 Then
            tourhandle.Set()
            ' exit we do not have any record assigned to the tour
            Exit Sub
        End If

        For f = 0 To touractionrows.Length - 1
            Dim item As New sAction
            item.presetid = touractionrows(f).presetid
            item.presettype = touractionrows(f).presettype
            item.speed = touractionrows(f).speed
            item.delay = touractionrows(f).delay
            actionlist.Add(item)
        Next

        If paused = False Then
            nextaction(actionlist)
        End If

        tourhandle.Set()

    End Sub

    Public Sub Close()
        tourhandle.WaitOne()

        ' reset all variables
        tourid = 0
        tourdeviceid = 0
        tourresumetime = 0
        actionindex = -1
        foreverbreakcounter = 0
        ' remove all actions
        actionlist.Clear()
        ' jump out of the timerprocedure
        tourtimer.Change(Timeout.Infinite, Timeout.Infinite)
        ' release the timer
        tourtimer.Dispose()

        tourhandle.Set()
    End Sub

    Public Sub Pause(Optional forever As Boolean = False)
        tourhandle.WaitOne()

        ' 2024-12-11
        ' triggered by an client_pantilt.pantiltlimits command do not pause if the tour has
        ' no actions
        If actionlist.Count = 0 Then
            tourhandle.Set()
            ' exit
            Exit Sub
        End If

        ' an other client_pantilt.pantiltlimits command was triggered add one
        If foreverbreakcounter > 0 AndAlso forever = False Then
            tourhandle.Set()
            ' exit
            Exit Sub
        End If

        If forever Then
            ' command was triggered by client a client_pantilt.pantiltlimits command
            tourtimer.Change(Timeout.Infinite, Timeout.Infinite)
            foreverbreakcounter += 1
        Else
            ' command was triggered by the user a client_timer command
            tourtimer.Change(tourresumetime * 1000, Timeout.Infinite)
        End If

        tourhandle.Set()
    End Sub

    Public Sub [Resume]()
        tourhandle.WaitOne()

        If foreverbreakcounter > 0 Then
            foreverbreakcounter -= 1
        End If

        ' Holds nest, so only the last Resume restarts the tour.
        If foreverbreakcounter > 0 Then
            tourhandle.Set()
            ' exit
            Exit Sub
        End If

        If actionlist.Count = 0 Then
            tourhandle.Set()
            ' exit
            Exit Sub
        End If

        ' resume
        tourtimer.Change(2000, Timeout.Infinite)

        tourhandle.Set()
    End Sub

    Private Sub nextaction(ByVal state As Object)

        Dim alist As List(Of sAction) = state
        If alist.Count = 0 Then
            Exit Sub
        End If

        ' hier komen we pas in als de reeks zich verdergezet heeft
        ' als de som van delay1+delay2+delay3 langer duurt dan de resumtime dan zal deze code
        ' onverwacht gestart worden na delay1+2+3 seconden

        Dim action As sAction
        If tourrandom = 0 Then
            actionindex += 1
            If actionindex > alist.Count - 1 Then
                actionindex = 0
            End If
        Else
            actionindex = cCommon.RandomGetIntMax(alist.Count)
        End If
        action = alist(actionindex)

        ' Raises the event on a pool thread so handlers run outside the lock. If a handler called
        ' Pause on this thread while it held the lock, the AutoResetEvent would block, because it
        ' is not reentrant.
        System.Threading.ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf nextactionpool), action)
        ' A one-shot timer, rescheduled after each action. For example, a delay of 5 gives 5000 ms
        ' before the next preset.
        tourtimer.Change(action.delay * 1000, Timeout.Infinite)

    End Sub

    Private Sub nextactionpool(ByVal state As Object)
        Dim paction As sAction = DirectCast(state, sAction)
        RaiseEvent Action(tourdeviceid, paction.presetid, paction.presettype, paction.speed)
    End Sub

    Private Sub timercallback(ByVal state As Object)
        ' state is the alist list parameter

        tourhandle.WaitOne()

        nextaction(state)

        tourhandle.Set()
    End Sub

End Class
