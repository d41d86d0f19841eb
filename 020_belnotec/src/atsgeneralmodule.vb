' Provides shared helpers: a dictionary that also remembers insertion order, a media-type
' descriptor parsed from a byte buffer, a fixed-capacity ring queue, a cached free-disk-space
' lookup, and plain field holders for a file header and a file index. BaseMediaType reads a layout
' of Int16 series (must be 100), Int16 type size, type bytes, Int16 config size, then config
' bytes. Its shallow form keeps offsets into the caller's array, so that array must stay unchanged
' until MakeDeep copies it out. DiskSpaceChecker lets all callers share one cache, using an
' AutoResetEvent as a lock that is released around each native query.
Imports System.Runtime.InteropServices
Imports System.Threading

'=========================================================================================
' common shared
'=========================================================================================
Public Class KeyValueList(Of keytype, valuetype)
    ''' <summary>
    ''' The dictionary answers key lookups, while the list keeps keys in the order they were added,
    ''' so the index overloads return entries in insertion order.
    ''' </summary>
    Private internaldictionary As Dictionary(Of keytype, valuetype)
    Private internallist As List(Of keytype)

    Public Sub New()
        internaldictionary = New Dictionary(Of keytype, valuetype)
        internallist = New List(Of keytype)
        Return
    End Sub

    Public Function ContainsKey(ByVal key As keytype) As Boolean
        Return internaldictionary.ContainsKey(key)
    End Function

    Public Function Count() As Integer
        Return internaldictionary.Count
    End Function

    Public Sub Clear()
        internaldictionary.Clear()
        internallist.Clear()
        Return
    End Sub

    Public Sub Add(ByVal key As keytype, ByVal value As valuetype)
        ' The dictionary Add throws on a duplicate key before the list is touched, so the two
        ' collections stay in step.
        internaldictionary.Add(key, value)
        internallist.Add(key)
        Return
    End Sub

    Public Sub Remove(ByVal key As keytype)
        internaldictionary.Remove(key)
        ' List.Remove drops only the first match, and a missing key is ignored by both
        ' collections.
        internallist.Remove(key)
        Return
    End Sub

    Public Function Item(ByVal key As keytype) As valuetype
        Return internaldictionary.Item(key)
    End Function

    Public Function Item(ByVal index As Integer) As valuetype
        ' The index is resolved through the order list first, so an out-of-range index throws from
        ' the list.
        Return internaldictionary.Item(internallist.Item(index))
    End Function

    Public Function ItemKey(ByVal index As Integer) As keytype
        Return internallist.Item(index)
    End Function
End Class

