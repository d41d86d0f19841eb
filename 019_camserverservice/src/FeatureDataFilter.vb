' Collects tracked objects per device and per object id, then on a background thread reduces each
' burst of closely spaced detections to its highest-confidence item and passes the results to a
' callback. The constructor starts the worker, Add feeds it under featureprotecthandle, and Close
' wakes it for one final flushing pass and waits for it to end. Each pass, about every 500 ms,
' calls filterdatalist on every object's list and removes lists that become empty.
Imports System.Threading

Imports belnotec
Imports solrenor
Imports pelbera

Public Class FeatureDataFilter

    Private Const FILTERINTERVAL As Integer = 400
    Private Const FILTERNANOINTERVAL As Long = 10000L * FILTERINTERVAL

    Private featurecallback As Action(Of List(Of TrackedObject))
    Private featurethread As Thread
    Private featuredevicestore As New Dictionary(Of Short, Dictionary(Of Integer, List(Of TrackedObject)))
    ''' <summary>
    ''' Set only by Close; a WaitOne timeout returns False and keeps the loop going, while True
    ''' makes the current pass flush and end the loop.
    ''' </summary>
    Private featuresynchandle As New ManualResetEvent(False)

    Private featureprotecthandle As New AutoResetEvent(True)

    Sub New(callback As Action(Of List(Of TrackedObject)))

        featurecallback = callback

        featurethread = New Thread(AddressOf featuredatawork)
        featurethread.Start()

    End Sub

    Public Sub Add(deviceid As Short, tracked As TrackedObject)

        Dim devicedict As Dictionary(Of Integer, List(Of TrackedObject)) = Nothing
        Dim trackedlist As List(Of TrackedObject) = Nothing

        featureprotecthandle.WaitOne()

        If Not featuredevicestore.TryGetValue(deviceid, devicedict) Then
            devicedict = New Dictionary(Of Integer, List(Of TrackedObject))
            featuredevicestore.Add(deviceid, devicedict)
        End If
        If Not devicedict.TryGetValue(tracked.id, trackedlist) Then
            trackedlist = New List(Of TrackedObject)
            devicedict.Add(tracked.id, trackedlist)
        End If
        trackedlist.Add(tracked)

        featureprotecthandle.Set()

    End Sub

    Public Sub Close()

        featuresynchandle.Set()
        featurethread.Join()

    End Sub

    Private Sub featuredatawork(state As Object)

        Dim fullfilterlist As New List(Of TrackedObject)
        Dim removelist As New List(Of Integer)
        Dim run As Boolean

        Do
            run = featuresynchandle.WaitOne(500)
            fullfilterlist.Clear()

            featureprotecthandle.WaitOne()
            For Each devicepair In featuredevicestore
                Dim devicedict = devicepair.Value
                removelist.Clear()
                For Each objectpair In devicedict
                    Dim datalist = objectpair.Value
                    filterdatalist(devicepair.Key, datalist, fullfilterlist, run)
                    If datalist.Count = 0 Then
                        removelist.Add(objectpair.Key)
                    End If
                Next
                If removelist.Count > 0 Then
                    For i = 0 To removelist.Count - 1
                        devicedict.Remove(removelist(i))
                    Next
                End If
            Next
            featureprotecthandle.Set()

            ' The callback runs on the worker thread, outside the lock, and receives the same list
            ' instance that is cleared and refilled on the next pass.
            If fullfilterlist.Count > 0 Then
                featurecallback.Invoke(fullfilterlist)
            End If

        Loop Until run

    End Sub

    Private Sub filterdatalist(deviceid As Short, datalist As List(Of TrackedObject), filterlist As List(Of TrackedObject), flush As Boolean)

        ' The list is never empty here, because Add always adds an item and the worker removes
        ' emptied lists. A group ends when the next item's filtertimestamp is more than 4,000,000
        ' units after the group's first item or more than 40,000,000 before it. For stamps 0,
        ' 1,000,000 and 5,000,000, the first two form a group and the better of them is emitted;
        ' the third is only marked and waits for the next pass, or is emitted at once when flush
        ' is set.
        Dim filtertimestamp As Long = datalist(0).filtertimestamp
        Dim currenttimestamp As Long
        Dim maxitem As TrackedObject = datalist(0)
        Dim filterindex As Integer = -1
        Dim islast As Boolean

        For i = 0 To datalist.Count - 1

            Dim item = datalist(i)
            If item.confidencefloat > maxitem.confidencefloat Then
                maxitem = item
            End If

            If i = datalist.Count - 1 Then
                islast = item.filterislast OrElse flush
                ' The trailing item is held back one pass so that later arrivals can still join
                ' its group.
                item.filterislast = True
            Else
                currenttimestamp = datalist(i + 1).filtertimestamp - filtertimestamp
                islast = currenttimestamp > FILTERNANOINTERVAL OrElse currenttimestamp < -40000000
            End If

            If islast Then
                filterlist.Add(maxitem)
                If i < datalist.Count - 1 Then
                    filtertimestamp = datalist(i + 1).filtertimestamp
                    maxitem = datalist(i + 1)
                End If
                filterindex = i
            End If

        Next

        If filterindex > -1 Then
            ' Everything up to the last emitted group is removed; items of an unfinished group
            ' stay for the next pass.
            datalist.RemoveRange(0, filterindex + 1)
        End If

    End Sub



End Class
