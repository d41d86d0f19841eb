''' <summary>
''' Suppresses repeated event data, either by comparing it with the previous value or by remembering
''' each value for a time window.
''' </summary>
Public Class EventDataContext

    Private eventlastdata As String
    Private eventdatastore As New Dictionary(Of String, Long)

    Public Function CheckLast(data As String, timestamp As Long) As Boolean

        ' VB string equality treats Nothing as equal to "", so a first call with "" returns True.
        CheckLast = (eventlastdata = data)
        eventlastdata = data

    End Function

    Public Function CheckTime(data As String, timestamp As Long, interval As Integer) As Boolean

        Dim outoftimelist As New List(Of String)
        For Each entry In eventdatastore
            ' Entries older than interval × 10,000,000 timestamp units are purged first; with
            ' interval 2, a stamp 25,000,000 units old is dropped, so only data seen inside the
            ' window returns True.
            If timestamp - entry.Value > (10000000L * interval) Then
                outoftimelist.Add(entry.Key)
            End If
        Next

        For Each entry In outoftimelist
            eventdatastore.Remove(entry)
        Next

        CheckTime = eventdatastore.ContainsKey(data)
        eventdatastore(data) = timestamp

    End Function

End Class
