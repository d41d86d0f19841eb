' Defines the abstract receiver and sender bases for media connections. cMediaReceiver holds
' endpoint and state fields for subclasses and routes their fireconnection, firesample and
' firestatus calls to registered handlers. Registration and raising are serialized by one lock, so
' an event never runs against a half-updated handler list. cMediaSender holds buffer levels, a
' connection id and a disconnect callback, and its SendSample overloads return False unless
' overridden.
Imports System.Net
Imports belnotec

Public MustInherit Class cMediaReceiver

    Public Delegate Sub ConnectionCreatedEventHandler(id As Long, userdata As Object)
    Public Delegate Sub SampleReceivedEventHandler(sample As MediaSample, userdata As Object)
    Public Delegate Sub StatusEventHandler(id As Integer, userdata As Object)

    Public Event ConnectionCreated As ConnectionCreatedEventHandler
    Public Event SampleReceived As SampleReceivedEventHandler
    Public Event Status As StatusEventHandler

    Public ReadOnly Property Connected As Boolean
        Get
            ' Subclasses report state through integer fields, where 1 means true.
            Return connectedproperty = 1
        End Get
    End Property

    Public ReadOnly Property Connecting As Boolean
        Get
            Return connectingproperty = 1
        End Get
    End Property

    ''' <summary>
    ''' The default does nothing; subclasses start their connection here.
    ''' </summary>
    Public Overridable Sub Connect(group As Integer)

    End Sub

    Public Overridable Sub Close()

    End Sub

    'for balanced calling of ConnectionCreated, sync all register and un-register calls
    Public Sub RegisterEventHandlers(connectionhandler As ConnectionCreatedEventHandler, samplehandler As SampleReceivedEventHandler,
                                         statushandler As StatusEventHandler, userdata As Object)
        ' Registering also replaces userdata for every handler and enables raising for all of
        ' them.
        eventhandle.WaitOne()
        If connectionhandler Is Nothing = False Then AddHandler ConnectionCreated, connectionhandler
        If samplehandler Is Nothing = False Then AddHandler SampleReceived, samplehandler
        If statushandler Is Nothing = False Then AddHandler Status, statushandler
        eventflag = True
        userobject = userdata
        eventhandle.Set()
    End Sub

    Public Sub UnregisterEventHandlers(connectionhandler As ConnectionCreatedEventHandler, samplehandler As SampleReceivedEventHandler,
                                         statushandler As StatusEventHandler)
        eventhandle.WaitOne()
        If connectionhandler Is Nothing = False Then RemoveHandler ConnectionCreated, connectionhandler
        If samplehandler Is Nothing = False Then RemoveHandler SampleReceived, samplehandler
        If statushandler Is Nothing = False Then RemoveHandler Status, statushandler
        ' Disables raising for all handlers, including those registered by other callers.
        eventflag = False
        eventhandle.Set()
    End Sub

    Protected Sub fireconnection(id As Long)
        eventhandle.WaitOne()
        ' Events are raised while the lock is held, so a handler that calls RegisterEventHandlers
        ' or UnregisterEventHandlers blocks forever, and a raise waits for any registration in
        ' progress.
        If eventflag Then
            RaiseEvent ConnectionCreated(id, userobject)
        End If
        eventhandle.Set()
    End Sub

    Protected Sub firesample(sample As MediaSample)
        eventhandle.WaitOne()
        If eventflag Then
            RaiseEvent SampleReceived(sample, userobject)
        End If
        eventhandle.Set()
    End Sub

    Protected Sub firestatus(id As Integer)
        eventhandle.WaitOne()
        If eventflag Then
            RaiseEvent Status(id, userobject)
        End If
        eventhandle.Set()
    End Sub

    Protected Sub fillclientclouddata(data As Byte(), offset As Integer, serverid As Short)
        ' Writes a marker byte 1 at offset and the server id as two bytes in platform byte order
        ' at offset+4, leaving bytes 1 to 3 as they were.
        data(offset) = 1
        Buffer.BlockCopy(BitConverter.GetBytes(serverid), 0, data, offset + 4, 2)

    End Sub

    'C++ equivalent fields public: UInt32 Connected, Connecting;
    Protected connectedproperty, connectingproperty As Integer
    Protected localendpoint, remoteendpoint As System.Net.IPEndPoint
    Protected remoteaddress As System.Net.IPAddress
    Protected remoteport As Integer
    Protected remotecloudserverid As Short

    Protected connectiongroup As Integer

    ''' <summary>
    ''' Created signaled so the first caller gets the lock.
    ''' </summary>
    Private eventhandle As New Threading.AutoResetEvent(True)
    Private eventflag As Boolean
    Private userobject As Object
End Class

Public MustInherit Class cMediaSender

    Public Sub SetBufferLevel(basecount As Integer, extracount As Integer)
        bufferbasecount = basecount
        ' bufferextracount holds the total rather than the extra: basecount 4 and extracount 2
        ' store 4 and 6.
        bufferextracount = basecount + extracount
    End Sub

    Public Overridable Function SendSample(sample As MediaSample) As Boolean
        Return False
    End Function

    Public Overridable Function SendSample(type As Byte, param As Integer, sample As MediaSample) As Boolean
        Return False
    End Function

    Public Overridable Sub Close()

    End Sub

    Public ReadOnly Property Connected As Boolean
        Get
            Return connectedproperty = 1
        End Get
    End Property

    Public connectionid As Long
    Protected connectedproperty As Integer

    Protected bufferbasecount, bufferextracount As Integer
    ''' <summary>
    ''' Kept for subclasses to call with the sender and its connection id.
    ''' </summary>
    Protected ondisconnectedhandler As System.Action(Of cMediaSender, Long)

End Class
