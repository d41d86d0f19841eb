' Queries an ONVIF camera's Media, Media2 and PTZ services for lists of configurations and relays
' each list to the requesting client as XML. Each starter method takes an AsyncONVIFParams as its
' Object state, attaches its completion handler to the client stored there, begins the
' asynchronous SOAP call, and then registers onviftimeoutcallback on the params' wait handle with
' ONVIFTIMEOUT. Each callback detaches itself, disposes the client and signals that wait handle.
' It then turns the result array into one XML string per element and, under centrallock and only
' while checkdevicecontext accepts the device id, sends a dynamicprofile listresult command
' through clientcommander. A call that throws while starting goes into the same callback as a
' cancelled result, so the client gets an "error" reply whenever the lock and device checks pass.
Imports atsdb.atsDBManager
Imports solrenor.Command
Imports System.ServiceProcess
Imports solrenor.solrenorConfiguration
Imports solrenor.NetworkDeviceManager
Imports System.Xml.Serialization
Imports solrenor.ResultSet
Imports solrenor.StringHelper
Imports solrenor.FileManager
Imports solrenor.ErrorManager
Imports solrenor.Converter
Imports atsvideo.VideoInterface
Imports System.Management
Imports System.IO
Imports jalderex.jaldeRex
Imports pelverex.datamanagercontainer
Imports jalderex.jaldeRex.UpdateProgressInfo
Imports pelverex.asqlTrafficCounting
Imports solrenor.HTTP_Receiver
Imports Microsoft.Web.Services3
Imports System.Threading
Imports atsonvif.Onvif
Imports atsonvif


