' Holds the plain data types the program passes around: a configurable detection source, records
' for custom, rendered and event objects, and small integer geometry and colour structures.
' NeuralSource converts its constructor inputs once: percentages become fractions, a time becomes
' a scaled Long, and a whitespace-separated id string becomes a list. Its anonymisation settings
' are filled separately through SetupAnonym after construction, and CheckData later filters text
' against its word list. IntRectangle carries the rectangle arithmetic: Intersect feeds IOU, and
' ToString and FromString form a round trip through a space-separated text form.
Imports System.Drawing
Imports solrenor

Public Class NeuralSource
    Public sourceid As Integer
    Public sourcename As String
    Public sourcezone As Integer
    Public sourcereliabilityf As Single
    Public sourcetimel As Long
    Public sourcecomparer As Integer
    Public sourceobjectcount As Integer
    Public sourcecolors As Integer
    Public sourcesimilarityf As Single
    Public sourcefacegroup As Integer
    Public sourcemoving As Integer
    Public sourcestoptime As Integer
    Public sourcewords As String()
    Public sourceanonymeffect As Integer
    Public sourceanonymlevel As Integer
    Public sourceanonymdelay As Integer
    Public sourceanonyminflate As Integer
    Public sourceobjectlist As List(Of Integer)

    ''' <summary>
    ''' Reliability and similarity arrive as whole percentages and detecttime as an integer; the
    ''' constructor stores scaled copies, so later code reads the f and l fields rather than the raw
    ''' arguments.
    ''' </summary>
    Public Sub New(id As Integer, name As String, zone As Integer, reliability As Integer, detecttime As Integer, comparer As Integer, objectcount As Integer, objectdata As String, colors As Integer, similarity As Integer, facegroup As Integer, moving As Integer, stoptime As Integer, words As String())

        sourceid = id
        sourcename = name
        sourcezone = zone
        ' Dividing by a Single literal keeps the fraction, for example 85 becomes 0.85 rather than
        ' an integer 0 or 1.
        sourcereliabilityf = reliability / 100.0F
        ' The CLng factor makes the product a Long, so 300 becomes 3,000,000,000 without Integer
        ' overflow; 10,000,000 is the number of 100-nanosecond .NET ticks in one second.
        sourcetimel = CLng(10000000) * detecttime
        sourcecomparer = comparer
        sourceobjectcount = objectcount
        sourcecolors = colors
        sourcesimilarityf = similarity / 100.0F
        sourcefacegroup = facegroup
        sourcemoving = moving
        sourcestoptime = stoptime
        sourcewords = words
        sourceobjectlist = New List(Of Integer)

        If objectdata <> "" Then
            ' Split with no arguments breaks on whitespace characters, so "3 7 12" yields three
            ' entries and three list items.
            Dim parts As String() = objectdata.Split()
            For i As Integer = 0 To parts.Length - 1
                sourceobjectlist.Add(Converter.ToInteger(parts(i), True))
            Next
        End If
    End Sub

    Public Sub SetupAnonym(effect As Integer, level As Integer, delay As Integer, inflate As Integer)
        sourceanonymeffect = effect
        sourceanonymlevel = level
        sourceanonymdelay = delay
        sourceanonyminflate = inflate
    End Sub

    ''' <summary>
    ''' Returns True when every configured word occurs somewhere in data, for example words
    ''' {"red","car"} match "Red Car parked". An empty word list accepts anything, even empty data,
    ''' because the length check comes first.
    ''' </summary>
    Public Function CheckData(data As String) As Boolean
        If sourcewords.Length = 0 Then Return True
        If data = "" Then Return False
        ' Only data is lower-cased, so stored words must already be lower case to match.
        data = data.ToLower()
        For i As Integer = 0 To sourcewords.Length - 1
            If data.IndexOf(sourcewords(i)) = -1 Then Return False
        Next
        Return True
    End Function
End Class

