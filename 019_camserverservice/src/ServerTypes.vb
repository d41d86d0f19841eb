Imports System.Threading

''' <summary>
''' The settings of the SYSTEM table (variable, value) that readsystem reads at start.
''' </summary>
Public Structure sSystem
    Public trialid As Integer
    Public featurelevel As Integer
    Public version As String
    Public systemversion As belnotec.PlatformVersion
    Public administratorport As Integer
    Public serverport As Integer
    Public serverwebport As Integer
    Public multicastmediaport As Integer
    Public primaryframerate As Integer
    Public secondaryframerate As Integer
    Public eventport As Integer
    Public eventencoding As Integer
    Public lprthreshold As Integer
    Public virtualport As Integer
    Public dlnaport As Integer
    Public cloudport As Integer
    Public lprcodelist As String
    Public uicthreshold As Integer
End Structure

''' <summary>
''' A key of three values, equal when all three are equal (usable as a Dictionary key).
''' </summary>
Public Structure KeyStructure(Of T1, T2, T3)
    Implements IEquatable(Of KeyStructure(Of T1, T2, T3))

    Public ReadOnly key1 As T1
    Public ReadOnly key2 As T2
    Public ReadOnly key3 As T3

    Public Sub New(ByVal value1 As T1, ByVal value2 As T2, ByVal value3 As T3)
        key1 = value1
        key2 = value2
        key3 = value3
    End Sub

    Public Overloads Function Equals(ByVal other As KeyStructure(Of T1, T2, T3)) As Boolean Implements IEquatable(Of KeyStructure(Of T1, T2, T3)).Equals
        Return EqualityComparer(Of T1).Default.Equals(key1, other.key1) AndAlso
               EqualityComparer(Of T2).Default.Equals(key2, other.key2) AndAlso
               EqualityComparer(Of T3).Default.Equals(key3, other.key3)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Not TypeOf obj Is KeyStructure(Of T1, T2, T3) Then Return False
        Return Equals(CType(obj, KeyStructure(Of T1, T2, T3)))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim h As Integer = 17
        h = h * 31 + EqualityComparer(Of T1).Default.GetHashCode(key1)
        h = h * 31 + EqualityComparer(Of T2).Default.GetHashCode(key2)
        h = h * 31 + EqualityComparer(Of T3).Default.GetHashCode(key3)
        Return h
    End Function
End Structure

''' <summary>
''' One metadata item waiting to be centralized to the administrator (start or stop list).
''' </summary>
Public Class CentralItem
    Public id As Long
    Public timestamp As Long
    Public deviceid As Short
    Public devicesourceid As Integer
    Public data As String
End Class

''' <summary>
''' A recorded time span [starttime, stoptime] (file times, 100 ns) protected at a level.
''' </summary>
Public Class ProtectInterval
    Public starttime As Long
    Public stoptime As Long
    Public level As Integer

    Public Sub New(ByVal start As Long, ByVal [stop] As Long, ByVal protectlevel As Integer)
        starttime = start
        stoptime = [stop]
        level = protectlevel
    End Sub
End Class

