''' <summary>
''' Base for motion stream parsers. It sets up the HTTP parser with a 10240-byte cache and routes
''' each chunk of the attached stream to motiondatacallback, which subclasses implement; replies to
''' executed commands are dropped. Subclasses set page1 in SetMotionParameters.
''' </summary>
Public MustInherit Class cMotionParserCore

    Inherits cHTTPParser

    Private Const HTTPCACHESIZE As Integer = 10240

    Protected deviceid As Short
    Protected deviceport As Integer

    Protected MustOverride Sub motiondatacallback(ByVal data() As Byte, ByVal datasize As Integer)

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)

        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False)

        Me.deviceid = deviceid
        Me.deviceport = deviceport

    End Sub

    Public Overridable Sub SetMotionParameters()

    End Sub

    ''' <summary>
    ''' Each chunk of the attached stream goes straight to the subclass parser.
    ''' </summary>
    Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

        motiondatacallback(data, datasize)

    End Sub

    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub

End Class
