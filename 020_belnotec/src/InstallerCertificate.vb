' Holds the six text values of an installer certificate (name, id number, support phone and URL,
' logo and signature) as a type that XmlSerializer can write and read. The attributes make the
' class an anonymous-type root element in a fixed schema namespace. Each property reads and writes
' only its own private field.
Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' With no ElementName given, the root element takes the class name, and IsNullable False means a
''' Nothing root is not written as a nil element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nortevio.net/cInstallerSchema.xsd"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.nortevio.net/cInstallerSchema.xsd", IsNullable:=False)> _
Public Class InstallerCertificate

    Private nameField As String

    Private idnumberField As String

    Private supportphoneField As String

    Private supporturlField As String

    Private logoField As String

    ''' <summary>
    ''' The signature is kept as plain text, and nothing in this class checks it against the other
    ''' fields.
    ''' </summary>
    Private signatureField As String

    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = Value
        End Set
    End Property

    Public Property idnumber() As String
        Get
            Return Me.idnumberField
        End Get
        Set
            Me.idnumberField = Value
        End Set
    End Property

    Public Property supportphone() As String
        Get
            Return Me.supportphoneField
        End Get
        Set
            Me.supportphoneField = Value
        End Set
    End Property

    Public Property supporturl() As String
        Get
            Return Me.supporturlField
        End Get
        Set
            Me.supporturlField = Value
        End Set
    End Property

    Public Property logo() As String
        Get
            Return Me.logoField
        End Get
        Set
            Me.logoField = Value
        End Set
    End Property

    Public Property signature() As String
        Get
            Return Me.signatureField
        End Get
        Set
            Me.signatureField = Value
        End Set
    End Property
End Class