''' <summary>
''' The protected spans of one camera's recordings. A caller whose protect level for the camera is
''' below a span's level may neither replay nor export inside it. Stored in the control database
''' (protection.lockdata) as ToString: "start,stop,level;start,stop,level...".
''' </summary>
Public Class ProtectController
    Private intervals As New List(Of ProtectInterval)
    Private safehandle As New Object

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the form written by ToString; malformed parts are skipped.
    ''' </summary>
    Public Shared Function FromString(ByVal lockdata As String) As ProtectController
        Dim controller As New ProtectController()
        If String.IsNullOrEmpty(lockdata) Then Return controller
        For Each part As String In lockdata.Split(";"c)
            Dim values() As String = part.Split(","c)
            If values.Length <> 3 Then Continue For
            Dim start As Long
            Dim [stop] As Long
            Dim level As Integer
            If Long.TryParse(values(0), start) AndAlso Long.TryParse(values(1), [stop]) AndAlso Integer.TryParse(values(2), level) AndAlso level > 0 AndAlso [stop] >= start Then
                controller.intervals.Add(New ProtectInterval(start, [stop], level))
            End If
        Next
        controller.intervals.Sort(Function(a, b) a.starttime.CompareTo(b.starttime))
        Return controller
    End Function

    Public ReadOnly Property IsEmpty As Boolean
        Get
            SyncLock safehandle
                Return intervals.Count = 0
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Protects [start, stop] at level: the span replaces what lower levels held there, higher
    ''' levels keep their parts.
    ''' </summary>
    Public Sub AddIntervalProtection(ByVal start As Long, ByVal [stop] As Long, ByVal level As Integer)
        If [stop] < start OrElse level < 1 Then Return
        SyncLock safehandle
            Dim result As New List(Of ProtectInterval)
            Dim covered As New List(Of ProtectInterval)
            For Each i As ProtectInterval In intervals
                If i.stoptime < start OrElse i.starttime > [stop] OrElse i.level < level Then
                    ' outside, or lower: lower parts outside the new span are kept below
                    If i.stoptime < start OrElse i.starttime > [stop] Then
                        result.Add(i)
                    Else
                        If i.starttime < start Then result.Add(New ProtectInterval(i.starttime, start - 1, i.level))
                        If i.stoptime > [stop] Then result.Add(New ProtectInterval([stop] + 1, i.stoptime, i.level))
                    End If
                Else
                    covered.Add(i)
                    result.Add(i)
                End If
            Next
            ' the new span fills the gaps between the parts held at an equal or higher level
            covered.Sort(Function(a, b) a.starttime.CompareTo(b.starttime))
            Dim cursor As Long = start
            For Each c As ProtectInterval In covered
                If c.starttime > cursor Then result.Add(New ProtectInterval(cursor, Math.Min(c.starttime - 1, [stop]), level))
                cursor = Math.Max(cursor, c.stoptime + 1)
                If cursor > [stop] Then Exit For
            Next
            If cursor <= [stop] Then result.Add(New ProtectInterval(cursor, [stop], level))
            result.Sort(Function(a, b) a.starttime.CompareTo(b.starttime))
            intervals = merge(result)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the protection inside [start, stop] of the spans whose level is at most maxlevel.
    ''' </summary>
    Public Sub RemoveIntervalProtection(ByVal start As Long, ByVal [stop] As Long, ByVal maxlevel As Integer)
        If [stop] < start Then Return
        SyncLock safehandle
            Dim result As New List(Of ProtectInterval)
            For Each i As ProtectInterval In intervals
                If i.stoptime < start OrElse i.starttime > [stop] OrElse i.level > maxlevel Then
                    result.Add(i)
                Else
                    If i.starttime < start Then result.Add(New ProtectInterval(i.starttime, start - 1, i.level))
                    If i.stoptime > [stop] Then result.Add(New ProtectInterval([stop] + 1, i.stoptime, i.level))
                End If
            Next
            result.Sort(Function(a, b) a.starttime.CompareTo(b.starttime))
            intervals = result
        End SyncLock
    End Sub

    ''' <summary>
    ''' True when timestamp lies in no span protected above level.
    ''' </summary>
    Public Function ValidateTimestamp(ByVal timestamp As Long, ByVal level As Integer) As Boolean
        SyncLock safehandle
            For Each i As ProtectInterval In intervals
                If i.level > level AndAlso timestamp >= i.starttime AndAlso timestamp <= i.stoptime Then Return False
            Next
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' The parts of [start, stop] that lie in no span protected above level (level 0 each).
    ''' </summary>
    Public Function ValidateInterval(ByVal start As Long, ByVal [stop] As Long, ByVal level As Integer) As List(Of ProtectInterval)
        Dim result As New List(Of ProtectInterval)
        Dim cursor As Long = start
        SyncLock safehandle
            For Each i As ProtectInterval In intervals
                If i.level <= level OrElse i.stoptime < cursor Then Continue For
                If i.starttime > [stop] Then Exit For
                If i.starttime > cursor Then result.Add(New ProtectInterval(cursor, i.starttime - 1, 0))
                cursor = Math.Max(cursor, i.stoptime + 1)
                If cursor > [stop] Then Exit For
            Next
        End SyncLock
        If cursor <= [stop] Then result.Add(New ProtectInterval(cursor, [stop], 0))
        Return result
    End Function

    Public Overrides Function ToString() As String
        Dim parts As New List(Of String)
        SyncLock safehandle
            For Each i As ProtectInterval In intervals
                parts.Add(solrenor.Converter.ToString(i.starttime) & "," & solrenor.Converter.ToString(i.stoptime) & "," & solrenor.Converter.ToString(i.level))
            Next
        End SyncLock
        Return String.Join(";", parts)
    End Function

    ' Joins touching spans of the same level (the list is sorted by start).
    Private Shared Function merge(ByVal sorted As List(Of ProtectInterval)) As List(Of ProtectInterval)
        Dim result As New List(Of ProtectInterval)
        For Each i As ProtectInterval In sorted
            If result.Count > 0 Then
                Dim last As ProtectInterval = result(result.Count - 1)
                If last.level = i.level AndAlso last.stoptime + 1 >= i.starttime Then
                    last.stoptime = Math.Max(last.stoptime, i.stoptime)
                    Continue For
                End If
            End If
            result.Add(New ProtectInterval(i.starttime, i.stoptime, i.level))
        Next
        Return result
    End Function
End Class

''' <summary>
''' Hands queued items one by one, in order, to a handler on its own worker thread, so the caller
''' does not wait for the handling.
''' </summary>
Public Class AsyncDataProvider(Of T)
    Public Delegate Sub DataHandler(ByVal data As T)

    Private ReadOnly handler As DataHandler
    Private ReadOnly queue As New Queue(Of T)
    Private ReadOnly queuehandle As New Object
    Private worker As Thread

    Public Sub New(ByVal datahandler As DataHandler)
        handler = datahandler
    End Sub

    Public Sub QueueData(ByVal data As T)
        SyncLock queuehandle
            queue.Enqueue(data)
            If worker Is Nothing Then
                worker = New Thread(AddressOf workercore)
                worker.IsBackground = True
                worker.Name = "AsyncDataProvider"
                worker.Start()
            Else
                Monitor.Pulse(queuehandle)
            End If
        End SyncLock
    End Sub

    Private Sub workercore()
        Do
            Dim item As T
            SyncLock queuehandle
                While queue.Count = 0
                    Monitor.Wait(queuehandle)
                End While
                item = queue.Dequeue()
            End SyncLock
            Try
                handler(item)
            Catch e As Exception
                Trace.WriteLine("AsyncDataProvider: " & e.Message)
            End Try
        Loop
    End Sub
End Class
