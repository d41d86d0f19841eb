' Collects the text of a device's event stream for subclasses to parse. Each attach chunk is
' decoded as UTF-8 and appended to parsereventdata, which is cleared when a new attach begins or
' once it grows past the size limit. Subclasses report parsed events through firenotifyevent,
' which raises NotifyEvent, and can list their sources by overriding GetDynamicSources.
Imports belnotec

Public MustInherit Class EventParser
    Inherits HTTPParser

    ''' <summary>
    ''' Upper bound, in characters, on the gathered event text. It is checked before each append, so
    ''' the buffer can pass 204800 by up to one chunk before the next chunk clears it rather than
    ''' trimming it.
    ''' </summary>
    Private Const EVENTLIMIT As Integer = 204800
    Private Const HTTPCACHESIZE As Integer = 16384

    Public Event NotifyEvent(ByVal deviceid As Short, ByVal source As DynamicEventSource)

    Protected parserdeviceport As Integer
    Protected parsereventdata As String

    Public Sub New(ByVal address As String, _
                   ByVal username As String, _
                   ByVal password As String, _
                   ByVal timeout As Integer, _
                   ByVal usessl As Integer, _
                   ByVal deviceid As Short, _
                   ByVal callback As DeviceCertificateCallback, _
                   ByVal deviceport As Integer)

        'base processing
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False, deviceid, callback)

        'setup event properties
        Me.parserdeviceport = deviceport

    End Sub

    ''' <summary>
    ''' Returns an empty list by default, so a parser that does not override it reports no dynamic
    ''' sources.
    ''' </summary>
    Public Overridable Function GetDynamicSources() As List(Of DynamicEventSource)
        'reserved for overriding
        Return New List(Of DynamicEventSource)
    End Function

    Protected Sub firenotifyevent(ByVal deviceid As Short, ByVal source As DynamicEventSource)
        RaiseEvent NotifyEvent(deviceid, source)
    End Sub

    Protected Overrides Sub attachdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
        Dim tempbuffer As String = System.Text.Encoding.UTF8.GetString(data, 0, datasize)

        'check for start
        If parserstartflag = True Then
            'reset
            parserstartflag = False

            ' parserstartflag marks the first chunk after an attach, so text left from an earlier
            ' connection never joins the new stream.
            parsereventdata = ""
        End If

        'check for limit
        If parsereventdata.Length > EVENTLIMIT Then parsereventdata = ""

        'concatenate data
        parsereventdata &= tempbuffer

    End Sub

    Protected Overrides Sub executedatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub


End Class
