''' <summary>
''' Outcome that HTTPParser hands to onexecuteresult for a one-off command: Normal when a response
''' arrived, HTTPError when the request failed or the server answered with an error status.
''' </summary>
Public Enum ParserResultType As Integer
    Normal = 0
    HTTPError = -2
End Enum
