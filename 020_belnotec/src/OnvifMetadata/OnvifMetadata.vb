' Maps XML from the ONVIF metadata schema, the OASIS WS-Topics schema and the OASIS WS-BaseFaults
' schema onto plain public fields that XmlSerializer reads and writes. The classes have no
' methods, so all behaviour comes from the serialization attributes. Value-type attributes are
' paired with Specified flags or default values that decide whether they are written at all.
' Arrays typed XmlElement and XmlAttribute keep unknown extension content so that it survives a
' read and a later write.
Option Strict Off
Option Explicit On

Namespace OnvifMetadata
    
    ''' <summary>
    ''' A point given by distance and two angles, each an optional float attribute.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class SphericalCoordinate
        
        ''' <summary>
        ''' XmlAnyElement collects every child element not bound to another member, so extension
        ''' elements come back out unchanged when the object is serialized again.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Distance As Single
        
        ''' <summary>
        ''' XmlSerializer writes Distance only when this flag is True, and on read sets it True only
        ''' if the attribute was present, so Distance = 0 with the flag False means absent, not
        ''' zero.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public DistanceSpecified As Boolean
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public ElevationAngle As Single
        
        ''' <summary>
        ''' Works the same way for ElevationAngle as DistanceSpecified does for Distance.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public ElevationAngleSpecified As Boolean
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public AzimuthAngle As Single
        
        ''' <summary>
        ''' Works the same way for AzimuthAngle.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public AzimuthAngleSpecified As Boolean
    End Class
    
    ''' <summary>
    ''' Each array below maps to repeated sibling elements with no wrapper, written in field
    ''' declaration order: all Rename elements first, then Split, Merge and Delete.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class ObjectTree
        
        <System.Xml.Serialization.XmlElementAttribute("Rename")>  _
        Public Rename() As Rename
        
        <System.Xml.Serialization.XmlElementAttribute("Split")>  _
        Public Split() As Split
        
        <System.Xml.Serialization.XmlElementAttribute("Merge")>  _
        Public Merge() As Merge
        
        ''' <summary>
        ''' Delete elements carry the ObjectId type, so the element name and the type name differ
        ''' here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Delete")>  _
        Public Delete() As ObjectId
        
        Public Extension As ObjectTreeExtension
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' Keeps attributes on this element that no field matches.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class MotionInCells
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' The schema integer type binds to String, so the serializer passes the text through and
        ''' nothing here checks that it is numeric.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>  _
        Public Columns As String
        
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>  _
        Public Rows As String
        
        ''' <summary>
        ''' Serialized as base64 text inside a single attribute; nothing here ties its length to
        ''' Columns or Rows.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="base64Binary")>  _
        Public Cells() As Byte
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
    ''' <summary>
    ''' One node of a topic tree whose nested topics are again TopicType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/t-1")>  _
    Public Class TopicType
        Inherits ExtensibleDocumented
        
        Public MessagePattern As QueryExpressionType1
        
        ''' <summary>
        ''' Recursion through this array lets a topic tree have any depth; Nothing means a leaf.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Topic")>  _
        Public Topic() As TopicType
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="NCName")>  _
        Public name As String
        
        ''' <summary>
        ''' An array on an attribute is written as one whitespace-separated list of qualified names.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public messageTypes() As System.Xml.XmlQualifiedName
        
        ''' <summary>
        ''' Because DefaultValue matches the initializer, a False value is omitted on write, and a
        ''' missing attribute leaves it False on read.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute(False)> _
        Public final As Boolean = False
    End Class
    
    ''' <summary>
    ''' Every XmlInclude here lets a field typed BaseFaultType carry one of these subclasses through
    ''' xsi:type. A new fault subclass needs its own XmlInclude, or serializing it through the base
    ''' type fails. XmlRoot names the element used when a fault is the document root.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ResumeFailedFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(PauseFailedFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(UnableToDestroySubscriptionFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(UnacceptableTerminationTimeFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(UnableToCreatePullPointFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(UnableToDestroyPullPointFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(UnableToGetMessagesFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NoCurrentMessageOnTopicFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(UnacceptableInitialTerminationTimeFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(NotifyMessageNotSupportedFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(UnsupportedPolicyRequestFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(UnrecognizedPolicyRequestFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(InvalidMessageContentExpressionFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(InvalidProducerPropertiesExpressionFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MultipleTopicsSpecifiedFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(TopicNotSupportedFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(InvalidTopicExpressionFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(TopicExpressionDialectUnknownFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(InvalidFilterFaultType)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SubscribeCreationFailedFaultType)),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsrf/bf-2"),  _
     System.Xml.Serialization.XmlRootAttribute("BaseFault", [Namespace]:="http://docs.oasis-open.org/wsrf/bf-2", IsNullable:=False)>  _
    Public Class BaseFaultType
        
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        ''' <summary>
        ''' With no Specified flag, Timestamp is always written, so an unset instance writes the
        ''' Date default rather than leaving the element out.
        ''' </summary>
        Public Timestamp As Date
        
        Public Originator As EndpointReferenceType
        
        Public ErrorCode As BaseFaultTypeErrorCode
        
        ''' <summary>
        ''' Maps to zero or more Description elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Description")>  _
        Public Description() As BaseFaultTypeDescription
        
        ''' <summary>
        ''' Held as an untyped XmlElement, so callers read the cause as raw XML.
        ''' </summary>
        Public FaultCause As System.Xml.XmlElement
        
        ''' <summary>
        ''' Keeps attributes of the fault that no field matches.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
    
End Namespace
