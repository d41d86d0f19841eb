' Turns vtrack XML metadata from a camera into object data and event names. The constructor picks
' the page: given a source name, it builds a video.cgi query asking for vtrack metadata; otherwise
' it uses the supplied page and sends a browser user agent before each GET. Each content chunk is
' decoded as UTF-8, checked for a VTrackData tag near its start and deserialized. Bounding boxes
' and path points are then scaled to a 0–100000 range relative to the processing size, and alert
' names are collected. Both results go to the base class's fire methods, object data first.
Imports System.Threading

Public Class cVTrackObjectParser
    Inherits cObjectParser

    ''' <summary>
    ''' Built once in the constructor for the VTrackData type and reused for every chunk.
    ''' </summary>
    Dim deserializer As System.Xml.Serialization.XmlSerializer
    ''' <summary>
    ''' An empty value means the caller's page is polled; it also decides whether onbeforegetrequest
    ''' sets the user agent.
    ''' </summary>
    Dim vtracksource As String

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal page As String, ByVal source As String, ByVal deviceid As Int16, ByVal sourceid As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, sourceid)

        vtracksource = source
        If source <> "" Then
            ' The source is inserted into the query as given, without URL encoding; the %20 is an
            ' encoded space in the tags value.
            page1 = "/video.cgi?source=" + source + "&tags=vtrack%20[metadata]"
        Else
            page1 = page
        End If


        deserializer = New System.Xml.Serialization.XmlSerializer(GetType(belnotec.VTrackData))
    End Sub

    Protected Overrides Sub onbeforegetrequest(ByVal request As System.Net.HttpWebRequest)
        If vtracksource = "" Then request.UserAgent = "Mozilla/5.0"
    End Sub

    Protected Overrides Sub contentdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        'parse data

        Dim datastr As String
        ' Trimming removes leading whitespace, so the document start falls inside the
        ' 100-character window checked below.
        datastr = System.Text.Encoding.UTF8.GetString(data, 0, datasize).Trim()

        'sometimes the parser gets incomplete data from the camera, so make sure the data is complete before parsing
        Dim pos As Integer = datastr.IndexOf("<VTrackData>", 0, Math.Min(100, datastr.Length), StringComparison.Ordinal)
        ' The tag must be found within the first 100 characters; otherwise the chunk is treated as
        ' incomplete and dropped. Math.Min keeps the search count valid for chunks shorter than
        ' 100 characters.
        If pos = -1 Then Exit Sub

        Dim sr As System.IO.StringReader
        Dim vtrackdata As belnotec.VTrackData

        sr = New System.IO.StringReader(datastr)
        Dim settings As New System.Xml.XmlReaderSettings()
        ' DTDs are ignored and no resolver is set, so no external entities are fetched during
        ' parsing.
        settings.DtdProcessing = System.Xml.DtdProcessing.Ignore
        settings.XmlResolver = Nothing
        Try
            ' Any deserialization failure, such as truncated XML, drops the chunk without firing
            ' data or events.
            vtrackdata = deserializer.Deserialize(System.Xml.XmlReader.Create(sr, settings))
        Catch ex As Exception
            sr.Close()
            Exit Sub
        End Try
        sr.Close()

        Dim objectdata As belnotec.ObjectData
        objectdata = createobjectdata(vtrackdata)
        fireobjectdata(objectdata)

        Dim objectevents() As String
        objectevents = createobjectevents(vtrackdata)
        fireobjectevents(objectevents)

    End Sub

    Private Function createobjectdata(ByVal vtrackdata As belnotec.VTrackData) As belnotec.ObjectData
        Dim objectdata As belnotec.ObjectData
        objectdata = New belnotec.ObjectData()

        ' The comparison goes through Decimal, so a timestamp above Int64.MaxValue leaves
        ' absolutetimestamp at its default instead of failing the assignment.
        If (New Decimal(vtrackdata.TimeStampUSec) <= Int64.MaxValue) Then objectdata.absolutetimestamp = vtrackdata.TimeStampUSec

        If Not vtrackdata.TrackedObjects Is Nothing Then
            If Not vtrackdata.ProcessingSize Is Nothing Then
                If Not vtrackdata.TrackedObjects.Object Is Nothing Then
                    Dim trackedobjectcount As Integer = vtrackdata.TrackedObjects.size
                    Dim absoluteimagewidth As Integer
                    Dim absoluteimageheight As Integer
                    absoluteimagewidth = vtrackdata.ProcessingSize.Width
                    absoluteimageheight = vtrackdata.ProcessingSize.Height
                    ' The dimensions are the divisors in makerelative, so they must be positive
                    ' and in range; otherwise no objects are added.
                    If absoluteimagewidth > 0 AndAlso absoluteimageheight > 0 AndAlso _
                        iscoorrange(absoluteimagewidth) AndAlso iscoorrange(absoluteimageheight) Then

                        Dim i As Integer
                        Dim trackedobject As belnotec.TrackedObject
                        Dim vtrackobject As belnotec.VTrackDataTrackedObjectsObject
                        Dim vtrackobjectboundingbox As belnotec.VTrackDataTrackedObjectsObjectBoundingBox

                        For i = 0 To UBound(vtrackdata.TrackedObjects.Object)
                            vtrackobject = vtrackdata.TrackedObjects.Object(i)
                            If vtrackobject Is Nothing Then Continue For

                            trackedobject = New belnotec.TrackedObject
                            trackedobject.id = 0 'not used by vtrack data
                            trackedobject.size = vtrackobject.Size

                            ' Objects without a bounding box, or with any edge outside
                            ' iscoorrange, are left out of the list entirely.
                            If vtrackobject.BoundingBox Is Nothing Then Continue For
                            vtrackobjectboundingbox = vtrackobject.BoundingBox

                            If Not iscoorrange(vtrackobjectboundingbox.Left) Then Continue For
                            If Not iscoorrange(vtrackobjectboundingbox.Top) Then Continue For
                            If Not iscoorrange(vtrackobjectboundingbox.Right) Then Continue For
                            If Not iscoorrange(vtrackobjectboundingbox.Bottom) Then Continue For

                            ' Width and height come from the scaled right and bottom edges minus
                            ' the scaled left and top. For example, with width 640, Left 160 and
                            ' Right 480, left is 25000 and width is 75000 - 25000 = 50000.
                            trackedobject.boundingbox.left = makerelative(vtrackobjectboundingbox.Left, absoluteimagewidth)
                            trackedobject.boundingbox.top = makerelative(vtrackobjectboundingbox.Top, absoluteimageheight)
                            trackedobject.boundingbox.width = makerelative(vtrackobjectboundingbox.Right, absoluteimagewidth) - trackedobject.boundingbox.left
                            trackedobject.boundingbox.height = makerelative(vtrackobjectboundingbox.Bottom, absoluteimageheight) - trackedobject.boundingbox.top
                            ' Boxes that collapse to zero or negative size after scaling are
                            ' skipped, for example when Right equals Left.
                            If trackedobject.boundingbox.width < 1 OrElse trackedobject.boundingbox.height < 1 Then Continue For


                            If Not vtrackobject.Motion Is Nothing AndAlso Not vtrackobject.Motion.Path Is Nothing Then
                                'we have motion data
                                Dim ptarray() As belnotec.VTrackDataTrackedObjectsObjectMotionPathPoint
                                Dim j As Integer
                                ptarray = vtrackobject.Motion.Path.Point
                                If Not ptarray Is Nothing Then
                                    For j = 0 To UBound(ptarray)
                                        If Not ptarray(j) Is Nothing Then
                                            ' Path points are scaled like the box but are not
                                            ' range-checked, and their time value is always 0.
                                            trackedobject.path.Add(New belnotec.TimePoint(makerelative(ptarray(j).X, absoluteimagewidth), makerelative(ptarray(j).Y, absoluteimageheight), 0))
                                        End If
                                    Next
                                End If
                            End If
                            objectdata.trackedobjects.Add(trackedobject)

                        Next
                    End If
                End If

            End If
        End If

        Return objectdata
    End Function

    Private Function createobjectevents(ByVal vtrackdata As belnotec.VTrackData) As String()
        'does not return "nothing"

        If vtrackdata.ActiveEvents Is Nothing OrElse vtrackdata.ActiveEvents.Alert Is Nothing Then Return (New String() {})

        Dim objectevents As List(Of String)
        objectevents = New List(Of String)

        Dim i As Integer
        Dim vtrackalert As belnotec.VTrackDataActiveEventsAlert

        For i = 0 To UBound(vtrackdata.ActiveEvents.Alert)
            vtrackalert = vtrackdata.ActiveEvents.Alert(i)
            ' Alerts with an empty or missing name are not reported.
            If vtrackalert.Name <> "" Then
                objectevents.Add(vtrackalert.Name)
            End If
        Next

        Return (objectevents.ToArray)
    End Function

    ''' <summary>
    ''' Scales a pixel value to parts per 100000 of the range, so 320 of 640 gives 50000. The Double
    ''' result is rounded to an Integer on return.
    ''' </summary>
    Private Function makerelative(ByVal value As Integer, ByVal absoluterange As Integer) As Integer
        Return (100000 * (CDbl(value) / CDbl(absoluterange)))
    End Function

    ''' <summary>
    ''' Accepts -100000 through 200000 inclusive and is applied both to raw coordinates and to the
    ''' image dimensions.
    ''' </summary>
    Private Function iscoorrange(ByVal value As Integer) As Boolean
        If value < -100000 OrElse value > 200000 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function isbyterange(ByVal value As Integer) As Boolean
        If value < &H0 OrElse value > &HFF Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
