Imports solrenor

''' <summary>
''' The client side of a function request: FunctionExecute sends the command
''' "function execute sessionid code parameters" to a desktop client over the command link its
''' login came on; the client carries it out when the session id is its own. Web clients have
''' no command link and are not told.
''' </summary>
Public Class ClientFunctionInterface

    Private ReadOnly client As BaseClientContext

    Public Sub New(ByVal client As BaseClientContext)
        Me.client = client
    End Sub

    Public Sub FunctionExecute(ByVal sessionid As Integer, ByVal code As Integer, ByVal parameters As String)

        If client.protocoltype <> SecurityCommon.ConnectionTypes.SOCKET Then Return
        If client.clientstate Is Nothing OrElse client.clientstate.commander Is Nothing Then Return

        client.clientstate.commander.SendCommand(New String() {"function", "execute", Converter.ToString(sessionid), Converter.ToString(code), parameters}, client.clientcontext)

    End Sub

End Class
