''' <summary>
''' Sets up the base HTTP sender for the control page. It appends a "hash" query value holding the
''' Base64 of the UTF-8 password, or an empty value when there is no password. It also sets a
''' control content type, an initial data count of 200 and low latency, and adds no special header
''' bytes.
''' </summary>
Public Class RemoteControlSender

    Inherits SimpleHTTPSender

    Public Const CONTROLPAGE As String = "ateascontrol"
    Public Const CONTROLDATACOUNT As Integer = 200

    Public Sub New(address As String, username As String, password As String, delayinterval As Integer)

        MyBase.New(address, CONTROLPAGE, username, password, delayinterval)

        initialdatacount = CONTROLDATACOUNT

        page &= "?hash=" & If(password <> "", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(password)), "")

        contenttype = "application/control"
        lowlatency = True

    End Sub

    Protected Overrides Sub fillspecialheader(data() As Byte)

    End Sub

End Class
