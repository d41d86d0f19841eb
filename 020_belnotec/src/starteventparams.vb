''' <summary>
''' Bundles event values (timestamp, device and source ids, message, timing, flags and text fields)
''' into one plain object with public fields and no behaviour, so they can be carried together as a
''' unit.
''' </summary>
Public Class StartEventParams
    Public delayoriginaltimestamp As Long
    Public delaydeviceid As Short
    Public delaysource As DEVICESOURCE
    Public delayeventsourceid As Integer
    Public delaysignificancy As Integer
    Public delayusermessage As String
    Public delayresettime As Integer
    Public delayduration As Integer
    Public delaydata As String
    Public delayactivesource As Boolean
    Public delayextendedhandling As Integer
    Public delayhidden As Boolean
    Public delaystreamid As Integer
    Public delaysiaparams As String
    Public delayuuid As String
    Public delaydetailtext As String
    Public delayimagetext As String
    Public delayparams As String
End Class
