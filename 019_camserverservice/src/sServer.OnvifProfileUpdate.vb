' Drives dynamic ONVIF profile changes and encoder-option queries on a camera through the Media
' service, one asynchronous request per AsyncONVIFParams state. Each worker attaches its
' completion handler to the binding held in the state and starts the asynchronous call. It then
' registers a one-shot thread-pool wait on the state's wait handle, so either the completion or
' onviftimeoutcallback after ONVIFTIMEOUT ends the request. Every add and remove handler detaches
' itself and passes into onvifmediaupdateconfigurationentitycommoncallback. That method disposes
' the binding, sets the wait handle and, under the central lock, sends a
' "dynamicprofile"/"updateresult" message with "ok" or "error" to the requesting client context.
' The Media 1 options query follows the same path but sends back the device's options as XML in an
' "optionsresult" message, so a binding serves exactly one call before it is disposed.
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Xml
Imports System.IO
Imports System.Threading
Imports System.Threading.Thread
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Security.Cryptography

Imports GALVEFENCamClientCommon
Imports GALVEFENCamAlgoHost
Imports System.Drawing
Imports GALVEFENEventTypes
Imports GALVEFENCamCore
Imports GALVEFENEventDecls
Imports GALVEFENCamServiceDecls
Imports System.Net.Mail
Imports GALVEFENCamLicensing
Imports GALVEFENCamDataGateLibrary
Imports GALVEFENOnvif
Imports SolreNor
Imports GALVEFENSql
Imports PrivaZa
Imports GALVEFENPayloadDefinitions
Imports System.DirectoryServices
Imports BelsaRel
Imports System.Xml.Serialization


Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

#Region "Protected Classes"

#End Region

#Region "Private Constants"
#End Region


