Option Explicit On
Option Strict Off

Namespace AKV

''' <summary>
''' Root report element for XmlSerializer. The four object properties carry no attribute, so each
''' becomes a child element, written in declaration order. ServerId, ProducerId and TimeStamp become
''' attributes of the root. Property names are used as XML names unchanged, so renaming a property
''' changes the XML it reads and writes. A child property left Nothing is left out of the output.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://akv.pcr.cz"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://akv.pcr.cz", IsNullable:=false)>  _
Public Class AkvReport
    
    ''' <summary>
    ''' Written as the Info child element, which carries CameraId, TimeStamp and GPS as attributes
    ''' of AkvReportInfo.
    ''' </summary>
    Private infoField As AkvReportInfo
    
    ''' <summary>
    ''' Written as the LicencePlate child element, whose content is entirely attributes of
    ''' AkvReportLicencePlate.
    ''' </summary>
    Private licencePlateField As AkvReportLicencePlate
    
    ''' <summary>
    ''' Image element whose Data text and optional TimeStamp come from ImageType.
    ''' </summary>
    Private imageLicencePlateField As ImageType
    
    ''' <summary>
    ''' Pairs a second image with an element of four integers through ImageWithLpCoordinatesType.
    ''' </summary>
    Private imageWithLPCoordinatesField As ImageWithLpCoordinatesType
    
    Private serverIdField As String
    
    Private producerIdField As String
    
    ''' <summary>
    ''' Date is a value type and has no Specified companion, so this attribute is always written; an
    ''' unset value goes out as Date.MinValue rather than being left out.
    ''' </summary>
    Private timeStampField As Date
    
    Public Property Info() As AkvReportInfo
        Get
            Return Me.infoField
        End Get
        Set
            Me.infoField = value
        End Set
    End Property
    
    Public Property LicencePlate() As AkvReportLicencePlate
        Get
            Return Me.licencePlateField
        End Get
        Set
            Me.licencePlateField = value
        End Set
    End Property
    
    Public Property ImageLicencePlate() As ImageType
        Get
            Return Me.imageLicencePlateField
        End Get
        Set
            Me.imageLicencePlateField = value
        End Set
    End Property
    
    Public Property ImageWithLPCoordinates() As ImageWithLpCoordinatesType
        Get
            Return Me.imageWithLPCoordinatesField
        End Get
        Set
            Me.imageWithLPCoordinatesField = value
        End Set
    End Property
    
    ''' <summary>
    ''' A string left Nothing is left out of the XML, while an empty string writes an empty
    ''' attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ServerId() As String
        Get
            Return Me.serverIdField
        End Get
        Set
            Me.serverIdField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ProducerId() As String
        Get
            Return Me.producerIdField
        End Get
        Set
            Me.producerIdField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Written as an xs:dateTime attribute; the DateTimeKind of the value decides whether a Z, a
    ''' zone offset or nothing follows the time.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TimeStamp() As Date
        Get
            Return Me.timeStampField
        End Get
        Set
            Me.timeStampField = value
        End Set
    End Property
End Class



''' <summary>
''' Type for the Info element; all three members are attributes, so Info serializes as an element
''' with no content.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://akv.pcr.cz")>  _
Public Class AkvReportInfo
    
    Private cameraIdField As String
    
    Private timeStampField As Date
    
    ''' <summary>
    ''' Kept as free text; no coordinate format is parsed or checked here.
    ''' </summary>
    Private gPSField As String
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CameraId() As String
        Get
            Return Me.cameraIdField
        End Get
        Set
            Me.cameraIdField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Always written, like the report TimeStamp, because there is no Specified flag; an unset
    ''' value is sent as Date.MinValue.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TimeStamp() As Date
        Get
            Return Me.timeStampField
        End Get
        Set
            Me.timeStampField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property GPS() As String
        Get
            Return Me.gPSField
        End Get
        Set
            Me.gPSField = value
        End Set
    End Property
End Class



''' <summary>
''' A named schema type (AnonymousType is not set), used for the Coordinates element of
''' ImageWithLpCoordinatesType. Its four integers are attributes and stay 0 when missing from the
''' XML that is read.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://akv.pcr.cz")>  _
Public Class CoordinatesType
    
    Private xField As Integer
    
    Private yField As Integer
    
    Private wField As Integer
    
    Private hField As Integer
    
    ''' <summary>
    ''' No name is given in the attribute, so the XML attribute names are exactly x, y, w and h, and
    ''' renaming these properties changes the wire format.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property x() As Integer
        Get
            Return Me.xField
        End Get
        Set
            Me.xField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property y() As Integer
        Get
            Return Me.yField
        End Get
        Set
            Me.yField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property w() As Integer
        Get
            Return Me.wField
        End Get
        Set
            Me.wField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property h() As Integer
        Get
            Return Me.hField
        End Get
        Set
            Me.hField = value
        End Set
    End Property
End Class



''' <summary>
''' Both members are child elements and are written in declaration order, Image first and then
''' Coordinates.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://akv.pcr.cz")>  _
Public Class ImageWithLpCoordinatesType
    
    Private imageField As ImageType
    
    Private coordinatesField As CoordinatesType
    
    Public Property Image() As ImageType
        Get
            Return Me.imageField
        End Get
        Set
            Me.imageField = value
        End Set
    End Property
    
    Public Property Coordinates() As CoordinatesType
        Get
            Return Me.coordinatesField
        End Get
        Set
            Me.coordinatesField = value
        End Set
    End Property
