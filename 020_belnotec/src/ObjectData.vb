Imports System.IO
''' <summary>
''' One tracked object of an ObjectData frame. Coordinates are in the 0..100000 space the object
''' parsers scale to; pathlist is created with the object, the other lists only when filled.
''' </summary>
Public Class TrackedObject
    Public id As Integer
    Public classid As Integer
    Public confidencefloat As Single
    Public boundingbox As IntRectangle
    Public basepoint As IntPoint
    Public colors As Integer
    Public size As Integer
    Public extratype As Integer
    Public extradatafloat() As Single
    Public previewbitmapdata() As Byte
    Public previewimagegood As Boolean
    Public orientedbox As IntOrientedBox
    Public spacelist As List(Of IntPoint)
    Public pathlist As New List(Of TimePoint)
    Public movetimestamp As Long
    Public filtertimestamp As Long
    Public filterislast As Boolean
End Class

''' <summary>
''' The objects found in one frame of one device, as the neural networks and the object parsers
''' report them (datatype 0 for a device's own metadata, 1 for the server's analysis).
''' </summary>
Public Class ObjectData
    ''' <summary>
    ''' Kinds of extra data a detection carries after its box. The native detector hands them in
    ''' fixed slots of EXTRASLOTSIZE floats; the vehicle speed comes packed without the advanced
    ''' extra layout.
    ''' </summary>
    Public Enum EXTRATYPES As Integer
        EXTRATYPE_NONE = 0
        EXTRATYPE_VEHICLESPEED = 1
        EXTRATYPE_FACEFEATURES = 2
        EXTRATYPE_PERSONFEATURES = 3
        EXTRATYPE_ORIENTEDBOX = 4
        EXTRATYPE_POINTS = 5
        EXTRATYPE_FASTFEATURES = 6
    End Enum

    Private Const EXTRASLOTSIZE As Integer = 768

    Public absolutetimestamp As Long
    Public relativetimestamp As Long
    Public datatype As Integer
    Public retarget As Boolean
    Public trackedobjects As New List(Of TrackedObject)

    ''' <summary>
    ''' Floats from one detection's start to the next one's in the extra data buffer.
    ''' </summary>
    Public Shared Function GetExtraDataSize(extratype As Integer) As Integer
        Select Case extratype
            Case EXTRATYPES.EXTRATYPE_VEHICLESPEED
                Return GetExtraUsedSize(extratype)
            Case EXTRATYPES.EXTRATYPE_NONE
                Return 0
            Case Else
                Return EXTRASLOTSIZE
        End Select
    End Function

    ''' <summary>
    ''' Floats of a slot that hold data: a 512-float feature vector, the four corners of an
    ''' oriented box, or the speed and its direction.
    ''' </summary>
    Public Shared Function GetExtraUsedSize(extratype As Integer) As Integer
        Select Case extratype
            Case EXTRATYPES.EXTRATYPE_VEHICLESPEED
                Return 2
            Case EXTRATYPES.EXTRATYPE_FACEFEATURES, EXTRATYPES.EXTRATYPE_PERSONFEATURES, EXTRATYPES.EXTRATYPE_FASTFEATURES
                Return 512
            Case EXTRATYPES.EXTRATYPE_ORIENTEDBOX
                Return 8
            Case EXTRATYPES.EXTRATYPE_POINTS
                Return EXTRASLOTSIZE
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Adds the objects of another network's frame to this one.
    ''' </summary>
    Public Sub ImportObjects(other As ObjectData)
        trackedobjects.AddRange(other.trackedobjects)
    End Sub

    ''' <summary>
    ''' Layout in BitConverter byte order: Int64 absolute and relative time, Int32 datatype, Byte
    ''' retarget, Int32 count, then per object Int32 id, classid, Single confidence, Int32 left,
    ''' top, width, height, base x, base y, colors, size, extratype, Int64 movetimestamp, Int32
    ''' extra float count and the floats (only with includeextra), Int32 path count and per point
    ''' Int64 time, Int32 x, y (only with includepath). The two Object parameters are passed as
    ''' Nothing by every caller and are not used.
    ''' </summary>
    Public Function BinarySerialize(includeextra As Boolean, includepath As Boolean, userdata1 As Object, userdata2 As Object) As Byte()
        Using stream As New MemoryStream
            Using writer As New BinaryWriter(stream)
                writer.Write(absolutetimestamp)
                writer.Write(relativetimestamp)
                writer.Write(datatype)
                writer.Write(If(retarget, CByte(1), CByte(0)))
                writer.Write(trackedobjects.Count)
                For Each obj As TrackedObject In trackedobjects
                    writer.Write(obj.id)
                    writer.Write(obj.classid)
                    writer.Write(obj.confidencefloat)
                    writer.Write(obj.boundingbox.left)
                    writer.Write(obj.boundingbox.top)
                    writer.Write(obj.boundingbox.width)
                    writer.Write(obj.boundingbox.height)
                    writer.Write(obj.basepoint.x)
                    writer.Write(obj.basepoint.y)
                    writer.Write(obj.colors)
                    writer.Write(obj.size)
                    writer.Write(obj.extratype)
                    writer.Write(obj.movetimestamp)
                    If includeextra AndAlso obj.extradatafloat IsNot Nothing Then
                        writer.Write(obj.extradatafloat.Length)
                        For Each value As Single In obj.extradatafloat
                            writer.Write(value)
                        Next
                    Else
                        writer.Write(0)
                    End If
                    If includepath Then
                        writer.Write(obj.pathlist.Count)
                        For Each point As TimePoint In obj.pathlist
                            writer.Write(point.pointtimestamp)
                            writer.Write(point.pointpoint.x)
                            writer.Write(point.pointpoint.y)
                        Next
                    Else
                        writer.Write(0)
                    End If
                Next
            End Using
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Reads the BinarySerialize layout. Returns Nothing for data that is cut short.
    ''' </summary>
    Public Shared Function FromBinaryData(data() As Byte) As ObjectData
        Try
            Using reader As New BinaryReader(New MemoryStream(data))
                Dim result As New ObjectData
                result.absolutetimestamp = reader.ReadInt64()
                result.relativetimestamp = reader.ReadInt64()
                result.datatype = reader.ReadInt32()
                result.retarget = reader.ReadByte() = 1
                Dim count As Integer = reader.ReadInt32()
                For index As Integer = 0 To count - 1
                    Dim obj As New TrackedObject
                    obj.id = reader.ReadInt32()
                    obj.classid = reader.ReadInt32()
                    obj.confidencefloat = reader.ReadSingle()
                    obj.boundingbox = New IntRectangle(reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32())
                    obj.basepoint = New IntPoint(reader.ReadInt32(), reader.ReadInt32())
                    obj.colors = reader.ReadInt32()
                    obj.size = reader.ReadInt32()
                    obj.extratype = reader.ReadInt32()
                    obj.movetimestamp = reader.ReadInt64()
                    Dim extracount As Integer = reader.ReadInt32()
                    If extracount > 0 Then
                        obj.extradatafloat = New Single(extracount - 1) {}
                        For i As Integer = 0 To extracount - 1
                            obj.extradatafloat(i) = reader.ReadSingle()
                        Next
                    End If
                    Dim pathcount As Integer = reader.ReadInt32()
                    For i As Integer = 0 To pathcount - 1
                        obj.pathlist.Add(New TimePoint(reader.ReadInt64(), reader.ReadInt32(), reader.ReadInt32()))
                    Next
                    result.trackedobjects.Add(obj)
                Next
                Return result
            End Using
        Catch ex As EndOfStreamException
            Return Nothing
        End Try
    End Function
End Class
