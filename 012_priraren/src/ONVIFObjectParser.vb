' Turns ONVIF metadata XML into object-data events with tracked objects, and emits empty object
' data when no metadata arrives for a while. ProvideData deserializes each text into a
' MetadataStream and walks its video-analytics frames. For each frame, fillobjectdatawithtracking
' builds a TrackedObject per usable ONVIF object: it gets a box from extractboundingbox, a class
' from extractclass, an optional vehicle subtype and packed colours. ONVIF object ids are mapped
' to small internal ids, and each keeps a time-stamped path of base points. A thread-pool timer
' runs emitemptyobjectdata and shares emptylastcheckpoint with ProvideData, which resets it each
' time a frame is emitted.
Imports belnotec
Imports dalbemex
Imports belnotec.OnvifMetadata
Imports System.Xml.Serialization
Imports System.IO
Imports System.Threading


Public Class ONVIFObjectParser

    ''' <summary>
    ''' Tracking state for one object: the internal id (1 to MAXOBJECTID), the ONVIF ObjectId string
    ''' it came from, and its base points in time order.
    ''' </summary>
    Private Class TrackState
        Public objectid As Integer
        Public objectidexternal As String
        Public path As List(Of TimePoint)

        Public Sub New()
            Me.path = New List(Of TimePoint)
        End Sub

    End Class

    Public Event ObjectData(ByVal context As Short, ByVal usertype As Integer, ByVal userid As Integer, ByVal deviceid As Short, ByVal streamid As Integer, ByVal data As belnotec.ObjectData, ByVal external As Boolean)
    Private Const EMPTYINTERVAL = 5000
    Private Const MAXOBJECTID As Integer = 999
    Private maindeviceid As Short
    Private globaltimer As MainTimer
    Private deserializer As XmlSerializer
    ''' <summary>
    ''' Calls emitemptyobjectdata every EMPTYINTERVAL milliseconds on a thread-pool thread until
    ''' Close stops it.
    ''' </summary>
    Private emptyobjectdataemitter As Timer
    ''' <summary>
    ''' Relative timestamp of the last frame ProvideData emitted; the timer compares against it to
    ''' decide whether an empty frame is due.
    ''' </summary>
    Private emptylastcheckpoint As Long
    ''' <summary>
    ''' Internal id to track, always kept in step with neuralobjecttranslator: entries are added as
    ''' objects appear and removed from both once a path empties.
    ''' </summary>
    Private neuralobjecttracker As Dictionary(Of Integer, TrackState)
    Private neuralobjecttranslator As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Last internal id issued; getnewobjectid continues from here so ids rotate instead of
    ''' restarting at 1.
    ''' </summary>
    Private neuralobjectid As Integer
    ''' <summary>
    ''' These three arrays are one palette read in parallel: entry i holds the red, green and blue
    ''' of colour code i + 3 in getnearestcolor.
    ''' </summary>
    Private colorrchannel As Integer() = {255, 0, 0, 255, 255, 255}
    Private colorgchannel As Integer() = {0, 255, 0, 0, 255, 165}
    Private colorbchannel As Integer() = {0, 0, 255, 255, 0, 0}
    ''' <summary>
    ''' Only element 0 is read, by extractclassfromtype, to map unknown type names to custom class
    ''' numbers.
    ''' </summary>
    Private customobjectstore As Dictionary(Of String, Integer)()

    Public Sub New(ByVal deviceid As Short, ByVal timer As MainTimer)
        maindeviceid = deviceid
        globaltimer = timer
        ' The serializer is built once and reused for every ProvideData call.
        deserializer = New XmlSerializer(GetType(MetadataStream))
        emptyobjectdataemitter = New Timer(AddressOf emitemptyobjectdata, Nothing, EMPTYINTERVAL, EMPTYINTERVAL)
    End Sub

    Public Sub SetCustomObjectStore(ByVal objectstore As Dictionary(Of String, Integer)())
        customobjectstore = objectstore
    End Sub

    Public Sub Close()
        ' Disables the timer before disposing it, so no further empty-frame callbacks are
        ' scheduled.
        emptyobjectdataemitter.Change(-1, -1)
        emptyobjectdataemitter.Dispose()
    End Sub

    ''' <summary>
    ''' Text that fails to deserialize is dropped without an event. Each Frame found yields exactly
    ''' one ObjectData event, even when it has no objects.
    ''' </summary>
    Public Sub ProvideData(ByVal text As String)
        If text.Trim() = "" Then
            Return
        End If

        Dim data As MetadataStream = Nothing
        Dim reader As StringReader = New StringReader(text)
        Dim parseerror As Boolean
        Try
            data = CType(deserializer.Deserialize(reader), MetadataStream)
        Catch ex As Exception
            parseerror = True
        End Try
        reader.Close()
        If parseerror Then
            Return
        End If

        If data.Items Is Nothing Then
            Return
        End If

        For i As Integer = 0 To data.Items.Length - 1
            Dim vastream As VideoAnalyticsStream1 = TryCast(data.Items(i), VideoAnalyticsStream1)
            If vastream Is Nothing OrElse vastream.Items Is Nothing Then
                Continue For
            End If

            For j As Integer = 0 To vastream.Items.Length - 1
                Dim vaframe As Frame = TryCast(vastream.Items(j), Frame)
                If vaframe Is Nothing Then
                    Continue For
                End If

                If vaframe.[Object] Is Nothing Then
                    ' An empty array stands in for a missing object list so the frame still
                    ' produces an event, with no tracked objects.
                    vaframe.[Object] = New belnotec.OnvifMetadata.[Object]() {}
                End If

                ' Either vector may be Nothing; extractboundingbox then falls back to no
                ' translation and unit scale.
                Dim translate As Vector = If(vaframe.Transformation IsNot Nothing, vaframe.Transformation.Translate, Nothing)
                Dim scale As Vector = If(vaframe.Transformation IsNot Nothing, vaframe.Transformation.Scale, Nothing)
                Dim data0 As New belnotec.ObjectData() With {.absolutetimestamp = globaltimer.GetAbsoluteTimeStamp(), .relativetimestamp = globaltimer.GetRelativeTimeStamp(), .datatype = 0}
                fillobjectdatawithtracking(maindeviceid, data0, vaframe.[Object], translate, scale)
                ' Recording the time here keeps emitemptyobjectdata quiet while real frames keep
                ' arriving.
                emptylastcheckpoint = data0.relativetimestamp

                RaiseEvent ObjectData(-1, 0, 0, maindeviceid, 101, data0, True) ' ATSEVENT_STREAM_OBJECTDATA 101
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Takes the next id after neuralobjectid, wrapping from MAXOBJECTID back to 1, and skips ids
    ''' still in neuralobjecttracker. For example, after 999 it tries 1. If all MAXOBJECTID ids are
    ''' taken, it gives up after MAXOBJECTID + 1 tries and returns 0.
    ''' </summary>
    Private Function getnewobjectid() As Integer
        For i = 0 To MAXOBJECTID
            neuralobjectid += 1
            If neuralobjectid > MAXOBJECTID Then
                neuralobjectid = 1
            End If

            If Not neuralobjecttracker.ContainsKey(neuralobjectid) Then
                Return neuralobjectid
            End If
        Next i

        Return 0
    End Function

    ''' <summary>
    ''' First ages every existing path and drops tracks whose paths become empty. It then adds one
    ''' TrackedObject to data per usable object, appending the object's base point to its track and
    ''' copying the whole path into the object.
    ''' </summary>
    Private Sub fillobjectdatawithtracking(ByVal deviceid As Short, ByVal data As belnotec.ObjectData, ByVal objects As belnotec.OnvifMetadata.[Object](), ByVal translate As Vector, ByVal scale As Vector)
        If neuralobjecttracker Is Nothing Then
            neuralobjecttracker = New Dictionary(Of Integer, TrackState)()
            neuralobjecttranslator = New Dictionary(Of String, Integer)()
        End If

        Const TRACKLENGTH As Long = 160000000
        Const TRACKTRIMMING As Integer = 40
        ' Paths are appended in time order, so the loop below only has to strip points older than
        ' this horizon from the front.
        Dim pathhorizon As Long = data.absolutetimestamp - TRACKLENGTH
        Dim deletelist As List(Of TrackState) = Nothing
        For Each entry In neuralobjecttracker
            Dim removecount As Integer = 0
            Dim path As List(Of TimePoint) = entry.Value.path
            For i As Integer = 0 To path.Count - 1 ' epiklh tzambo h auto prin ki oti apo ghnio kalytera
                If path(i).pointtimestamp >= pathhorizon Then
                    Exit For
                End If

                removecount += 1
            Next i

            If removecount > 0 Then
                path.RemoveRange(0, removecount)
            End If

            ' Since every append follows this step, a path holds at most TRACKTRIMMING points
            ' after the new point is added.
            If path.Count >= TRACKTRIMMING Then
                path.RemoveAt(0)
            End If

            ' Tracks are only collected here and removed after the loop, because removing from a
            ' Dictionary during For Each throws.
            If path.Count = 0 Then
                If deletelist Is Nothing Then
                    deletelist = New List(Of TrackState)
                End If

                deletelist.Add(entry.Value)
            End If
        Next

        If deletelist IsNot Nothing Then
            For I As Integer = 0 To deletelist.Count - 1
                neuralobjecttracker.Remove(deletelist(I).objectid)
                neuralobjecttranslator.Remove(deletelist(I).objectidexternal)
            Next
        End If

        Dim track As TrackState = Nothing
        For i As Integer = 0 To objects.Length - 1
            Dim obj As belnotec.OnvifMetadata.[Object] = objects(i)
            ' Objects without an id, shape or class cannot be placed or classified, so they are
            ' skipped without getting a track.
            If obj Is Nothing OrElse obj.ObjectId1 = "" OrElse obj.Appearance Is Nothing OrElse obj.Appearance.Shape Is Nothing OrElse obj.Appearance.[Class] Is Nothing Then
                Continue For
            End If

            Dim box As IntRectangle
            If Not extractboundingbox(obj.Appearance.Shape, translate, scale, box) Then
                Continue For
            End If


            Dim vclass As Integer
            Dim confidence As Single
            If Not extractclass(obj.Appearance.[Class], vclass, confidence) Then
                Continue For
            End If

            If obj.Appearance.VehicleInfo IsNot Nothing AndAlso obj.Appearance.VehicleInfo.Length > 0 Then
                ' A recognised vehicle subtype replaces the class from extractclass. The
                ' confidence changes only when the subtype carries its own likelihood.
                extractvehicletype(obj.Appearance.VehicleInfo(0), vclass, confidence)
            End If

            Dim colors As Integer
            If obj.Appearance.Color IsNot Nothing Then
                extractcolor(obj.Appearance.Color, colors)
            End If

            Dim tracked As New TrackedObject()
            Dim trackobjectid As Integer
            If Not neuralobjecttranslator.TryGetValue(obj.ObjectId1, trackobjectid) Then
                trackobjectid = getnewobjectid()
                ' No free internal id is left, so this object and the rest of the frame are not
                ' reported.
                If trackobjectid = 0 Then
                    Exit For
                End If

                neuralobjecttranslator.Add(obj.ObjectId1, trackobjectid)
            End If

            If Not neuralobjecttracker.TryGetValue(trackobjectid, track) Then
                track = New TrackState With {.objectid = trackobjectid, .objectidexternal = obj.ObjectId1}
                neuralobjecttracker.Add(trackobjectid, track)
            End If

            tracked.id = trackobjectid
            tracked.classid = vclass
            tracked.confidencefloat = confidence

            tracked.boundingbox = box
            tracked.colors = colors
            ' The base point is the horizontal centre at 90% of the box height. A box at left
            ' 1000, width 2000, top 5000, height 10000 gives (2000, 14000).
            tracked.basepoint.x = CInt(box.left + box.width / 2)
            tracked.basepoint.y = CInt(box.top + 9 * box.height / 10)

            track.path.Add(New TimePoint(data.absolutetimestamp, tracked.basepoint))
            ' The path list includes the point just added, so the newest entry is the current
            ' position.
            tracked.pathlist.AddRange(track.path)

            data.trackedobjects.Add(tracked)
        Next i
    End Sub

    ''' <summary>
    ''' ONVIF coordinates run from -1 to 1 with y pointing up. Each edge is scaled, then translated,
    ''' clamped, and mapped to 0..100000 with y flipped. For example, left -0.5, top 0.5, right 0.5,
    ''' bottom -0.5 with no transform gives left 25000, top 25000, width 50000 and height 50000.
    ''' Returns False, leaving box unchanged, for a missing or partly specified box or one less than
    ''' 1 unit wide or high.
    ''' </summary>
    Private Function extractboundingbox(ByVal descriptor As ShapeDescriptor, ByVal translate As Vector, ByVal scale As Vector, ByRef box As IntRectangle) As Boolean
        If descriptor.BoundingBox Is Nothing Then
            Return False
        End If

        Dim box0 As Rectangle = descriptor.BoundingBox
        If Not box0.leftSpecified OrElse Not box0.topSpecified OrElse Not box0.rightSpecified OrElse Not box0.bottomSpecified Then
            Return False
        End If

        Dim translate0 = New With {.x = 0.0F, .y = 0.0F}
        Dim scale0 = New With {.x = 1.0F, .y = 1.0F}
        If translate IsNot Nothing Then
            If translate.xSpecified Then
                translate0.x = translate.x
            End If

            If translate.ySpecified Then
                translate0.y = translate.y
            End If
        End If

        If scale IsNot Nothing Then
            If scale.xSpecified Then
                scale0.x = scale.x
            End If

            If scale.ySpecified Then
                scale0.y = scale.y
            End If
        End If

        Dim rx0 As Single = box0.left * scale0.x + translate0.x
        Dim ry0 As Single = box0.top * scale0.y + translate0.y
        Dim rx1 As Single = box0.right * scale0.x + translate0.x
        Dim ry1 As Single = box0.bottom * scale0.y + translate0.y
        ' Clamping applies only to the left edge below -1, the top above 1, the right above 1 and
        ' the bottom below -1.
        If rx0 < -1 Then
            rx0 = -1
        End If

        If ry0 > 1 Then
            ry0 = 1
        End If

        If rx1 > 1 Then
            rx1 = 1
        End If

        If ry1 < -1 Then
            ry1 = -1
        End If

        Dim box1 As IntRectangle
        box1.left = CInt(Math.Round((rx0 + 1) * 50000))
        box1.top = 100000 - CInt(Math.Round((ry0 + 1) * 50000))
        ' At this point width and height hold the right and bottom coordinates; the two lines
        ' below turn them into sizes.
        Dim width As Integer = CInt(Math.Round((rx1 + 1) * 50000))
        Dim height As Integer = 100000 - CInt(Math.Round((ry1 + 1) * 50000))
        box1.width = width - box1.left
        box1.height = height - box1.top
        If box1.width < 1 OrElse box1.height < 1 Then
            Return False
        End If

        box = box1
        Return True
    End Function

    ''' <summary>
    ''' Uses the named Type list first and consults ClassCandidate only when that gives no class.
    ''' </summary>
    Private Function extractclass(ByVal descriptor As ClassDescriptor, ByRef classid As Integer, ByRef likelihood As Single) As Boolean
        Dim result As Boolean
        If descriptor.Type IsNot Nothing Then
            result = extractclassfromtype(descriptor, classid, likelihood)
        End If

        If Not result AndAlso descriptor.ClassCandidate IsNot Nothing Then
            result = extractclassfromcandidate(descriptor, classid, likelihood)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Picks the entry with the strictly highest likelihood; on a tie the earlier entry stays.
    ''' Because the best starts at 0, an entry with likelihood 0 or below is never chosen. classid
    ''' is written only for accepted entries.
    ''' </summary>
    Private Function extractclassfromtype(ByVal descriptor As ClassDescriptor, ByRef classid As Integer, ByRef likelihood As Single) As Boolean
        Dim result As Boolean
        Dim highlikelihood As Single
        For i As Integer = 0 To descriptor.Type.Length - 1
            If descriptor.Type(i) Is Nothing OrElse descriptor.Type(i).Value = "" Then
                Continue For
            End If

            Dim candidatelikelihood As Single
            If descriptor.Type(i).LikelihoodSpecified Then
                candidatelikelihood = descriptor.Type(i).Likelihood
                ' Values above 1 are read as percentages, so 85 becomes 0.85. An entry with no
                ' likelihood counts as 0.5.
                If candidatelikelihood > 1 Then
                    candidatelikelihood = candidatelikelihood / 100.0F
                End If
            Else
                candidatelikelihood = 0.5F
            End If

            If candidatelikelihood <= highlikelihood Then
                Continue For
            End If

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
                    Dim customobjectclass As Integer
                    ' Names other than the four built-in ones need SetCustomObjectStore to have
                    ' supplied a store with an element 0. A name missing from it is skipped, and a
                    ' found value v yields class 500 + v.
                    If Not customobjectstore(0).TryGetValue(descriptor.Type(i).Value.ToLowerInvariant(), customobjectclass) Then
                        Continue For
                    End If

                    classid = 500 + customobjectclass
            End Select

            highlikelihood = candidatelikelihood
            result = True
        Next i

        likelihood = highlikelihood
        Return result
    End Function

    ''' <summary>
    ''' Same selection as extractclassfromtype, but over the enumerated candidates, whose Likelihood
    ''' has no Specified flag. Here 0 is treated as unset and becomes 0.5, and types other than
    ''' Face, Human and Vehicle are ignored.
    ''' </summary>
    Private Function extractclassfromcandidate(ByVal descriptor As ClassDescriptor, ByRef classid As Integer, ByRef likelihood As Single) As Boolean
        Dim result As Boolean
        Dim highlikelihood As Single
        For i As Integer = 0 To descriptor.ClassCandidate.Length - 1
            If descriptor.ClassCandidate(i) Is Nothing Then
                Continue For
            End If

            Dim candidatelikelihood As Single = descriptor.ClassCandidate(i).Likelihood
            If candidatelikelihood = 0 Then
                candidatelikelihood = 0.5F
            ElseIf candidatelikelihood > 1 Then
                candidatelikelihood = candidatelikelihood / 100.0F
            End If

            If candidatelikelihood <= highlikelihood Then
                Continue For
            End If

            Select Case descriptor.ClassCandidate(i).Type
                Case ClassType.Face
                    classid = 9
                Case ClassType.Human
                    classid = 1
                Case ClassType.Vehicle
                    classid = 2
                Case Else
                    Continue For
            End Select

            highlikelihood = candidatelikelihood
            result = True
        Next i

        likelihood = highlikelihood
        Return result
    End Function

    ''' <summary>
    ''' Replaces classid only for the five known subtype names. The likelihood is taken as given,
    ''' with no percentage scaling, and only when specified.
    ''' </summary>
    Private Function extractvehicletype(ByVal info As VehicleInfo, ByRef classid As Integer, ByRef likelihood As Single) As Boolean
        Dim result As Boolean
        If info.Type Is Nothing OrElse info.Type.Value = "" Then
            result = False
        Else
            Select Case info.Type.Value.ToLowerInvariant()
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

            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Turns the two heaviest colour clusters into palette codes packed into one integer. The first
    ''' code goes in bits 0 to 3 and the second in bits 4 to 7, so codes 4 and 1 give 4 Or (1
    ''' &lt;&lt; 4) = 20. colorvalue is untouched when no cluster has a colour.
    ''' </summary>
    Private Function extractcolor(ByVal descriptor As ColorDescriptor, ByRef colorvalue As Integer) As Boolean
        If descriptor.ColorCluster Is Nothing OrElse descriptor.ColorCluster.Length = 0 Then
            Return False
        End If

        Dim weight As List(Of Single) = New List(Of Single)()
        Dim colors As List(Of Color) = New List(Of Color)()
        Dim colorindex As Integer
        For i As Integer = 0 To descriptor.ColorCluster.Length - 1
            Dim vacolor As Color = descriptor.ColorCluster(i).Color
            If vacolor Is Nothing Then
                Continue For
            End If

            Dim choiceweight As Single
            If descriptor.ColorCluster(i).WeightSpecified Then
                ' Negating the weights lets the ascending Array.Sort put the heaviest cluster
                ' first. Clusters without a weight get -1000 + i, so they sort ahead of ordinary
                ' weights and keep their listed order among themselves.
                choiceweight = -descriptor.ColorCluster(i).Weight
            Else
                choiceweight = -1000 + i
            End If

            weight.Add(choiceweight)
            colors.Add(vacolor)
        Next i

        If weight.Count = 0 Then
            Return False
        End If

        Dim weightdata As Single() = weight.ToArray()
        Dim colordata As Color() = colors.ToArray()
        ' Array.Sort with a keys array reorders colordata in step with weightdata.
        Array.Sort(weightdata, colordata)
        For i As Integer = 0 To weightdata.Length - 1
            colorindex = getnearestcolor(colordata(i))
            If i = 0 Then
                colorvalue = colorindex
            ElseIf i = 1 Then
                colorvalue = colorvalue Or (colorindex << 4)
            Else
                Exit For
            End If
        Next i

        Return True
    End Function

    ''' <summary>
    ''' Squared Euclidean distance; the square root is not needed because results are only compared
    ''' with each other.
    ''' </summary>
    Private Function getcolordistance(ByVal r1 As Integer, ByVal g1 As Integer, ByVal b1 As Integer, ByVal r2 As Integer, ByVal g2 As Integer, ByVal b2 As Integer) As Integer
        Dim r As Integer = r2 - r1
        Dim g As Integer = g2 - g1
        Dim b As Integer = b2 - b1
        Return r * r + g * g + b * b
    End Function

    ''' <summary>
    ''' If the spread between the largest and smallest channel is below greyrange, the colour counts
    ''' as grey. It returns 2 when the luma (0.2989, 0.587 and 0.114 weights) is above 128, and 1
    ''' otherwise. Otherwise it stretches the channels so the smallest becomes 0 and the largest
    ''' 255, and returns 0. For example, (200, 100, 50) becomes (255, 85, 0).
    ''' </summary>
    Private Function normalizecolor(ByRef r As Integer, ByRef g As Integer, ByRef b As Integer, ByVal greyrange As Integer) As Integer
        Dim [min] As Integer = Math.Min(r, Math.Min(g, b))
        Dim [step] As Integer = Math.Max(r, Math.Max(g, b)) - [min]
        If [step] < greyrange Then
            Dim greyscale As Integer = (2989 * r + 5870 * g + 1140 * b) \ 10000
            Return If(greyscale > 128, 2, 1)
        End If

        r = (255 * (r - [min])) \ [step]
        g = (255 * (g - [min])) \ [step]
        b = (255 * (b - [min])) \ [step]
        Return 0
    End Function

    ''' <summary>
    ''' The X, Y and Z components are converted to RGB with the BT.601 YCbCr coefficients, with Y
    ''' acting as Cb and Z as Cr. Greys return 1 or 2. Otherwise the result is the nearest palette
    ''' entry plus 3, so codes run from 3 to 8, and a tie keeps the earlier entry.
    ''' </summary>
    Private Function getnearestcolor(ByVal vacolor As Color) As Integer
        Dim b As Integer = CInt(Math.Round(1.164F * (vacolor.X - 16) + 2.018F * (vacolor.Y - 128)))
        Dim g As Integer = CInt(Math.Round(1.164F * (vacolor.X - 16) - 0.813F * (vacolor.Z - 128) - 0.391F * (vacolor.Y - 128)))
        Dim r As Integer = CInt(Math.Round(1.164F * (vacolor.X - 16) + 1.596F * (vacolor.Z - 128)))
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

        Dim greyrange As Integer = normalizecolor(r, g, b, 30)
        If greyrange > 0 Then
            Return greyrange
        End If

        Dim mindistance As Integer = Integer.MaxValue
        For i As Integer = 0 To colorrchannel.Length - 1
            Dim distance As Integer = getcolordistance(r, g, b, colorrchannel(i), colorgchannel(i), colorbchannel(i))
            If distance >= mindistance Then
                Continue For
            End If

            mindistance = distance
            ' greyrange is reused here as the index of the closest palette entry; it is 0 when the
            ' loop starts.
            greyrange = i
        Next i

        Return greyrange + 3
    End Function

    ''' <summary>
    ''' Runs on the timer thread. Once more than 50000000 relative-timestamp units pass without a
    ''' frame, it emits an ObjectData with no tracked objects on every tick until frames resume.
    ''' </summary>
    Private Sub emitemptyobjectdata(ByVal state As Object)
        Dim relativetimestamp As Long = globaltimer.GetRelativeTimeStamp()
        If relativetimestamp - emptylastcheckpoint <= 50000000 Then
            Return
        End If

        Dim data As New belnotec.ObjectData() With {.absolutetimestamp = globaltimer.GetAbsoluteTimeStamp(), .relativetimestamp = relativetimestamp, .datatype = 0}
        RaiseEvent ObjectData(-1, 0, 0, maindeviceid, 101, data, True) ' ATSEVENT_STREAM_OBJECTDATA 101
    End Sub

End Class
