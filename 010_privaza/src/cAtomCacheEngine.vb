' Keeps a cache of atom entries keyed by device and atom id. Once the total size passes 10 MB, it
' evicts the oldest insertions, and a timer empties it completely every ten minutes. An
' AutoResetEvent that starts signaled serves as a lock; each method and the timer callback wait on
' it and set it on every exit. Invalidated entries stay until CacheAtom refreshes them.
Imports System.Threading

Public Class cAtomCacheEngine

    Private Const MAXSIZE As Integer = 10 * 1024 * 1024 'maxima cache di 10 MB
    ''' <summary>
    ''' 600,000 ms, so the whole cache is dropped every 10 minutes, the first time 10 minutes after
    ''' construction.
    ''' </summary>
    Private Const RESETINTERVAL As Integer = 600 * 1000

    Private atomcachedictionary As New Dictionary(Of Long, cAtomCache)
    ''' <summary>
    ''' A key is enqueued only when first added, so the queue gives the oldest-first eviction order.
    ''' </summary>
    Private atomqueue As New Queue(Of Long)
    Private atomsize As Integer

    Private resettimer As Timer
    Private atomhandle As AutoResetEvent

    Public Sub New()
        resettimer = New Timer(AddressOf resettimerwork, Nothing, RESETINTERVAL, RESETINTERVAL)
        atomhandle = New AutoResetEvent(True)
    End Sub

    Public Sub Close()
        resettimer.Change(Timeout.Infinite, Timeout.Infinite)
        'chiusura della threading timer queue
        resettimer.Dispose()
    End Sub

    Public Function GetAtom(ByVal deviceid As Short, ByVal atomid As Integer) As cAtomCache

        Dim atomkey As Long
        Dim atomcache As cAtomCache = Nothing

        ' The device id fills the upper 32 bits and the atom id the lower: device 3, atom 5 gives
        ' &H0000000300000005.
        atomkey = (CLng(deviceid) << 32) Or atomid

        atomhandle.WaitOne()

        atomcachedictionary.TryGetValue(atomkey, atomcache)

        atomhandle.Set()

        Return atomcache

    End Function

    Public Sub CacheAtom(ByVal deviceid As Short, ByVal atomid As Integer, ByVal size As Integer, ByVal index As Byte())

        Dim atomkey As Long
        Dim atomcache As cAtomCache = Nothing

        atomkey = (CLng(deviceid) << 32) Or atomid

        atomhandle.WaitOne()

        ' An existing valid entry is left untouched; an invalid one takes the new size and index,
        ' and the total moves by the difference.
        If atomcachedictionary.TryGetValue(atomkey, atomcache) Then
            If atomcache.invalid Then
                atomsize += size - atomcache.size
                atomcache.size = size
                atomcache.index = index
                atomcache.invalid = False
            End If
            atomhandle.Set()
            Exit Sub
        End If

        'se la cache e' maggiore del size massimo, si svuota la coda
        'scartando gli atomi piu' vecchi finche' si rientra
        'nel size massimo
        If atomsize > MAXSIZE Then
            Do
                Dim oldatomid As Long
                oldatomid = atomqueue.Dequeue()
                atomcachedictionary.TryGetValue(oldatomid, atomcache)
                If atomcache IsNot Nothing Then
                    atomcachedictionary.Remove(oldatomid)
                    atomsize -= atomcache.size
                End If
            Loop While atomsize > MAXSIZE
        End If

        'si inserisce il nuovo elemento
        atomcache = New cAtomCache

        atomcache.deviceid = deviceid
        atomcache.atomid = atomid
        atomcache.size = size
        atomcache.index = index

        atomcachedictionary.Add(atomkey, atomcache)
        atomqueue.Enqueue(atomkey)
        atomsize += size

        atomhandle.Set()

    End Sub

    Public Sub InvalidateAtom(ByVal deviceid As Short, ByVal atomid As Integer)

        Dim atomkey As Long
        Dim atomcache As cAtomCache = Nothing

        atomkey = (CLng(deviceid) << 32) Or atomid

        atomhandle.WaitOne()

        If atomcachedictionary.TryGetValue(atomkey, atomcache) Then
            atomcache.invalid = True
        End If

        atomhandle.Set()

    End Sub

    Private Sub resettimerwork(ByVal state As Object)

        atomhandle.WaitOne()
        atomcachedictionary.Clear()
        atomqueue.Clear()
        atomsize = 0
        atomhandle.Set()

    End Sub

End Class
