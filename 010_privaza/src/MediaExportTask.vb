' Holds the parameters of one export request for a single device and time range, together with a
' client context and a completion callback; it only stores values and runs no export itself.
Imports belnotec
Imports System.IO
Public Class MediaExportTask
    Public exportpath As String
    Public exportdeviceid As Short
    Public exportstarttime As Long
    Public exportstoptime As Long
    Public exportrecordlimit As Integer
    Public exportremovetimestamp As Long
    Public exportaudio As Boolean
    Public exportaction As Boolean
    Public clientcontext As BaseClientContext
    Public exportname As String
    Public exportstream As FileStream
    Public byteswritten As Long
    Public firsttimestamp As Long
    Private taskcallback As Action(Of MediaExportTask)
    ''' <summary>
    ''' Copies each argument into its public field; the context and the callback are supplied later
    ''' through their setters.
    ''' </summary>
    Public Sub New(ByVal path As String, ByVal deviceid As Short, ByVal starttime As Long, ByVal stoptime As Long,
                   ByVal recordlimit As Integer, ByVal removetimestamp As Long, ByVal audio As Boolean, ByVal action As Boolean)
        exportpath = path
        exportdeviceid = deviceid
        exportstarttime = starttime
        exportstoptime = stoptime
        exportrecordlimit = recordlimit
        exportremovetimestamp = removetimestamp
        exportaudio = audio
        exportaction = action
    End Sub
    Public Sub SetContext(ByVal context As BaseClientContext)
        clientcontext = context
    End Sub
    Public Sub SetCallback(ByVal callback As Action(Of MediaExportTask))
        taskcallback = callback
    End Sub
    ''' <summary>
    ''' Passes the task itself to the callback, and does nothing if SetCallback was never called.
    ''' </summary>
    Public Sub InvokeCallback()
        If Not taskcallback Is Nothing Then
            taskcallback.Invoke(Me)
        End If
    End Sub
End Class
