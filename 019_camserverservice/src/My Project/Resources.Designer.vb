'------------------------------------------------------------------------------
' Strongly typed access to Resources.resx, in the form Visual Studio writes for a Visual Basic
' project (the SDK build does not generate it).
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("camserver_service.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property dlna_ateaslargejpg() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("dlna_ateaslargejpg", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property dlna_ateaslargepng() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("dlna_ateaslargepng", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property dlna_ateassmalljpg() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("dlna_ateassmalljpg", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property dlna_ateassmallpng() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("dlna_ateassmallpng", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to the file Resources/dlna_connectionmanager.xml.
        '''</summary>
        Friend ReadOnly Property dlna_connectionmanager() As String
            Get
                Return ResourceManager.GetString("dlna_connectionmanager", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to the file Resources/dlna_contentdirectory.xml.
        '''</summary>
        Friend ReadOnly Property dlna_contentdirectory() As String
            Get
                Return ResourceManager.GetString("dlna_contentdirectory", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to the file Resources/dlna_description.xml.
        '''</summary>
        Friend ReadOnly Property dlna_description() As String
            Get
                Return ResourceManager.GetString("dlna_description", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to the file Resources/dlna_msmediareceiverregistrar.xml.
        '''</summary>
        Friend ReadOnly Property dlna_msmediareceiverregistrar() As String
            Get
                Return ResourceManager.GetString("dlna_msmediareceiverregistrar", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to the file Resources/dlna_x_featurelist.xml.
        '''</summary>
        Friend ReadOnly Property dlna_x_featurelist() As String
            Get
                Return ResourceManager.GetString("dlna_x_featurelist", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