Public Class BaseMediaType
    Public mediatypeid As Integer
    Public mediaseries As Integer
    Public mediatypesize As Integer
    Public mediaconfigsize As Integer
    ''' <summary>
    ''' In shallow instances both arrays point at the source buffer, and the offset fields say where
    ''' each part starts; deep instances own their arrays and use offset 0.
    ''' </summary>
    Public mediatypedata() As Byte
    Public mediaconfigdata() As Byte
    Public mediatypedataoffset As Integer
    Public mediaconfigdataoffset As Integer

    Private isdeep As Boolean

    Public Function GetSampleDataOffset() As Integer
        ' For every other type the sample data follows the serialized header; for example a type
        ' size of 10 and a config size of 0 give 4 + 10 + 2 + 0 = 16.
        If mediatypeid = 1 Then Return 0
        Return 4 + mediatypesize + 2 + mediaconfigsize
    End Function

    Public Shared Function FromVideoType(ByVal type As SAMPLEVIDEOTYPE, ByVal videowidth As Integer, ByVal videoheight As Integer) As BaseMediaType
        Dim result As BaseMediaType = New BaseMediaType() With {.mediatypeid = type, .isdeep = True, .mediaseries = 100}
        result.mediatypesize = CommonShared.CreateShortMediaTypeData(result.mediatypedata, type, videowidth, videoheight)
        ' The config stays empty and mediaconfigsize stays 0, so comparisons skip the config part.
        result.mediaconfigdata = New Byte() {}
        Return result
    End Function

    Public Shared Function FromDataDeep(ByVal typeid As Integer, ByVal data() As Byte, ByVal offset As Integer) As BaseMediaType
        Dim result As BaseMediaType = New BaseMediaType() With {.mediatypeid = typeid, .isdeep = True}
        Dim size As Integer = data.Length
        ' Four bytes are needed for the series and type-size fields. Example: offset 0, series
        ' 100, type size 3, three type bytes and config size 0 use 9 bytes and return a result
        ' with an empty config array.
        If size - offset < 4 Then Return Nothing
        result.mediaseries = BitConverter.ToInt16(data, offset)
        offset += 2
        If result.mediaseries <> 100 Then Return Nothing
        result.mediatypesize = BitConverter.ToInt16(data, offset)
        offset += 2
        If result.mediatypesize < 1 OrElse offset + result.mediatypesize > size Then Return Nothing
        ReDim result.mediatypedata(result.mediatypesize - 1)
        Buffer.BlockCopy(data, offset, result.mediatypedata, 0, result.mediatypesize)
        offset += result.mediatypesize
        ' Two more bytes must remain for the config-size field.
        If offset + 2 > size Then Return Nothing
        result.mediaconfigsize = BitConverter.ToInt16(data, offset)
        offset += 2
        If result.mediaconfigsize < 0 OrElse offset + result.mediaconfigsize > size Then Return Nothing
        ' With a size of 0, ReDim to -1 yields a zero-length array rather than Nothing.
        ReDim result.mediaconfigdata(result.mediaconfigsize - 1)
        If result.mediaconfigsize = 0 Then Return result
        Buffer.BlockCopy(data, offset, result.mediaconfigdata, 0, result.mediaconfigsize)
        offset += result.mediaconfigsize
        Return result
    End Function

    ''' <summary>
    ''' Applies the same bounds checks as FromDataDeep but copies nothing; it records offsets into
    ''' data instead.
    ''' </summary>
    Public Shared Function FromDataShallow(ByVal typeid As Integer, ByVal data() As Byte, ByVal offset As Integer) As BaseMediaType
        Dim result As BaseMediaType = New BaseMediaType() With {.mediatypeid = typeid, .isdeep = False}
        Dim size As Integer = data.Length
        If size - offset < 4 Then Return Nothing
        result.mediaseries = BitConverter.ToInt16(data, offset)
        offset += 2
        If result.mediaseries <> 100 Then Return Nothing
        result.mediatypesize = BitConverter.ToInt16(data, offset)
        offset += 2
        If result.mediatypesize < 1 OrElse offset + result.mediatypesize > size Then Return Nothing
        result.mediatypedata = data
        result.mediatypedataoffset = offset
        offset += result.mediatypesize
        If offset + 2 > size Then Return Nothing
        result.mediaconfigsize = BitConverter.ToInt16(data, offset)
        offset += 2
        If result.mediaconfigsize < 0 OrElse offset + result.mediaconfigsize > size Then Return Nothing
        result.mediaconfigdata = data
        result.mediaconfigdataoffset = offset
        offset += result.mediaconfigsize
        Return result
    End Function

    Public Function IsDifferentFrom(ByVal other As BaseMediaType) As Boolean
        ' Ids and sizes are checked first, so the byte comparisons below never read past either
        ' buffer. Series is not compared.
        If Not mediatypeid = other.mediatypeid OrElse Not mediatypesize = other.mediatypesize OrElse Not mediaconfigsize = other.mediaconfigsize Then Return True
        ' Each side is read at its own offset, so a shallow and a deep instance with equal bytes
        ' compare as equal.
        If Not CommonShared.CompareBuffers(mediatypedata, mediatypedataoffset, other.mediatypedata, other.mediatypedataoffset, mediatypesize) Then Return True
        If mediaconfigsize = 0 Then Return False
        If Not CommonShared.CompareBuffers(mediaconfigdata, mediaconfigdataoffset, other.mediaconfigdata, other.mediaconfigdataoffset, mediaconfigsize) Then Return True
        Return False
    End Function

    Public Sub MakeDeep()
        If isdeep Then Exit Sub
        ' In shallow mode both data fields reference the same source array, so one saved reference
        ' is enough to copy both parts after the fields are reallocated.
        Dim shallowbuffer() As Byte = mediatypedata
        ReDim mediatypedata(0 To mediatypesize - 1)
        ReDim mediaconfigdata(0 To mediaconfigsize - 1)
        Buffer.BlockCopy(shallowbuffer, mediatypedataoffset, mediatypedata, 0, mediatypesize)
        If mediaconfigsize > 0 Then Buffer.BlockCopy(shallowbuffer, mediaconfigdataoffset, mediaconfigdata, 0, mediaconfigsize)
        ' Offsets must be reset, because later comparisons read the new arrays from these offsets.
        mediatypedataoffset = 0
        mediaconfigdataoffset = 0
        isdeep = True
        Return
    End Sub

    Public Sub Reset()
        ' Assigning Nothing sets numbers to 0, flags to False and arrays to Nothing.
        mediatypeid = Nothing
        mediaseries = Nothing
        mediatypesize = Nothing
        mediaconfigsize = Nothing
        mediatypedata = Nothing
        mediaconfigdata = Nothing
        mediatypedataoffset = Nothing
        mediaconfigdataoffset = Nothing
        isdeep = Nothing
        Return
    End Sub
