' Turns ONVIF metadata XML text into ObjectData records and raises them through the ObjectData
' event. Each external string object id gets a small numeric track id, and each track keeps a
' timestamped path of recent positions. ProvideData deserializes the text and walks every video
' analytics Frame. For each frame, fillobjectdatawithtracking prunes stale paths and then builds
' one TrackedObject per usable object, using the extract helpers for box, class and colour. A
' thread-pool timer raises empty ObjectData when ProvideData has not emitted recently; the two
' share emptylastcheckpoint. Close stops that timer.
Imports belnotec
Imports belnotec.OnvifMetadata
Imports dalbemex
Imports System.Threading
Imports System.Xml.Serialization
Imports System.IO

Public Class OnvifObjectParser

    Private Const EMPTYINTERVAL As Integer = 5000 'We inject empty frame every EMPTYINVERVAL msec
    Private Const CLEARPATHINTERVAL As Long = 70000000L '7sec
    ''' <summary>
    ''' Track ids cycle through 1..MAXOBJECTID; 0 is reserved to signal that every id is in use.
    ''' </summary>
    Private Const MAXOBJECTID As Integer = 999

    ''' <summary>
    ''' Holds both the internal and the external id, so that an expired track can be removed from
    ''' both dictionaries at once.
    ''' </summary>
    Private Class TrackState
        Public objectid As Integer
        Public objectidexternal As String
        Public path As New List(Of TimePoint)
    End Class

    Private maindeviceid As Short
    Private globaltimer As MainTimer

    Private deserializer As XmlSerializer
    Private emptyobjectdataemitter As System.Threading.Timer
    ''' <summary>
    ''' Relative timestamp of the last frame emitted by ProvideData. It is written on the caller's
    ''' thread and read by the timer callback.
    ''' </summary>
    Private emptylastcheckpoint As Long

    ''' <summary>
    ''' Both raisers pass context -1, usertype 0, userid 0, streamid 101 and external True.
    ''' </summary>
    Public Event ObjectData(context As Short, usertype As Integer, userid As Integer, deviceid As Short, streamid As Integer, data As ObjectData, ByVal external As Boolean)

    Public Sub New(deviceid As Short, timer As MainTimer)
        maindeviceid = deviceid
        globaltimer = timer
        deserializer = New XmlSerializer(GetType(MetadataStream))
        ' The first callback comes EMPTYINTERVAL ms after construction, and callbacks then repeat
        ' at that period until Close.
        emptyobjectdataemitter = New Threading.Timer(AddressOf emitemptyobjectdata, Nothing, EMPTYINTERVAL, EMPTYINTERVAL)
    End Sub

    Public Sub Close()
        emptyobjectdataemitter.Change(Timeout.Infinite, Timeout.Infinite)
        emptyobjectdataemitter.Dispose()
    End Sub

    Public Sub ProvideData(text As String)
        ' Blank or whitespace-only text is ignored without raising anything.
        If text.Trim() = "" Then
            Return
        End If
        Dim metastream As MetadataStream
        Dim reader As New StringReader(text)
        Try
            ' Any deserialization failure drops the text silently, and no event is raised for it.
            metastream = CType(deserializer.Deserialize(reader), MetadataStream)
        Catch ex As Exception
            reader.Close()
            Return
        End Try
        reader.Close()
        If metastream.Items Is Nothing Then
            Return
        End If
        Dim vastream As VideoAnalyticsStream1
        Dim frame As Frame
        Dim translate As Vector
        Dim scale As Vector
        Dim objdata As ObjectData
        ' Items may hold other element kinds; only VideoAnalyticsStream1 entries and their Frame
        ' items are used. Each Frame yields exactly one event.
        For Each obj In metastream.Items
            vastream = TryCast(obj, VideoAnalyticsStream1)
            If vastream Is Nothing OrElse vastream.Items Is Nothing Then
                Continue For
            End If
            For Each fs In vastream.Items
                frame = TryCast(fs, Frame)
                If frame Is Nothing Then
                    Continue For
                End If
                ' A frame with no objects still produces an event, with an empty trackedobjects
                ' list.
                If frame.Object Is Nothing Then
                    frame.Object = {}
                End If
                ' With no Transformation, translate and scale stay Nothing, and extractboundingbox
                ' then uses identity values.
                translate = If(frame.Transformation Is Nothing, Nothing, frame.Transformation.Translate)
                scale = If(frame.Transformation Is Nothing, Nothing, frame.Transformation.Scale)
                objdata = New ObjectData With {
                    .absolutetimestamp = globaltimer.GetAbsoluteTimeStamp(),
                    .relativetimestamp = globaltimer.GetRelativeTimeStamp(),
                    .datatype = 0
                }
                fillobjectdatawithtracking(maindeviceid, objdata, frame.Object, translate, scale)
                ' Recording this timestamp keeps the timer from injecting an empty frame while
                ' real frames keep arriving.
                emptylastcheckpoint = objdata.relativetimestamp
                RaiseEvent ObjectData(-1, 0, 0, maindeviceid, 101, objdata, True)
            Next
        Next
    End Sub

    Private neuralobjecttracker As Dictionary(Of Integer, TrackState)
    Private neuralobjecttranslator As Dictionary(Of String, Integer)
    Private neuralobjectid As Integer

    ''' <summary>
    ''' Continues round-robin from the last issued id, wrapping 999 to 1 and skipping ids still
    ''' present in the tracker. The loop runs 1000 times, so every id is tried. For example, if the
    ''' last id was 998 and 999 is in use, 1 is returned when free.
    ''' </summary>
    Private Function getnewobjectid() As Integer
        For i As Integer = 0 To MAXOBJECTID
            neuralobjectid += 1
            If neuralobjectid > MAXOBJECTID Then
                neuralobjectid = 1
            End If
            If Not neuralobjecttracker.ContainsKey(neuralobjectid) Then
                Return neuralobjectid
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Prunes every track first, then appends the current frame's objects. A track created in this
    ''' frame therefore cannot be pruned in the same call.
    ''' </summary>
    Private Sub fillobjectdatawithtracking(deviceid As Short, data As ObjectData, objects As OnvifMetadata.Object(), translate As Vector,
                                           scale As Vector)
        ' The dictionaries are created lazily on the first frame.
        If neuralobjecttracker Is Nothing Then
            neuralobjecttracker = New Dictionary(Of Integer, TrackState)()
            neuralobjecttranslator = New Dictionary(Of String, Integer)()
        End If
        Dim path As List(Of TimePoint) = Nothing
        ' Points older than CLEARPATHINTERVAL before this frame's absolute timestamp are dropped.
        Dim clearpathcheckpoint As Long = data.absolutetimestamp - CLEARPATHINTERVAL
        Dim cleanuplist As List(Of TrackState) = Nothing
        For Each item As KeyValuePair(Of Integer, TrackState) In neuralobjecttracker
            Dim count As Integer = 0
            path = item.Value.path
            ' Counts leading points older than the cutoff, stopping at the first newer one, so all
            ' of them are removed with a single RemoveRange.
            For i As Integer = 0 To path.Count - 1
                If path(i).timestamp >= clearpathcheckpoint Then
                    Exit For
                End If
                count += 1
            Next
            If count > 0 Then
                path.RemoveRange(0, count)
            End If
            ' Removes only one point per call, so the cap holds at about 150 only while each track
            ' gains at most one point per frame.
            If path.Count >= 150 Then
                'if we have too old and long path then clean it
                path.RemoveAt(0)
            End If
            ' A path left empty means the object has not been seen within the window. Its internal
            ' id and external mapping are then freed for reuse.
            If path.Count = 0 Then
                'cleanup right now
                If cleanuplist Is Nothing Then
                    cleanuplist = New List(Of TrackState)()
                End If
                cleanuplist.Add(item.Value)
            End If
        Next
        ' Removal is deferred to this loop because the dictionary cannot be changed while it is
        ' being enumerated.
        If Not cleanuplist Is Nothing Then
            For i As Integer = 0 To cleanuplist.Count - 1
                neuralobjecttracker.Remove(cleanuplist(i).objectid)
                neuralobjecttranslator.Remove(cleanuplist(i).objectidexternal)
            Next
        End If
        Dim trackobjectid As Integer
        Dim classid As Integer
        Dim confidence As Single
        Dim boundingbox As sRectangle
        Dim color As Integer

        Dim objecttrack As TrackState = Nothing
        For Each obj As OnvifMetadata.Object In objects
            ' An object is skipped if any required part is absent or fails to convert. In VB, = ""
            ' also matches a Nothing string.
            If obj Is Nothing OrElse
               CType(obj, ObjectId).ObjectId1 = "" OrElse
               obj.Appearance Is Nothing OrElse
               obj.Appearance.Shape Is Nothing OrElse
               obj.Appearance.Class Is Nothing OrElse
               Not extractboundingbox(obj.Appearance.Shape, translate, scale, boundingbox) OrElse
               Not extractclass(obj.Appearance.Class, classid, confidence) Then
                Continue For
            End If
            ' Only the first VehicleInfo entry is used. It may replace classid with a vehicle
            ' subtype, and replaces confidence only when a likelihood is given.
            If If(obj.Appearance.VehicleInfo?.Length, 0) > 0 Then
                extractvehicletype(obj.Appearance.VehicleInfo(0), classid, confidence)
            End If
            ' Reset for each object so that one object's colour is not carried over to the next.
            ' The return value of extractcolor is ignored, so a failure leaves 0.
            color = 0
            If Not obj.Appearance.Color Is Nothing Then
                extractcolor(obj.Appearance.Color, color)
            End If
            Dim tracked As New TrackedObject
            ' Unknown external ids get a fresh internal id. If none is free, Exit For abandons the
            ' remaining objects of this frame, not just this one.
            If Not neuralobjecttranslator.TryGetValue(CType(obj, ObjectId).ObjectId1, trackobjectid) Then
                'This is new object, generate new trackobjectid
                trackobjectid = getnewobjectid()
                If trackobjectid = 0 Then
                    Exit For
                End If
                neuralobjecttranslator.Add(CType(obj, ObjectId).ObjectId1, trackobjectid)
            End If
            If Not neuralobjecttracker.TryGetValue(trackobjectid, objecttrack) Then
                objecttrack = New TrackState With {
                  .objectid = trackobjectid,
                  .objectidexternal = CType(obj, ObjectId).ObjectId1
                }
                neuralobjecttracker.Add(trackobjectid, objecttrack)
            End If
            tracked.id = trackobjectid
            tracked.classid = classid
            tracked.confidencefloat = confidence
            tracked.boundingbox = boundingbox
            tracked.colors = color
            ' The base point is the horizontal centre at 90% of the box height. For left 10000,
            ' top 20000, width 4000 and height 30000, it is (12000, 47000).
            tracked.basepoint.x = CType(boundingbox.left + boundingbox.width / 2.0, Integer)
            tracked.basepoint.y = CType(boundingbox.top + 9 * boundingbox.height / 10.0, Integer) 'bottom center
            objecttrack.path.Add(New TimePoint(tracked.basepoint, data.absolutetimestamp))
            ' Each event carries the track's whole retained path, including the point just added.
            tracked.path.AddRange(objecttrack.path)
            data.trackedobjects.Add(tracked)
        Next
    End Sub

    ''' <summary>
    ''' Maps ONVIF coordinates (-1..1, y growing upward), after scale and translate, to integers
    ''' 0..100000 with y growing downward. Returns False, leaving box unchanged, when the box or any
    ''' edge is missing or the result has no area.
    ''' </summary>
    Private Function extractboundingbox(descriptor As OnvifMetadata.ShapeDescriptor, translate As OnvifMetadata.Vector,
                                        scale As OnvifMetadata.Vector, ByRef box As sRectangle) As Boolean
        If descriptor.BoundingBox Is Nothing Then
            Return False
        End If
        Dim rect As OnvifMetadata.Rectangle = descriptor.BoundingBox
        If Not (rect.leftSpecified AndAlso rect.topSpecified AndAlso rect.rightSpecified AndAlso rect.bottomSpecified) Then
            Return False
        End If
        ' Identity defaults are used for a missing transformation or an unspecified component.
        Dim translatex As Single = 0.0F
        Dim translatey As Single = 0.0F
        Dim scalex As Single = 1.0F
        Dim scaley As Single = 1.0F
        If Not translate Is Nothing Then
            If translate.xSpecified Then
                translatex = translate.x
            End If
            If translate.ySpecified Then
                translatey = translate.y
            End If
        End If
        If Not scale Is Nothing Then
            If scale.xSpecified Then
                scalex = scale.x
            End If
            If scale.ySpecified Then
                scaley = scale.y
            End If
        End If
        Dim relativeleft As Single = rect.left * scalex + translatex 'Left coordinate in range -1 to 1, left to right
        Dim relativetop As Single = rect.top * scaley + translatey 'Top coordinate in range -1 to 1, bottom to top
        Dim relativeright As Single = rect.right * scalex + translatex 'Right coordinate in range -1 to 1, left to right
        Dim relativebottom As Single = rect.bottom * scaley + translatey 'Bottom coordinate in range -1 to 1, bottom to top
        ' Each edge is clamped only on its outer side. Boxes that end up inverted or collapsed are
        ' rejected by the size check below.
        If relativeleft < -1.0F Then
            relativeleft = -1.0F
        End If
        If relativetop > 1.0F Then
            relativetop = 1.0F
        End If
        If relativeright > 1.0F Then
            relativeright = 1.0F
        End If
        If relativebottom < -1.0F Then
            relativebottom = -1.0F
        End If
        '-1 -> 0, -0.5 -> 25000, 0 -> 50000, 1 -> 100000 (effectively 50000/unit)
        Dim box2 = New sRectangle With {
            .left = CType((relativeleft + 1.0F) * 50000, Integer),
            .top = 100000 - CType((relativetop + 1.0F) * 50000, Integer), 'Top coordinate with zero at top of bounding box and growing down to 100000
            .width = CType((relativeright + 1.0F) * 50000, Integer),
            .height = 100000 - CType((relativebottom + 1.0F) * 50000, Integer)  'Bottom coordinate with zero at top of bounding box and growing down to 100000
        }
        ' Until this point, width and height hold the right and bottom edges. Example: left -0.5,
        ' right 0.5, top 0.5, bottom -0.5 gives left 25000, top 25000, right 75000 and bottom
        ' 75000, hence width 50000 and height 50000.
        box2.width -= box2.left
        box2.height -= box2.top
        ' Zero-size or inverted boxes are rejected.
        If box2.width < 1 OrElse box2.height < 1 Then
            Return False
        End If
        box = box2
        Return True
    End Function

    ''' <summary>
    ''' A recognised Type string takes precedence; ClassCandidate entries are consulted only when no
    ''' Type matches. The likelihood output is overwritten even when nothing matches.
    ''' </summary>
    Private Function extractclass(descriptor As OnvifMetadata.ClassDescriptor, ByRef classid As Integer,
                                  ByRef likelihood As Single) As Boolean
        Dim bestmatch As Boolean
        If Not descriptor.Type Is Nothing Then
            bestmatch = extractclassfromtype(descriptor, classid, likelihood)
        End If
        If Not bestmatch AndAlso
           Not descriptor.ClassCandidate Is Nothing Then
            bestmatch = extractclassfromcandidate(descriptor, classid, likelihood)
        End If
        Return bestmatch
    End Function

    Private Function extractclassfromtype(descriptor As OnvifMetadata.ClassDescriptor, ByRef classid As Integer,
                                          ByRef likelihood As Single) As Boolean
        Dim expectedlikelihood As Single
        Dim maxlikelihood As Single
        Dim bestmatch As Boolean
        ' Keeps the recognised type with the highest likelihood. Values above 1 are read as
        ' percentages (85 becomes 0.85), and an unspecified likelihood counts as 0.5. Ties keep
        ' the earlier entry, and likelihoods of 0 or less never win.
        For i As Integer = 0 To descriptor.Type.Length - 1
            If Not descriptor.Type(i) Is Nothing AndAlso
               descriptor.Type(i).Value <> "" Then
                If descriptor.Type(i).LikelihoodSpecified Then
                    expectedlikelihood = descriptor.Type(i).Likelihood
                    If expectedlikelihood > 1.0F Then
                        expectedlikelihood /= 100.0F
                    End If
                Else
                    expectedlikelihood = 0.5F
                End If
                If expectedlikelihood <= maxlikelihood Then
                    Continue For
                End If
                ' Strings other than these four are ignored, leaving the current best match
                ' intact.
                Select Case descriptor.Type(i).Value.ToLowerInvariant()
                    Case "human"
                        classid = 1
                    Case "vehicle"
                        classid = 2
                    Case "face"
                        classid = 9
                    Case "head"
                        classid = 10
                    Case Else
                        Continue For
                End Select
                maxlikelihood = expectedlikelihood
                bestmatch = True
            End If
        Next
        likelihood = maxlikelihood
        Return bestmatch
    End Function

    Private Function extractclassfromcandidate(descriptor As OnvifMetadata.ClassDescriptor, ByRef classid As Integer,
                                               ByRef likelihood As Single) As Boolean
        Dim expectedlikelihood As Single
        Dim maxlikelihood As Single
        Dim bestmatch As Boolean
        ' Follows the same rules as the type scan, except that a likelihood of exactly 0 counts as
        ' unspecified (0.5), and there is no head class here.
        For i As Integer = 0 To descriptor.ClassCandidate.Length - 1
            If Not descriptor.ClassCandidate(i) Is Nothing Then
                expectedlikelihood = descriptor.ClassCandidate(i).Likelihood
                If expectedlikelihood = 0 Then
                    expectedlikelihood = 0.5F
                End If
                If expectedlikelihood > 1.0F Then
                    expectedlikelihood /= 100.0F
                End If
                If expectedlikelihood <= maxlikelihood Then
                    Continue For
                End If
                Select Case descriptor.ClassCandidate(i).Type
                    Case OnvifMetadata.ClassType.Face
                        classid = 9
                    Case OnvifMetadata.ClassType.Human
                        classid = 1
                    Case OnvifMetadata.ClassType.Vehicle
                        classid = 2
                    Case Else
                        Continue For
                End Select
                maxlikelihood = expectedlikelihood
                bestmatch = True
            End If
        Next
        likelihood = maxlikelihood
        Return bestmatch
    End Function

    Private Function extractvehicletype(info As OnvifMetadata.VehicleInfo, ByRef classid As Integer,
                                        ByRef likelihood As Single) As Boolean
        ' Recognised subtypes overwrite classid with 2 to 6. Unrecognised or missing types leave
        ' classid and likelihood unchanged.
        If info.Type Is Nothing OrElse
           info.Type.Value = "" Then
            Return False
        End If
        Select Case info.Type.Value.ToLowerInvariant
            Case "car"
                classid = 2
            Case "bus"
                classid = 3
            Case "truck"
                classid = 4
            Case "bicycle"
                classid = 5
            Case "motorcycle"
                classid = 6
            Case Else
                Return False
        End Select
        If info.Type.LikelihoodSpecified Then
            likelihood = info.Type.Likelihood
        End If
        Return True
    End Function

    ''' <summary>
    ''' These are parallel arrays: index i across the three gives one reference RGB colour.
    ''' getnearestcolor reports index i as code i + 3.
    ''' </summary>
    Private colorrchannel() As Integer = {255, 0, 0, 255, 255, 255}
    Private colorgchannel() As Integer = {0, 255, 0, 0, 255, 165}
    Private colorbchannel() As Integer = {0, 0, 255, 255, 0, 0}

    ''' <summary>
    ''' Packs the nearest colour codes of the first two clusters into one integer: the first goes in
    ''' bits 0-3 and the second in bits 4-7. Codes 5 and 2 give 5 Or 32 = 37. Clusters without a
    ''' Color are skipped.
    ''' </summary>
    Private Function extractcolor(descriptor As OnvifMetadata.ColorDescriptor, ByRef color As Integer) As Boolean
        If descriptor.ColorCluster Is Nothing OrElse descriptor.ColorCluster.Length = 0 Then
            Return False
        End If
        Dim colorlist As New List(Of Single)
        Dim viacolorlist As New List(Of Color)
        For i As Integer = 0 To descriptor.ColorCluster.Length - 1
            Dim viacolor As Color = descriptor.ColorCluster(i).Color
            If viacolor Is Nothing Then
                Continue For
            End If
            Dim colorweight As Single
            If descriptor.ColorCluster(i).WeightSpecified Then
                ' Negated weights make the ascending sort put the heaviest cluster first.
                ' Unweighted clusters get -1000 + i, so they come before any weighted cluster
                ' whose weight is below 1000, in their original order.
                colorweight = -descriptor.ColorCluster(i).Weight
            Else
                colorweight = -1000 + i
            End If
            colorlist.Add(colorweight)
            viacolorlist.Add(viacolor)
        Next
        If colorlist.Count = 0 Then
            Return False
        End If
        Dim colorsort As Single() = colorlist.ToArray()
        Dim viacolors As Color() = viacolorlist.ToArray()
        ' Sorts the keys and the colours together, so viacolors follows the key order.
        Array.Sort(colorsort, viacolors)
        Dim colorindex As Integer
        For i As Integer = 0 To colorsort.Length - 1
            colorindex = getnearestcolor(viacolors(i))
            If i = 0 Then
                color = colorindex
            ElseIf i = 1 Then
                color = color Or (colorindex << 4)
            Else
                Exit For
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Squared distance is enough for choosing the nearest colour, so no square root is taken.
    ''' </summary>
    Private Function getcolordistance(r1 As Integer, g1 As Integer, b1 As Integer, r2 As Integer, g2 As Integer, b2 As Integer) As Integer
        Dim rdif As Integer = r2 - r1
        Dim gdif As Integer = g2 - g1
        Dim bdif As Integer = b2 - b1
        Return rdif * rdif + gdif * gdif + bdif * bdif
    End Function

    ''' <summary>
    ''' If max minus min of the channels is below greyrange, the colour counts as grey. It then
    ''' returns 2 when the weighted luma is above 128, otherwise 1. Otherwise it stretches the
    ''' channels in place so that min becomes 0 and max 255, and returns 0. (100,150,200) becomes
    ''' (0,127,255). Because grayrange is at least greyrange here, the division never sees zero.
    ''' </summary>
    Private Function normalizecolor(ByRef r As Integer, ByRef g As Integer, ByRef b As Integer, greyrange As Integer) As Integer
        Dim graymove As Integer = Math.Min(r, Math.Min(g, b))
        Dim grayrange As Integer = Math.Max(r, Math.Max(g, b)) - graymove
        If grayrange < greyrange Then
            'so it is grey for sure
            Dim basecolor As Integer = (2989 * r + 5870 * g + 1140 * b) \ 10000
            Return If(basecolor > 128, 2, 1)
        End If
        r = (255 * (r - graymove)) \ grayrange
        g = (255 * (g - graymove)) \ grayrange
        b = (255 * (b - graymove)) \ grayrange
        Return 0
    End Function

    Private Function getnearestcolor(vacolor As OnvifMetadata.Color) As Integer
        ' Converts X, Y, Z, used here as luma, Cb and Cr, to RGB with the BT.601 studio-range
        ' coefficients, then clamps each channel to 0..255.
        Dim b As Integer = CType((1.164F * (vacolor.X - 16) + 2.018F * (vacolor.Y - 128)), Integer)
        Dim g As Integer = CType((1.164F * (vacolor.X - 16) - 0.813F * (vacolor.Z - 128) - 0.391F * (vacolor.Y - 128)), Integer)
        Dim r As Integer = CType((1.164F * (vacolor.X - 16) + 1.596F * (vacolor.Z - 128)), Integer)
        If b < 0 Then
            b = 0
        ElseIf b > 255 Then
            b = 255
        End If
        If g < 0 Then
            g = 0
        ElseIf g > 255 Then
            g = 255
        End If
        If r < 0 Then
            r = 0
        ElseIf r > 255 Then
            r = 255
        End If
        ' Grey codes 1 and 2 return at once; a result of 0 means the colour is chromatic and is
        ' matched against the reference table.
        Dim result As Integer = normalizecolor(r, g, b, 30)
        If result > 0 Then
            Return result
        End If
        Dim mindist As Integer = Integer.MaxValue
        Dim dist As Integer
        ' Picks the reference with the smallest squared distance; on ties, the lower index wins.
        ' The +3 keeps chromatic codes 3 to 8 apart from 0 (no colour) and the grey codes 1 and 2.
        For i As Integer = 0 To colorrchannel.Length - 1
            dist = getcolordistance(r, g, b, colorrchannel(i), colorgchannel(i), colorbchannel(i))
            If dist < mindist Then
                mindist = dist
                result = i
            End If
        Next
        Return result + 3
    End Function

    ''' <summary>
    ''' Runs on the timer's thread-pool thread. It returns early while the last real frame is within
    ''' 50000000 relative-time units. Otherwise it raises a frame with no tracked objects and leaves
    ''' emptylastcheckpoint unchanged, so an empty frame follows on every tick until real data
    ''' resumes.
    ''' </summary>
    Private Sub emitemptyobjectdata(state As Object)
        Dim currentrelativetimestamp As Long = globaltimer.GetRelativeTimeStamp()
        If currentrelativetimestamp - emptylastcheckpoint <= 50000000L Then
            Return
        End If
        Dim objdata As New ObjectData With {
            .absolutetimestamp = globaltimer.GetAbsoluteTimeStamp(),
            .relativetimestamp = currentrelativetimestamp,
            .datatype = 0
        }
        RaiseEvent ObjectData(-1, 0, 0, maindeviceid, 101, objdata, True)
    End Sub

End Class
