''' <summary>
''' Carries a backup record of five strings (type, version, system, configuration and signature) for
''' XML serialization in the backup schema's namespace, with the class as an anonymous-type root
''' element. Each public property reads and writes its private field directly, so XmlSerializer
''' writes every property as a child element of the same name and fills them back on reading. No
''' value is checked or converted here.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
 Global.System.SerializableAttribute(), _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
 Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nortevio.net/cBackupSchema.xsd"), _
 Global.System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.nortevio.net/cBackupSchema.xsd", IsNullable:=False)> _
Public Class cConfiguration

    private typeField As String

    private versionField As String

    private systemField As String

    private configurationField As String

    private signatureField As String

    Public Property type() As String
        Get
            Return Me.typeField
        End Get
        Set
            Me.typeField = value
        End Set
    End Property

    Public Property version() As String
        Get
            Return Me.versionField
        End Get
        Set
            Me.versionField = value
        End Set
    End Property

    Public Property system() As String
        Get
            Return Me.systemField
        End Get
        Set
            Me.systemField = value
        End Set
    End Property

    Public Property configuration() As String
        Get
            Return Me.configurationField
        End Get
        Set
            Me.configurationField = value
        End Set
    End Property

    Public Property signature() As String
        Get
            Return Me.signatureField
        End Get
        Set
            Me.signatureField = value
        End Set
    End Property
End Class
