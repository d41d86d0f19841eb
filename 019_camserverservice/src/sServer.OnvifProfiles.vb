' Handles ONVIF media profile requests for the camera server. Each start routine attaches a
' completion handler, begins an asynchronous Media or Media2 SOAP call, and arms a thread-pool
' wait on the request's wait handle. The matching callback detaches itself, disposes the binding
' and sets that handle, then does its work under the central lock. Profile-list replies are merged
' into the DYNAMICPROFILE table and broadcast to every client. Create, delete, load and list
' replies go to the requesting client, tagged with its uuid. One AsyncONVIFParams object, passed
' as the async user state, carries the device id, request parameters, binding and client context
' from start routine to callback.
Imports System.Management
Imports System.Threading
Imports System.IO
Imports System.IO.Compression
Imports pelverex
Imports solrenor
Imports pelbera
Imports selrorex
Imports drasario
Imports privaza
Imports dalbemex
Imports jalderex
Imports belsarel
Imports System.DirectoryServices.Protocols
Imports atsonvif
Imports Microsoft.Web.Services3
Imports System.Xml.Serialization
Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Merges a Media1 GetProfiles reply into DYNAMICPROFILE for one device and broadcasts the
    ''' refreshed token and name lists to all clients. Any failure simply returns, with no table
    ''' change and no message to clients.
    ''' </summary>
    Private Sub onvifmediagetprofilescallback(ByVal sender As Object, ByVal e As OnvifMedia.GetProfilesCompletedEventArgs)

        Dim media As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)

        ' Unhooking and disposing come before every early exit, so each completion path leaves the
        ' binding detached and released.
        RemoveHandler media.GetProfilesCompleted, AddressOf onvifmediagetprofilescallback
        media.Dispose()

        ' Setting the handle signals the wait registered by the start routine, so that wait ends
        ' now rather than after ONVIFTIMEOUT. It is done before the lock is taken, so even a reply
        ' that is dropped later clears the timeout.
        Dim asyncparams As AsyncONVIFParams = DirectCast(e.UserState, AsyncONVIFParams)
        If Not asyncparams Is Nothing Then
            asyncparams.waithandle.Set()
        End If

        ' Cancelled also covers the synthetic completion that the start routines raise when
        ' beginning the call throws.
        If e.Cancelled Or Not e.Error Is Nothing Then Exit Sub

        Dim profiles() As OnvifMedia.Profile
        ' Reading e.Result on a generated proxy's event args can throw for a failed operation, so
        ' it stays guarded even after the Cancelled and Error check.
        Try
            profiles = e.Result
        Catch ex As Exception
            Exit Sub
        End Try
        'An error has occurred if profiles=null
        If profiles Is Nothing Then Exit Sub

        ' If the central lock can't be taken, the reply is dropped: no database change and no
        ' broadcast.
        If centrallock() = False Then Exit Sub

        Dim deviceid As Int16 = asyncparams.deviceid

        ' A False device-context check must release the lock before returning, because the lock is
        ' already held here.
        If checkdevicecontext(deviceid) = False Then
            centralunlock()
            Exit Sub
        End If

        ' validprofiles is sized for the worst case and filled densely. Each id is the 1-based
        ' position in the device's list, not the slot in validprofiles, so rejected profiles leave
        ' gaps. Example: of three profiles, if only the second fails CheckProfile, slots 0 and 1
        ' hold ids 1 and 3.
        Dim numprofiles As Integer = UBound(profiles) + 1
        Dim numvalidprofiles As Integer = 0
        Dim validprofiles(numprofiles - 1) As AsyncDynamicProfile
        For i As Integer = 0 To numprofiles - 1
            If HTTPDetector.CheckProfile(profiles(i)) = True Then
                validprofiles(numvalidprofiles) = New AsyncDynamicProfile With {.id = i + 1, .token = profiles(i).token, .name = profiles(i).Name}
                numvalidprofiles += 1
            End If
        Next
        ' Trims the array to the count kept. With zero valid profiles it becomes empty (UBound
        ' -1), the loops below run zero times, and every row for the device stays marked removed.
        ReDim Preserve validprofiles(numvalidprofiles - 1)

        serverdata.EnsureAtomicStart()

        ' Mark-and-sweep: every row for the device is marked removed first. Each valid profile
        ' then either inserts a new row or clears removed on its existing row. Profiles the device
        ' no longer reports stay at removed=1; they are not deleted.
        serverdata.RunOnce("UPDATE DYNAMICPROFILE SET removed=1 WHERE deviceid=" & Converter.ToString(deviceid))

        For i As Integer = 0 To UBound(validprofiles)
            Dim profileid As Integer = validprofiles(i).id
            ' Rows are keyed by deviceid plus the positional profileid. If a device reorders its
            ' profiles, the UPDATE branch overwrites token and name at that position. Single
            ' quotes are doubled for the SQL literal, so O'Neil is written as O''Neil.
            serverset = serverdata.RunResult("SELECT deviceid FROM DYNAMICPROFILE WHERE deviceid=" & Converter.ToString(deviceid) & " AND profileid=" & Converter.ToString(profileid))
            If Not serverset.Read Then  'it doesn't exist
                serverdata.RunOnce("INSERT INTO DYNAMICPROFILE(deviceid,profileid,token,name,removed) VALUES(" & Converter.ToString(deviceid) & "," & Converter.ToString(profileid) & ",'" & validprofiles(i).token.Replace("'", "''") & "','" & validprofiles(i).name.Replace("'", "''") & "',0)")
            Else
                serverdata.RunOnce("UPDATE DYNAMICPROFILE SET token='" & validprofiles(i).token.Replace("'", "''") & "',name='" & validprofiles(i).name.Replace("'", "''") & "',removed=0 WHERE deviceid=" & Converter.ToString(deviceid) & " AND profileid=" & Converter.ToString(profileid))
            End If
        Next

        ' Closes the bracket opened by EnsureAtomicStart. The dataset refresh runs only after it
        ' and reloads the rows with removed=0.
        serverdata.EnsureAtomicStop(False)

        refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")

        ' tokens and names share indices with validprofiles, so position k in both joined lists
        ' describes the same profile. With no valid profiles both arrays are empty.
        Dim tokens(numvalidprofiles - 1) As String
        Dim names(numvalidprofiles - 1) As String
        For i As Integer = 0 To UBound(validprofiles)
            tokens(i) = validprofiles(i).token
            names(i) = validprofiles(i).name
        Next

        ' Broadcast layout: kind, action, device id, joined tokens, joined names, then a media
        ' flag that is "0" here and "1" in the Media2 handler.
        Dim dynamicprofileevent(5) As String
        dynamicprofileevent(0) = "dynamicprofile"
        dynamicprofileevent(1) = "refresh"
        dynamicprofileevent(2) = Converter.ToString(deviceid)
        dynamicprofileevent(3) = StringHelper.SafeJoin(0, tokens)
        dynamicprofileevent(4) = StringHelper.SafeJoin(0, names)
        dynamicprofileevent(5) = "0"
        clientcommander.SendCommandToAll(dynamicprofileevent, Nothing)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Same merge and broadcast as the Media1 handler, but for Media2 MediaProfile results. The
    ''' only difference in output is the last event field.
    ''' </summary>
    Private Sub onvifmedia2getprofilescallback(ByVal sender As Object, ByVal e As OnvifMedia2.GetProfilesCompletedEventArgs)

        Dim media As OnvifMedia2.Media2Binding = DirectCast(sender, OnvifMedia2.Media2Binding)

        ' Detaching before disposal matters here too: GetProfilesCompleted on Media2 bindings is
        ' also used by the single-profile load path with a different handler.
        RemoveHandler media.GetProfilesCompleted, AddressOf onvifmedia2getprofilescallback
        media.Dispose()

        Dim asyncparams As AsyncONVIFParams = DirectCast(e.UserState, AsyncONVIFParams)
        If Not asyncparams Is Nothing Then
            asyncparams.waithandle.Set()
        End If

        If e.Cancelled Or Not e.Error Is Nothing Then Exit Sub

        Dim profiles() As OnvifMedia2.MediaProfile
        Try
            profiles = e.Result
        Catch ex As Exception
            Exit Sub
        End Try
        'An error has occurred if profiles=null
        If profiles Is Nothing Then Exit Sub

        If centrallock() = False Then Exit Sub

        Dim deviceid As Int16 = asyncparams.deviceid

        If checkdevicecontext(deviceid) = False Then
            centralunlock()
            Exit Sub
        End If

        ' Ids follow the same 1-based positional rule as the Media1 path, so either media version
        ' maps a device's profiles onto the same profileid values.
        Dim numprofiles As Integer = UBound(profiles) + 1
        Dim numvalidprofiles As Integer = 0
        Dim validprofiles(numprofiles - 1) As AsyncDynamicProfile
        For i As Integer = 0 To numprofiles - 1
            If HTTPDetector.CheckProfile(profiles(i)) = True Then
                validprofiles(numvalidprofiles) = New AsyncDynamicProfile With {.id = i + 1, .token = profiles(i).token, .name = profiles(i).Name}
                numvalidprofiles += 1
            End If
        Next
        ReDim Preserve validprofiles(numvalidprofiles - 1)

        serverdata.EnsureAtomicStart()

        ' Same mark-then-revive sweep as the Media1 handler. Rows not revived below stay at
        ' removed=1.
        serverdata.RunOnce("UPDATE DYNAMICPROFILE SET removed=1 WHERE deviceid=" & Converter.ToString(deviceid))

        For i As Integer = 0 To UBound(validprofiles)
            Dim profileid As Integer = validprofiles(i).id
            serverset = serverdata.RunResult("SELECT deviceid FROM DYNAMICPROFILE WHERE deviceid=" & Converter.ToString(deviceid) & " AND profileid=" & Converter.ToString(profileid))
            If Not serverset.Read Then  'it doesn't exist
                serverdata.RunOnce("INSERT INTO DYNAMICPROFILE(deviceid,profileid,token,name,removed) VALUES(" & Converter.ToString(deviceid) & "," & Converter.ToString(profileid) & ",'" & validprofiles(i).token.Replace("'", "''") & "','" & validprofiles(i).name.Replace("'", "''") & "',0)")
            Else
                serverdata.RunOnce("UPDATE DYNAMICPROFILE SET token='" & validprofiles(i).token.Replace("'", "''") & "',name='" & validprofiles(i).name.Replace("'", "''") & "',removed=0 WHERE deviceid=" & Converter.ToString(deviceid) & " AND profileid=" & Converter.ToString(profileid))
            End If
        Next

        serverdata.EnsureAtomicStop(False)

        refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")

        Dim tokens(numvalidprofiles - 1) As String
        Dim names(numvalidprofiles - 1) As String
        For i As Integer = 0 To UBound(validprofiles)
            tokens(i) = validprofiles(i).token
            names(i) = validprofiles(i).name
        Next

        Dim dynamicprofileevent(5) As String
        dynamicprofileevent(0) = "dynamicprofile"
        dynamicprofileevent(1) = "refresh"
        dynamicprofileevent(2) = Converter.ToString(deviceid)
        dynamicprofileevent(3) = StringHelper.SafeJoin(0, tokens)
        dynamicprofileevent(4) = StringHelper.SafeJoin(0, names)
        ' The "1" tells clients that these tokens came from the Media2 service.
        dynamicprofileevent(5) = "1"    'media2
        clientcommander.SendCommandToAll(dynamicprofileevent, Nothing)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Starts a Media1 CreateProfile with userparams(0) and userparams(1) as its two arguments. The
    ''' handler is attached before the call so that no completion can be missed.
    ''' </summary>
    Private Sub onvifmediacreateprofile(ByVal state As Object)
        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)
        Dim media As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler media.CreateProfileCompleted, AddressOf onvifmediacreateprofilecallback
        Try
            media.CreateProfileAsync(asyncparams.userparams(0), asyncparams.userparams(1), asyncparams)
        Catch ex As Exception
            ' If starting the call throws, a cancelled completion carrying the same asyncparams is
            ' passed straight to the callback. The client still gets an error reply, and the
            ' timeout wait is never registered.
            Dim result0 As New OnvifMedia.CreateProfileCompletedEventArgs(Nothing, Nothing, True, asyncparams)
            onvifmediacreateprofilecallback(media, result0)
            Exit Sub
        End Try
        ' The wait runs once (executeOnlyOnce is True). onviftimeoutcallback fires either when the
        ' callback sets the handle or after ONVIFTIMEOUT milliseconds.
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Works out success first. The table and the broadcast change only on success, but the
    ''' createresult reply is sent either way once the lock and device check pass.
    ''' </summary>
    Private Sub onvifmediacreateprofilecallback(ByVal sender As Object, ByVal e As OnvifMedia.CreateProfileCompletedEventArgs)
        Dim media As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)

        RemoveHandler media.CreateProfileCompleted, AddressOf onvifmediacreateprofilecallback
        media.Dispose()

        Dim asyncparams As AsyncONVIFParams = DirectCast(e.UserState, AsyncONVIFParams)
        If Not asyncparams Is Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True
        If e.Cancelled Or Not e.Error Is Nothing Then
            success = False
        End If

        Dim profile As OnvifMedia.Profile = Nothing
        If success = True Then
            Try
                profile = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        If success = True Then
            ' A profile that CheckProfile rejects counts as a failed create, so it is neither
            ' stored nor broadcast.
            If HTTPDetector.CheckProfile(profile) = False Then
                success = False
            End If
        End If

        If centrallock() = False Then Exit Sub

        Dim deviceid As Int16 = asyncparams.deviceid

        If checkdevicecontext(deviceid) = False Then
            centralunlock()
            Exit Sub
        End If

        Dim dynamicprofileevent(5) As String

        If success = True Then

            ' The new profileid comes from getnewmaxid over this device's rows. The same value is
            ' stored and sent in the add event, so clients can refer to the row.
            Dim maxid As Integer = getnewmaxid("DYNAMICPROFILE", "profileid", "deviceid=" & Converter.ToString(deviceid))
            serverdata.RunOnce("INSERT INTO DYNAMICPROFILE(deviceid,profileid,token,name,removed) VALUES(" & Converter.ToString(deviceid) & "," & Converter.ToString(maxid) & ",'" & profile.token.Replace("'", "''") & "','" & profile.Name.Replace("'", "''") & "',0)")

            refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")

            ' The add event goes to every client and carries the new id, token and name. It is
            ' sent only when the insert happened.
            dynamicprofileevent(0) = "dynamicprofile"
            dynamicprofileevent(1) = "add"
            dynamicprofileevent(2) = Converter.ToString(deviceid)
            dynamicprofileevent(3) = Converter.ToString(maxid)
            dynamicprofileevent(4) = profile.token
            dynamicprofileevent(5) = profile.Name
            clientcommander.SendCommandToAll(dynamicprofileevent, Nothing)

        End If

        ' This reply goes only to the requester through its clientcontext. The uuid lets that
        ' client pair the reply with its request.
        Dim dynamicprofileresult(4) As String
        dynamicprofileresult(0) = "dynamicprofile"
        dynamicprofileresult(1) = "createresult"
        dynamicprofileresult(2) = Converter.ToString(asyncparams.deviceid)
        dynamicprofileresult(3) = asyncparams.uuid
        dynamicprofileresult(4) = If(success = True, "ok", "error")
        clientcommander.SendCommand(dynamicprofileresult, asyncparams.clientcontext, 0, False, 0, Nothing)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Starts a Media1 DeleteProfile for the token in userparams(0). The fallback builds a plain
    ''' AsyncCompletedEventArgs because this operation's completion carries no result.
    ''' </summary>
    Private Sub onvifmediadeleteprofile(ByVal state As Object)

        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)
        Dim media As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler media.DeleteProfileCompleted, AddressOf onvifmediadeleteprofilecallback

        Try
            media.DeleteProfileAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            Dim result0 As New System.ComponentModel.AsyncCompletedEventArgs(Nothing, True, asyncparams)
            onvifmediadeleteprofilecallback(media, result0)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)
    End Sub

    ''' <summary>
    ''' Deletes the stored row only if the device reports success, then broadcasts the removal and
    ''' always answers the requester with removeresult.
    ''' </summary>
    Private Sub onvifmediadeleteprofilecallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        Dim media As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)

        RemoveHandler media.DeleteProfileCompleted, AddressOf onvifmediadeleteprofilecallback
        media.Dispose()

        Dim asyncparams As AsyncONVIFParams = DirectCast(e.UserState, AsyncONVIFParams)
        If Not asyncparams Is Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True
        If e.Cancelled Or Not e.Error Is Nothing Then
            success = False
        End If

        ' The lock is taken only after success is decided, so nothing is held across the reply
        ' inspection.
        If centrallock() = False Then Exit Sub

        Dim deviceid As Int16 = asyncparams.deviceid

        If checkdevicecontext(deviceid) = False Then
            centralunlock()
            Exit Sub
        End If

        Dim dynamicprofileevent(3) As String
        If success = True Then

            ' Unlike the sweep in the list handlers, this removes the row outright and matches by
            ' token rather than profileid. The token comes from the original request, not from the
            ' reply.
            serverdata.RunOnce("DELETE FROM DYNAMICPROFILE WHERE deviceid=" & Converter.ToString(deviceid) & " AND token='" & asyncparams.userparams(0).Replace("'", "''") & "'")

            refreshserverdataset("DYNAMICPROFILE", "deviceid,profileid", "removed=0")

            dynamicprofileevent(0) = "dynamicprofile"
            dynamicprofileevent(1) = "remove"
            dynamicprofileevent(2) = Converter.ToString(deviceid)
            ' The remove event identifies the profile by token, not by profileid.
            dynamicprofileevent(3) = asyncparams.userparams(0)
            clientcommander.SendCommandToAll(dynamicprofileevent, Nothing)

        End If

        Dim dynamicprofileresult(4) As String
        dynamicprofileresult(0) = "dynamicprofile"
        dynamicprofileresult(1) = "removeresult"
        dynamicprofileresult(2) = Converter.ToString(asyncparams.deviceid)
        dynamicprofileresult(3) = asyncparams.uuid
        dynamicprofileresult(4) = If(success = True, "ok", "error")
        clientcommander.SendCommand(dynamicprofileresult, asyncparams.clientcontext, 0, False, 0, Nothing)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Starts a Media1 GetProfile for the token in userparams(0). Its callback serializes the
    ''' single profile returned.
    ''' </summary>
    Private Sub onvifmediagetprofile(ByVal state As Object)

        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)

        Dim media As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler media.GetProfileCompleted, AddressOf onvifmediagetprofilecallback

        Try
            media.GetProfileAsync(asyncparams.userparams(0), asyncparams)
        Catch ex As Exception
            Dim result0 As New OnvifMedia.GetProfileCompletedEventArgs(Nothing, Nothing, True, asyncparams)
            onvifmediagetprofilecallback(media, result0)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' The Media2 load path calls GetProfiles with the token in userparams(0) and the type list
    ''' {"All"}. It is wired to onvifmedia2getprofilecallback, which uses only the first profile
    ''' returned, not to the list-merging handler.
    ''' </summary>
    Private Sub onvifmedia2getprofile(ByVal state As Object)

        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)

        Dim media As OnvifMedia2.Media2Binding = asyncparams.onvifmedia2
        AddHandler media.GetProfilesCompleted, AddressOf onvifmedia2getprofilecallback

        Try
            media.GetProfilesAsync(asyncparams.userparams(0), {"All"}, asyncparams)
        Catch ex As Exception
            Dim result0 As New OnvifMedia2.GetProfilesCompletedEventArgs(Nothing, Nothing, True, asyncparams)
            onvifmedia2getprofilecallback(media, result0)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Sends one profile to the requester as XML, with the Media1 flag. profilexml is empty
    ''' whenever success is False, including when serialization fails.
    ''' </summary>
    Private Sub onvifmediagetprofilecallback(ByVal sender As Object, ByVal e As OnvifMedia.GetProfileCompletedEventArgs)

        Dim media As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)

        RemoveHandler media.GetProfileCompleted, AddressOf onvifmediagetprofilecallback
        media.Dispose()

        Dim asyncparams As AsyncONVIFParams = DirectCast(e.UserState, AsyncONVIFParams)
        If Not asyncparams Is Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True
        If e.Cancelled Or Not e.Error Is Nothing Then
            success = False
        End If

        Dim profile As OnvifMedia.Profile = Nothing
        If success = True Then
            Try
                profile = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        If success = True Then
            If HTTPDetector.CheckProfile(profile) = False Then
                success = False
            End If
        End If

        If centrallock() = False Then Exit Sub

        Dim deviceid As Int16 = asyncparams.deviceid

        If checkdevicecontext(deviceid) = False Then
            centralunlock()
            Exit Sub
        End If

        Dim profilexml As String
        If success = True Then
            ' xmlupdateattributes is applied to the profile before serialization, so whatever it
            ' changes ends up in the XML. A failure during Serialize turns the reply into an error
            ' with empty XML.
            Dim ser As New XmlSerializer(GetType(OnvifMedia.Profile))
            Dim swr As New StringWriter()
            xmlupdateattributes(profile)
            Try
                ser.Serialize(swr, profile)
                profilexml = swr.ToString()
            Catch ex As Exception
                profilexml = ""
                success = False
            End Try
            ' Close sits outside the Try, so the writer is closed whether Serialize succeeded or
            ' not.
            swr.Close()
        Else
            profilexml = ""
        End If

        ' Reply layout: kind, loadresult, device id, uuid, status, XML, then the media flag.
        Dim dynamicprofileresult(6) As String
        dynamicprofileresult(0) = "dynamicprofile"
        dynamicprofileresult(1) = "loadresult"
        dynamicprofileresult(2) = Converter.ToString(asyncparams.deviceid)
        dynamicprofileresult(3) = asyncparams.uuid
        dynamicprofileresult(4) = If(success = True, "ok", "error")
        dynamicprofileresult(5) = profilexml
        dynamicprofileresult(6) = "0"   'media1
        clientcommander.SendCommand(dynamicprofileresult, asyncparams.clientcontext, 0, False, 0, Nothing)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Media2 counterpart of the load callback. A missing or empty array counts as failure, and
    ''' only profiles(0) is checked and serialized; extra entries are ignored.
    ''' </summary>
    Private Sub onvifmedia2getprofilecallback(ByVal sender As Object, ByVal e As OnvifMedia2.GetProfilesCompletedEventArgs)

        Dim media As OnvifMedia2.Media2Binding = DirectCast(sender, OnvifMedia2.Media2Binding)

        RemoveHandler media.GetProfilesCompleted, AddressOf onvifmedia2getprofilecallback
        media.Dispose()

        Dim asyncparams As AsyncONVIFParams = DirectCast(e.UserState, AsyncONVIFParams)
        If Not asyncparams Is Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True
        If e.Cancelled Or Not e.Error Is Nothing Then
            success = False
        End If

        Dim profiles As OnvifMedia2.MediaProfile() = Nothing
        If success = True Then
            Try
                profiles = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        If success = True Then
            ' UBound of an empty array is -1. OrElse keeps UBound from running on Nothing, and
            ' this check ensures profiles(0) below is read only when an element exists.
            If profiles Is Nothing OrElse UBound(profiles) = -1 Then
                success = False
            End If
        End If
        If success = True Then
            If HTTPDetector.CheckProfile(profiles(0)) = False Then
                success = False
            End If
        End If

        If centrallock() = False Then Exit Sub

        Dim deviceid As Int16 = asyncparams.deviceid

        If checkdevicecontext(deviceid) = False Then
            centralunlock()
            Exit Sub
        End If

        Dim profilexml As String
        If success = True Then
            Dim ser As New XmlSerializer(GetType(OnvifMedia2.MediaProfile))
            Dim swr As New StringWriter()
            xmlupdateattributes(profiles(0))
            Try
                ser.Serialize(swr, profiles(0))
                profilexml = swr.ToString()
            Catch ex As Exception
                profilexml = ""
                success = False
            End Try
            swr.Close()
        Else
            profilexml = ""
        End If

        Dim dynamicprofileresult(6) As String
        dynamicprofileresult(0) = "dynamicprofile"
        dynamicprofileresult(1) = "loadresult"
        dynamicprofileresult(2) = Converter.ToString(asyncparams.deviceid)
        dynamicprofileresult(3) = asyncparams.uuid
        dynamicprofileresult(4) = If(success = True, "ok", "error")
        dynamicprofileresult(5) = profilexml
        ' Same layout as the Media1 load reply, but the flag marks the XML as a Media2
        ' MediaProfile.
        dynamicprofileresult(6) = "1"   'media2
        clientcommander.SendCommand(dynamicprofileresult, asyncparams.clientcontext, 0, False, 0, Nothing)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Starts Media1 GetVideoSourceConfigurations. The call takes no request arguments besides the
    ''' user state.
    ''' </summary>
    Private Sub onvifmediagetvideosourceconfigurations(ByVal state As Object)

        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)

        Dim media As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler media.GetVideoSourceConfigurationsCompleted, AddressOf onvifmediagetvideosourceconfigurationscallback

        Try
            media.GetVideoSourceConfigurationsAsync(asyncparams)
        Catch ex As Exception
            Dim result0 As New OnvifMedia.GetVideoSourceConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams)
            onvifmediagetvideosourceconfigurationscallback(media, result0)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Returns every video source configuration of the device to the requester as a joined list of
    ''' XML strings. A null array counts as failure even when the call reported no error.
    ''' </summary>
    Private Sub onvifmediagetvideosourceconfigurationscallback(ByVal sender As Object, ByVal e As OnvifMedia.GetVideoSourceConfigurationsCompletedEventArgs)

        Dim media As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)

        RemoveHandler media.GetVideoSourceConfigurationsCompleted, AddressOf onvifmediagetvideosourceconfigurationscallback
        media.Dispose()

        Dim asyncparams As AsyncONVIFParams = DirectCast(e.UserState, AsyncONVIFParams)
        If Not asyncparams Is Nothing Then
            asyncparams.waithandle.Set()
        End If

        Dim success As Boolean = True
        If e.Cancelled Or Not e.Error Is Nothing Then
            success = False
        End If

        Dim configurations As OnvifMedia.VideoSourceConfiguration() = Nothing
        If success = True Then
            Try
                configurations = e.Result
            Catch ex As Exception
                success = False
            End Try
        End If

        ' This check sits outside the success block, so the earlier failure paths, which leave
        ' configurations Nothing, are covered as well.
        If configurations Is Nothing Then success = False

        If centrallock() = False Then Exit Sub

        Dim deviceid As Int16 = asyncparams.deviceid

        If checkdevicecontext(deviceid) = False Then
            centralunlock()
            Exit Sub
        End If

        ' Starts as an empty array, so a failed request still yields an empty list to join.
        Dim configurationsxml(-1) As String
        Dim xmlerror As Boolean
        If success = True Then
            Dim numconfigurations As Integer = UBound(configurations) + 1
            ' One serializer is reused for every entry. xmlupdateattributes runs on each non-null
            ' entry's AnyAttr before that entry is serialized. After one entry fails, the rest are
            ' still attempted, but the result is discarded below.
            Dim ser As New XmlSerializer(GetType(OnvifMedia.VideoSourceConfiguration))
            ReDim configurationsxml(numconfigurations - 1)
            For i As Integer = 0 To numconfigurations - 1
                Dim swr As New StringWriter()
                If configurations(i) Is Nothing = False Then xmlupdateattributes(configurations(i).AnyAttr)
                Try
                    ser.Serialize(swr, configurations(i))
                    configurationsxml(i) = swr.ToString()
                Catch ex As Exception
                    xmlerror = True
                    success = False
                End Try
                swr.Close()
            Next
        End If

        ' One entry that fails to serialize clears the whole list, so the client never gets a list
        ' with a gap. The status field then reports an error.
        If xmlerror = True Then
            ReDim configurationsxml(-1)
        End If

        Dim sconfigurationsxml As String = StringHelper.SafeJoin(1, configurationsxml)

        ' Echoes userparams(0) and commandname so the client can tell which list request this
        ' answers. The status, the joined XML and the Media1 flag follow.
        Dim dynamicprofileresult(8) As String
        dynamicprofileresult(0) = "dynamicprofile"
        dynamicprofileresult(1) = "listresult"
        dynamicprofileresult(2) = Converter.ToString(asyncparams.deviceid)
        dynamicprofileresult(3) = asyncparams.uuid
        dynamicprofileresult(4) = asyncparams.userparams(0)
        dynamicprofileresult(5) = asyncparams.commandname
        dynamicprofileresult(6) = If(success = True, "ok", "error")
        dynamicprofileresult(7) = sconfigurationsxml
        dynamicprofileresult(8) = "0"   'media1
        clientcommander.SendCommand(dynamicprofileresult, asyncparams.clientcontext, 0, False, 0, Nothing)

        centralunlock()

    End Sub

    ''' <summary>
    ''' Starts Media1 GetVideoEncoderConfigurations, using the same attach, call, fallback and
    ''' timeout sequence as the other start routines.
    ''' </summary>
    Private Sub onvifmediagetvideoencoderconfigurations(ByVal state As Object)

        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)

        Dim media As OnvifMedia.MediaBinding = asyncparams.onvifmedia
        AddHandler media.GetVideoEncoderConfigurationsCompleted, AddressOf onvifmediagetvideoencoderconfigurationscallback

        Try
            media.GetVideoEncoderConfigurationsAsync(asyncparams)
        Catch ex As Exception
            Dim result0 As New OnvifMedia.GetVideoEncoderConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams)
            onvifmediagetvideoencoderconfigurationscallback(media, result0)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

    ''' <summary>
    ''' Starts the Media2 GetVideoEncoderConfigurations call with both of its request arguments
    ''' passed as Nothing. The user state still carries asyncparams for the callback and the timeout
    ''' wait.
    ''' </summary>
    Private Sub onvifmedia2getvideoencoderconfigurations(ByVal state As Object)

        Dim asyncparams As AsyncONVIFParams = DirectCast(state, AsyncONVIFParams)

        Dim media As OnvifMedia2.Media2Binding = asyncparams.onvifmedia2
        AddHandler media.GetVideoEncoderConfigurationsCompleted, AddressOf onvifmedia2getvideoencoderconfigurationscallback

        Try
            media.GetVideoEncoderConfigurationsAsync(Nothing, Nothing, asyncparams)
        Catch ex As Exception
            Dim result0 As New OnvifMedia2.GetVideoEncoderConfigurationsCompletedEventArgs(Nothing, Nothing, True, asyncparams)
            onvifmedia2getvideoencoderconfigurationscallback(media, result0)
            Exit Sub
        End Try
        ThreadPool.RegisterWaitForSingleObject(asyncparams.waithandle, AddressOf onviftimeoutcallback, asyncparams, ONVIFTIMEOUT, True)

    End Sub

End Class
