' Decodes fixed-size binary detection records into NeuralDetection objects and collects them in a
' list. Each record can also be paired with a slice of a separate float buffer when its extratype
' asks for one. NeuralDetectionList.FromData runs the loop: it advances a byte cursor through
' NeuralDetection.FromData and gets each record's extra-data sizes from ObjectData. ImageState and
' NeuralBenchmark only hold fields and contain no logic.
Imports belnotec

Public Class NeuralDetection

    ''' <summary>
    ''' Byte length of one record: eleven 4-byte fields at offsets 0 through 40.
    ''' </summary>
    Public Const DETECTSIZE As Integer = 44

    Public classid As Integer
    Public left As Single
    Public top As Single
    Public right As Single
    Public bottom As Single
    Public objectconfidence As Single
    Public classconfidence As Single
    Public objectid As Integer
    Public colors As Integer

    Public extratype As Integer
    Public extradatafloat() As Single

    Public internalindex As Integer
    Public previewbitmapdata() As Byte
    Public previewimagegood As Boolean

    ''' <summary>
    ''' Reads the record at index with BitConverter, which uses the machine's byte order. It then
    ''' moves index forward by DETECTSIZE so the caller can read consecutive records. extradatafloat
    ''' and the preview fields are left unset.
    ''' </summary>
    Public Shared Function FromData(data() As Byte, ByRef index As Integer) As NeuralDetection
        Dim d As NeuralDetection
        d = New NeuralDetection
        d.classid = BitConverter.ToInt32(data, index)
        d.left = BitConverter.ToSingle(data, index + 4)
        d.top = BitConverter.ToSingle(data, index + 8)
        d.right = BitConverter.ToSingle(data, index + 12)
        d.bottom = BitConverter.ToSingle(data, index + 16)
        d.objectconfidence = BitConverter.ToSingle(data, index + 20)
        d.classconfidence = BitConverter.ToSingle(data, index + 24)
        d.objectid = BitConverter.ToInt32(data, index + 28)
        d.colors = BitConverter.ToInt32(data, index + 32)
        d.extratype = BitConverter.ToInt32(data, index + 36)
        d.internalindex = BitConverter.ToInt32(data, index + 40)
        index += DETECTSIZE
        Return d
    End Function

End Class

Public Class NeuralDetectionList
    Inherits List(Of NeuralDetection)

    ''' <summary>
    ''' The extra floats for detection i start at extraindex + i * size, so each slot is placed by
    ''' loop position. With size 10 and extraindex 0, the third detection reads from offset 20. A
    ''' record with extratype 0, or with a size that is not positive, keeps extradatafloat as
    ''' Nothing. Array.Copy throws if a slice runs past the end of extradata.
    ''' </summary>
    Public Shared Function FromData(advancedextra As Boolean, detectiondata() As Byte, detectionindex As Integer, extradata() As Single, extraindex As Integer, count As Integer) As NeuralDetectionList
        Dim l As NeuralDetectionList
        l = New NeuralDetectionList
        Dim index As Integer
        index = detectionindex
        For i As Integer = 0 To count - 1
            Dim d As NeuralDetection
            d = NeuralDetection.FromData(detectiondata, index)
            If (d.extratype > 0) Then
                Dim size As Integer
                Dim usedsize As Integer
                size = ObjectData.GetExtraDataSize(d.extratype)
                usedsize = ObjectData.GetExtraUsedSize(d.extratype)
                If (d.extratype = ObjectData.EXTRATYPES.EXTRATYPE_POINTS) Then
                    ' For point data the record itself sets how many floats are copied:
                    ' internalindex 5 copies 10 floats, and the slot stride still comes from
                    ' ObjectData.
                    usedsize = d.internalindex * 2
                End If
                If (Not (advancedextra) AndAlso (d.extratype = ObjectData.EXTRATYPES.EXTRATYPE_VEHICLESPEED)) Then
                    ' Without advancedextra, vehicle speed slots use a stride of 768 floats,
                    ' whatever ObjectData reports.
                    size = 768
                End If
                If (size > 0) Then
                    d.extradatafloat = New Single(usedsize - 1) {}
                    Array.Copy(extradata, extraindex + i * size, d.extradatafloat, 0, usedsize)
                End If
            End If
            l.Add(d)
        Next
        Return l
    End Function

End Class

Public Class ImageState

    Public usertype As Integer
    Public userid As Integer
    Public imageindex As Integer
    Public deviceid As Short
    Public imagewidth As Integer
    Public imageheight As Integer
    Public threshold As Single
    Public track As Integer
    Public features As Byte
    Public options As Integer
    Public absolutetimestamp As Long
    Public relativetimestamp As Long
    Public benchmark As Boolean

End Class

Public Class NeuralBenchmark

    Public neuralresult As Integer
    Public cfps As Double
    Public fp16 As Boolean
    Public int8 As Boolean
    Public avdt As Double
    Public avit As Double
    Public avbs As Double
    Public afps As Double

    ''' <summary>
    ''' Only the result code is set here; every other field keeps its default until assigned.
    ''' </summary>
    Public Sub New(result As Integer)
        neuralresult = result
    End Sub
End Class
