' Models one detection zone in a 0 to 100000 coordinate space, as either a closed polygon tested
' with FastIsVisible or an open polyline that moving objects cross. A zone is built from explicit
' points, from a space-separated area string, from the delimited text written by ToString, or from
' the bytes written by BinarySerialize; the point and text paths clamp coordinates and parse the
' min and max object sizes. For open zones, initopenpath must run after the points are final,
' because it precomputes segment angles and creates the stores that GetCrossDirection and the
' line-cross methods use. GetCrossDirection trims an object's path to its recent points and finds
' which side of the polyline the last step ended on. A per-object ObjectContext then confirms the
' crossing only after enough time on both sides.
Imports solrenor
Imports System.Drawing
Imports System.Text
Imports System.Drawing.Drawing2D

Public Class NeuralZone
    'Always 100 000 based coordinates (PAL)

    'the traits constants
    Public Const MAXOBJECTID As Integer = 4999

    Public Const DEFAULTGEOCOLOR As Integer = &HC07D15
    Public Const DEFAULTGEOALPHA As Integer = 190
    Public Const MAXPOINTS As Integer = 100
    'the traits viables
    Public zoneid As Integer
    Public zonename As String
    Public zoneexclude As Boolean
    Public zonedirection As Integer
    Public zonearea As String
    Public zonepoints() As PointF
    Public zonepath As GraphicsPath
    Public zoneclosed As Boolean
    Public zonepreset As Integer
    Public zoneobjectmin As String
    Public zoneobjectmax As String
    Public zoneconfidence As Integer
    Public zonetimestamp As Long

    Public zonevalidity As Integer

    Public zonegeocolor As Integer
    Public zonegeoalpha As Integer
    Public zonegeolevel As Integer
    Public zonegeopolygon As String

    'Alarm
    Public zonealarmtime As Long

    'data
    Public zoneobjectlist As New List(Of TrackedObject) 'transient positions
    'runtime list-based working vars
    Public zonespacelist As New SortedList(Of Integer, Integer) 'runtime objectlist
    ''' <summary>
    ''' The per-object arrays have MAXOBJECTID elements, so they accept object ids 0 to 4998 only.
    ''' </summary>
    Public zoneentertimes(MAXOBJECTID - 1) As Long 'object enter times(timestamp)
    Public zonelasttimes(MAXOBJECTID - 1) As Long 'object last times(timestamp)

    '----start of still specific vars
    Public zonestillbaserect(MAXOBJECTID - 1) As IntRectangle 'object still base rect
    Public zonestillbasetimes(MAXOBJECTID - 1) As Long 'object still base time
    Public zonestilltimes(MAXOBJECTID - 1) As Long 'object still time
    '----end of still specific vars

    '----start of speed specific vars
    Public zoneminsize As SizeF
    Public zonemaxsize As SizeF
    '----end of speed specific vars


#Region " Private vars of open path "

    ''' <summary>
    ''' Timestamps here are 100-nanosecond ticks, ten million to a second, which matches these
    ''' constants and the millisecond-to-tick factor 10000 in ObjectContext.
    ''' </summary>
    Private Const BASICSTRICTPATHINTERVAL As Long = 20000000L '2 sec
    Private Const ADVANCEDSTRICTPATHINTERVAL As Long = 150000000L '15 sec
    ''' <summary>
    ''' A cross pushed with PushLineCross counts as matched only if it is popped within this
    ''' interval, and HasLineCross prunes at most once per twice this interval.
    ''' </summary>
    Private Const DELAYCROSSINTERVAL As Integer = 80000000 '8 sec

    ''' <summary>
    ''' Holds the angle of each polyline segment from point i to i+1, indexed like the segment's
    ''' start point and filled once by initopenpath.
    ''' </summary>
    Private lineanglelist As List(Of Double)

    ''' <summary>
    ''' Holds one ObjectContext per tracked object id; GetCrossDirection creates each on first use,
    ''' and nothing here removes them.
    ''' </summary>
    Private objectstore As Dictionary(Of Integer, ObjectContext)

    ''' <summary>
    ''' For each source id, keeps the latest cross timestamp of each object id, while clearstore
    ''' keeps each source's last pruning time.
    ''' </summary>
    Private crossstore As Dictionary(Of Integer, Dictionary(Of Integer, Long))
    Private clearstore As Dictionary(Of Integer, Long)

#End Region

#Region " Private runtime classes "

    ''' <summary>
    ''' Confirms a crossing only after the object has rested on each side for a minimum time, using
    ''' two alternating slots of gathered time, one per side.
    ''' </summary>
    Private Class ObjectContext

        Private restindex As Integer
        Private resttimestamps(1) As Long
        Private resttimeintervals(1) As Long

        Private lasttimestamp As Long
        Private lastdirection As Integer

        Private confidenceintervals As Long() = New Long() {100, 250, 500, 1000}

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The confidence value indexes confidenceintervals, so it must be 0 to 3. The chosen
        ''' milliseconds become ticks through the factor 10000; for example, confidence 2 gives 500
        ''' ms, or 5,000,000 ticks. Returns the pending direction once both slots reach that
        ''' minimum, otherwise 0.
        ''' </summary>
        Public Function UpdateDirection(point As TimePoint, direction As Integer, confidence As Integer) As Integer
            ' A gap of more than 160,000,000 ticks (16 s) since the previous point drops the
            ' pending direction and both slots, so an old half-crossing cannot combine with new
            ' movement; restindex is kept.
            If lasttimestamp > 0 AndAlso point.pointtimestamp - lasttimestamp > 160000000 Then
                lastdirection = 0
                ReDim resttimestamps(1)
                ReDim resttimeintervals(1)
            End If

            lasttimestamp = point.pointtimestamp

            Dim minresttime As Long = Me.confidenceintervals(confidence) * 10000

            If direction <> 0 Then
                lastdirection = direction

                ' Time gathered on the side being left was too short to count, so that slot starts
                ' over.
                If resttimeintervals(restindex) < minresttime Then
                    resttimestamps(restindex) = 0
                    resttimeintervals(restindex) = 0
                End If

                'switch
                restindex = If(restindex = 0, 1, 0)
            End If

            ' The first sample in an empty slot starts its clock, so that sample adds zero.
            If resttimestamps(restindex) = 0 Then
                resttimestamps(restindex) = point.pointtimestamp
            End If

            ' Each call adds the time since the slot's previous sample. Example with a 5,000,000
            ' minimum: 0.6 s is kept on the old side, then samples every 0.1 s on the new side
            ' reach 5,000,000 five calls after the crossing, and the direction is returned.
            Dim resttime As Long = point.pointtimestamp - resttimestamps(restindex)
            resttimestamps(restindex) = point.pointtimestamp

            resttimeintervals(restindex) += resttime

            Dim result As Integer = 0

            ' Both sides must meet the minimum, and reporting clears the direction and the slots
            ' so each crossing is returned once.
            If lastdirection <> 0 AndAlso resttimeintervals(0) >= minresttime AndAlso resttimeintervals(1) >= minresttime Then
                result = lastdirection
                lastdirection = 0
                ReDim resttimestamps(1)
                ReDim resttimeintervals(1)
            End If

            Return result
        End Function

    End Class

#End Region

    '--- methods start ---'
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Builds a zone from explicit points, clamps them and derives zonearea from them. objectmin
    ''' and objectmax must each hold two whitespace-separated numbers.
    ''' </summary>
    Public Sub New(id As Integer, name As String, exclude As Boolean, direction As Integer, points() As PointF, createpath As Boolean, closed As Boolean, preset As Integer, objectmin As String, objectmax As String, confidence As Integer, timestamp As Long, geocolor As Integer, geoalpha As Integer, geolevel As Integer, geopolygon As String)
        zoneid = id
        zonename = name
        zoneexclude = exclude
        zonedirection = direction
        zonepoints = points
        zoneclosed = closed
        zonepreset = preset
        zoneobjectmin = objectmin
        zoneobjectmax = objectmax
        zoneconfidence = confidence
        zonetimestamp = timestamp
        zonegeocolor = geocolor
        zonegeoalpha = geoalpha
        zonegeolevel = geolevel
        zonegeopolygon = geopolygon

        'make point coords fit only to the 100K
        checkzonepoints()
        'parse object sizes
        parseobjectsizes()
        'fill up area
        zonearea = PointsToString()

        'fast path creation for the interface
        If createpath Then
            ' makepath reads zoneclosed, which is already assigned above, to decide whether to
            ' close the figure.
            zonepath = makepath(zonepoints)
        End If

        ' Closed zones never get the open-path stores, so the line-cross and crossing-direction
        ' methods are only for open zones.
        If Not zoneclosed Then
            'init path algorithms
            initopenpath()
        End If
    End Sub
    ''' <summary>
    ''' pointsfromstring stores the area and then clamps the parsed points, so zonearea keeps the
    ''' text as given even when points were clamped.
    ''' </summary>
    Public Sub New(id As Integer, name As String, exclude As Boolean, direction As Integer, area As String, createpath As Boolean, closed As Boolean, preset As Integer, objectmin As String, objectmax As String, confidence As Integer, timestamp As Long, geocolor As Integer, geoalpha As Integer, geolevel As Integer, geopolygon As String)
        zoneid = id
        zonename = name
        zoneexclude = exclude
        zonedirection = direction
        zonearea = area
        zoneclosed = closed
        zonepreset = preset
        zoneobjectmin = objectmin
        zoneobjectmax = objectmax
        zoneconfidence = confidence
        zonetimestamp = timestamp
        zonegeocolor = geocolor
        zonegeoalpha = geoalpha
        zonegeolevel = geolevel
        zonegeopolygon = geopolygon

        'parse object sizes
        parseobjectsizes()
        'convert area into points
        pointsfromstring(zonearea)

        'fast path creation for the interface
        If createpath Then
            zonepath = makepath(zonepoints)
        End If

        If Not zoneclosed Then
            'init path algorithms
            initopenpath()
        End If
    End Sub

#Region "  open path algorithms "

    ''' <summary>
    ''' A second push for the same source and object overwrites the earlier time.
    ''' </summary>
    Public Sub PushLineCross(sourceid As Integer, objectid As Integer, timestamp As Long)
        Dim store As Dictionary(Of Integer, Long) = Nothing
        If Not Me.crossstore.TryGetValue(sourceid, store) Then
            store = New Dictionary(Of Integer, Long)
            Me.crossstore.Add(sourceid, store)
        End If

        store(objectid) = timestamp
    End Sub

    ''' <summary>
    ''' Consumes the pending cross and reports whether it is still recent; the entry is removed even
    ''' when it is too old. Example: pushed at 10,000,000 and popped at 85,000,000 gives 75,000,000,
    ''' which is under 80,000,000, so the result is True.
    ''' </summary>
    Public Function PopLineCross(sourceid As Integer, objectid As Integer, timestamp As Long) As Boolean
        Dim store As Dictionary(Of Integer, Long) = Nothing
        If Not Me.crossstore.TryGetValue(sourceid, store) Then
            Return False
        End If

        Dim objecttimestamp As Long
        If Not store.TryGetValue(objectid, objecttimestamp) Then
            Return False
        End If

        store.Remove(objectid)
        Return timestamp - objecttimestamp < DELAYCROSSINTERVAL
    End Function

    ''' <summary>
    ''' Prunes lazily. The first call for a source only records a pruning time, and later calls
    ''' remove entries 8 s or older only once 16 s have passed since the last pruning, so an entry
    ''' can still count for close to 24 s.
    ''' </summary>
    Public Function HasLineCross(sourceid As Integer, timestamp As Long) As Boolean
        Dim store As Dictionary(Of Integer, Long) = Nothing
        If Not Me.crossstore.TryGetValue(sourceid, store) Then
            Return False
        End If

        Dim clearstamp As Long
        If Not Me.clearstore.TryGetValue(sourceid, clearstamp) Then
            clearstamp = timestamp
            Me.clearstore.Add(sourceid, timestamp)
        End If

        If timestamp - clearstamp >= 2 * DELAYCROSSINTERVAL Then
            ' Keys are collected first because removing from a Dictionary while enumerating it
            ' throws.
            Dim removelist As New List(Of Integer)
            For Each item In store
                If timestamp - item.Value >= DELAYCROSSINTERVAL Then
                    removelist.Add(item.Key)
                End If
            Next

            For removeindex = 0 To removelist.Count - 1
                store.Remove(removelist(removeindex))
            Next

            Me.clearstore(sourceid) = timestamp
        End If

        Return store.Count > 0
    End Function