#Region "Onvif profile updating"
    ''' <summary>
    ''' Runs on completion of AddVideoSourceConfigurationAsync; sender is the binding that raised
    ''' the event, and the delegate is removed before the shared handler disposes that binding.
    ''' </summary>
    Private Sub onvifmediaaddvideosourceconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.AddVideoSourceConfigurationCompleted, AddressOf onvifmediaaddvideosourceconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Worker for one request: state must be an AsyncONVIFParams carrying a live Media binding, the
    ''' requesting client context and, in userparams(0), the token the remove call needs.
    ''' </summary>
    Private Sub onvifmediaremovevideosourceconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        ' The handler is attached before the call starts, so a completion raised right away on
        ' another thread still reaches it.
        AddHandler onvifmedia.RemoveVideoSourceConfigurationCompleted, AddressOf onvifmediaremovevideosourceconfigurationcallback
        Try
            onvifmedia.RemoveVideoSourceConfigurationAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaremovevideosourceconfigurationcallback(onvifmedia, args)
            ' Returning here skips the timeout registration; the handle is already set, so a wait
            ' registered now would only fire at once with nothing left to do.
            Return
        End Try
        ' With executeOnlyOnce True the wait fires once: when the completion handler sets
        ' waithandle, with timedOut False, or when ONVIFTIMEOUT elapses first, with timedOut True,
        ' and onviftimeoutcallback gets the same state.
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Detaches from RemoveVideoSourceConfigurationCompleted so the per-call AddHandler in the
    ''' worker stays balanced, then reports through the shared handler.
    ''' </summary>
    Private Sub onvifmediaremovevideosourceconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.RemoveVideoSourceConfigurationCompleted, AddressOf onvifmediaremovevideosourceconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Add calls take two user parameters, passed in the ONVIF Media order of profile token, then
    ''' configuration token; userparams must hold at least two entries or indexing fails before the
    ''' call is made.
    ''' </summary>
    Private Sub onvifmediaaddvideoencoderconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.AddVideoEncoderConfigurationCompleted, AddressOf onvifmediaaddvideoencoderconfigurationcallback
        Try
            onvifmedia.AddVideoEncoderConfigurationAsync(asyncparams.userparams(0), asyncparams.userparams(1), asyncparams)
        Catch ex As Exception
            ' Cancelled True makes the shared handler compute success as False, so a call that
            ' never started is reported to the client exactly like a device fault.
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaaddvideoencoderconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ' Registered only after the call was started successfully; the timeout clock therefore
        ' starts after the request has been handed to the binding.
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Same detach-then-report step as every other add handler; removing the delegate also keeps a
    ''' later event on this binding from running the report twice.
    ''' </summary>
    Private Sub onvifmediaaddvideoencoderconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.AddVideoEncoderConfigurationCompleted, AddressOf onvifmediaaddvideoencoderconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Remove calls need only userparams(0); the configuration is identified by the profile it is
    ''' removed from.
    ''' </summary>
    Private Sub onvifmediaremovevideoencoderconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.RemoveVideoEncoderConfigurationCompleted, AddressOf onvifmediaremovevideoencoderconfigurationcallback
        Try
            onvifmedia.RemoveVideoEncoderConfigurationAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            ' Calling the handler directly keeps one exit path: the handler, not this worker,
            ' disposes the binding and signals the wait handle.
            onvifmediaremovevideoencoderconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Completion of RemoveVideoEncoderConfigurationAsync; the result carries no data, so only
    ''' Cancelled and Error decide between "ok" and "error".
    ''' </summary>
    Private Sub onvifmediaremovevideoencoderconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.RemoveVideoEncoderConfigurationCompleted, AddressOf onvifmediaremovevideoencoderconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Audio source variant of the add worker: profile token in userparams(0), audio source
    ''' configuration token in userparams(1), same timeout and failure handling.
    ''' </summary>
    Private Sub onvifmediaaddaudiosourceconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.AddAudioSourceConfigurationCompleted, AddressOf onvifmediaaddaudiosourceconfigurationcallback
        Try
            onvifmedia.AddAudioSourceConfigurationAsync(asyncparams.userparams(0), asyncparams.userparams(1), asyncparams)
        Catch ex As Exception
            ' The synthetic args carry asyncparams as UserState; the shared handler depends on
            ' that state to find the device, uuid and client context.
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaaddaudiosourceconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Detaches from AddAudioSourceConfigurationCompleted and reports; if the binding raised this
    ''' event for an unrelated request, the state in e.UserState still selects the client that gets
    ''' the answer.
    ''' </summary>
    Private Sub onvifmediaaddaudiosourceconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.AddAudioSourceConfigurationCompleted, AddressOf onvifmediaaddaudiosourceconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Audio source removal, started and guarded exactly like the other removals, with
    ''' userparams(0) as its only argument.
    ''' </summary>
    Private Sub onvifmediaremoveaudiosourceconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.RemoveAudioSourceConfigurationCompleted, AddressOf onvifmediaremoveaudiosourceconfigurationcallback
        Try
            onvifmedia.RemoveAudioSourceConfigurationAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaremoveaudiosourceconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Completion of RemoveAudioSourceConfigurationAsync, reported through the shared handler after
    ''' detaching.
    ''' </summary>
    Private Sub onvifmediaremoveaudiosourceconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.RemoveAudioSourceConfigurationCompleted, AddressOf onvifmediaremoveaudiosourceconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Audio encoder add worker; a failure to start is reported as "error" without waiting for the
    ''' timeout.
    ''' </summary>
    Private Sub onvifmediaaddaudioencoderconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.AddAudioEncoderConfigurationCompleted, AddressOf onvifmediaaddaudioencoderconfigurationcallback
        Try
            onvifmedia.AddAudioEncoderConfigurationAsync(asyncparams.userparams(0), asyncparams.userparams(1), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaaddaudioencoderconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Detaches from AddAudioEncoderConfigurationCompleted before the shared handler disposes the
    ''' binding.
    ''' </summary>
    Private Sub onvifmediaaddaudioencoderconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.AddAudioEncoderConfigurationCompleted, AddressOf onvifmediaaddaudioencoderconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Audio encoder removal; userparams(0) selects the profile it is removed from.
    ''' </summary>
    Private Sub onvifmediaremoveaudioencoderconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.RemoveAudioEncoderConfigurationCompleted, AddressOf onvifmediaremoveaudioencoderconfigurationcallback
        Try
            onvifmedia.RemoveAudioEncoderConfigurationAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaremoveaudioencoderconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Completion of RemoveAudioEncoderConfigurationAsync, reported through the shared handler.
    ''' </summary>
    Private Sub onvifmediaremoveaudioencoderconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.RemoveAudioEncoderConfigurationCompleted, AddressOf onvifmediaremoveaudioencoderconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' PTZ add worker, passing profile token and PTZ configuration token from the first two user
    ''' parameters.
    ''' </summary>
    Private Sub onvifmediaaddptzconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.AddPTZConfigurationCompleted, AddressOf onvifmediaaddptzconfigurationcallback
        Try
            onvifmedia.AddPTZConfigurationAsync(asyncparams.userparams(0), asyncparams.userparams(1), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaaddptzconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Completion of AddPTZConfigurationAsync; the handler is removed first so it runs once per
    ''' request.
    ''' </summary>
    Private Sub onvifmediaaddptzconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.AddPTZConfigurationCompleted, AddressOf onvifmediaaddptzconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' PTZ removal worker; like every worker, it leaves the answer to the completion handler or
    ''' onviftimeoutcallback.
    ''' </summary>
    Private Sub onvifmediaremoveptzconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.RemovePTZConfigurationCompleted, AddressOf onvifmediaremoveptzconfigurationcallback
        Try
            onvifmedia.RemovePTZConfigurationAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaremoveptzconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Completion of RemovePTZConfigurationAsync, reported through the shared handler.
    ''' </summary>
    Private Sub onvifmediaremoveptzconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.RemovePTZConfigurationCompleted, AddressOf onvifmediaremoveptzconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Video analytics add worker; userparams(0) and userparams(1) are passed through unchanged as
    ''' the two tokens.
    ''' </summary>
    Private Sub onvifmediaaddvideoanalyticsconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.AddVideoAnalyticsConfigurationCompleted, AddressOf onvifmediaaddvideoanalyticsconfigurationcallback
        Try
            onvifmedia.AddVideoAnalyticsConfigurationAsync(asyncparams.userparams(0), asyncparams.userparams(1), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaaddvideoanalyticsconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Completion of AddVideoAnalyticsConfigurationAsync, reported through the shared handler after
    ''' detaching.
    ''' </summary>
    Private Sub onvifmediaaddvideoanalyticsconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.AddVideoAnalyticsConfigurationCompleted, AddressOf onvifmediaaddvideoanalyticsconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Video analytics removal worker, started and guarded like the other removals.
    ''' </summary>
    Private Sub onvifmediaremovevideoanalyticsconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.RemoveVideoAnalyticsConfigurationCompleted, AddressOf onvifmediaremovevideoanalyticsconfigurationcallback
        Try
            onvifmedia.RemoveVideoAnalyticsConfigurationAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaremovevideoanalyticsconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Completion of RemoveVideoAnalyticsConfigurationAsync, reported through the shared handler.
    ''' </summary>
    Private Sub onvifmediaremovevideoanalyticsconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.RemoveVideoAnalyticsConfigurationCompleted, AddressOf onvifmediaremovevideoanalyticsconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Shared finish for every add and remove request: it frees the binding, ends the pending
    ''' timeout wait and reports a plain success flag to the client that asked.
    ''' </summary>
    Private Sub onvifmediaupdateconfigurationentitycommoncallback(onvifmedia As OnvifMedia.MediaBinding, e As System.ComponentModel.AsyncCompletedEventArgs)
        ' The binding is disposed before anything else, so it cannot be reused; each new request
        ' needs a new binding in its state.
        onvifmedia.Dispose()
        Dim asyncparams As AsyncONVIFParams = e.UserState
        If Not (asyncparams Is Nothing) Then
            ' Setting the handle lets the one-shot registered wait fire with timedOut False
            ' instead of waiting out ONVIFTIMEOUT.
            asyncparams.waithandle.Set()
        End If
        Dim success As Boolean = True
        ' Success needs both a completed call and no error; the synthetic args from a failed start
        ' have Cancelled True and so yield False.
        If e.Cancelled OrElse Not (e.Error Is Nothing) Then
            success = False
        End If
        ' Client sends and device checks happen only while holding the central lock; if the lock
        ' cannot be taken, no message is sent.
        If Me.centrallock() Then
            Dim deviceid As Short = asyncparams.deviceid
            ' If the device context no longer checks out, the lock is released and the result is
            ' dropped without telling the client.
            If Not Me.checkdevicecontext(deviceid) Then
                Me.centralunlock()
                Return
            End If
            ' Five fields. For device 7 with uuid u after a faulted call, the message is
            ' dynamicprofile, updateresult, the Converter text of 7, u, error.
            Dim outparams(4) As String
            outparams(0) = "dynamicprofile"
            outparams(1) = "updateresult"
            outparams(2) = Converter.ToString(asyncparams.deviceid)
            outparams(3) = asyncparams.uuid
            outparams(4) = If(success, "ok", "error")
            ' Sent to the client context stored with the request, so the reply goes to whoever
            ' started it rather than to every client.
            Me.clientcommander.SendCommand(outparams, asyncparams.clientcontext, 0, False, 0, Nothing)
            Me.centralunlock()
        End If
    End Sub
    ''' <summary>
    ''' Metadata add worker: profile token and metadata configuration token from userparams(0) and
    ''' userparams(1).
    ''' </summary>
    Private Sub onvifmediaaddmetadataconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.AddMetadataConfigurationCompleted, AddressOf onvifmediaaddmetadataconfigurationcallback
        Try
            onvifmedia.AddMetadataConfigurationAsync(asyncparams.userparams(0), asyncparams.userparams(1), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaaddmetadataconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Completion of AddMetadataConfigurationAsync, reported through the shared handler after
    ''' detaching.
    ''' </summary>
    Private Sub onvifmediaaddmetadataconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.AddMetadataConfigurationCompleted, AddressOf onvifmediaaddmetadataconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Metadata removal worker, with userparams(0) as its only argument.
    ''' </summary>
    Private Sub onvifmediaremovemetadataconfiguration(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.RemoveMetadataConfigurationCompleted, AddressOf onvifmediaremovemetadataconfigurationcallback
        Try
            onvifmedia.RemoveMetadataConfigurationAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            Dim args As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediaremovemetadataconfigurationcallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Completion of RemoveMetadataConfigurationAsync, reported through the shared handler.
    ''' </summary>
    Private Sub onvifmediaremovemetadataconfigurationcallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.RemoveMetadataConfigurationCompleted, AddressOf onvifmediaremovemetadataconfigurationcallback
        onvifmediaupdateconfigurationentitycommoncallback(onvifmedia, e)
    End Sub
    ''' <summary>
    ''' Options query on the Media 1 binding. Both optional tokens are passed as Nothing, so the
    ''' request names no configuration or profile, and userparams are only echoed back in the reply.
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurationoptions(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler onvifmedia.GetVideoEncoderConfigurationOptionsCompleted, AddressOf onvifmediagetvideoencoderconfigurationoptionscallback
        Try
            onvifmedia.GetVideoEncoderConfigurationOptionsAsync(Nothing, Nothing, asyncparams)
        Catch ex As Exception
            ' The failure args use the typed options event args with a Nothing result and
            ' Cancelled True, so the options handler reports "error" with an empty payload.
            Dim args As New OnvifMedia.GetVideoEncoderConfigurationOptionsCompletedEventArgs(Nothing, Nothing, True, asyncparams)
            onvifmediagetvideoencoderconfigurationoptionscallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Same query on the state's Media2 binding, with its own handler and its own event args type;
    ''' the state must carry onvifmedia2 rather than onvifmedia.
    ''' </summary>
    Private Sub onvifmedia2getvideoencoderconfigurationoptions(state As Object)
        Dim asyncparams As AsyncONVIFParams = state
        Dim onvifmedia As OnvifMedia2.Media2Binding = asyncparams.onvifmedia2
        AddHandler onvifmedia.GetVideoEncoderConfigurationOptionsCompleted, AddressOf onvifmedia2getvideoencoderconfigurationoptionscallback
        Try
            onvifmedia.GetVideoEncoderConfigurationOptionsAsync(Nothing, Nothing, asyncparams)
        Catch ex As Exception
            ' A start failure is turned into a Media2 completion with Cancelled True and a Nothing
            ' result, following the Media 1 pattern.
            Dim args As New OnvifMedia2.GetVideoEncoderConfigurationOptionsCompletedEventArgs(Nothing, Nothing, True, asyncparams)
            onvifmedia2getvideoencoderconfigurationoptionscallback(onvifmedia, args)
            Return
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, New WaitOrTimerCallback(AddressOf onviftimeoutcallback), asyncparams, ONVIFTIMEOUT, True)
    End Sub
    ''' <summary>
    ''' Finishes the Media 1 options query: it disposes the binding, sets the wait handle, reads the
    ''' options, serializes them to XML and sends an "optionsresult" message.
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurationoptionscallback(sender As Object, e As OnvifMedia.GetVideoEncoderConfigurationOptionsCompletedEventArgs)
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        RemoveHandler onvifmedia.GetVideoEncoderConfigurationOptionsCompleted, AddressOf onvifmediagetvideoencoderconfigurationoptionscallback
        ' The binding is disposed here directly, because this path does not go through the shared
        ' handler.
        onvifmedia.Dispose()
        Dim asyncparams As AsyncONVIFParams = e.UserState
        If Not (asyncparams Is Nothing) Then
            asyncparams.waithandle.Set()
        End If
        Dim success As Boolean = True
        If e.Cancelled OrElse Not (e.Error Is Nothing) Then
            success = False
        End If
        Dim resp As OnvifMedia.VideoEncoderConfigurationOptions = Nothing
        If success Then
            ' e.Result is read only after a clean completion and is still guarded, since a failure
            ' while reading it must become "error" and not an unhandled exception on the callback
            ' thread.
            Try
                resp = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If
        ' A completed call that returns no options counts as a failure, so resp is never Nothing
        ' in the serialization branch below.
        If resp Is Nothing Then
            success = False
        End If
        ' Serialization and sending both happen under the central lock; a failed device check
        ' drops the reply, as in the shared handler.
        If Me.centrallock() Then
            Dim deviceid As Short = asyncparams.deviceid
            If Not Me.checkdevicecontext(deviceid) Then
                Me.centralunlock()
                Return
            End If
            Dim serialized As String
            If (success) Then
                'serialize options into xml string
                Dim ser As New XmlSerializer(GetType(OnvifMedia.VideoEncoderConfigurationOptions))
                Dim writer As New StringWriter()
                ' The options' extra attribute array goes through xmlupdateattributes and is
                ' assigned back to resp.AnyAttr, so whatever that call leaves in the array is what
                ' gets serialized.
                Dim alist() As XmlAttribute = resp.AnyAttr
                xmlupdateattributes(alist)
                resp.AnyAttr = alist
                ' Serialization writes into an in-memory StringWriter; the whole XML document
                ' becomes one string field of the message.
                Try
                    ser.Serialize(writer, resp)
                    serialized = writer.ToString()
                Catch ex As Exception
                    ' A serialization failure sends an empty payload and the status field reports
                    ' "error".
                    serialized = ""
                    success = False
                End Try
                ' The writer is closed on both the success and failure paths, because the catch
                ' does not rethrow.
                writer.Close()
            Else
                ' Failed queries still send a full nine-field message, with an empty payload in
                ' field 7.
                serialized = ""
            End If
            ' Nine fields: tag, "optionsresult", device id, uuid, the two echoed user parameters,
            ' status, XML payload and a fixed "0".
            Dim outparams(8) As String
            outparams(0) = "dynamicprofile"
            outparams(1) = "optionsresult"
            outparams(2) = Converter.ToString(asyncparams.deviceid)
            outparams(3) = asyncparams.uuid
            ' Both user parameters are echoed back unchanged so the client can match the reply to
            ' its request; userparams must hold at least two entries here.
            outparams(4) = asyncparams.userparams(0)
            outparams(5) = asyncparams.userparams(1)
            outparams(6) = If(success, "ok", "error")
            outparams(7) = serialized
            ' Field 8 is always "0" on this path.
            outparams(8) = "0"
            Me.clientcommander.SendCommand(outparams, asyncparams.clientcontext, 0, False, 0, Nothing)
            Me.centralunlock()
        End If
    End Sub
#End Region

End Class