End Class



''' <summary>
''' Data is the element text. TimeStamp is an attribute that is written only when TimeStampSpecified
''' is True.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://akv.pcr.cz")>  _
Public Class ImageType
    
    ''' <summary>
    ''' Stored as a plain String; this class does no encoding or decoding of the image content.
    ''' </summary>
    Private dataField As String
    
    Private timeStampField As Date
	''' <summary>
	''' Backing flag for TimeStampSpecified. XmlSerializer pairs a Boolean named after a member plus
	''' "Specified" with that member.
	''' </summary>
	Private timeStampFieldSpecified As Boolean
    
    <System.Xml.Serialization.XmlElementAttribute()>  _
    Public Property Data() As String
        Get
            Return Me.dataField
        End Get
        Set
            Me.dataField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property TimeStamp() As Date
        Get
            Return Me.timeStampField
        End Get
        Set
            Me.timeStampField = value
        End Set
    End Property
    
    ''' <summary>
    ''' TimeStamp is written only while this is True, and reading sets it to True when the attribute
    ''' is present. After assigning TimeStamp, callers must set this flag as well, or the value is
    ''' dropped from the output. XmlIgnore keeps the flag itself out of the XML.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TimeStampSpecified() As Boolean
        Get
            Return Me.timeStampFieldSpecified
        End Get
        Set
            Me.timeStampFieldSpecified = value
        End Set
    End Property
End Class



''' <summary>
''' Licence plate element made up only of attributes: Value, Country and an optional MeanScore.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://akv.pcr.cz")>  _
Public Class AkvReportLicencePlate
    
    Private valueField As String
    
    Private countryField As String
    
    ''' <summary>
    ''' Short holds -32768 to 32767; a MeanScore attribute outside that range makes deserialization
    ''' fail.
    ''' </summary>
    Private meanScoreField As Short
	Private meanScoreFieldSpecified As Boolean
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Value() As String
        Get
            Return Me.valueField
        End Get
        Set
            Me.valueField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Country() As String
        Get
            Return Me.countryField
        End Get
        Set
            Me.countryField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MeanScore() As Short
        Get
            Return Me.meanScoreField
        End Get
        Set
            Me.meanScoreField = value
        End Set
    End Property
    
    ''' <summary>
    ''' MeanScore is written only when this is True. This lets a score of 0 be told apart from a
    ''' missing score.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property MeanScoreSpecified() As Boolean
        Get
            Return Me.meanScoreFieldSpecified
        End Get
        Set
            Me.meanScoreFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Separate root element describing a camera; it is serialized on its own, not inside AkvReport.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://akv.pcr.cz"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://akv.pcr.cz", IsNullable:=false)> _
Public Class Camera
    
    ''' <summary>
    ''' Because XmlElement names each item, the array is written as repeated AssociatedCameraId
    ''' elements directly under Camera, with no wrapping element; Nothing or an empty array writes
    ''' none.
    ''' </summary>
    Private associatedCameraIdField() As String
    
    Private cameraIdField As String
    
    ''' <summary>
    ''' An enum attribute is written as the member name; text that matches no member makes
    ''' deserialization fail.
    ''' </summary>
    Private typeField As typeEnum
    
    Private gPSField As String
    
    Private roadField As String
    
    Private directionField As String
    
    Private directionGPSField As String
    
    ''' <summary>
    ''' SByte limits Lane to -128 through 127; larger text fails deserialization.
    ''' </summary>
    Private laneField As SByte
	Private laneFieldSpecified As Boolean
    
    Private descriptionField As String
    
    <System.Xml.Serialization.XmlElementAttribute("AssociatedCameraId")>  _
    Public Property AssociatedCameraId() As String()
        Get
            Return Me.associatedCameraIdField
        End Get
        Set
            Me.associatedCameraIdField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property CameraId() As String
        Get
            Return Me.cameraIdField
        End Get
        Set
            Me.cameraIdField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Type() As typeEnum
        Get
            Return Me.typeField
        End Get
        Set
            Me.typeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property GPS() As String
        Get
            Return Me.gPSField
        End Get
        Set
            Me.gPSField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Road() As String
        Get
            Return Me.roadField
        End Get
        Set
            Me.roadField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Direction() As String
        Get
            Return Me.directionField
        End Get
        Set
            Me.directionField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property DirectionGPS() As String
        Get
            Return Me.directionGPSField
        End Get
        Set
            Me.directionGPSField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property Lane() As SByte
        Get
            Return Me.laneField
        End Get
        Set
            Me.laneField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Lane is written only when this is True, since 0 is a valid lane value and cannot itself mean
    ''' absent.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property LaneSpecified() As Boolean
        Get
            Return Me.laneFieldSpecified
        End Get
        Set
            Me.laneFieldSpecified = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Description() As String
        Get
            Return Me.descriptionField
        End Get
        Set
            Me.descriptionField = value
        End Set
    End Property
End Class
End Namespace
