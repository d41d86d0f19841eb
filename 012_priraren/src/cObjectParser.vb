' Adds a device id and a stream id, fixed at construction, to the multipart parser and exposes two
' events that carry them. Subclasses call fireobjectdata or fireobjectevents, which raise
' ObjectData or ObjectEvent tagged with those ids.
Imports belnotec

Public MustInherit Class cObjectParser
    Inherits cMultipartHTTPParser

    Protected Const COORBASE As Integer = 100000

    Private deviceid As Short
    Private streamid As Integer

    Public Event ObjectData(ByVal deviceid As Short, ByVal streamid As Integer, ByVal data As belnotec.ObjectData)
    Public Event ObjectEvent(ByVal deviceid As Short, ByVal streamid As Integer, ByVal eventnames() As String)

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamid As Integer)
        MyBase.New(address, username, password, timeout, usessl)
        Me.deviceid = deviceid
        Me.streamid = streamid
    End Sub

    ''' <summary>
    ''' Every event carries the ids captured in the constructor, so a listener can tell which device
    ''' and stream a result came from.
    ''' </summary>
    Protected Sub fireobjectdata(ByVal data As belnotec.ObjectData)
        RaiseEvent ObjectData(Me.deviceid, Me.streamid, data)
    End Sub

    Protected Sub fireobjectevents(ByVal names() As String)
        RaiseEvent ObjectEvent(Me.deviceid, Me.streamid, names)
    End Sub

End Class
