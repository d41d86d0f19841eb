' Turns XML object-tracking reports from a stream into tracked-object records and event names for
' the base object parser. The constructor picks the request page: either a /video.cgi URL built
' from source, or the given page. For the given page, onbeforegetrequest also sets a browser user
' agent. Each content chunk that opens like a VTrackData document is deserialized.
' createobjectdata then scales bounding boxes and motion paths from the reported processing size
' to COORBASE units, and createobjectevents collects alert names. Both results are fired for every
' chunk that deserializes.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports priraren.HTTPParser

Imports belnotec
Imports pelbera

Public Class VTrackObjectParser
	Inherits ExternalObjectParser

	''' <summary>
	''' The serializer is built once in the constructor for VTrackData and reused for every chunk.
	''' </summary>
	Private deserializer As XmlSerializer
	
	Private vtracksource As String
	
	Public Sub New( _
		ByVal address As String, _
		ByVal username As String, _
		ByVal password As String, _
		ByVal timeout As Integer, _
		ByVal usessl As Integer, _
		ByVal deviceid As Short, _
		ByVal callback As DeviceCertificateCallback, _
		ByVal streamid As Integer, _
		ByVal page As String, _
		ByVal source As String _
	)
		MyBase.New( _
			address, _
			username, _
			password, _
			timeout, _
			usessl, _
			deviceid, _
			callback, _
			streamid _
		)
		
		vtracksource = source
		
		If source <> "" Then
			' Example: source "2" gives "/video.cgi?source=2&tags=vtrack%20[metadata]".
			parserfirstpage = "/video.cgi?source=" & source & "&tags=vtrack%20" & "[metadata]"
		Else
			parserfirstpage = page
		End If
		
		deserializer = New XmlSerializer(GetType( VTrackData ) )
	End Sub
	
	Protected Overrides Sub onbeforegetrequest( request As HttpWebRequest )
		If vtracksource = "" Then
			request.UserAgent = "Mozilla/5.0"
		End If
	End Sub
	
	Protected Overrides Sub contentdatacallback( state As HTTPParserState, data As Byte(), datasize As Integer )
	
		Dim content As String = Encoding.UTF8.GetString( data, 0, datasize ).Trim()
		
		' Only the first 100 characters are searched, case-sensitively, so a chunk whose root tag
		' comes later is ignored.
		If content.IndexOf( "<VTrackData>",0,Math.Min( 100, content.Length ),StringComparison.Ordinal ) = -1 Then
			Return
		End If
		
		Dim reader As New System.IO.StringReader( content )
		Dim rawdata As VTrackData
		
		Try
			Dim settings As New XmlReaderSettings()
			' DTDs are ignored and no resolver is set, so no external entities or documents are
			' loaded while reading.
			settings.DtdProcessing = DtdProcessing.Ignore
			settings.XmlResolver = Nothing
			Dim xmlinput As XmlReader = XmlReader.Create( reader, settings )
			rawdata = CType( deserializer.Deserialize( xmlinput ), VTrackData )
		Catch ex As Exception
			reader.Close()
			Return
		End Try
		
		reader.Close()
		
		Dim objectdata As ObjectData = createobjectdata( rawdata )
		fireobjectdata( objectdata )
		
		Dim events As String() = createobjectevents( rawdata )
		fireobjectevents( events )
	End Sub

	Private Function createobjectdata( trackdata As VTrackData ) As ObjectData
	
		Dim objectdata As ObjectData = New ObjectData()
		objectdata.datatype = 0
		
		' The timestamp is copied only when it does not exceed Long.MaxValue; otherwise
		' absolutetimestamp keeps its default.
		If trackdata.TimeStampUSec <= Long.MaxValue Then
			objectdata.absolutetimestamp = CType( trackdata.TimeStampUSec, Long )
		End If
	
		' A report with no objects or no processing size still yields an ObjectData, holding only
		' the timestamp.
		If trackdata.TrackedObjects Is Nothing OrElse trackdata.ProcessingSize Is Nothing _
			OrElse trackdata.TrackedObjects.[Object] Is Nothing Then
			Return objectdata
		End If
	
		Dim objectcount As Integer = trackdata.TrackedObjects.size
		
		Dim roiwidth As Integer = trackdata.ProcessingSize.Width
		Dim roiheight As Integer = trackdata.ProcessingSize.Height
		
		' The processing size is the divisor in makerelative, so it must be positive and inside
		' the coordinate range.
		If roiwidth <= 0 OrElse roiheight <= 0 OrElse Not iscoorrange( roiwidth ) OrElse Not iscoorrange( roiheight ) Then
			Return objectdata
		End If

		For Each vtrackob As VTrackDataTrackedObjectsObject In trackdata.TrackedObjects.[Object]
		
			If vtrackob Is Nothing Then
				Continue For
			End If

			Dim trackobj As TrackedObject = New TrackedObject()			
			trackobj.id = 0
			trackobj.size = vtrackob.Size
			
			If vtrackob.BoundingBox Is Nothing Then
				Continue For
			End If 
			
			Dim vtrackobrect As VTrackDataTrackedObjectsObjectBoundingBox = vtrackob.BoundingBox
			' An object is dropped if any edge lies outside -100000..200000.
			If Not iscoorrange( vtrackobrect.Left ) OrElse Not iscoorrange( vtrackobrect.Top ) _
				OrElse Not iscoorrange( vtrackobrect.Right ) OrElse Not iscoorrange( vtrackobrect.Bottom ) Then
				Continue For
			End If

			trackobj.boundingbox.left = makerelative( vtrackobrect.Left, roiwidth )
			trackobj.boundingbox.top = makerelative( vtrackobrect.Top, roiheight )
			' Width and height are differences of edges scaled one at a time. Example: Left 100
			' and Right 300 on width 400 scale to COORBASE*0.25 and COORBASE*0.75, so the width is
			' COORBASE*0.5.
			trackobj.boundingbox.width = makerelative( vtrackobrect.Right, roiwidth ) - trackobj.boundingbox.left
			trackobj.boundingbox.height = makerelative( vtrackobrect.Bottom, roiheight ) - trackobj.boundingbox.top
		
			' Boxes narrower or shorter than one unit after scaling are dropped, and so are boxes
			' whose edges are reversed.
			If trackobj.boundingbox.width < 1 OrElse trackobj.boundingbox.height < 1 Then
				Continue For
			End If
			
			If vtrackob.Motion IsNot Nothing AndAlso vtrackob.Motion.Path IsNot Nothing Then
				Dim vtrackobpath As VTrackDataTrackedObjectsObjectMotionPathPoint() = vtrackob.Motion.Path.Point
				
				If vtrackobpath IsNot Nothing Then

					For i As Integer = 0 To ( vtrackobpath.Length - 1 )
						If vtrackobpath( i ) Is Nothing Then
							Continue For
						End If
						' Each non-null path point is stored with time 0 and scaled the same way
						' as the box.
						trackobj.pathlist.Add( New TimePoint( 0, makerelative( vtrackobpath( i ).X, roiwidth ), makerelative( vtrackobpath( i ).Y, roiheight ) ) )
					Next i
				End If
			End If
			
			objectdata.trackedobjects.Add( trackobj )
		Next
		
		Return objectdata
	End Function
	
	Private Function createobjectevents( trackdata As VTrackData ) As String()
	
		If trackdata.ActiveEvents Is Nothing OrElse trackdata.ActiveEvents.Alert Is Nothing Then
			Return New String() {}
		End If
	
		Dim eventlist As List( Of String ) = New List( Of String )()
		
		' Alerts with an empty name are left out, and the array is empty when there are no alerts.
		For i As Integer = 0 To UBound( trackdata.ActiveEvents.Alert )
			Dim vtrackevent As VTrackDataActiveEventsAlert = trackdata.ActiveEvents.Alert( i )
		
			If vtrackevent.Name <> "" Then
				eventlist.Add( vtrackevent.Name )
			End If
		Next i
		
		Return eventlist.ToArray()
	End Function
	
	Private Function makerelative( ByVal value As Integer, ByVal absoluterange As Integer ) As Integer
		' CType from Double to Integer rounds to the nearest integer, with ties going to even,
		' instead of truncating. Example: 320 on a range of 640 gives COORBASE * 0.5.
		Return _
			CType( ( COORBASE * ( CType( value, Double ) / CType( absoluterange, Double ) ) ), Integer )
	End Function
	
	Private Function iscoorrange( ByVal value As Integer ) As Boolean
		Return _
			value >= -100000 AndAlso value <= 200000
	End Function

	Private Function isbyterange( ByVal value As Integer ) As Boolean
		Return _
			value >= 0 AndAlso value <= 255
	End Function
End Class