End Class

''' <summary>
''' A ring buffer whose capacity is fixed at construction; a full queue refuses new items rather
''' than overwriting old ones.
''' </summary>
Public Class ConstantQueue(Of type)
    Private queuelimit As Integer
    Private queuebackend() As type
    Private queuefirstindex As Integer
    ''' <summary>
    ''' Starting at -1 makes the first Enqueue write slot 0.
    ''' </summary>
    Private queuelastindex As Integer = -1
    Private queuecount As Integer

    Public ReadOnly Property Count As Integer
        Get
            Return queuecount
        End Get
    End Property

    Public Sub New(ByVal limit As Integer)
        queuelimit = limit
        ReDim queuebackend(0 To queuelimit - 1)
        Return
    End Sub

    Public Function Enqueue(ByVal item As type) As Boolean
        If queuecount = queuelimit Then Return False
        queuelastindex += 1
        If queuelastindex = queuelimit Then queuelastindex = 0
        queuebackend(queuelastindex) = item
        queuecount += 1
        Return True
    End Function

    Public Function Dequeue() As type
        ' An empty queue returns the type's default value. Dequeued slots keep their reference
        ' until overwritten.
        If queuecount = 0 Then Return Nothing
        Dim item As type = queuebackend(queuefirstindex)
        queuefirstindex += 1
        If queuefirstindex = queuelimit Then queuefirstindex = 0
        queuecount -= 1
        Return item
    End Function

    Public Function Peek() As type
        If queuecount = Nothing Then Return Nothing
        Return queuebackend(queuefirstindex)
    End Function

    ''' <summary>
    ''' Index 0 is the newest item. Example: limit 4, queuelastindex 1, index 3 gives reader -2,
    ''' which wraps to slot 2, the oldest of four queued items.
    ''' </summary>
    Public Function Last(ByVal index As Integer) As type
        If index >= queuecount Then Return Nothing
        Dim reader As Integer = queuelastindex - index
        If reader < 0 Then reader += queuelimit
        Return queuebackend(reader)
    End Function
End Class

Public Class DiskSpaceChecker
    <DllImport("atssupport.dll", EntryPoint:="galvefenGetTotalDiskSpace", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function galvefenGetTotalDiskSpace(<MarshalAs(UnmanagedType.LPStr)> ByVal path As String) As Long
    End Function
    <DllImport("atssupport.dll", EntryPoint:="galvefenGetFreeDiskSpace", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function galvefenGetFreeDiskSpace(<MarshalAs(UnmanagedType.LPStr)> ByVal path As String) As Long
    End Function
    ''' <summary>
    ''' Both intervals are compared against caller-supplied timestamps, so they share those
    ''' timestamps' units.
    ''' </summary>
    Private Const FREESPACEINTERVAL As Long = 40000000
    Private Const SPACETIMEOUTINTERVAL As Long = 600000000
    Private Class SpaceContext
        Public path As String
        Public timestamp As Long
        Public freespace As Long
    End Class
    Private spacestore As Dictionary(Of String, SpaceContext)
    Private spacehandle As AutoResetEvent

    Public Sub New()
        spacestore = New Dictionary(Of String, SpaceContext)()
        ' The event starts signaled, so the first WaitOne passes. Each WaitOne is paired with a
        ' Set, which makes the event act as a mutual-exclusion lock.
        spacehandle = New AutoResetEvent(True)
        Return
    End Sub

    ''' <summary>
    ''' The timestamp is unused; total space is always queried directly.
    ''' </summary>
    Public Function GetTotalSpace(ByVal path As String, ByVal timestamp As Long) As Long
        Return galvefenGetTotalDiskSpace(path)
    End Function

    Public Function GetFreeSpace(ByVal path As String, ByVal timestamp As Long) As Long
        ' A zero timestamp bypasses the cache entirely.
        If timestamp = Nothing Then Return galvefenGetFreeDiskSpace(path)
        Dim context As SpaceContext = Nothing
        spacehandle.WaitOne()
        If Not spacestore.TryGetValue(path, context) Then
            context = New SpaceContext() With {.path = path, .timestamp = Nothing, .freespace = Nothing}
            spacestore.Add(path, context)
        End If
        Dim savedtimestamp As Boolean
        Dim savedfreespace As Long
        ' The cached value is reused when the new timestamp is within the interval on either side
        ' of the stored one.
        If Math.Abs(timestamp - context.timestamp) <= FREESPACEINTERVAL Then
            savedtimestamp = True
            savedfreespace = context.freespace
        End If
        spacehandle.Set()
        If savedtimestamp Then Return savedfreespace
        ' The native query runs outside the lock so other callers are not blocked. Two callers can
        ' query at once, and the last write wins.
        Dim freespace As Long = galvefenGetFreeDiskSpace(path)
        spacehandle.WaitOne()
        context.timestamp = timestamp
        context.freespace = freespace
        spacehandle.Set()
        Return freespace
    End Function

    Public Sub Clear(ByVal timestamp As Long)
        Dim removeall As New List(Of String)()
        spacehandle.WaitOne()
        For Each entry As KeyValuePair(Of String, SpaceContext) In spacestore
            ' Only entries older than the timeout are removed. Keys are collected first because a
            ' dictionary cannot be modified while it is being enumerated.
            If timestamp - entry.Value.timestamp <= SPACETIMEOUTINTERVAL Then Continue For
            removeall.Add(entry.Key)
        Next
        removeall.ForEach( _
            Sub(key As String)
                spacestore.Remove(key)
                Return
            End Sub)
        spacehandle.Set()
        Return
    End Sub
