' Raises object data and object event names on behalf of subclasses that parse a multipart HTTP
' stream. Each event carries this parser's device id and the stream id given at construction.
' Subclasses call fireobjectdata or fireobjectevents, and listeners get both ids attached.
Imports System.Web.Services.Protocols
Imports belnotec

Public MustInherit Class ExternalObjectParser
    Inherits MultipartHTTPParser

    Public Event ObjectData(ByVal deviceid As Short, ByVal streamid As Integer, ByVal data As belnotec.ObjectData)
    Public Event ObjectEvent(ByVal deviceid As Short, ByVal streamid As Integer, ByVal eventnames() As String)

    Protected Const COORBASE As Integer = 100000
    ''' <summary>
    ''' Set once in the constructor and passed unchanged with both kinds of raised event.
    ''' </summary>
    Private parserstreamid As Integer

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal streamid As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, callback)
        parserstreamid = streamid
    End Sub

    Protected Sub fireobjectdata(ByVal data As belnotec.ObjectData)
        RaiseEvent ObjectData(parserdeviceid, parserstreamid, data)
    End Sub

    Protected Sub fireobjectevents(ByVal names() As String)
        RaiseEvent ObjectEvent(parserdeviceid, parserstreamid, names)
    End Sub

End Class