#End Region

    ''' <summary>
    ''' The field order here is the index order FromString reads back, so a new field must go at the
    ''' end for shorter strings to keep parsing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String = StringHelper.SafeJoin( _
            1, _
            Converter.ToString(zoneid), _
            zonename, _
            Converter.ToString(zoneexclude), _
            PointsToString(), _
            Converter.ToString(zonedirection), _
            Converter.ToString(zoneclosed), _
            Converter.ToString(zonepreset), _
            zoneobjectmin, _
            zoneobjectmax, _
            Converter.ToString(zoneconfidence), _
            Converter.ToString(zonetimestamp), _
            Converter.ToString(zonegeocolor), _
            Converter.ToString(zonegeoalpha), _
            Converter.ToString(zonegeolevel), _
            zonegeopolygon)
        Return result
    End Function

    ''' <summary>
    ''' Fields after the area are optional, so shorter strings still load: closed defaults to having
    ''' more than two points, sizes default to "0 0", and the geo values are read only when all four
    ''' are present. No GraphicsPath is built.
    ''' </summary>
    Public Shared Function FromString(source As String) As NeuralZone
        Dim parts() As String = StringHelper.SafeSplit(1, source)
        Dim zone As New NeuralZone

        With zone
            .zoneid = Converter.ToInteger(parts(0))
            .zonename = parts(1)
            .zoneexclude = Converter.ToBool(parts(2))
            .zonearea = parts(3)
            ' The points must exist before the closed default below checks their count.
            .pointsfromstring(.zonearea)
            If parts.Length > 4 Then
                .zonedirection = Converter.ToInteger(parts(4))
            End If
            If parts.Length > 5 Then
                .zoneclosed = Converter.ToBool(parts(5))
            Else
                .zoneclosed = .zonepoints.Length > 2
            End If

            If parts.Length > 6 Then
                .zonepreset = Converter.ToInteger(parts(6))
            End If

            If parts.Length > 7 Then
                .zoneobjectmin = parts(7)
            Else
                .zoneobjectmin = "0 0"
            End If

            If parts.Length > 8 Then
                .zoneobjectmax = parts(8)
            Else
                .zoneobjectmax = "0 0"
            End If
            If parts.Length > 9 Then
                .zoneconfidence = Converter.ToInteger(parts(9))
            End If

            If parts.Length > 10 Then
                .zonetimestamp = Converter.ToLong(parts(10))
            End If

            If parts.Length > 14 Then
                .zonegeocolor = Converter.ToInteger(parts(11))
                .zonegeoalpha = Converter.ToInteger(parts(12))
                .zonegeolevel = Converter.ToInteger(parts(13))
                .zonegeopolygon = parts(14)
            Else
                .zonegeopolygon = ""
            End If

            'parse object sizes
            .parseobjectsizes()

            If Not .zoneclosed Then
                'init path algorithms
                .initopenpath()
            End If
        End With

        Return zone
    End Function

    ''' <summary>
    ''' Uses an even-odd ray test: a ray from p toward growing X flips the result at each edge it
    ''' crosses, including the edge from the last point back to the first. The first test also
    ''' guards the division, because it passes only when the edge's two Y values differ. Example:
    ''' for the square (0,0),(10,0),(10,10),(0,10) and p (5,5), only the edge at X 10 is crossed,
    ''' giving True.
    ''' </summary>
    Public Function FastIsVisible(p As Point) As Boolean
        Dim result As Boolean = False
        Dim j As Integer = zonepoints.Length - 1
        For i As Integer = 0 To zonepoints.Length - 1
            If (zonepoints(i).Y > p.Y) <> (zonepoints(j).Y > p.Y) AndAlso (p.X < (zonepoints(j).X - zonepoints(i).X) * (p.Y - zonepoints(i).Y) / (zonepoints(j).Y - zonepoints(i).Y) + zonepoints(i).X) Then
                result = Not result
            End If

            j = i
        Next

        Return result
    End Function

    Public Sub Dispose()
        If zonepath IsNot Nothing Then
            zonepath.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Writes "x y x y ..." with one space between the numbers and cuts the trailing space; a zone
    ''' with no points gives an empty string.
    ''' </summary>
    Public Function PointsToString() As String
        Dim sb As New StringBuilder()
        For i As Integer = 0 To zonepoints.Length - 1
            sb.Append(Converter.ToString(zonepoints(i).X) + " ")
            sb.Append(Converter.ToString(zonepoints(i).Y) + " ")
        Next
        If sb.Length > 0 Then
            sb.Length -= 1
        End If
        Return sb.ToString()
    End Function

#Region " Binary serializer "

    ''' <summary>
    ''' The layout, in the platform byte order, is: Int32 -2 marking two-byte coordinates, Int32
    ''' zone id, Int16 point count, two UInt16 per point, an Int16 closed flag, and an Int16
    ''' direction for open zones only. Example: an open zone with three points takes 10 + 12 + 2 + 2
    ''' = 26 bytes.
    ''' </summary>
    Public Function BinarySerialize() As Byte()
        Dim ptlen As Integer = 2
        Dim resultlen As Integer = 10 + zonepoints.Length * 4 + 2
        If Not zoneclosed Then
            resultlen += 2
        End If

        Dim result(resultlen - 1) As Byte
        Buffer.BlockCopy(BitConverter.GetBytes(-ptlen), 0, result, 0, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(zoneid), 0, result, 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(zonepoints.Length)), 0, result, 8, 2)

        Dim seekcounter As Integer = 10
        For i As Integer = 0 To zonepoints.Length - 1
            Buffer.BlockCopy(BitConverter.GetBytes(norm(zonepoints(i).X)), 0, result, seekcounter, 2)
            Buffer.BlockCopy(BitConverter.GetBytes(norm(zonepoints(i).Y)), 0, result, seekcounter + 2, 2)
            seekcounter += 4
        Next

        Buffer.BlockCopy(BitConverter.GetBytes(If(zoneclosed, CShort(1), CShort(0))), 0, result, seekcounter, 2)
        seekcounter += 2

        If Not zoneclosed Then
            Buffer.BlockCopy(BitConverter.GetBytes(CShort(zonedirection)), 0, result, seekcounter, 2)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads one zone starting at offset and leaves offset just past it, so a caller can read zones
    ''' back to back. A non-negative first Int32 is taken as the zone id, with Single coordinates
    ''' and closedness inferred from the point count. A negative one is minus the coordinate width
    ''' and is followed by the id. Name, area and size limits stay unset.
    ''' </summary>
    Public Shared Function FromBinaryData(data() As Byte, ByRef offset As Integer) As NeuralZone
        Dim zone As New NeuralZone
        Dim ptlen As Integer
        Dim firstpart As Integer = BitConverter.ToInt32(data, offset)
        If firstpart < 0 Then
            ptlen = -firstpart
            offset += 4
            zone.zoneid = BitConverter.ToInt32(data, offset)
        Else
            zone.zoneid = firstpart
        End If

        ' In both layouts the count sits four bytes past offset, because the negative case has
        ' already moved offset over the marker.
        Dim ptscount As Int16 = BitConverter.ToInt16(data, offset + 4)
        offset += 6
        ReDim zone.zonepoints(ptscount - 1)
        ' A width of 1 also reads Single coordinates but then reads a closed flag, since only
        ' width 0 infers closedness.
        If ptlen < 2 Then
            For i As Integer = 0 To ptscount - 1
                zone.zonepoints(i).X = BitConverter.ToSingle(data, offset)
                zone.zonepoints(i).Y = BitConverter.ToSingle(data, offset + 4)
                offset += 8
            Next
        Else
            For i As Integer = 0 To ptscount - 1
                zone.zonepoints(i).X = denorm(BitConverter.ToUInt16(data, offset))
                zone.zonepoints(i).Y = denorm(BitConverter.ToUInt16(data, offset + 2))
                offset += 4
            Next
        End If

        If ptlen = 0 Then
            zone.zoneclosed = zone.zonepoints.Length > 2
        Else
            zone.zoneclosed = BitConverter.ToInt16(data, offset) > 0
            offset += 2
        End If

        If Not zone.zoneclosed Then
            zone.zonedirection = BitConverter.ToInt16(data, offset)
            offset += 2
        End If

        If Not zone.zoneclosed Then
            'init path algorithms
            zone.initopenpath()
        End If

        Return zone
    End Function

#End Region

    ''' <summary>
    ''' Returns -1 or 1 once the object's ObjectContext confirms a crossing of the polyline,
    ''' otherwise 0; zoneconfidence + 1 must stay within 0 to 3.
    ''' </summary>
    Public Function GetCrossDirection(id As Integer, path As List(Of TimePoint), trackertype As Integer) As Integer
        Dim strictpath As List(Of TimePoint) = createstrictpath(path, trackertype)
        If strictpath.Count = 0 Then
            Return 0
        End If

        Dim context As ObjectContext = Nothing
        objectstore.TryGetValue(id, context)
        If context Is Nothing Then
            context = New ObjectContext()
            Me.objectstore.Add(id, context)
        End If

        If strictpath.Count < 2 Then
            Return 0
        End If

        ' Only the last step of the trimmed path is tested against the polyline.
        Dim pointraw As TimePoint = strictpath(strictpath.Count - 2)
        Dim pointend As TimePoint = strictpath(strictpath.Count - 1)

        Dim currentdirection As Integer = getcrossdirectioncore(pointraw.pointpoint.ToPoint(), pointend.pointpoint.ToPoint())
        Return context.UpdateDirection(pointend, currentdirection, Me.zoneconfidence + 1)
    End Function

    ''' <summary>
    ''' The loop starts from plus or minus 200000, outside the clamped range, so any point replaces
    ''' them; with no points, these inverted extremes are passed on unchanged.
    ''' </summary>
    Public Function GetBoundingBox() As IntRectangle
        Dim minx As Single = 200000
        Dim miny As Single = 200000
        Dim maxx As Single = -200000
        Dim maxy As Single = -200000
        For Each point In Me.zonepoints
            If point.X < minx Then
                minx = point.X
            End If
            If point.X > maxx Then
                maxx = point.X
            End If
            If point.Y < miny Then
                miny = point.Y
            End If
            If point.Y > maxy Then
                maxy = point.Y
            End If
        Next

        Return IntRectangle.FromFloatData(minx, miny, maxx, maxy)
    End Function

#Region " private methods start "

    ''' <summary>
    ''' Split with no arguments splits on whitespace. Values are read in X,Y pairs, so an odd
    ''' trailing number is dropped: "10 20 30" gives the single point (10,20), and an empty string
    ''' gives no points.
    ''' </summary>
    Private Sub pointsfromstring(area As String)
        'fill up zonearea string field
        zonearea = area

        'split up parts
        Dim pointsstringparts() As String = area.Split()

        Dim npoints As Integer = pointsstringparts.Length \ 2 'points

        ReDim zonepoints(npoints - 1)

        For i As Integer = 0 To npoints - 1
            zonepoints(i).X = Converter.ToSingle(pointsstringparts(2 * i))
            zonepoints(i).Y = Converter.ToSingle(pointsstringparts(2 * i + 1))
        Next
        checkzonepoints()
    End Sub

    ''' <summary>
    ''' A segment counts as crossed when the step's ends lie on opposite sides of the segment's line
    ''' and the segment's ends lie on opposite sides of the step's line. The first crossed segment
    ''' decides the result, which is the side the step ended on. An end lying exactly on a line
    ''' gives 0 for that segment, so the loop moves on.
    ''' </summary>
    Private Function getcrossdirectioncore(first As PointF, last As PointF) As Integer
        Dim currentangle As Double = getangle(first, last)
        For i As Integer = 0 To zonepoints.Length - 2
            Dim segmentangle As Double = lineanglelist(i)
            Dim fromzone As Integer = getpointposition(zonepoints(i), segmentangle, first)
            Dim tozone As Integer = getpointposition(zonepoints(i), segmentangle, last)

            Dim fromline As Integer = getpointposition(first, currentangle, zonepoints(i))
            Dim toline As Integer = getpointposition(first, currentangle, zonepoints(i + 1))

            If Not fromzone = tozone AndAlso Not fromline = toline Then
                If tozone <> 0 Then
                    Return tozone
                End If
            End If
        Next

        Return 0
    End Function

    Private Function makepath(points As PointF()) As GraphicsPath
        Dim path As New GraphicsPath()
        path.AddLines(points)
        If zoneclosed Then
            path.CloseFigure()
        End If
        Return path
    End Function

    Private Function degtorad(deg As Double) As Double
        Return deg * Math.PI / 180
    End Function

    Private Function radtodeg(rad As Double) As Double
        Return rad * 180 / Math.PI
    End Function

    ''' <summary>
    ''' Returns the bearing of last as seen from first, in degrees from 0 up to 360, with 0 along
    ''' growing Y and 90 along growing X. Horizontal steps are handled first to avoid dividing by
    ''' zero, and identical points give 270. Example: dx 1 and dy -1 give atan -45, plus 180, so
    ''' 135.
    ''' </summary>
    Private Function getangle(first As PointF, last As PointF) As Double
        Dim dy As Single = last.Y - first.Y
        Dim dx As Single = last.X - first.X

        If dy = 0 Then
            If dx > 0 Then
                'right
                Return 90
            Else
                'left
                Return 270
            End If
        End If

        Dim radrotation As Double = radtodeg(Math.Atan(dx / dy))
        If dy > 0 Then
            If radrotation < 0 Then
                radrotation += 360
            End If
        Else
            radrotation += 180
        End If

        Return radrotation
    End Function

    ''' <summary>
    ''' Must run after zonepoints is final, because lineanglelist holds one angle per segment (the
    ''' point count minus one) and getcrossdirectioncore indexes it by segment.
    ''' </summary>
    Private Sub initopenpath()
        lineanglelist = New List(Of Double)
        Me.objectstore = New Dictionary(Of Integer, ObjectContext)

        Me.crossstore = New Dictionary(Of Integer, Dictionary(Of Integer, Long))()
        Me.clearstore = New Dictionary(Of Integer, Long)()


        For i As Integer = 0 To zonepoints.Length - 2
            lineanglelist.Add(getangle(zonepoints(i), zonepoints(i + 1)))
        Next
    End Sub

    ''' <summary>
    ''' Gives the side of check relative to the directed line through basepoint at baseangle. The
    ''' result is -1 when the bearing difference lies strictly between 0 and 180, 1 when it lies
    ''' between 180 and 360, and 0 on the line or at basepoint. Example: base (0,0) at angle 0 and
    ''' check (5,5) give a bearing of 45, so -1.
    ''' </summary>
    Private Function getpointposition(basepoint As PointF, baseangle As Double, check As PointF) As Integer
        If basepoint = check Then
            Return 0
        End If

        Dim currentangle As Double = getangle(basepoint, check)

        Dim relativeangle As Double = currentangle - baseangle
        If relativeangle < 0 Then
            relativeangle += 360
        End If
        Dim rounded As Double = relativeangle
        ' The comparison is exact, so only exactly collinear points count as on the line.
        If rounded = 0 OrElse rounded = 180 Then
            Return 0
        ElseIf rounded >= 0 AndAlso rounded <= 180 Then
            Return -1
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Each of zoneobjectmin and zoneobjectmax holds "width height", and a value with fewer than
    ''' two parts throws IndexOutOfRangeException.
    ''' </summary>
    Private Sub parseobjectsizes()
        Dim sizes() As String = zoneobjectmin.Split()
        zoneminsize.Width = Converter.ToSingle(sizes(0))
        zoneminsize.Height = Converter.ToSingle(sizes(1))

        sizes = zoneobjectmax.Split()
        zonemaxsize.Width = Converter.ToSingle(sizes(0))
        zonemaxsize.Height = Converter.ToSingle(sizes(1))
    End Sub

    ' creates strict objectpath (filters out non- straight line zugs) -
    ' filters out lines shorter then cBasicStrictTrackNumber of
    ' newest sequential lines (best want this to track using the
    ' newest object yet available and cBasicStrictCheckInterval
    ' between newer and older objects
    Private Function createstrictpath(objectpath As List(Of TimePoint), trackertype As Integer) As List(Of TimePoint)
        ' Takes the newest 10 points for tracker type 1 and 20 otherwise. Whenever two consecutive
        ' points are more than 2 s apart (type 1) or 15 s apart (other types), everything gathered
        ' before the later point is dropped. Example: type 1 with points at 1, 2, 6 and 7 s keeps
        ' only 6 and 7 s.
        Dim strictpath As New List(Of TimePoint)

        Dim stricttracknumber As Integer = Math.Min(objectpath.Count, If(trackertype = 1, 10, 20))
        Dim strictcheckinterval As Long = If(trackertype = 1, BASICSTRICTPATHINTERVAL, ADVANCEDSTRICTPATHINTERVAL)
        Dim stricttrackfirstidx As Integer = objectpath.Count - stricttracknumber

        'starttime
        Dim lasttimestamp As Long
        'interval
        Dim timeinterval As Long
        'run gguarded path
        For i As Integer = stricttrackfirstidx To stricttrackfirstidx + stricttracknumber - 1
            If lasttimestamp > 0 Then
                timeinterval = objectpath(i).pointtimestamp - lasttimestamp
            End If
            'return empty strictpath if timeintervals greater then pathguardinterval
            If timeinterval > strictcheckinterval Then
                strictpath.Clear()
            End If

            strictpath.Add(objectpath(i))
            lasttimestamp = objectpath(i).pointtimestamp
        Next
        Return strictpath
    End Function

    Private Shared Function norm(c As Single) As UShort
        ' Maps 0 to 100000 onto 0 to 65535 with integer division; for example, 50000 gives
        ' 3276750000 \ 100000 = 32767, and denorm maps that back to about 49999.24, so a round
        ' trip can shift a coordinate by a unit or two. Inputs outside 0 to 100000 overflow the
        ' UShort conversion.
        Return CUShort(CLng(c) * 65535 \ 100000)
    End Function

    Private Shared Function denorm(c As UShort) As Single
        Return c * 100000.0F / 65535.0F
    End Function

    Private Sub checkzonepoints()
        ' Clamps each coordinate into 0 to 100000, the range that norm and the rest of the zone
        ' logic assume.
        For i = 0 To zonepoints.Length - 1
            If zonepoints(i).X < 0 Then
                zonepoints(i).X = 0
            End If
            If zonepoints(i).Y < 0 Then
                zonepoints(i).Y = 0
            End If
            If zonepoints(i).X > 100000 Then
                zonepoints(i).X = 100000
            End If
            If zonepoints(i).Y > 100000 Then
                zonepoints(i).Y = 100000
            End If
        Next
    End Sub

#End Region

End Class
