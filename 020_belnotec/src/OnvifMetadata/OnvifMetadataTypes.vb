Option Strict Off
Option Explicit On

' ONVIF metadata stream types (tt: metadatastream.xsd and common.xsd 25.12, wsnt: b-2, wstop: t-1,
' wsrf-bf: bf-2, wsa: ws-addressing) that OnvifMetadata.vb, OnvifMetadata.Stream.vb and the metadata parser
' reach, generated with Mono's xsd (/classes /language:VB /namespace:OnvifMetadata) and trimmed to
' those types. Names follow the two files beside this one: the tt:VideoAnalyticsStream type is
' VideoAnalyticsStream1, the wstop:QueryExpressionType type is QueryExpressionType1, and the
' ClassType value the schema spells "Vehical" is the member Vehicle. Vector and Rectangle keep the
' optional attributes (xSpecified ...) of the earlier schema that the parser checks. xsd gives
' ShapeDescriptor.Polygon as a jagged Vector array that XmlSerializer rejects; it is a Polygon array.
' Appearance.HumanFace and HumanBody (ver20 analytics schemas) are not mapped: they land in
' Appearance.Any.
Namespace OnvifMetadata
    
    ''' <summary>
    ''' Maps the XML of an ONVIF metadata stream onto plain classes that XmlSerializer fills: a
    ''' stream holds video analytics, PTZ, event and audio sections; a video Frame holds Objects
    ''' with their Appearance, Shape and Behaviour; and event notifications carry WS-Addressing
    ''' endpoint references and a Message kept as raw XML. Every class holds fields only, so the
    ''' serializer walks the document and picks the class for each element from the attributes on
    ''' the field and the namespace on the type. Whatever no field names lands in the Any and
    ''' AnyAttr catch-alls. Optional numbers carry a Specified flag, because an absent value would
    ''' otherwise read as 0. Nothing here validates or converts: integer, anyURI and text values
    ''' stay strings, and callers read the finished tree.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2005/08/addressing"),  _
     System.Xml.Serialization.XmlRootAttribute("EndpointReference", [Namespace]:="http://www.w3.org/2005/08/addressing", IsNullable:=false)>  _
    Public Class EndpointReferenceType

        ''' <summary>
        ''' The endpoint's URI arrives as the text of this child element and is read into
        ''' Address.Value as a plain string, not parsed into a Uri.
        ''' </summary>
        Public Address As AttributedURIType
        
        ''' <summary>
        ''' The reference parameters are only collected as raw elements in
        ''' ReferenceParametersType.Any, so their content must be read with the XML DOM.
        ''' </summary>
        Public ReferenceParameters As ReferenceParametersType
        
        ''' <summary>
        ''' Metadata is captured the same way, as raw elements and attributes with no typed mapping.
        ''' </summary>
        Public Metadata As MetadataType
        
        ''' <summary>
        ''' Child elements that follow Address, ReferenceParameters and Metadata, and that no field
        ''' names, are collected here in document order. The array stays Nothing when there are
        ''' none, so test it before looping.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' Attributes on the EndpointReference element that no field names end up here. This also
        ''' holds extension attributes from other namespaces.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A URI carried as element text plus open attributes. XmlRoot names the element MessageID only
    ''' when the type is serialized on its own. As the Address field of an endpoint, the element
    ''' takes the field's name instead.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2005/08/addressing"),  _
     System.Xml.Serialization.XmlRootAttribute("MessageID", [Namespace]:="http://www.w3.org/2005/08/addressing", IsNullable:=false)>  _
    Public Class AttributedURIType

        ''' <summary>
        ''' Catches every attribute on the element, since this type declares none of its own.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
        
        ''' <summary>
        ''' The element's whole text content goes here unchanged. An empty element gives an empty
        ''' string, and any whitespace inside it is not trimmed.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute(DataType:="anyURI")>  _
        Public Value As String
    End Class
    
    ''' <summary>
    ''' A second-level extension point with only catch-all members. Anything placed inside it stays
    ''' as raw XML for the caller to inspect.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class MetadataStreamExtension2

        ''' <summary>
        ''' Any element inside the extension, whatever its namespace, is stored here in the order it
        ''' appears.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' An extension point of the audio analytics section that maps no children by name, so its
    ''' content is available only through Any and AnyAttr.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class AudioAnalyticsStreamExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' One audio event at a point in time. Only the timestamp is typed; the descriptive content of
    ''' the event lives entirely in Any.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class AudioDescriptor

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' Read from the UtcTime attribute as a Date. A missing attribute leaves the field at its
        ''' default value, which a caller cannot tell apart from a real timestamp of that value.
        ''' Text that is no valid dateTime makes deserialization fail.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public UtcTime As Date
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The audio section of a metadata stream. Its descriptors repeat directly under it, without a
    ''' wrapping list element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class AudioAnalyticsStream

        ''' <summary>
        ''' Each AudioDescriptor child becomes one array entry, in document order. The field stays
        ''' Nothing when the section holds no descriptor, rather than becoming an empty array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("AudioDescriptor")>  _
        Public AudioDescriptor() As AudioDescriptor
        
        ''' <summary>
        ''' The audio section's own extension element, kept as a typed holder whose content stays
        ''' raw.
        ''' </summary>
        Public Extension As AudioAnalyticsStreamExtension
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The first-level extension of the metadata stream. It is the only place in these types where
    ''' an AudioAnalyticsStream is reached, nested one level down from the stream.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class MetadataStreamExtension

        ''' <summary>
        ''' Unknown children of the extension, placed before the typed ones, are collected here.
        ''' Known children are still matched by name wherever they appear.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' Filled only when the extension contains an AudioAnalyticsStream element in the ONVIF
        ''' schema namespace.
        ''' </summary>
        Public AudioAnalyticsStream As AudioAnalyticsStream
        
        ''' <summary>
        ''' The nested second-level extension, reached only through this field.
        ''' </summary>
        Public Extension As MetadataStreamExtension2
    End Class
    
    ''' <summary>
    ''' The event section of a metadata stream: a sequence of notification messages and extensions
    ''' that may be interleaved.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class EventStream

        ''' <summary>
        ''' A mixed list kept in document order. An item is a NotificationMessageHolderType only for
        ''' a NotificationMessage element in the WS-BaseNotification namespace, and an
        ''' EventStreamExtension for an Extension in the ONVIF namespace; any other element,
        ''' including a NotificationMessage in the wrong namespace, arrives as XmlElement. Callers
        ''' must test the type of each item, and the array is Nothing for an empty section.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute(),  _
         System.Xml.Serialization.XmlElementAttribute("NotificationMessage", GetType(NotificationMessageHolderType), [Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
         System.Xml.Serialization.XmlElementAttribute("Extension", GetType(EventStreamExtension))>  _
        Public Items() As Object
    End Class
    
    ''' <summary>
    ''' One notification. Its children are looked up in the WS-BaseNotification namespace of this
    ''' type, because the fields set no namespace of their own.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("NotificationMessage", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class NotificationMessageHolderType

        ''' <summary>
        ''' The subscription that produced the notice. It is Nothing when the device omits it, which
        ''' is common in a metadata stream that has no subscription.
        ''' </summary>
        Public SubscriptionReference As EndpointReferenceType
        
        ''' <summary>
        ''' The topic the message was published on, read into the shown TopicExpressionType field.
        ''' The topic decides how the Message payload is meant to be interpreted.
        ''' </summary>
        Public Topic As TopicExpressionType
        
        ''' <summary>
        ''' The endpoint of the device or service that produced the message. It is Nothing when
        ''' absent.
        ''' </summary>
        Public ProducerReference As EndpointReferenceType
        
        ''' <summary>
        ''' The Message payload is kept as a DOM node, so its source, key and data items are not
        ''' mapped to the types in this file. They have to be navigated with the XML DOM.
        ''' </summary>
        Public Message As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' The extension of the event section. Its content is reachable only as raw elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class EventStreamExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' The PTZ section of a metadata stream, holding status reports and extensions in any order.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class PTZStream

        ''' <summary>
        ''' Each item is a PTZStatus, a PTZStreamExtension, or an XmlElement for any other child, in
        ''' document order. A stream may report several statuses, so a caller that wants the latest
        ''' one should take the last PTZStatus item.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute(),  _
         System.Xml.Serialization.XmlElementAttribute("Extension", GetType(PTZStreamExtension)),  _
         System.Xml.Serialization.XmlElementAttribute("PTZStatus", GetType(PTZStatus))>  _
        Public Items() As Object
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class PTZStreamExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' The pan, tilt and zoom state of the camera at one moment. The same type appears both inside
    ''' a PTZ stream and directly inside a Frame.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class PTZStatus

        ''' <summary>
        ''' The current position. It is Nothing when the device leaves it out, so check it before
        ''' reading PanTilt or Zoom.
        ''' </summary>
        Public Position As PTZVector
        
        ''' <summary>
        ''' Whether pan and zoom are moving. Each of its members carries a Specified flag that must
        ''' be checked before trusting its enum value.
        ''' </summary>
        Public MoveStatus As PTZMoveStatus
        
        ''' <summary>
        ''' The error text as the device sends it. It is Nothing when the element is absent and an
        ''' empty string when the element is present but empty.
        ''' </summary>
        Public [Error] As String
        
        ''' <summary>
        ''' Unlike the Frame and AudioDescriptor timestamps, this one is a child element, not an
        ''' attribute. It has no Specified flag, so when it is missing the field keeps the default
        ''' Date value.
        ''' </summary>
        Public UtcTime As Date
        
        ''' <summary>
        ''' The horizontal and vertical field of view, when the device reports it. Otherwise the
        ''' field is Nothing.
        ''' </summary>
        Public FieldOfView As FieldOfView
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A PTZ position split into a two-axis pan and tilt part and a one-axis zoom part. Either part
    ''' may be missing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class PTZVector

        ''' <summary>
        ''' Pan as x and tilt as y, in the coordinate space named by the vector's space attribute.
        ''' </summary>
        Public PanTilt As Vector2D
        
        ''' <summary>
        ''' The zoom level as x. It is Nothing when the device reports only pan and tilt.
        ''' </summary>
        Public Zoom As Vector1D
    End Class
    
    ''' <summary>
    ''' A two-dimensional PTZ coordinate read from attributes. Neither axis has a Specified flag, so
    ''' a missing x or y reads as 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Vector2D

        ''' <summary>
        ''' The pan value. If the attribute is missing this stays 0, which is the same as a real pan
        ''' of 0.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public x As Single
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public y As Single
        
        ''' <summary>
        ''' The URI of the coordinate space, kept as a string. It decides how x and y are scaled;
        ''' for example, a normalized space and a degree space give different meanings to the same x
        ''' of 0.5.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")>  _
        Public space As String
    End Class
    
    ''' <summary>
    ''' A one-dimensional PTZ coordinate, used for zoom. A missing x reads as 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Vector1D

        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public x As Single
        
        ''' <summary>
        ''' The coordinate space of the zoom value, kept as unparsed text.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")>  _
        Public space As String
    End Class
    
    ''' <summary>
    ''' The movement state of each axis group. A Specified flag tells whether the device sent that
    ''' group.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class PTZMoveStatus

        ''' <summary>
        ''' Because IDLE is the first enum member and therefore 0, this field reads IDLE whenever
        ''' the element is missing. PanTiltSpecified is what distinguishes a reported idle state
        ''' from no report at all.
        ''' </summary>
        Public PanTilt As MoveStatus
        
        ''' <summary>
        ''' Set by XmlSerializer only when a PanTilt element was read. When serializing, PanTilt is
        ''' written only if this is True.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public PanTiltSpecified As Boolean
        
        ''' <summary>
        ''' The zoom state. When ZoomSpecified is False it reads as IDLE, as with PanTilt.
        ''' </summary>
        Public Zoom As MoveStatus
        
        ''' <summary>
        ''' True only when the Zoom element was present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public ZoomSpecified As Boolean
    End Class
    
    ''' <summary>
    ''' The movement states as they appear in the XML text. The text must match a member name
    ''' exactly, case included; any other value, such as "Moving", makes deserialization throw.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Enum MoveStatus
        
        ''' <summary>
        ''' Value 0, which is also what an unset MoveStatus field holds.
        ''' </summary>
        IDLE
        
        MOVING
        
        UNKNOWN
    End Enum
    
    ''' <summary>
    ''' The field of view as two attributes with no Specified flags. A missing angle therefore reads
    ''' as 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class FieldOfView

        ''' <summary>
        ''' The horizontal angle. A value of 0 may mean either "not reported" or an actual 0.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public hfov As Single
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public vfov As Single
    End Class
    
    ''' <summary>
    ''' The video analytics section of a stream: frames of detected objects, plus extensions.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="VideoAnalyticsStream", [Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class VideoAnalyticsStream1

        ''' <summary>
        ''' Items hold Frame and VideoAnalyticsStreamExtension objects in document order, with
        ''' XmlElement for any other child. A section can carry several frames, so each item must be
        ''' type-tested rather than assumed to be a Frame.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute(),  _
         System.Xml.Serialization.XmlElementAttribute("Extension", GetType(VideoAnalyticsStreamExtension)),  _
         System.Xml.Serialization.XmlElementAttribute("Frame", GetType(Frame))>  _
        Public Items() As Object
    End Class
    
    ''' <summary>
    ''' The extension of the video analytics section. It holds raw elements only.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class VideoAnalyticsStreamExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' One analysed video frame: its time, the objects found, an optional transformation of their
    ''' coordinates, optional PTZ state and scene image. The timestamp, colour space and source are
    ''' attributes; everything else is a child element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Frame

        ''' <summary>
        ''' The camera position when this frame was analysed. It is Nothing when the frame carries
        ''' none.
        ''' </summary>
        Public PTZStatus As PTZStatus
        
        ''' <summary>
        ''' A frame-wide coordinate transformation that applies to the object shapes. Nothing in
        ''' these types applies it, so a reader of the coordinates must take it into account itself.
        ''' </summary>
        Public Transformation As Transformation
        
        ''' <summary>
        ''' Every Object element of the frame, in document order, without a wrapping element. It is
        ''' Nothing for a frame with no objects, which is the normal case for an empty scene.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Object")>  _
        Public [Object]() As [Object]
        
        ''' <summary>
        ''' Renames, splits and merges of object ids within this frame, read into the shown
        ''' ObjectTree field.
        ''' </summary>
        Public ObjectTree As ObjectTree
        
        ''' <summary>
        ''' The frame's extension. Motion-in-cells data is reached through it.
        ''' </summary>
        Public Extension As FrameExtension
        
        ''' <summary>
        ''' A reference to a scene image, kept as a string. The image itself is not fetched here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")>  _
        Public SceneImageRef As String
        
        ''' <summary>
        ''' The scene image embedded as base64 text, decoded by the serializer into raw bytes. It is
        ''' Nothing when the frame has no embedded image.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
        Public SceneImage() As Byte
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' The frame time from the UtcTime attribute. Invalid dateTime text makes the whole
        ''' document fail to deserialize, and a missing attribute leaves the default Date value.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public UtcTime As Date
        
        ''' <summary>
        ''' The colour space that the object colours of this frame refer to, as the text of the
        ''' attribute.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Colorspace As String
        
        ''' <summary>
        ''' The source the frame was analysed from, as an unparsed string.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Source As String
        
        ''' <summary>
        ''' Attributes of the frame element that no field names.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A translation and a scale applied to coordinates. Both parts are optional, and each of their
    ''' axes is optional as well.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Transformation

        ''' <summary>
        ''' The offset to add. It is Nothing when the device sends only a scale.
        ''' </summary>
        Public Translate As Vector
        
        ''' <summary>
        ''' The scale factor. When an axis is missing its value is 0, so a caller must check the
        ''' Specified flags before multiplying, or every coordinate would collapse to 0.
        ''' </summary>
        Public Scale As Vector
        
        Public Extension As TransformationExtension
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A point or factor with optional x and y attributes. Each value has a flag that records
    ''' whether the attribute was present.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Vector

        ''' <summary>
        ''' The x value. When the attribute is absent it stays 0 and xSpecified stays False.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public x As Single
        
        ''' <summary>
        ''' Set only when the x attribute was read. When serializing, x is written only if this is
        ''' True.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public xSpecified As Boolean
        
        ''' <summary>
        ''' The y value, with the same rule as x.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public y As Single
        
        ''' <summary>
        ''' True only when the y attribute was present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public ySpecified As Boolean
    End Class
    
    ''' <summary>
    ''' Extension of a transformation. It holds raw elements only.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class TransformationExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' One detected object. Its id attributes come from the ObjectId base class, so ObjectId1 and
    ''' UUID are read from this same element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class [Object]
        Inherits ObjectId
        
        ''' <summary>
        ''' What the object looks like: shape, colour, class and other attributes. It is Nothing
        ''' when the frame reports only the object's id.
        ''' </summary>
        Public Appearance As Appearance
        
        ''' <summary>
        ''' How the object behaves, such as whether it was removed, is idle, or its speed and
        ''' direction.
        ''' </summary>
        Public Behaviour As Behaviour
        
        ''' <summary>
        ''' The object's extension, holding raw elements.
        ''' </summary>
        Public Extension As ObjectExtension
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' The id of a parent object as text, since an XML integer has no upper bound. It must be
        ''' parsed before it can be compared with numeric ids.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>  _
        Public Parent As String
        
        ''' <summary>
        ''' The parent's UUID as a plain string. It is Nothing when the object has no parent.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public ParentUUID As String
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The visible description of an object. Every part is optional and is Nothing when absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Appearance

        ''' <summary>
        ''' A transformation that applies to this object's coordinates only, in addition to any
        ''' transformation set on the frame.
        ''' </summary>
        Public Transformation As Transformation
        
        ''' <summary>
        ''' The object's position: bounding box, centre and outline polygons.
        ''' </summary>
        Public Shape As ShapeDescriptor
        
        ''' <summary>
        ''' The dominant colours of the object, in the colour space given on the frame or on each
        ''' colour.
        ''' </summary>
        Public Color As ColorDescriptor
        
        ''' <summary>
        ''' The class of the object. The older candidate list and the newer free-text types may both
        ''' be filled.
        ''' </summary>
        Public [Class] As ClassDescriptor
        
        Public Extension As AppearanceExtension
        
        ''' <summary>
        ''' The position of the object on the map, as longitude, latitude and elevation.
        ''' </summary>
        Public GeoLocation As GeoLocation
        
        ''' <summary>
        ''' One entry per VehicleInfo element, repeated without a wrapper. The field is Nothing when
        ''' the object is not described as a vehicle.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("VehicleInfo")>  _
        Public VehicleInfo() As VehicleInfo
        
        ''' <summary>
        ''' The licence plate reading, if one is reported.
        ''' </summary>
        Public LicensePlateInfo As LicensePlateInfo
        
        ''' <summary>
        ''' A reference to an image of the object, kept as text and not fetched here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="anyURI")>  _
        Public ImageRef As String
        
        ''' <summary>
        ''' An image of the object embedded as base64 text and decoded into bytes by the serializer.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
        Public Image() As Byte
        
        ''' <summary>
        ''' A barcode read on the object, with its data and type.
        ''' </summary>
        Public BarcodeInfo As BarcodeInfo
        
        ''' <summary>
        ''' The object's direction as a spherical coordinate, read into the shown
        ''' SphericalCoordinate field.
        ''' </summary>
        Public SphericalCoordinate As SphericalCoordinate
        
        ''' <summary>
        ''' The labels of the object, one entry per Label element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Label")>  _
        Public Label() As LabelInfo
        
        ''' <summary>
        ''' Appearance children that no field names are collected here, including any newer
        ''' descriptors.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The geometry of an object: a box, a centre point, and any number of outline polygons.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ShapeDescriptor

        ''' <summary>
        ''' The object's bounding box. Its four edges each carry their own Specified flag.
        ''' </summary>
        Public BoundingBox As Rectangle
        
        ''' <summary>
        ''' The centre of gravity. If an axis is missing, its value is 0 and its Specified flag is
        ''' False.
        ''' </summary>
        Public CenterOfGravity As Vector
        
        ''' <summary>
        ''' Each Polygon element becomes one Polygon instance. Each instance holds its own list of
        ''' points.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Polygon")>  _
        Public Polygon() As Polygon
        
        Public Extension As ShapeDescriptorExtension
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A box given by its four edges as attributes, in the order the XML schema lists them. The
    ''' values are stored as sent, so top is not guaranteed to be above bottom in every coordinate
    ''' system.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Rectangle

        ''' <summary>
        ''' The bottom edge. Read it only when bottomSpecified is True, since a missing edge reads
        ''' as 0.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public bottom As Single
        
        ''' <summary>
        ''' True only when the bottom attribute was present. When serializing, the edge is written
        ''' only if this is set.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public bottomSpecified As Boolean
        
        ''' <summary>
        ''' The top edge, under the same Specified rule.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public top As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public topSpecified As Boolean
        
        ''' <summary>
        ''' The right edge. For example, a box sent with left 0.1 and right 0.4 has a width of 0.3
        ''' in the frame's coordinates.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public right As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public rightSpecified As Boolean
        
        ''' <summary>
        ''' The left edge, under the same Specified rule.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public left As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public leftSpecified As Boolean
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ShapeDescriptorExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' The colours of an object as weighted clusters.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ColorDescriptor

        ''' <summary>
        ''' Each ColorCluster element becomes one entry, in document order.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ColorCluster")>  _
        Public ColorCluster() As ColorDescriptorColorCluster
        
        ''' <summary>
        ''' Declared as Object with no type mapping, so the content of the extension arrives as an
        ''' untyped value, not as one of the classes in this file.
        ''' </summary>
        Public Extension As Object
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' One colour cluster. As an anonymous schema type it has no type name of its own in XML and
    ''' exists only inside ColorDescriptor.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ColorDescriptorColorCluster

        ''' <summary>
        ''' The colour of this cluster, as three components in its colour space.
        ''' </summary>
        Public Color As Color
        
        ''' <summary>
        ''' The share of this cluster among the object's colours. It is only meaningful when
        ''' WeightSpecified is True; otherwise it reads as 0.
        ''' </summary>
        Public Weight As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public WeightSpecified As Boolean
        
        ''' <summary>
        ''' The spread of the cluster around its colour. It is Nothing when not sent.
        ''' </summary>
        Public Covariance As ColorCovariance
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A colour as three components. The colour space and the likelihood are optional attributes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Color

        ''' <summary>
        ''' The first component, which always has a value, since it has no Specified flag. Its
        ''' meaning depends on Colorspace.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public X As Single
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Y As Single
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Z As Single
        
        ''' <summary>
        ''' The colour space URI as text. When it is Nothing, the frame's Colorspace attribute is
        ''' the one that applies.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")>  _
        Public Colorspace As String
        
        ''' <summary>
        ''' The confidence in this colour. Read it only when LikelihoodSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Likelihood As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public LikelihoodSpecified As Boolean
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The covariance of a colour cluster. The three variances have no Specified flag and read as 0
    ''' when missing; the three cross terms carry flags.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ColorCovariance

        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public XX As Single
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public YY As Single
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public ZZ As Single
        
        ''' <summary>
        ''' The XY cross term. It is read only when XYSpecified is True, so a missing term can be
        ''' told apart from a real 0.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public XY As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public XYSpecified As Boolean
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public XZ As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public XZSpecified As Boolean
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public YZ As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public YZSpecified As Boolean
        
        ''' <summary>
        ''' The colour space the covariance refers to, kept as text.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")>  _
        Public Colorspace As String
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The class of an object in two forms. ClassCandidate uses the fixed ClassType list, while
    ''' Type takes free text with a likelihood.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ClassDescriptor

        ''' <summary>
        ''' Each candidate class with its likelihood, one entry per ClassCandidate element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ClassCandidate")>  _
        Public ClassCandidate() As ClassCandidate
        
        Public Extension As ClassDescriptorExtension
        
        ''' <summary>
        ''' Free-text class names, one per Type element. Each carries the name as text and an
        ''' optional likelihood.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Type")>  _
        Public Type() As StringLikelihood
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' One candidate class from the fixed list.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ClassCandidate

        ''' <summary>
        ''' The enum text must match a ClassType member name. An unlisted word makes deserialization
        ''' throw.
        ''' </summary>
        Public Type As ClassType
        
        ''' <summary>
        ''' The likelihood of the candidate. It has no Specified flag, so a missing value reads as
        ''' 0.
        ''' </summary>
        Public Likelihood As Single
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' The fixed class names. In XML, the text "Vehicle" matches no member and throws, while
    ''' "Vehical" deserializes to Vehicle.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Enum ClassType
        
        ''' <summary>
        ''' Value 0, which is what an unset ClassType field holds.
        ''' </summary>
        Animal
        
        Face
        
        Human
        
        <System.Xml.Serialization.XmlEnumAttribute("Vehical")>  _
        Vehicle
        
        Other
    End Enum
    
    ''' <summary>
    ''' Extension of a class descriptor. It carries the free-form other types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ClassDescriptorExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' Each OtherTypes element becomes one entry, giving class names outside the fixed list.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("OtherTypes")>  _
        Public OtherTypes() As OtherType
    End Class
    
    ''' <summary>
    ''' A class name outside the fixed list, as an element text with its likelihood.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class OtherType

        Public Type As String
        
        ''' <summary>
        ''' The likelihood of this type. A missing value reads as 0.
        ''' </summary>
        Public Likelihood As Single
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A string value with an optional likelihood. It is used for class types, vehicle and plate
    ''' details and barcodes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class StringLikelihood

        ''' <summary>
        ''' The confidence attribute. It is valid only when LikelihoodSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Likelihood As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public LikelihoodSpecified As Boolean
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
        
        ''' <summary>
        ''' The value itself, taken from the element's text unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Value As String
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class AppearanceExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' A geographic position as optional attributes. Each has a Specified flag, because 0 is a
    ''' valid longitude, latitude and elevation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class GeoLocation

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' The longitude as a Double. Check lonSpecified first, since 0 is both a real meridian and
        ''' the default for a missing value.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public lon As Double
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public lonSpecified As Boolean
        
        ''' <summary>
        ''' The latitude as a Double, under the same rule as lon.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public lat As Double
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public latSpecified As Boolean
        
        ''' <summary>
        ''' The elevation as a Single, meaningful only when elevationSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public elevation As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public elevationSpecified As Boolean
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A vehicle description. Each part is a string with an optional likelihood, except the colour,
    ''' which is a full colour descriptor.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class VehicleInfo

        Public Type As StringLikelihood
        
        Public Brand As StringLikelihood
        
        Public Model As StringLikelihood
        
        ''' <summary>
        ''' The vehicle colour as clusters, separate from the object's general Appearance.Color.
        ''' </summary>
        Public Color As ColorDescriptor
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A licence plate reading, with each field as text and an optional likelihood.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class LicensePlateInfo

        ''' <summary>
        ''' The plate text exactly as read. Any normalization is left to the reader.
        ''' </summary>
        Public PlateNumber As StringLikelihood
        
        Public PlateType As StringLikelihood
        
        Public CountryCode As StringLikelihood
        
        Public IssuingEntity As StringLikelihood
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A barcode found on an object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class BarcodeInfo

        Public Data As StringLikelihood
        
        Public Type As StringLikelihood
        
        ''' <summary>
        ''' The barcode's pixels-per-module value, valid only when PPMSpecified is True.
        ''' </summary>
        Public PPM As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public PPMSpecified As Boolean
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' A label given to the object by a naming authority.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class LabelInfo

        ''' <summary>
        ''' The authority that issued the label, as text.
        ''' </summary>
        Public Authority As String
        
        ''' <summary>
        ''' The label id within that authority, as text.
        ''' </summary>
        Public ID As String
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' The likelihood of the label, valid only when LikelihoodSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Likelihood As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public LikelihoodSpecified As Boolean
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The behaviour of an object. Removal and idleness are marked by the presence of an element,
    ''' not by a value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Behaviour

        ''' <summary>
        ''' Not Nothing exactly when a Removed element was present, even an empty one. A caller
        ''' tests the field for Nothing to learn whether the object left the scene.
        ''' </summary>
        Public Removed As BehaviourRemoved
        
        ''' <summary>
        ''' Not Nothing when an Idle element was present. It is tested the same way as Removed.
        ''' </summary>
        Public Idle As BehaviourIdle
        
        Public Extension As BehaviourExtension
        
        ''' <summary>
        ''' The speed of the object. It is meaningful only when SpeedSpecified is True; otherwise it
        ''' reads as 0, which would look like a stopped object.
        ''' </summary>
        Public Speed As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public SpeedSpecified As Boolean
        
        ''' <summary>
        ''' The object's heading as roll, pitch and yaw.
        ''' </summary>
        Public Direction As GeoOrientation
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The marker of a removed object. Only its presence matters; any content goes to Any.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class BehaviourRemoved

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' The marker of an idle object, read like BehaviourRemoved.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class BehaviourIdle

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class BehaviourExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' An orientation given as three optional angles. Each angle has a Specified flag, because 0 is
    ''' a real angle.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class GeoOrientation

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' Roll, valid only when rollSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public roll As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public rollSpecified As Boolean
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public pitch As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public pitchSpecified As Boolean
        
        ''' <summary>
        ''' Yaw, which for a heading is the usual angle of travel. It is valid only when
        ''' yawSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public yaw As Single
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public yawSpecified As Boolean
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ObjectExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' The identity of an object, used both on Object and in the object tree operations. XmlInclude
    ''' lets the serializer accept or write an Object wherever an ObjectId is declared, marked with
    ''' xsi:type.
    ''' </summary>
    <System.Xml.Serialization.XmlIncludeAttribute(GetType([Object])),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ObjectId

        ''' <summary>
        ''' Read from the attribute named ObjectId. The value is kept as text, because an XML
        ''' integer may exceed Int64; parse it before using it as a number.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute("ObjectId", DataType:="integer")>  _
        Public ObjectId1 As String
        
        ''' <summary>
        ''' The object's UUID as an unparsed string. It is Nothing when the device identifies
        ''' objects only by number.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public UUID As String
    End Class
    
    ''' <summary>
    ''' A change of object id within one frame. The old id in from becomes the new id in to, and any
    ''' state kept under the old id has to move to the new one.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Rename

        ''' <summary>
        ''' The id before the rename.
        ''' </summary>
        Public from As ObjectId
        
        ''' <summary>
        ''' The id after the rename.
        ''' </summary>
        Public [to] As ObjectId
    End Class
    
    ''' <summary>
    ''' One object becoming several. The from id ends, and each id listed in to continues from it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Split

        Public from As ObjectId
        
        ''' <summary>
        ''' Each to element becomes one entry, in document order, naming the objects the source
        ''' split into.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("to")>  _
        Public [to]() As ObjectId
    End Class
    
    ''' <summary>
    ''' Several objects becoming one. Every id in from ends, and they continue under the single to
    ''' id.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class Merge

        ''' <summary>
        ''' Each from element becomes one entry, naming the objects that merged.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("from")>  _
        Public from() As ObjectId
        
        ''' <summary>
        ''' The id under which the merged objects continue.
        ''' </summary>
        Public [to] As ObjectId
    End Class
    
    ''' <summary>
    ''' Extension of the object tree. It holds raw elements only.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ObjectTreeExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' Extension of a frame. It carries motion-in-cells data and a further nested extension.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class FrameExtension

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' The cell motion data of the frame, read into the shown MotionInCells field. It is
        ''' Nothing when the frame has none.
        ''' </summary>
        Public MotionInCells As MotionInCells
        
        Public Extension As FrameExtension2
    End Class
    
    ''' <summary>
    ''' The second-level frame extension. It holds raw elements only.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class FrameExtension2

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
    End Class
    
    ''' <summary>
    ''' A query expression in a notification topic namespace. Its content can be text, elements, or
    ''' both.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(TypeName:="QueryExpressionType", [Namespace]:="http://docs.oasis-open.org/wsn/t-1")>  _
    Public Class QueryExpressionType1

        ''' <summary>
        ''' Text and element children are both kept, as DOM nodes in document order, because the
        ''' expression's syntax depends on its dialect.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute(),  _
         System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlNode
        
        ''' <summary>
        ''' The dialect URI that decides how to read the expression, kept as text.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")>  _
        Public Dialect As String
    End Class
    
    ''' <summary>
    ''' A base for topic-related types that adds documentation and open attributes. XmlInclude lets
    ''' the serializer recognize the derived TopicType wherever this base is declared.
    ''' </summary>
    <System.Xml.Serialization.XmlIncludeAttribute(GetType(TopicType)),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/t-1")>  _
    Public MustInherit Class ExtensibleDocumented

        ''' <summary>
        ''' An optional documentation element with mixed text and element content.
        ''' </summary>
        Public documentation As Documentation
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' Free-form documentation whose text and element children are kept as DOM nodes in order.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/t-1")>  _
    Public Class Documentation

        <System.Xml.Serialization.XmlTextAttribute(),  _
         System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlNode
    End Class
    
    ''' <summary>
    ''' The reference parameters of an endpoint. Every child and attribute is kept raw.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2005/08/addressing")>  _
    Public Class ReferenceParametersType

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The metadata of an endpoint, kept entirely as raw elements and attributes. XmlRoot names its
    ''' element Metadata when the type is serialized on its own.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2005/08/addressing"),  _
     System.Xml.Serialization.XmlRootAttribute("Metadata", [Namespace]:="http://www.w3.org/2005/08/addressing", IsNullable:=false)>  _
    Public Class MetadataType

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' The error code part of a fault, given as text with a dialect that tells how to interpret the
    ''' code.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://docs.oasis-open.org/wsrf/bf-2")>  _
    Public Class BaseFaultTypeErrorCode

        ''' <summary>
        ''' The URI naming the vocabulary of the code, kept as text.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")>  _
        Public dialect As String
        
        ''' <summary>
        ''' The text nodes of the element, collected into an array. A code split by child nodes
        ''' arrives as several strings and should be joined to get the whole code.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Text() As String
    End Class
    
    ''' <summary>
    ''' A human-readable fault description with its language.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://docs.oasis-open.org/wsrf/bf-2")>  _
    Public Class BaseFaultTypeDescription

        ''' <summary>
        ''' The xml:lang attribute. It is qualified with the XML namespace, so an unprefixed lang
        ''' attribute is not matched.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Qualified, [Namespace]:="http://www.w3.org/XML/1998/namespace")>  _
        Public lang As String
        
        ''' <summary>
        ''' The description text, unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Value As String
    End Class
    
    ''' <summary>
    ''' A failed subscription fault. This class and the others that only inherit BaseFaultType add
    ''' no fields, so they differ only in the root element name they read and write.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("SubscribeCreationFailedFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class SubscribeCreationFailedFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("InvalidFilterFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class InvalidFilterFaultType
        Inherits BaseFaultType

        ''' <summary>
        ''' Each UnknownFilter element becomes a qualified name, resolved against the namespace
        ''' prefixes in scope at that element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("UnknownFilter")>  _
        Public UnknownFilter() As System.Xml.XmlQualifiedName
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("TopicExpressionDialectUnknownFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class TopicExpressionDialectUnknownFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("InvalidTopicExpressionFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class InvalidTopicExpressionFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("TopicNotSupportedFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class TopicNotSupportedFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("MultipleTopicsSpecifiedFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class MultipleTopicsSpecifiedFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("InvalidProducerPropertiesExpressionFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class InvalidProducerPropertiesExpressionFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("InvalidMessageContentExpressionFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class InvalidMessageContentExpressionFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("UnrecognizedPolicyRequestFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class UnrecognizedPolicyRequestFaultType
        Inherits BaseFaultType

        ''' <summary>
        ''' The policies the receiver did not recognize, as qualified names resolved from their
        ''' prefixes.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("UnrecognizedPolicy")>  _
        Public UnrecognizedPolicy() As System.Xml.XmlQualifiedName
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("UnsupportedPolicyRequestFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class UnsupportedPolicyRequestFaultType
        Inherits BaseFaultType

        ''' <summary>
        ''' The policies the receiver recognized but does not support, as qualified names.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("UnsupportedPolicy")>  _
        Public UnsupportedPolicy() As System.Xml.XmlQualifiedName
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("NotifyMessageNotSupportedFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class NotifyMessageNotSupportedFaultType
        Inherits BaseFaultType
    End Class
    
    ''' <summary>
    ''' A fault for a rejected initial termination time, stating the range that would have been
    ''' accepted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("UnacceptableInitialTerminationTimeFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class UnacceptableInitialTerminationTimeFaultType
        Inherits BaseFaultType

        ''' <summary>
        ''' The earliest acceptable time. It has no Specified flag, so it always reads as a Date,
        ''' with the default value when absent.
        ''' </summary>
        Public MinimumTime As Date
        
        ''' <summary>
        ''' The latest acceptable time. It is meaningful only when MaximumTimeSpecified is True,
        ''' since an open-ended range sends no maximum.
        ''' </summary>
        Public MaximumTime As Date
        
        ''' <summary>
        ''' True only when a MaximumTime element was read.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public MaximumTimeSpecified As Boolean
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("NoCurrentMessageOnTopicFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class NoCurrentMessageOnTopicFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("UnableToGetMessagesFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class UnableToGetMessagesFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("UnableToDestroyPullPointFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class UnableToDestroyPullPointFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("UnableToCreatePullPointFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class UnableToCreatePullPointFaultType
        Inherits BaseFaultType
    End Class
    
    ''' <summary>
    ''' A fault for a rejected termination time on renewal, with the same range fields as the
    ''' initial-time fault.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("UnacceptableTerminationTimeFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class UnacceptableTerminationTimeFaultType
        Inherits BaseFaultType

        ''' <summary>
        ''' The earliest acceptable time, always present as a Date.
        ''' </summary>
        Public MinimumTime As Date
        
        ''' <summary>
        ''' The latest acceptable time, to be used only when MaximumTimeSpecified is True.
        ''' </summary>
        Public MaximumTime As Date
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public MaximumTimeSpecified As Boolean
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("UnableToDestroySubscriptionFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class UnableToDestroySubscriptionFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("PauseFailedFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class PauseFailedFaultType
        Inherits BaseFaultType
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("ResumeFailedFault", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class ResumeFailedFaultType
        Inherits BaseFaultType
    End Class
    
    ''' <summary>
    ''' An outline as an ordered list of points. XmlRoot gives no name, so when the type is
    ''' serialized on its own its element takes the class name Polygon.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.onvif.org/ver10/schema", IsNullable:=false)>  _
    Public Class Polygon

        ''' <summary>
        ''' Each Point element becomes one Vector, in document order, and the order defines the
        ''' outline. The array is Nothing for a polygon with no points, and any point may lack an x
        ''' or y, as its Specified flags show.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Point")>  _
        Public Point() As Vector
    End Class
    
    ''' <summary>
    ''' Names the kinds of child a choice between a metadata stream's sections can hold.
    ''' IncludeInSchema set to False keeps this enum out of any schema exported from these types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "0.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema", IncludeInSchema:=false)>  _
    Public Enum ItemsChoiceType
        
        ''' <summary>
        ''' The serialized name of this member is "##any:", the form XmlSerializer uses for a choice
        ''' item that is an arbitrary element.
        ''' </summary>
        <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
        Item
        
        [Event]
        
        Extension
        
        PTZ
        
        VideoAnalytics
    End Enum
End Namespace
