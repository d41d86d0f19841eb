''' <summary>
''' Holds the box where the current position began and the time of the last sighting.
''' trackmovetimestamp is 0 until the first significant move.
''' </summary>
Public Class SearchTrackerContext
    Public trackstart As IntRectangle
    Public trackmovetimestamp As Long
    Public tracklasttimestamp As Long
End Class
''' <summary>
''' Object search context to support merging
''' </summary>
Public Class ObjectSearchContext
    Public clientcontext As Int16
    Public datacontext As Int32
    Public searchid As Long
    Public searchcount As Integer
    Public deviceid As Int16
    Public firststamp As Long
    Public laststamp As Long
    Public resetinterval As Long
    Public preset As Int32
    Public zonestore As Dictionary(Of Int32, NeuralZone)
    Public sourcestore As Dictionary(Of Int32, NeuralSource)
    Public eventstore As Dictionary(Of Int32, BaseObjectSource)
    Public datastore As Dictionary(Of Int32, List(Of String))
    Public stopsearchhandle As New Threading.ManualResetEvent(False)

    '-- Additional member for use by object filter queries
    Public objecttracker As New Dictionary(Of Int32, SearchTrackerContext)

    ''' <summary>
    ''' The search over the stored object data; the service sets it once at start.
    ''' </summary>
    Public Shared SearchCore As Action(Of ObjectSearchContext)

    ''' <summary>
    ''' Thread entry of a search: runs SearchCore on this context.
    ''' </summary>
    Public Sub runsearchcore()
        Dim core As Action(Of ObjectSearchContext) = SearchCore
        If core IsNot Nothing Then core(Me)
    End Sub

    ''' <summary>
    ''' Sets movetimestamp on each tracked object to the time of its last significant move. Objects
    ''' with id 0 are skipped.
    ''' </summary>
    Public Sub EmulateTracking(ByVal data As ObjectData)
        '-- Emulate tracking
        For index As Int32 = 0 To data.trackedobjects.Count - 1
            Dim obj As TrackedObject = data.trackedobjects(index)
            If obj.id <> 0 Then
                '-- Find or create a tracker for the object
                Dim tracker As SearchTrackerContext = Nothing
                If objecttracker.TryGetValue(obj.id, tracker) Then
                    '-- Check for reset
                    If data.absolutetimestamp - 160000000 > tracker.tracklasttimestamp Then
                        '-- Tracker should be removed, it will be added again
                        objecttracker.Remove(obj.id)
                    End If
                End If
                If Not objecttracker.TryGetValue(obj.id, tracker) Then
                    '-- Create new tracker
                    tracker = New SearchTrackerContext
                    tracker.trackstart = obj.boundingbox
                    objecttracker.Add(obj.id, tracker)
                End If
                '-- Track the movement
                tracker.tracklasttimestamp = data.absolutetimestamp
                ' An overlap below 0.2 with the start box counts as a move. The current box then
                ' becomes the new start, so small jitter never updates the move time.
                If obj.boundingbox.IOU(tracker.trackstart) < 0.2 Then
                    tracker.trackstart = obj.boundingbox
                    tracker.trackmovetimestamp = data.absolutetimestamp
                End If
                ' A fresh tracker that has not moved yet gives 0 here.
                obj.movetimestamp = tracker.trackmovetimestamp
            End If
        Next
    End Sub

End Class

''' <summary>
''' Search context for feature searches
''' </summary>
Public Class FeatureSearchContext
    Public clientcontext As Int16
    Public context As BaseClientContext
    Public searchid As Long
    Public searchcount As Integer
    Public deviceid As Int16
    Public firststamp As Long
    Public laststamp As Long
    Public similarity As Single
    Public resetinterval As Long
    Public extratype As Integer
    Public vector() As Single
    Public statedevicestore As SortedList(Of Int16, Long)
    Public statefeaturestore As Dictionary(Of Int16, SortedList(Of Int32, Long))
    Public statetimestamp As Long
    Public statedeviceid As Int16
    Public staterowcount As Int32
    Public stateresultcount As Int32
    Public stopsearchhandle As New Threading.ManualResetEvent(False)

End Class
