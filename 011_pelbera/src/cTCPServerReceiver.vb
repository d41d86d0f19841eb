' Wraps an accepted server-side socket and raises SampleData for incoming bytes. Bytes are raised
' either as each receive arrives or grouped into fixed-size blocks with reserved header space. The
' non-generic class fixes the context type to Integer. The constructor starts the receive loop at
' once, but bytes are raised only after Setup has run; before that they are discarded. closecore
' runs once, closes the socket and calls the disconnect handler. Close's wait is then released by
' the receive callback that sees the failure.
Imports System.Net.Sockets
Imports System.Threading
Imports belnotec

'cTCPServerReceiver receives data from cTCPServer and fires SampleData events
'it also contains the Setup method so that it can be used independently with cTCPServerSender
Public Class cTCPServerReceiver
    Inherits cTCPServerReceiver(Of Integer)

    Public Sub New(context As Integer, socket As Socket, id As Long,
                   ondisconnected As Action(Of cMediaSender, Long))
        MyBase.New(context, socket, id, ondisconnected)
    End Sub
End Class

Public Class cTCPServerReceiver(Of ContextType)
    Inherits cMediaSender

    Public Event SampleData(context As ContextType, data() As Byte, datasize As Integer)

    Private Const BUFFERSIZE As Integer = 51200
    Private Const KEEPALIVE As Integer = 30000

    Private maincontext As ContextType

    Private sendsocket As Socket
    Private receivebuffer() As Byte = New Byte(BUFFERSIZE - 1) {}
    Private rawdatasize As Integer
    Private rawheadersize As Integer
    Private rawtotalsize As Integer
    Private rawsetflag As Boolean
    Private rawdata() As Byte
    Private rawoffset As Integer
    ''' <summary>
    ''' Starts signalled and acts as a lock around Setup and the flag read in receivecallback.
    ''' </summary>
    Private sizehandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Starts unset, so Close blocks until the receive path has finished after the socket is
    ''' closed.
    ''' </summary>
    Private closehandle As New ManualResetEvent(False)
    Private closecounter As Integer

    Private keepalivetimer As Timer

    Public Sub New(context As ContextType, socket As Socket, id As Long,
                   ondisconnected As Action(Of cMediaSender, Long))
        connectedproperty = 1
        maincontext = context
        sendsocket = socket

        connectionid = id
        ondisconnectedhandler = ondisconnected
        ' Sends a one-byte keepalive every 30 seconds while connected.
        keepalivetimer = New Timer(AddressOf keepalivecallback, Nothing, KEEPALIVE, KEEPALIVE)

        Try
            sendsocket.BeginReceive(receivebuffer, 0, BUFFERSIZE, SocketFlags.None, AddressOf receivecallback, sendsocket)
        Catch ex As Exception
            closecore()
            closehandle.Set()
        End Try
    End Sub

    ''' <summary>
    ''' A datasize of 0 selects raw mode, where each receive is raised as it comes. Otherwise
    ''' payload is grouped into blocks. With datasize 1000 and headersize 28, rawdata holds 1028
    ''' bytes, payload fills 28..1027, and the event reports 1028.
    ''' </summary>
    Public Sub Setup(datasize As Integer, headersize As Integer)
        sizehandle.WaitOne()
        rawdatasize = datasize
        rawheadersize = headersize
        rawtotalsize = rawdatasize + rawheadersize
        ' Resetting rawoffset drops any partly filled block left from earlier settings.
        rawoffset = 0
        rawsetflag = True
        ReDim rawdata(0 To rawtotalsize - 1)
        sizehandle.Set()
    End Sub

    Public Overrides Sub [Close]()
        closecore()
        closehandle.WaitOne()
    End Sub

    'send sample function is not supported on cTCPServerReceiver
    Public Overrides Function SendSample(sample As MediaSample) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function GetContext() As ContextType
        Return maincontext
    End Function

    Private Sub receivecallback(ar As IAsyncResult)
        Dim socket As Socket = ar.AsyncState
        Dim bytes As Integer
        Try
            bytes = socket.EndReceive(ar)
        Catch ex As Exception
            closecore()
            closehandle.Set()
            Return
        End Try

        If bytes = 0 Then
            closecore()
            closehandle.Set()
            Return
        End If

        sizehandle.WaitOne()
        Dim rawset As Boolean = rawsetflag
        sizehandle.Set()

        ' Until Setup runs, received bytes are discarded, but the receive loop keeps going.
        If rawset Then
            If rawdatasize > 0 Then
                handlereceivebuffer(bytes)
            Else
                ' Raw mode passes the shared receivebuffer, which the next BeginReceive
                ' overwrites, so a handler that keeps the data must copy it before returning.
                RaiseEvent SampleData(maincontext, receivebuffer, bytes)
            End If
        End If

        Try
            sendsocket.BeginReceive(receivebuffer, 0, BUFFERSIZE, SocketFlags.None, AddressOf receivecallback, sendsocket)
        Catch ex As Exception
            closecore()
            closehandle.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Example: with datasize 1000, a block already holding 600 bytes and a receive of 900, the
    ''' first 400 bytes complete the block and fire the event, and the other 500 start a new block.
    ''' </summary>
    Private Sub handlereceivebuffer(bytestotal As Integer)
        Dim datalength, bytesoffset As Integer
        Do
            datalength = rawdatasize - rawoffset
            If datalength > bytestotal - bytesoffset Then datalength = bytestotal - bytesoffset

            Buffer.BlockCopy(receivebuffer, bytesoffset, rawdata, rawheadersize + rawoffset, datalength)

            rawoffset += datalength
            bytesoffset += datalength

            If rawoffset = rawdatasize Then
                RaiseEvent SampleData(maincontext, rawdata, rawtotalsize)
                ' A fresh array after each event lets handlers keep the previous block; its header
                ' bytes start as zeros.
                ReDim rawdata(0 To rawtotalsize - 1)
                rawoffset = 0
            End If
        Loop Until bytesoffset = bytestotal
    End Sub

    Private Sub closecore()
        ' Later calls from Close or from another failing callback return at once.
        If Interlocked.CompareExchange(closecounter, 1, 0) = 1 Then Return

        keepalivetimer.Change(-1, -1)
        keepalivetimer.Dispose()

        Try
            sendsocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        sendsocket.Close()

        connectedproperty = 0
        ' The handler receives this object and its connectionid.
        If ondisconnectedhandler IsNot Nothing Then ondisconnectedhandler(Me, connectionid)
    End Sub

    Private Sub keepalivecallback(state As Object)
        Dim sendbuffer(0 To 0) As Byte
        If connectedproperty = 1 AndAlso sendsocket IsNot Nothing Then
            Try
                sendsocket.BeginSend(sendbuffer, 0, 1, SocketFlags.None, AddressOf keepalivesendcallback, sendsocket)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Errors are swallowed; only the receive path and Close end the connection.
    ''' </summary>
    Private Sub keepalivesendcallback(ar As IAsyncResult)
        Dim socket As Socket = ar.AsyncState

        Try
            socket.EndSend(ar)
        Catch ex As Exception
        End Try
    End Sub
End Class
