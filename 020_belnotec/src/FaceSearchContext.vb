''' <summary>
''' Carries public fields only, with no behavior: a Single vector, a similarity value, Long stamps,
''' server and device lists with their indices, and counters. Each instance gets its own unsignaled
''' ManualResetEvent, while both lists and facestore stay Nothing until assigned.
''' </summary>
Public Class FaceSearchContext
    Public clientcontext As Short
    Public context As BaseClientContext
    Public searchid As Integer
    Public deviceid As Short
    Public firststamp As Long
    Public laststamp As Long
    Public similarity As Single
    Public resetinterval As Long
    Public vector As Single()
    Public stopsearchhandle As Threading.ManualResetEvent = New Threading.ManualResetEvent(False)
    Public stateserverlist As System.Collections.Generic.List(Of Short)
    Public statedevicelist As System.Collections.Generic.List(Of Short)
    Public stateserverindex As Integer
    Public statedeviceindex As Integer
    Public statetimestamp As Long
    Public stateserverid As Short
    Public statedeviceid As Short
    Public staterowcount As Integer
    Public stateresultcount As Integer
    Public facestore As SortedList(Of Integer, Long)
End Class