Partial Public Class sServer
    Inherits ServiceBase


    ''' <summary>
    ''' Completion handler for a Media GetVideoEncoderConfigurations call. The sender is the
    ''' MediaBinding that raised the event, and e.UserState carries the AsyncONVIFParams that
    ''' identify the device, the request and the client. It reports only when centrallock succeeds
    ''' and the device context is still valid.
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurationscallback(ByVal sender As Object, ByVal e As OnvifMedia.GetVideoEncoderConfigurationsCompletedEventArgs)
        Dim onvifclient As OnvifMedia.MediaBinding = sender
        ' Detaching before Dispose stops this handler from running again for the same client
        ' object. The binding is disposed here, so every request needs a fresh client in its
        ' params.
        RemoveHandler onvifclient.GetVideoEncoderConfigurationsCompleted, AddressOf onvifmediagetvideoencoderconfigurationscallback
        onvifclient.Dispose()

        Dim asyncParam As AsyncONVIFParams = e.UserState
        ' Signalling the handle that the starter passed to ThreadPool.RegisterWaitForSingleObject
        ' makes the pool run onviftimeoutcallback at once with timedOut False, instead of after
        ' ONVIFTIMEOUT. This is done before the lock, so the wait is released even when the lock
        ' is not obtained.
        If asyncParam IsNot Nothing Then
            asyncParam.waithandle.Set()
        End If

        Dim successful As Boolean = True
        ' A cancelled event also covers the case where the starter could not begin the call and
        ' built cancelled arguments itself.
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            successful = False
        End If

        Dim onvifresponse As OnvifMedia.VideoEncoderConfiguration() = Nothing
        If successful Then
            Try
                ' Reading Result on generated completed-event args throws when the operation was
                ' cancelled or failed. The Try keeps such a throw on the event thread from
                ' escaping and only marks the reply as failed.
                onvifresponse = e.Result
            Catch ex As Exception
                successful = False
            End Try
        End If

        ' A call can complete without error yet return no array. Treating that as failure also
        ' means onvifresponse is never Nothing inside the serialization loop.
        If onvifresponse Is Nothing Then
            successful = False
        End If

        ' When centrallock returns False, nothing at all is sent to the client for this request.
        If centrallock() Then
            Dim deviceid As Short = asyncParam.deviceid
            ' If checkdevicecontext rejects the device, the reply is dropped. The lock must be
            ' released on this early exit because the unlock at the end of the block is skipped.
            If Not checkdevicecontext(deviceid) Then
                centralunlock()
                Exit Sub
            End If

            Dim serializeerror As Boolean
            Dim xmllines As String()
            xmllines = {}
            If successful Then
                ' UBound plus one gives the element count. Three configurations give UBound 2 and
                ' length 3, so xmllines gets indexes 0 to 2. An empty array gives UBound -1 and
                ' length 0, so ReDim makes an empty array, the loop is skipped, and the reply goes
                ' out as "ok" with an empty list.
                Dim onvifresponselen As Integer = UBound(onvifresponse) + 1
                ' One serializer is built per reply and reused for every element of the array.
                Dim xmlserializer As New XmlSerializer(GetType(OnvifMedia.VideoEncoderConfiguration))
                ReDim xmllines(onvifresponselen - 1)
                For i As Integer = 0 To onvifresponselen - 1
                    Dim memstream As New StringWriter
                    ' Null elements skip the attribute update but are still handed to the
                    ' serializer.
                    If onvifresponse(i) IsNot Nothing Then
                        With onvifresponse(i)
                            ' xmlupdateattributes is given the element's AnyAttr array before
                            ' serialization, so any change it makes to those attributes shows in
                            ' the XML sent to the client.
                            xmlupdateattributes(.AnyAttr)
                        End With
                    End If
                    Try
                        xmlserializer.Serialize(memstream, onvifresponse(i))
                        xmllines(i) = memstream.ToString
                    Catch ex As Exception
                        ' One element that fails to serialize sets a flag that empties the whole
                        ' list below. The status field is then reported as an error.
                        serializeerror = True
                        successful = False
                    End Try
                    ' Each element gets its own StringWriter, so each xmllines entry holds one
                    ' complete XML document for one configuration.
                    memstream.Close()
                Next
            End If

            If serializeerror Then
                ReDim xmllines(-1)
            End If

            ' SafeJoin combines the per-element XML strings into the single list field of the
            ' reply.
            Dim xmllist As String = SafeJoin(1, xmllines)

            ' The reply fields are, in order: the dynamicprofile listresult pair, the device id as
            ' text, the request uuid, the first user parameter, the originating command name, "ok"
            ' or "error", the XML list, and a "0" flag. The Media2 handlers send "1" in that last
            ' place.
            clientcommander.SendCommand({"dynamicprofile", "listresult", Converter.ToString(asyncParam.deviceid), asyncParam.uuid, asyncParam.userparams(0), asyncParam.commandname, If(successful, "ok", "error"), xmllist, "0"}, asyncParam.clientcontext)

            ' The unlock comes only after SendCommand, so the device check, serialization and send
            ' all happen under one lock.
            centralunlock()
        End If
    End Sub

    ''' <summary>
    ''' Media2 counterpart of the Media video encoder handler. It serializes
    ''' VideoEncoder2Configuration elements and follows the same locking and failure rules.
    ''' </summary>
    Private Sub onvifmedia2getvideoencoderconfigurationscallback(ByVal sender As Object, ByVal e As OnvifMedia2.GetVideoEncoderConfigurationsCompletedEventArgs)
        Dim onvifclient As OnvifMedia2.Media2Binding = sender
        RemoveHandler onvifclient.GetVideoEncoderConfigurationsCompleted, AddressOf onvifmedia2getvideoencoderconfigurationscallback
        onvifclient.Dispose()

        Dim asyncParam As AsyncONVIFParams = e.UserState
        If asyncParam IsNot Nothing Then
            asyncParam.waithandle.Set()
        End If

        Dim successful As Boolean = True
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            successful = False
        End If

        Dim onvifresponse As OnvifMedia2.VideoEncoder2Configuration() = Nothing
        If successful Then
            Try
                onvifresponse = e.Result
            Catch ex As Exception
                successful = False
            End Try
        End If

        ' A missing Media2 result array counts as failure just like a Media one, which keeps the
        ' loop from ever indexing Nothing.
        If onvifresponse Is Nothing Then
            successful = False
        End If

        If centrallock() Then
            Dim deviceid As Short = asyncParam.deviceid
            If Not checkdevicecontext(deviceid) Then
                centralunlock()
                Exit Sub
            End If

            Dim serializeerror As Boolean
            Dim xmllines As String()
            xmllines = {}
            If successful Then
                Dim onvifresponselen As Integer = UBound(onvifresponse) + 1
                Dim xmlserializer As New XmlSerializer(GetType(OnvifMedia2.VideoEncoder2Configuration))
                ReDim xmllines(onvifresponselen - 1)
                For i As Integer = 0 To onvifresponselen - 1
                    Dim memstream As New StringWriter
                    If onvifresponse(i) IsNot Nothing Then
                        With onvifresponse(i)
                            xmlupdateattributes(.AnyAttr)
                        End With
                    End If
                    Try
                        xmlserializer.Serialize(memstream, onvifresponse(i))
                        xmllines(i) = memstream.ToString
                    Catch ex As Exception
                        ' As in the Media handler, one failed element discards every line, so a
                        ' partial encoder list is never sent.
                        serializeerror = True
                        successful = False
                    End Try
                    memstream.Close()
                Next
            End If

            If serializeerror Then
                ReDim xmllines(-1)
            End If

            Dim xmllist As String = SafeJoin(1, xmllines)

            ' The trailing "1" is the only reply field that separates this Media2 result from the
            ' Media video encoder result.
            clientcommander.SendCommand({"dynamicprofile", "listresult", Converter.ToString(asyncParam.deviceid), asyncParam.uuid, asyncParam.userparams(0), asyncParam.commandname, If(successful, "ok", "error"), xmllist, "1"}, asyncParam.clientcontext)

            centralunlock()
        End If
    End Sub

    ''' <summary>
    ''' Starts a Media GetAudioSourceConfigurations call. The Object parameter must hold an
    ''' AsyncONVIFParams whose onvifmedia client is set.
    ''' </summary>
    Private Sub onvifmediagetaudiosourceconfigurations(ByVal state As Object)
        Dim asyncParam As AsyncONVIFParams = state
        Dim onvifclient As OnvifMedia.MediaBinding = asyncParam.onvifmedia
        ' The handler is attached before the async call begins, so a completion raised straight
        ' away is not missed.
        AddHandler onvifclient.GetAudioSourceConfigurationsCompleted, AddressOf onvifmediagetaudiosourceconfigurationscallback
        Try
            onvifclient.GetAudioSourceConfigurationsAsync(asyncParam)
        Catch ex As Exception
            ' If the call cannot even start, cancelled arguments with no result and no error are
            ' built and passed to the callback directly. Detaching, disposal and the error reply
            ' then follow the same path as a real cancellation.
            Dim cancelargs As New OnvifMedia.GetAudioSourceConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncParam)
            onvifmediagetaudiosourceconfigurationscallback(onvifclient, cancelargs)
            ' Returning here skips registering the timeout wait, because the callback has already
            ' finished the request.
            Exit Sub
        End Try

        ' With executeOnlyOnce True, the pool calls onviftimeoutcallback once: either when the
        ' callback signals waithandle or when ONVIFTIMEOUT elapses first.
        ThreadPool.RegisterWaitForSingleObject(asyncParam.waithandle, AddressOf onviftimeoutcallback, asyncParam, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Completion handler for GetAudioSourceConfigurations. It follows the same steps as the video
    ''' encoder handlers: detach, dispose, signal the wait handle, judge the outcome, then serialize
    ''' each AudioSourceConfiguration and reply with "0".
    ''' </summary>
    Private Sub onvifmediagetaudiosourceconfigurationscallback(ByVal sender As Object, ByVal e As OnvifMedia.GetAudioSourceConfigurationsCompletedEventArgs)
        Dim onvifclient As OnvifMedia.MediaBinding = sender
        RemoveHandler onvifclient.GetAudioSourceConfigurationsCompleted, AddressOf onvifmediagetaudiosourceconfigurationscallback
        onvifclient.Dispose()

        Dim asyncParam As AsyncONVIFParams = e.UserState
        If asyncParam IsNot Nothing Then
            asyncParam.waithandle.Set()
        End If

        Dim successful As Boolean = True
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            successful = False
        End If

        Dim onvifresponse As OnvifMedia.AudioSourceConfiguration() = Nothing
        If successful Then
            Try
                onvifresponse = e.Result
            Catch ex As Exception
                successful = False
            End Try
        End If

        If onvifresponse Is Nothing Then
            successful = False
        End If

        If centrallock() Then
            Dim deviceid As Short = asyncParam.deviceid
            If Not checkdevicecontext(deviceid) Then
                centralunlock()
                Exit Sub
            End If

            Dim serializeerror As Boolean
            Dim xmllines As String()
            xmllines = {}
            If successful Then
                Dim onvifresponselen As Integer = UBound(onvifresponse) + 1
                Dim xmlserializer As New XmlSerializer(GetType(OnvifMedia.AudioSourceConfiguration))
                ReDim xmllines(onvifresponselen - 1)
                For i As Integer = 0 To onvifresponselen - 1
                    Dim memstream As New StringWriter
                    If onvifresponse(i) IsNot Nothing Then
                        With onvifresponse(i)
                            xmlupdateattributes(.AnyAttr)
                        End With
                    End If
                    Try
                        xmlserializer.Serialize(memstream, onvifresponse(i))
                        xmllines(i) = memstream.ToString
                    Catch ex As Exception
                        serializeerror = True
                        successful = False
                    End Try
                    memstream.Close()
                Next
            End If

            ' After emptying, the list field is built from no lines at all while the status field
            ' reads "error".
            If serializeerror Then
                ReDim xmllines(-1)
            End If

            Dim xmllist As String = SafeJoin(1, xmllines)

            clientcommander.SendCommand({"dynamicprofile", "listresult", Converter.ToString(asyncParam.deviceid), asyncParam.uuid, asyncParam.userparams(0), asyncParam.commandname, If(successful, "ok", "error"), xmllist, "0"}, asyncParam.clientcontext)

            centralunlock()
        End If
    End Sub

    ''' <summary>
    ''' Starts a Media GetAudioEncoderConfigurations request in the same order as the other
    ''' starters: attach the handler, begin the call, then arm the timeout.
    ''' </summary>
    Private Sub onvifmediagetaudioencoderconfigurations(ByVal state As Object)
        Dim asyncParam As AsyncONVIFParams = state
        Dim onvifclient As OnvifMedia.MediaBinding = asyncParam.onvifmedia
        AddHandler onvifclient.GetAudioEncoderConfigurationsCompleted, AddressOf onvifmediagetaudioencoderconfigurationscallback
        Try
            onvifclient.GetAudioEncoderConfigurationsAsync(asyncParam)
        Catch ex As Exception
            ' The generated args constructor takes result, error, cancelled flag and user state.
            ' Only the cancelled flag and asyncParam matter to the callback.
            Dim cancelargs As New OnvifMedia.GetAudioEncoderConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncParam)
            onvifmediagetaudioencoderconfigurationscallback(onvifclient, cancelargs)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncParam.waithandle, AddressOf onviftimeoutcallback, asyncParam, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Handles the Media audio encoder reply, where the result array holds
    ''' AudioEncoderConfiguration elements.
    ''' </summary>
    Private Sub onvifmediagetaudioencoderconfigurationscallback(ByVal sender As Object, ByVal e As OnvifMedia.GetAudioEncoderConfigurationsCompletedEventArgs)
        Dim onvifclient As OnvifMedia.MediaBinding = sender
        RemoveHandler onvifclient.GetAudioEncoderConfigurationsCompleted, AddressOf onvifmediagetaudioencoderconfigurationscallback
        onvifclient.Dispose()

        Dim asyncParam As AsyncONVIFParams = e.UserState
        If asyncParam IsNot Nothing Then
            asyncParam.waithandle.Set()
        End If

        Dim successful As Boolean = True
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            successful = False
        End If

        Dim onvifresponse As OnvifMedia.AudioEncoderConfiguration() = Nothing
        If successful Then
            Try
                onvifresponse = e.Result
            Catch ex As Exception
                successful = False
            End Try
        End If

        If onvifresponse Is Nothing Then
            successful = False
        End If

        If centrallock() Then
            Dim deviceid As Short = asyncParam.deviceid
            ' An audio encoder reply that arrives after the device context has gone away is
            ' dropped without any message to the client.
            If Not checkdevicecontext(deviceid) Then
                centralunlock()
                Exit Sub
            End If

            Dim serializeerror As Boolean
            Dim xmllines As String()
            xmllines = {}
            If successful Then
                Dim onvifresponselen As Integer = UBound(onvifresponse) + 1
                Dim xmlserializer As New XmlSerializer(GetType(OnvifMedia.AudioEncoderConfiguration))
                ReDim xmllines(onvifresponselen - 1)
                For i As Integer = 0 To onvifresponselen - 1
                    Dim memstream As New StringWriter
                    If onvifresponse(i) IsNot Nothing Then
                        With onvifresponse(i)
                            xmlupdateattributes(.AnyAttr)
                        End With
                    End If
                    Try
                        xmlserializer.Serialize(memstream, onvifresponse(i))
                        xmllines(i) = memstream.ToString
                    Catch ex As Exception
                        serializeerror = True
                        successful = False
                    End Try
                    memstream.Close()
                Next
            End If

            If serializeerror Then
                ReDim xmllines(-1)
            End If

            Dim xmllist As String = SafeJoin(1, xmllines)

            clientcommander.SendCommand({"dynamicprofile", "listresult", Converter.ToString(asyncParam.deviceid), asyncParam.uuid, asyncParam.userparams(0), asyncParam.commandname, If(successful, "ok", "error"), xmllist, "0"}, asyncParam.clientcontext)

            centralunlock()
        End If
    End Sub

    ''' <summary>
    ''' Starts the PTZ service's GetConfigurations request, using the onvifptz client from the
    ''' params rather than the media client.
    ''' </summary>
    Private Sub onvifptzgetptzconfigurations(ByVal state As Object)
        Dim asyncParam As AsyncONVIFParams = state
        Dim onvifclient As OnvifPTZ.PTZBinding = asyncParam.onvifptz
        AddHandler onvifclient.GetConfigurationsCompleted, AddressOf onvifptzgetptzconfigurationscallback
        Try
            onvifclient.GetConfigurationsAsync(asyncParam)
        Catch ex As Exception
            ' The PTZ binding's cancelled args are built the same way as the Media ones, so the
            ' callback treats a start failure as a cancellation.
            Dim cancelargs As New OnvifPTZ.GetConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncParam)
            onvifptzgetptzconfigurationscallback(onvifclient, cancelargs)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncParam.waithandle, AddressOf onviftimeoutcallback, asyncParam, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' PTZ completion handler. Although it uses the PTZ binding, its reply carries the same "0"
    ''' flag as the Media handlers.
    ''' </summary>
    Private Sub onvifptzgetptzconfigurationscallback(ByVal sender As Object, ByVal e As OnvifPTZ.GetConfigurationsCompletedEventArgs)
        Dim onvifclient As OnvifPTZ.PTZBinding = sender
        RemoveHandler onvifclient.GetConfigurationsCompleted, AddressOf onvifptzgetptzconfigurationscallback
        onvifclient.Dispose()

        Dim asyncParam As AsyncONVIFParams = e.UserState
        If asyncParam IsNot Nothing Then
            asyncParam.waithandle.Set()
        End If

        Dim successful As Boolean = True
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            successful = False
        End If

        Dim onvifresponse As OnvifPTZ.PTZConfiguration() = Nothing
        If successful Then
            Try
                onvifresponse = e.Result
            Catch ex As Exception
                successful = False
            End Try
        End If

        If onvifresponse Is Nothing Then
            successful = False
        End If

        ' Here too the lock covers the device check, serialization and send as one step, and every
        ' path through it ends with centralunlock.
        If centrallock() Then
            Dim deviceid As Short = asyncParam.deviceid
            If Not checkdevicecontext(deviceid) Then
                centralunlock()
                Exit Sub
            End If

            Dim serializeerror As Boolean
            Dim xmllines As String()
            xmllines = {}
            If successful Then
                Dim onvifresponselen As Integer = UBound(onvifresponse) + 1
                Dim xmlserializer As New XmlSerializer(GetType(OnvifPTZ.PTZConfiguration))
                ReDim xmllines(onvifresponselen - 1)
                For i As Integer = 0 To onvifresponselen - 1
                    Dim memstream As New StringWriter
                    If onvifresponse(i) IsNot Nothing Then
                        With onvifresponse(i)
                            xmlupdateattributes(.AnyAttr)
                        End With
                    End If
                    Try
                        xmlserializer.Serialize(memstream, onvifresponse(i))
                        xmllines(i) = memstream.ToString
                    Catch ex As Exception
                        serializeerror = True
                        successful = False
                    End Try
                    memstream.Close()
                Next
            End If

            If serializeerror Then
                ReDim xmllines(-1)
            End If

            Dim xmllist As String = SafeJoin(1, xmllines)

            clientcommander.SendCommand({"dynamicprofile", "listresult", Converter.ToString(asyncParam.deviceid), asyncParam.uuid, asyncParam.userparams(0), asyncParam.commandname, If(successful, "ok", "error"), xmllist, "0"}, asyncParam.clientcontext)

            centralunlock()
        End If
    End Sub

    ''' <summary>
    ''' Starts a Media GetVideoAnalyticsConfigurations request on the params' onvifmedia client.
    ''' </summary>
    Private Sub onvifmediagetvideoanalyticsconfigurations(ByVal state As Object)
        Dim asyncParam As AsyncONVIFParams = state
        Dim onvifclient As OnvifMedia.MediaBinding = asyncParam.onvifmedia
        AddHandler onvifclient.GetVideoAnalyticsConfigurationsCompleted, AddressOf onvifmediagetvideoanalyticsconfigurationscallback
        Try
            onvifclient.GetVideoAnalyticsConfigurationsAsync(asyncParam)
        Catch ex As Exception
            Dim cancelargs As New OnvifMedia.GetVideoAnalyticsConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncParam)
            onvifmediagetvideoanalyticsconfigurationscallback(onvifclient, cancelargs)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncParam.waithandle, AddressOf onviftimeoutcallback, asyncParam, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Handles the video analytics reply the same way, serializing VideoAnalyticsConfiguration
    ''' elements and replying with "0".
    ''' </summary>
    Private Sub onvifmediagetvideoanalyticsconfigurationscallback(ByVal sender As Object, ByVal e As OnvifMedia.GetVideoAnalyticsConfigurationsCompletedEventArgs)
        Dim onvifclient As OnvifMedia.MediaBinding = sender
        RemoveHandler onvifclient.GetVideoAnalyticsConfigurationsCompleted, AddressOf onvifmediagetvideoanalyticsconfigurationscallback
        onvifclient.Dispose()

        Dim asyncParam As AsyncONVIFParams = e.UserState
        If asyncParam IsNot Nothing Then
            asyncParam.waithandle.Set()
        End If

        Dim successful As Boolean = True
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            successful = False
        End If

        Dim onvifresponse As OnvifMedia.VideoAnalyticsConfiguration() = Nothing
        If successful Then
            Try
                onvifresponse = e.Result
            Catch ex As Exception
                successful = False
            End Try
        End If

        If onvifresponse Is Nothing Then
            successful = False
        End If

        If centrallock() Then
            Dim deviceid As Short = asyncParam.deviceid
            ' The analytics reply is discarded when the device context check fails, and the lock
            ' is released first.
            If Not checkdevicecontext(deviceid) Then
                centralunlock()
                Exit Sub
            End If

            Dim serializeerror As Boolean
            Dim xmllines As String()
            xmllines = {}
            If successful Then
                Dim onvifresponselen As Integer = UBound(onvifresponse) + 1
                Dim xmlserializer As New XmlSerializer(GetType(OnvifMedia.VideoAnalyticsConfiguration))
                ReDim xmllines(onvifresponselen - 1)
                For i As Integer = 0 To onvifresponselen - 1
                    Dim memstream As New StringWriter
                    If onvifresponse(i) IsNot Nothing Then
                        With onvifresponse(i)
                            xmlupdateattributes(.AnyAttr)
                        End With
                    End If
                    Try
                        xmlserializer.Serialize(memstream, onvifresponse(i))
                        xmllines(i) = memstream.ToString
                    Catch ex As Exception
                        serializeerror = True
                        successful = False
                    End Try
                    memstream.Close()
                Next
            End If

            If serializeerror Then
                ReDim xmllines(-1)
            End If

            Dim xmllist As String = SafeJoin(1, xmllines)

            clientcommander.SendCommand({"dynamicprofile", "listresult", Converter.ToString(asyncParam.deviceid), asyncParam.uuid, asyncParam.userparams(0), asyncParam.commandname, If(successful, "ok", "error"), xmllist, "0"}, asyncParam.clientcontext)

            centralunlock()
        End If
    End Sub

    ''' <summary>
    ''' Starts a Media2 GetMetadataConfigurations request on the params' onvifmedia2 client.
    ''' </summary>
    Private Sub onvifmedia2getmetadataconfigurations(ByVal state As Object)
        Dim asyncParam As AsyncONVIFParams = state
        Dim onvifclient As OnvifMedia2.Media2Binding = asyncParam.onvifmedia2
        AddHandler onvifclient.GetMetadataConfigurationsCompleted, AddressOf onvifmedia2getmetadataconfigurationscallback
        Try
            ' Both leading arguments are Nothing, which leaves the operation's two optional filter
            ' arguments empty.
            onvifclient.GetMetadataConfigurationsAsync(Nothing, Nothing, asyncParam)
        Catch ex As Exception
            Dim cancelargs As New OnvifMedia2.GetMetadataConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncParam)
            onvifmedia2getmetadataconfigurationscallback(onvifclient, cancelargs)
            Exit Sub
        End Try

        ThreadPool.RegisterWaitForSingleObject(asyncParam.waithandle, AddressOf onviftimeoutcallback, asyncParam, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Media2 metadata handler. Like the other Media2 handler, it ends the reply with "1".
    ''' </summary>
    Private Sub onvifmedia2getmetadataconfigurationscallback(ByVal sender As Object, ByVal e As OnvifMedia2.GetMetadataConfigurationsCompletedEventArgs)
        Dim onvifclient As OnvifMedia2.Media2Binding = sender
        RemoveHandler onvifclient.GetMetadataConfigurationsCompleted, AddressOf onvifmedia2getmetadataconfigurationscallback
        onvifclient.Dispose()

        Dim asyncParam As AsyncONVIFParams = e.UserState
        If asyncParam IsNot Nothing Then
            asyncParam.waithandle.Set()
        End If

        Dim successful As Boolean = True
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            successful = False
        End If

        Dim onvifresponse As OnvifMedia2.MetadataConfiguration() = Nothing
        If successful Then
            Try
                onvifresponse = e.Result
            Catch ex As Exception
                successful = False
            End Try
        End If

        If onvifresponse Is Nothing Then
            successful = False
        End If

        If centrallock() Then
            Dim deviceid As Short = asyncParam.deviceid
            If Not checkdevicecontext(deviceid) Then
                centralunlock()
                Exit Sub
            End If

            Dim serializeerror As Boolean
            Dim xmllines As String()
            xmllines = {}
            If successful Then
                Dim onvifresponselen As Integer = UBound(onvifresponse) + 1
                Dim xmlserializer As New XmlSerializer(GetType(OnvifMedia2.MetadataConfiguration))
                ReDim xmllines(onvifresponselen - 1)
                For i As Integer = 0 To onvifresponselen - 1
                    Dim memstream As New StringWriter
                    If onvifresponse(i) IsNot Nothing Then
                        With onvifresponse(i)
                            xmlupdateattributes(.AnyAttr)
                        End With
                    End If
                    Try
                        xmlserializer.Serialize(memstream, onvifresponse(i))
                        xmllines(i) = memstream.ToString
                    Catch ex As Exception
                        serializeerror = True
                        successful = False
                    End Try
                    memstream.Close()
                Next
            End If

            If serializeerror Then
                ReDim xmllines(-1)
            End If

            Dim xmllist As String = SafeJoin(1, xmllines)

            ' Apart from the "1" flag and the serialized type, this reply has the same layout as
            ' the Media and PTZ list results.
            clientcommander.SendCommand({"dynamicprofile", "listresult", Converter.ToString(asyncParam.deviceid), asyncParam.uuid, asyncParam.userparams(0), asyncParam.commandname, If(successful, "ok", "error"), xmllist, "1"}, asyncParam.clientcontext)

            centralunlock()
        End If
    End Sub

    ''' <summary>
    ''' Starts a Media AddVideoSourceConfiguration call, passing the first two user parameters as
    ''' its two token arguments. Unlike the list requests it also reads userparams(1), so the params
    ''' must carry at least two entries.
    ''' </summary>
    Private Sub onvifmediaaddvideosourceconfiguration(ByVal state As Object)
        Dim asyncParam As AsyncONVIFParams = state
        Dim onvifclient As OnvifMedia.MediaBinding = asyncParam.onvifmedia
        AddHandler onvifclient.AddVideoSourceConfigurationCompleted, AddressOf onvifmediaaddvideosourceconfigurationcallback
        Try
            onvifclient.AddVideoSourceConfigurationAsync(asyncParam.userparams(0), asyncParam.userparams(1), asyncParam)
        Catch ex As Exception
            ' This operation's completed event uses plain AsyncCompletedEventArgs, whose
            ' constructor takes only error, cancelled flag and user state, so the cancelled
            ' arguments are built from that type.
            Dim cancelargs As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncParam)
            onvifmediaaddvideosourceconfigurationcallback(onvifclient, cancelargs)
            Exit Sub
        End Try

        ' The timeout is armed after the call starts, as in the list starters. The handler must
        ' signal waithandle to end the wait before ONVIFTIMEOUT.
        ThreadPool.RegisterWaitForSingleObject(asyncParam.waithandle, AddressOf onviftimeoutcallback, asyncParam, ONVIFTIMEOUT, True)
    End Sub

End Class