End Class

''' <summary>
''' A field holder with no behavior; its readers and writers set every field.
''' </summary>
Public Class GALVEFENFileHeader
    Public filesize As Long
    Public mediaoffset As Long
    Public mediasize As Long
    Public isencrypted As Boolean
    Public isdewarping As Boolean
    Public isothercontent As Boolean
    Public multiplemode As Integer
    Public samplecount As Integer
    Public layoutsize As Integer
    Public layoutdata() As Byte
    Public layoutmode As Integer
    ''' <summary>
    ''' A VB upper bound of 15 gives each map 16 elements.
    ''' </summary>
    Public layoutdevicemap(15) As Short
    Public layoutcontentmap(15) As Integer
    Public layoutdevicecontentmap(15) As Integer
    Public dewarpinfodata() As Byte
    Public signatureoffset As Long
    Public signaturesize As Integer
    Public signaturedata() As Byte
End Class

Public Class GALVEFENFileIndex
    Public isencrypted As Boolean
    Public issigned As Boolean
    Public ismultiple As Boolean
    Public indexkeypath As String
    Public indexsaved As Long
    Public indextime As Long
    Public indexfile As String
    Public indexname As String
    Public indexserver As String
    Public indexcameraview As String
    Public indexsize As Long
    Public indexflags As Integer
    ''' <summary>
    ''' The note and preview start as empty values rather than Nothing, so a new index can be read
    ''' without null checks.
    ''' </summary>
    Public indexnote As String = ""
    Public indexpreview() As Byte = New Byte() {}
End Class
