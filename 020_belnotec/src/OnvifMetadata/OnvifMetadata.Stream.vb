' Maps XML metadata documents to objects through XmlSerializer. MetadataStream is a root element
' whose children are read into a list of mixed types, with each entry tagged by its element name.
' LocationEntity groups four location and orientation parts with a few attribute flags.
' TopicExpressionType keeps its content as raw nodes beside a Dialect attribute. Optional numeric
' and Boolean attributes are paired with a ...Specified flag, which the serializer sets when
' reading and checks before writing. Unrecognised attributes and elements are held in the AnyAttr
' and Any arrays, so they are written back out again.
Namespace OnvifMetadata

    ''' <summary>
    ''' Can be read or written as a document root named TopicExpression, and its body is never
    ''' parsed into typed fields, so any code that needs the topic must walk Any itself.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://docs.oasis-open.org/wsn/b-2"),  _
     System.Xml.Serialization.XmlRootAttribute("TopicExpression", [Namespace]:="http://docs.oasis-open.org/wsn/b-2", IsNullable:=false)>  _
    Public Class TopicExpressionType

        ''' <summary>
        ''' Accepting both text and any element keeps mixed content in document order: a plain topic
        ''' string arrives as a text node, while nested markup arrives as element nodes.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute(),  _
         System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlNode

        ''' <summary>
        ''' The serializer omits this attribute when it is Nothing, so an expression without a
        ''' dialect simply has no Dialect attribute.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")>  _
        Public Dialect As String

        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class

    ''' <summary>
    ''' Each of the four child parts is written only when it is not Nothing, and after reading, a
    ''' part absent from the XML stays Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class LocationEntity

        Public GeoLocation As GeoLocation

        Public GeoOrientation As GeoOrientation

        Public LocalLocation As LocalLocation

        Public LocalOrientation As LocalOrientation

        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Entity As String

        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Token As String

        ''' <summary>
        ''' Fixed is written only while FixedSpecified is True, so False with the flag set is
        ''' emitted as false, while an unset flag leaves the attribute out entirely.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public [Fixed] As Boolean

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public FixedSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")>  _
        Public GeoSource As String

        ''' <summary>
        ''' Follows the same pairing: AutoGeo reaches the XML only when AutoGeoSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public AutoGeo As Boolean

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public AutoGeoSpecified As Boolean
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class LocalLocation

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement

        ''' <summary>
        ''' Setting x alone emits nothing, because xSpecified must also be True; on reading, a
        ''' missing x leaves 0 with the flag False, so only the flag separates zero from absent.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public x As Single

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public xSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public y As Single

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public ySpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public z As Single

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public zSpecified As Boolean

        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema")>  _
    Public Class LocalOrientation

        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement

        ''' <summary>
        ''' pan, tilt and roll each have their own flag, so any subset of the three can be written
        ''' or found missing.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public pan As Single

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public panSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public tilt As Single

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public tiltSpecified As Boolean

        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public roll As Single

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public rollSpecified As Boolean

        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.onvif.org/ver10/schema"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.onvif.org/ver10/schema", IsNullable:=false)>  _
    Public Class MetadataStream

        ''' <summary>
        ''' On reading, an Event, Extension, PTZ or VideoAnalytics child becomes an object of the
        ''' listed class, and any other child lands here as an XmlElement.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElementAttribute(),  _
         System.Xml.Serialization.XmlElementAttribute("Event", GetType(EventStream)),  _
         System.Xml.Serialization.XmlElementAttribute("Extension", GetType(MetadataStreamExtension)),  _
         System.Xml.Serialization.XmlElementAttribute("PTZ", GetType(PTZStream)),  _
         System.Xml.Serialization.XmlElementAttribute("VideoAnalytics", GetType(VideoAnalyticsStream1)),  _
         System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>  _
        Public Items() As Object

        ''' <summary>
        ''' Never present in the XML, this array names the element for each entry of Items at the
        ''' same index. The two arrays must match in length and order, so a PTZStream at Items(1)
        ''' needs the PTZ value at ItemsElementName(1).
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
         System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public ItemsElementName() As ItemsChoiceType

        ''' <summary>
        ''' Collects attributes on the root that no field claims, so they are written back
        ''' unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
End Namespace
