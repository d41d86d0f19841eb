Imports System.Xml.Serialization
''' <summary>
''' The video-analytics document a camera streams as &lt;VTrackData&gt;: time stamp in microseconds,
''' the size the analysis ran at, the tracked objects with box, size and motion path, and the names
''' of the active alerts. Read with XmlSerializer by the tracking object parser.
''' </summary>
<XmlRoot("VTrackData")>
Public Class VTrackData
    Public TimeStampUSec As ULong
    Public ProcessingSize As VTrackDataProcessingSize
    Public TrackedObjects As VTrackDataTrackedObjects
    Public ActiveEvents As VTrackDataActiveEvents
End Class

Public Class VTrackDataProcessingSize
    Public Width As Integer
    Public Height As Integer
End Class

Public Class VTrackDataTrackedObjects
    <XmlAttribute("size")>
    Public size As Integer
    <XmlElement("Object")>
    Public [Object]() As VTrackDataTrackedObjectsObject
End Class

Public Class VTrackDataTrackedObjectsObject
    Public Size As Integer
    Public BoundingBox As VTrackDataTrackedObjectsObjectBoundingBox
    Public Motion As VTrackDataTrackedObjectsObjectMotion
End Class

Public Class VTrackDataTrackedObjectsObjectBoundingBox
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
End Class

Public Class VTrackDataTrackedObjectsObjectMotion
    Public Path As VTrackDataTrackedObjectsObjectMotionPath
End Class

Public Class VTrackDataTrackedObjectsObjectMotionPath
    <XmlElement("Point")>
    Public Point() As VTrackDataTrackedObjectsObjectMotionPathPoint
End Class

Public Class VTrackDataTrackedObjectsObjectMotionPathPoint
    Public X As Integer
    Public Y As Integer
End Class

Public Class VTrackDataActiveEvents
    <XmlElement("Alert")>
    Public Alert() As VTrackDataActiveEventsAlert
End Class

Public Class VTrackDataActiveEventsAlert
    Public Name As String
End Class
