Imports System.Threading

''' <summary>
''' Runtime state of one attached device that is not held by its parsers: the SIA identity, the
''' paired PTZ device, the record events that hold the device at the high rate, the remote control
''' link and the PTZ lock. A PTZ lock is released by a one-shot timer, which hands the device id to
''' the unlock callback given at creation.
''' </summary>
Public Class DeviceDescriptor

    Public Delegate Sub PTZUnlockCallback(ByVal deviceid As Short)

    Public brandid As Integer
    Public devicetypeid As Integer
    Public deviceid As Short
    Public siaaccount As String
    Public siadevice As Integer
    Public ptzdeviceid As Short
    Public recordeventcounterlist As New List(Of Integer)
    Public remotesender As pelbera.RemoteControlSender

    ' PTZ lock: the user holding the camera, the priority he holds it with, when the lock ends
    ' (relative 100 ns) and when his last manual move was logged.
    Public ptzlockuserinternalid As Long
    Public ptzlockpriority As Integer
    Public ptzlockexpiry As Long
    Public ptzlastlogtime As Long

    Private unlockcallback As PTZUnlockCallback
    Private ptzunlocktimer As Timer

    Public Sub New(ByVal brandid As Integer, ByVal typeid As Integer, ByVal id As Short, ByVal callback As PTZUnlockCallback)
        Me.brandid = brandid
        Me.devicetypeid = typeid
        Me.deviceid = id
        unlockcallback = callback
    End Sub

    ''' <summary>
    ''' Takes (or renews) the PTZ lock for a user; the unlock callback runs after interval ms
    ''' unless the lock is renewed before.
    ''' </summary>
    Public Sub LockPTZ(ByVal userinternalid As Long, ByVal priority As Integer, ByVal expiry As Long, ByVal interval As Integer)
        SyncLock Me
            ptzlockuserinternalid = userinternalid
            ptzlockpriority = priority
            ptzlockexpiry = expiry
            If ptzunlocktimer Is Nothing Then
                ptzunlocktimer = New Timer(AddressOf ptzunlocktimercallback, Nothing, interval, Timeout.Infinite)
            Else
                ptzunlocktimer.Change(interval, Timeout.Infinite)
            End If
        End SyncLock
    End Sub

    Public Sub UnlockPTZ()
        SyncLock Me
            ptzlockuserinternalid = 0
            ptzlockpriority = 0
            ptzlockexpiry = 0
            ptzunlocktimer?.Change(Timeout.Infinite, Timeout.Infinite)
        End SyncLock
    End Sub

    Private Sub ptzunlocktimercallback(ByVal state As Object)
        unlockcallback?.Invoke(deviceid)
    End Sub

End Class
