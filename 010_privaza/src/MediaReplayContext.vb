' Holds per-replay state for a connection that is either a media sender or a state websocket, and
' converts fixed-size index records to and from bytes. Each MediaIndex pairs an exact timestamp
' and media position with a sync timestamp and position. Records sit back to back in a shared byte
' array, located by record number times SIZE. The sync cycle is stored as a 16-bit distance back
' from the exact cycle, which keeps each record small.
Imports pelbera
Imports belnotec

Public Class MediaReplayContext

    ''' <summary>
    ''' Each constructor sets only one of the two connection fields and leaves the other Nothing.
    ''' </summary>
    Public Sub New(ByVal sender As cMediaSender)
        mediasender = sender
    End Sub

    Public Sub New(ByVal socket As StateWebSocket)
        websocket = socket
    End Sub

    Public mediasender As cMediaSender
    Public websocket As StateWebSocket

    Public atomid As Integer
    Public atomindex As Integer
    Public videomediacycle As Int64
    Public videomediapointer As Int64
    Public audiomediacycle As Int64
    Public audiomediapointer As Int64
    Public audiosyncstate As Integer
    Public audiosynccounter As Integer
    Public optionforcesample As Boolean
    Public mp4sink As MediaMP4Sink
    Public mp4init As Boolean
    Public replaysession As Int32
    Public replaydirection As Int32
    Public lastmediaticks As Int64
    Public syncid As Integer
End Class

Public Class MediaIndex
    ''' <summary>
    ''' The 42 bytes are: 8 for the exact timestamp, 16 for the exact cycle and pointer, 10 for the
    ''' 2-byte cycle delta and 8-byte sync pointer, and 8 for the sync timestamp.
    ''' </summary>
    Public Const SIZE As Integer = 8 + 16 + 10 + 8

    Public Sub New(ByVal offset As Int32, ByVal deviceid As Int16)
        Me.indexoffset = offset
        Me.indexdeviceid = deviceid
    End Sub

    Public Sub New(ByVal offset As Integer, ByVal deviceid As Short, ByVal exacttimestamp As Long, ByVal exactmediaposition As MediaPosition, ByVal synctimestamp As Long, ByVal syncmediaposition As MediaPosition)
        Me.indexoffset = offset
        Me.indexdeviceid = deviceid
        Me.exacttimestamp = exacttimestamp
        Me.exactmediaposition = exactmediaposition
        Me.synctimestamp = synctimestamp
        Me.syncmediaposition = syncmediaposition
    End Sub

    Public Sub SetData(ByVal offset As Integer, data As Byte())
        Me.indexoffset = offset
        ' The offset is a record number, not a byte position, so record 3 begins at byte 126.
        readdatacore(data, offset * SIZE)
    End Sub

    Public Shared Function FromData(ByVal offset As Int32, deviceid As Short, data As Byte()) As MediaIndex
        Dim index As New MediaIndex(offset, deviceid)
        index.readdatacore(data, offset * SIZE)
        Return index
    End Function

    Public Function ToData() As Byte()
        Dim data As Byte() = New Byte(SIZE - 1) {}

        ' For an exact cycle of 10 and a sync cycle of 7, the stored delta is 3. A negative or
        ' too-large delta becomes Int16.MaxValue, which readdatacore treats as having no sync
        ' point.
        Dim deltacycle As Int64 = Me.exactmediaposition.mediacycle - Me.syncmediaposition.mediacycle
        If deltacycle < 0 OrElse deltacycle > Int16.MaxValue Then
            deltacycle = Int16.MaxValue
        End If
        Buffer.BlockCopy(BitConverter.GetBytes(Me.exacttimestamp), 0, data, 0, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(Me.exactmediaposition.mediacycle), 0, data, 8, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(Me.exactmediaposition.mediapointer), 0, data, 16, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(deltacycle)), 0, data, 24, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(Me.syncmediaposition.mediapointer), 0, data, 26, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(Me.synctimestamp), 0, data, 34, 8)

        Return data
    End Function

    Private Sub readdatacore(data As Byte(), offset As Integer)
        Me.exacttimestamp = BitConverter.ToInt64(data, offset)
        Me.exactmediaposition.mediacycle = BitConverter.ToInt64(data, offset + 8)
        Me.exactmediaposition.mediapointer = BitConverter.ToInt64(data, offset + 16)
        Dim deltacycle As Int16 = BitConverter.ToInt16(data, offset + 24)
        ' A delta of Int16.MaxValue or below zero skips the stored sync pointer and timestamp and
        ' clears the sync position instead.
        If deltacycle >= 0 AndAlso deltacycle < Int16.MaxValue Then
            Me.syncmediaposition.mediacycle = Me.exactmediaposition.mediacycle - deltacycle
            Me.syncmediaposition.mediapointer = BitConverter.ToInt64(data, offset + 26)
            Me.synctimestamp = BitConverter.ToInt64(data, offset + 34)
        Else
            syncmediaposition.Reset()
            Me.synctimestamp = 0
        End If

        ' A timestamp outside 0 to Date.MaxValue.Ticks marks the record unusable, so the exact
        ' position is reset while the sync fields stay as read.
        If Me.exacttimestamp < 0 OrElse Me.exacttimestamp > [Date].MaxValue.Ticks OrElse Me.synctimestamp < 0 OrElse Me.synctimestamp > [Date].MaxValue.Ticks Then
            exactmediaposition.Reset()
        End If
    End Sub


    Public indexoffset As Int32
    Public indexdeviceid As Int16
    Public exacttimestamp As Int64
    Public exactmediaposition As MediaPosition
    Public synctimestamp As Int64
    Public syncmediaposition As MediaPosition
End Class

<Flags()>
Public Enum LOADSAMPLEOPTIONS
    ''' <summary>
    ''' Flags values can be combined, for example FORCETIME Or FORCESAMPLE gives 3.
    ''' </summary>
    NONE = 0
    FORCETIME = 1
    FORCESAMPLE = 2
End Enum