Public Class CustomObject
    Public id As Integer
    Public user As String
    Public color As Color
End Class

Public Class RenderObject
    Public id As Integer
    ''' <summary>
    ''' Initialised here so callers can add areas directly; path has no initial value and stays
    ''' Nothing until assigned.
    ''' </summary>
    Public arealist As New List(Of Rectangle)
    Public path As Drawing2D.GraphicsPath
    Public backcolor As Color
    Public forecolor As Color
    Public captiontext As String = ""
    Public captionarea As Rectangle
    Public colors As Integer
    Public colorsarea As Rectangle
End Class

'Utility classes
Public Structure IntPoint
    Public x As Integer
    Public y As Integer

    Public Sub New(x As Integer, y As Integer)
        Me.x = x
        Me.y = y
    End Sub

    Public Function ToPoint() As Point
        Return New Point(x, y)
    End Function
End Structure

Public Structure IntSize
    Public width As Integer
    Public height As Integer
    Public Shared Empty As New IntSize()

    Public Sub New(w As Integer, h As Integer)
        width = w
        height = h
    End Sub

    ''' <summary>
    ''' Both sides must be zero here, unlike IntRectangle.IsEmpty, where either side being zero is
    ''' enough.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return width = 0 AndAlso height = 0
    End Function

    Public Shared Operator =(size1 As IntSize, size2 As IntSize) As Boolean
        Return size1.width = size2.width AndAlso size1.height = size2.height
    End Operator

    Public Shared Operator <>(size1 As IntSize, size2 As IntSize) As Boolean
        Return size1.width <> size2.width OrElse size1.height <> size2.height
    End Operator
End Structure

Public Structure IntRectangle
    Public left As Integer
    Public top As Integer
    Public width As Integer
    Public height As Integer
    Public Shared Empty As New IntRectangle()

    Public Sub New(left As Integer, top As Integer, width As Integer, height As Integer)
        Me.left = left
        Me.top = top
        Me.width = width
        Me.height = height
    End Sub

    Public ReadOnly Property RX() As Integer
        Get
            Return left
        End Get
    End Property

    Public ReadOnly Property RY() As Integer
        Get
            Return top
        End Get
    End Property

    Public ReadOnly Property RW() As Integer
        Get
            Return width
        End Get
    End Property

    Public ReadOnly Property RH() As Integer
        Get
            Return height
        End Get
    End Property

    ''' <summary>
    ''' Multiplies as Long so large sizes such as 50000 by 50000 (2.5 billion) do not overflow
    ''' Integer.
    ''' </summary>
    Public Function GetArea() As Long
        Return CLng(width) * height
    End Function

    Public Function GetSize() As Size
        Return New Size(width, height)
    End Function

    Public Function IsEmpty() As Boolean
        Return width = 0 OrElse height = 0
    End Function

    ''' <summary>
    ''' Produces "left top width height" separated by single spaces, the form FromString reads back.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Converter.ToString(left) & " " & Converter.ToString(top) & " " & Converter.ToString(width) & " " & Converter.ToString(height)
    End Function

    ''' <summary>
    ''' Width and height come from the rounded differences, not from rounded edges; for example left
    ''' 1.5 and right 4.2 give left 2 and width CInt(2.7) = 3.
    ''' </summary>
    Public Shared Function FromFloatData(left As Single, top As Single, right As Single, bottom As Single) As IntRectangle
        Return New IntRectangle(CInt(left), CInt(top), CInt(right - left), CInt(bottom - top))
    End Function

    ''' <summary>
    ''' Expects at least four space-separated parts; fewer makes the index into parts throw. Extra
    ''' parts are ignored.
    ''' </summary>
    Public Shared Function FromString(source As String) As IntRectangle
        Dim parts As String() = source.Split(" "c)
        Dim result As New IntRectangle()
        result.left = Converter.ToInteger(parts(0), True)
        result.top = Converter.ToInteger(parts(1), True)
        result.width = Converter.ToInteger(parts(2), True)
        result.height = Converter.ToInteger(parts(3), True)
        Return result
    End Function

    Public Function ToRectangle() As Rectangle
        Return New Rectangle(left, top, width, height)
    End Function

    ''' <summary>
    ''' Clamps negative extents to zero, so disjoint rectangles give zero area. For example
    ''' (0,0,10,10) with (5,5,10,10) gives right and bottom 10, hence (5,5,5,5).
    ''' </summary>
    Public Function Intersect(other As IntRectangle) As IntRectangle
        Dim leftNew As Integer = Math.Max(left, other.left)
        Dim topNew As Integer = Math.Max(top, other.top)
        Dim rightNew As Integer = Math.Min(left + width, other.left + other.width)
        Dim bottomNew As Integer = Math.Min(top + height, other.top + other.height)
        Return New IntRectangle(leftNew, topNew, Math.Max(rightNew - leftNew, 0), Math.Max(bottomNew - topNew, 0))
    End Function

    ''' <summary>
    ''' Intersection over union: the example above gives 25 / (100 + 100 - 25), about 0.143. Two
    ''' zero-area rectangles make the denominator 0, and the Double division then yields NaN.
    ''' </summary>
    Public Function IOU(other As IntRectangle) As Double
        Dim areaIntersect As Long = Intersect(other).GetArea()
        Return areaIntersect / (GetArea() + other.GetArea() - areaIntersect)
    End Function
End Structure

Public Structure TimePoint
    Public pointtimestamp As Long
    Public pointpoint As IntPoint

    Public Sub New(timestamp As Long, x As Integer, y As Integer)
        pointtimestamp = timestamp
        pointpoint.x = x
        pointpoint.y = y
    End Sub

    Public Sub New(timestamp As Long, point As IntPoint)
        pointtimestamp = timestamp
        pointpoint = point
    End Sub
End Structure

Public Class IntOrientedBox
    ''' <summary>
    ''' Array bound 3 gives four corners, indexed 0 to 3.
    ''' </summary>
    Public points As IntPoint() = New IntPoint(3) {}

    ''' <summary>
    ''' Reads data as x0, y0, x1, y1 and so on, so it needs at least eight values. Because IntPoint
    ''' is a structure held in an array, the assignments change the stored elements in place.
    ''' </summary>
    Public Shared Function FromExtraData(data As Single()) As IntOrientedBox
        Dim result As New IntOrientedBox()
        For i As Integer = 0 To 3
            result.points(i).x = CInt(data(i * 2)) 'x
            result.points(i).y = CInt(data(i * 2 + 1)) 'y
        Next
        Return result
    End Function
End Class

Public Structure ObjectColor
    Public r As Byte
    Public g As Byte
    Public b As Byte
    Public a As Byte

    Public Shared Function FromRGB(r As Byte, g As Byte, b As Byte) As ObjectColor
        ' Alpha is set to 255 (opaque); a default ObjectColor has alpha 0, so its ToColor result
        ' is fully transparent.
        Return New ObjectColor() With {.r = r, .g = g, .b = b, .a = 255}
    End Function

    Public Function ToColor() As Color
        ' Color.FromArgb takes alpha first, then red, green and blue.
        Return Color.FromArgb(a, r, g, b)
    End Function
End Structure

''' <summary>
''' Plain record of an event; this type assigns or checks none of its fields.
''' </summary>
Public Class MainEvent
    Public eventid As String
    Public eventsourceid As Integer
    Public starttime As DateTime
    Public usermessage As String
    Public name1 As String
    Public name2 As String
    Public name3 As String
    Public data As String
    Public streamid As Integer
    Public stoptime As DateTime
    Public accept As String
    Public contextid As Integer
    Public internalid As Integer
    Public imageid As String
    Public significancy As Integer
    Public duration As Integer
    Public resettime As Integer
    Public timestamp As Long
End Class
