''' <summary>
''' A function request that cMasterListener received: the client session it is meant for, the
''' function code and its parameters. Every connected client is told of it and picks its own.
''' </summary>
Public Class FunctionEventArgs
    Inherits EventArgs

    Public ReadOnly SessionID As Integer
    Public ReadOnly FunctionCode As Integer
    Public ReadOnly Parameters As String

    Public Sub New(ByVal sessionid As Integer, ByVal functioncode As Integer, ByVal parameters As String)
        Me.SessionID = sessionid
        Me.FunctionCode = functioncode
        Me.Parameters = parameters
    End Sub

End Class
