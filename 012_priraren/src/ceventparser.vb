' Base for device event parsers that collect streamed HTTP data as text and leave the parsing to a
' subclass. Each chunk that reaches attachdatacallback is decoded as ASCII and appended to
' eventdata, and then parseeventdata runs on the accumulated text. The buffer is reset when
' startflag is set or when it has grown past the limit. Subclasses report their results through
' firenotifynative and firenotifyonvif, which raise the public events.
Imports belnotec
Public MustInherit Class cEventParser
    Inherits cHTTPParser
    ''' <summary>
    ''' The character limit (204,800) for buffered event text before it is thrown away.
    ''' </summary>
    Private Const EVENTLIMIT = 200 * 1024
    Private Const HTTPCACHESIZE As Integer = 10 * 1024
    Public Event NotifyNative(ByVal deviceid As Short, ByVal devicesourceid As DEVICESOURCE, ByVal status As Integer)
    Public Event NotifyOnvif(ByVal deviceid As Short, ByVal source As DynamicEventSource)
    Protected deviceid As Short
    Protected deviceport As Integer
    Protected eventdata As String

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False)
        Me.deviceid = deviceid
        Me.deviceport = deviceport
    End Sub

    Public Overridable Function GetDynamicSources() As List(Of DynamicEventSource)
        Return New List(Of DynamicEventSource)
    End Function

    ''' <summary>
    ''' VB events can only be raised from their declaring class, so subclasses raise them through
    ''' these helpers.
    ''' </summary>
    Protected Sub firenotifynative(ByVal deviceid As Short, ByVal devicesourceid As DEVICESOURCE, ByVal status As Integer)
        RaiseEvent NotifyNative(deviceid, devicesourceid, status)
    End Sub

    Protected Sub firenotifyonvif(ByVal deviceid As Short, ByVal source As DynamicEventSource)
        RaiseEvent NotifyOnvif(deviceid, source)
    End Sub

    Protected MustOverride Sub parseeventdata()

    Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
        Dim dataascii As String = System.Text.Encoding.ASCII.GetString(data, 0, datasize)
        If startflag Then
            startflag = False
            eventdata = ""
        End If
        ' Checked before appending, so eventdata can exceed the limit by one chunk. Once it is
        ' over, all buffered text is dropped; for example, at 204,801 characters the next chunk
        ' starts a new buffer.
        If eventdata.Length > EVENTLIMIT Then
            eventdata = ""
        End If
        eventdata = eventdata + dataascii
        ' Runs on every chunk with the whole buffer, so the subclass may see an incomplete event
        ' at the end.
        parseeventdata()
    End Sub
    ''' <summary>
    ''' Left empty, so this parser ignores command responses.
    ''' </summary>
    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
    End Sub
End Class
