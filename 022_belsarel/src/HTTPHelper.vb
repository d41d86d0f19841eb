''' <summary>
''' Request methods the servers accept. Any other method rejects the request.
''' </summary>
Public Enum HTTPMETHOD
    [GET] = 0
    POST = 1
    HEAD = 2
    PUT = 3
End Enum

''' <summary>
''' Response statuses, valued by their HTTP codes so that ranges can be compared. EMPTY (0) is the
''' default of a fresh request: no status chosen yet. SERVERERROR is the first server error code,
''' so "status &gt;= SERVERERROR" holds for every 5xx answer.
''' </summary>
Public Enum HTTPSTATUS
    EMPTY = 0
    [CONTINUE] = 100
    OK = 200
    CREATED = 201
    ACCEPTED = 202
    NOCONTENT = 204
    FOUND = 302
    BADREQUEST = 400
    UNAUTHORIZED = 401
    FORBIDDEN = 403
    NOTFOUND = 404
    METHODNOTALLOWED = 405
    INTERNALERROR = 500
    SERVERERROR = 500
End Enum

Public Class HTTPHelper

    ''' <summary>
    ''' The status line text after "HTTP/1.1 ", e.g. "200 OK". A status no answer may carry, such
    ''' as EMPTY, goes out as "500 Internal Server Error".
    ''' </summary>
    Public Shared Function GetResponseForStatus(status As HTTPSTATUS) As String

        Select Case status
            Case HTTPSTATUS.CONTINUE
                Return "100 Continue"
            Case HTTPSTATUS.OK
                Return "200 OK"
            Case HTTPSTATUS.CREATED
                Return "201 Created"
            Case HTTPSTATUS.ACCEPTED
                Return "202 Accepted"
            Case HTTPSTATUS.NOCONTENT
                Return "204 No Content"
            Case HTTPSTATUS.FOUND
                Return "302 Found"
            Case HTTPSTATUS.BADREQUEST
                Return "400 Bad Request"
            Case HTTPSTATUS.UNAUTHORIZED
                Return "401 Unauthorized"
            Case HTTPSTATUS.FORBIDDEN
                Return "403 Forbidden"
            Case HTTPSTATUS.NOTFOUND
                Return "404 Not Found"
            Case HTTPSTATUS.METHODNOTALLOWED
                Return "405 Method Not Allowed"
            Case Else
                Return "500 Internal Server Error"
        End Select

    End Function

End Class
