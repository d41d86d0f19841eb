' Turns notification text held in eventdata into device events for one channel. The constructor
' sets page1 to the get_notifications command. parseeventdata then cuts complete blocks between
' the "notification start:" and "notification end:" markers out of eventdata. It reads each
' block's notification and channel values with extractnotificationparam, and calls
' firenotifynative for known names whose channel equals deviceport.
Imports belnotec

Public Class cioImageEventParser
    Inherits cEventParser

    Private Const CMDNOTIFICATIONS As String = "/execute.cgi?opname=get_notifications"

    Private Const NOSTART As String = "notification start:"
    Private Const NOEND As String = "notification end:"

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport)

        page1 = CMDNOTIFICATIONS
    End Sub

    Protected Overrides Sub parseeventdata()
        Dim nocurrentchannel As Integer

        Do
            Dim startindex As Integer
            Dim endindex As Integer
            Dim notificationstring As String
            Dim notificationname As String
            Dim channelname As String

            ' Blocks are consumed from the front. A block with a start marker but no end marker
            ' yet stays in eventdata for a later call, and text with no start marker is left
            ' untouched.
            startindex = eventdata.IndexOf(NOSTART, 0)
            If startindex = -1 Then Exit Do

            endindex = eventdata.IndexOf(NOEND, startindex)
            If endindex = -1 Then Exit Do

            ' The block runs from its start marker through the last character of its end marker.
            notificationstring = eventdata.Substring(startindex, endindex + NOEND.Length - startindex)

            notificationname = extractnotificationparam(notificationstring, "notification")
            channelname = extractnotificationparam(notificationstring, "channel")

            ' Only a channel that parses as a number equal to deviceport raises an event; other
            ' blocks are still removed below.
            If cCommon.ParseValue(channelname, nocurrentchannel) = True Then
                If deviceport = nocurrentchannel Then
                    Dim source As DEVICESOURCE

                    Select Case notificationname
                        Case "intrusion_detection"
                            source = DEVICESOURCE.INTRUSION

                        Case "tripwire_detection"
                            source = DEVICESOURCE.TRIPWIRE

                        Case "fence_detection"
                            source = DEVICESOURCE.FENCE_DETECTION

                        Case "unattended_object_detection"
                            source = DEVICESOURCE.UNATTENDED_OBJECT

                        Case "removed_object_detection"
                            source = DEVICESOURCE.REMOVED_OBJECT

                        Case "stopped_vehicle_detection"
                            source = DEVICESOURCE.STOPPED_VEHICLEDETECTION

                        Case "loitering_detection"
                            source = DEVICESOURCE.LOITERING_DETECTION

                        Case "camera_shift_detection"
                            source = DEVICESOURCE.CAMERA_SHIFT_DETECTION

                        Case "loss_video_signal"
                            source = DEVICESOURCE.LOSS_VIDEO_SIGNAL

                        Case "tracking_started"
                            source = DEVICESOURCE.TRACKING_STARTED

                        ' Both signal names map to the same source.
                        Case "bad_video_signal", "low_video_signal"
                            source = DEVICESOURCE.LOW_VIDEO_SIGNAL

                        ' Unknown names give 0, which the check below skips.
                        Case Else
                            source = 0
                    End Select

                    If source > 0 Then
                        firenotifynative(deviceid, source, 1)
                    End If
                End If
            End If

            ' Drops everything through this block's end marker, including any text before its
            ' start marker.
            eventdata = eventdata.Substring(endindex + NOEND.Length)
        Loop
    End Sub

    ''' <summary>
    ''' Returns the text after "name: " up to the next space, CR or LF, so "channel: 3" followed by
    ''' CR LF gives "3". A missing name, or a value with no separator after it, gives "".
    ''' </summary>
    Private Function extractnotificationparam(ByVal notification As String, ByVal name As String) As String
        Dim paramseparators() As Char = {" "c, vbLf(0), vbCr(0)}
        Dim line As String
        Dim startindex As Integer
        Dim endindex As Integer

        line = name & ": "
        startindex = notification.IndexOf(line)
        If startindex = -1 Then Return ""

        startindex += line.Length

        endindex = notification.IndexOfAny(paramseparators, startindex)
        If endindex = -1 Then Return ""

        Return notification.Substring(startindex, endindex - startindex)
    End Function
End Class
