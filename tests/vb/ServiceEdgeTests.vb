Imports System.IO

' Service 5/7, edge download: the service (019) run from its start with the camera stand-in
' (stubs/camera), which holds one stopped recording on its "edge storage", and the
' administrator stand-in. The ONVIF device 5 of stubs/camera/camera-devices.sql gets syncedge 1;
' its address is the stand-in's RTSP port (the replay URI takes the device's address) and its
' device service, where the edge storage asks the recording, search and replay services, the
' stand-in's HTTP port (":port/path" in DYNAMICADDRESS).
Public Class ServiceEdgeTests

    ' Ports of this test class (helper range 10700-10799).
    Private Const ADMINISTRATORPORT As Integer = 10700
    Private Const CAMERAPORT As Integer = 10750
    Private Const CAMERARTSPPORT As Integer = 10751

    ' Whether the device's recording holds a sample dated from first to last (the samples one after
    ' the other: bytes 6-13 the absolute time, bytes 14-17 the sample's size).
    Private Shared Function RecordedBetween(ByVal media As String, ByVal deviceid As Integer, ByVal first As Long, ByVal last As Long, ByVal milliseconds As Integer) As Boolean
        Dim file As String = Path.Combine(media, deviceid.ToString(), "media.dat")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < milliseconds
            If IO.File.Exists(file) Then
                Dim data() As Byte
                Using stream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    ReDim data(CInt(stream.Length) - 1)
                    stream.Read(data, 0, data.Length)
                End Using
                Dim position As Integer = 0
                While position + 28 <= data.Length
                    Dim timestamp As Long = BitConverter.ToInt64(data, position + 6)
                    If timestamp >= first AndAlso timestamp <= last Then Return True
                    Dim size As Integer = BitConverter.ToInt32(data, position + 14)
                    If size <= 0 Then Exit While
                    position += size
                End While
            End If
            Threading.Thread.Sleep(500)
        End While
        Return False
    End Function

    ' The edge storage lists the camera's recordings on its third pull (about 35 s after the
    ' attach), asks the recording's times and replay URI, replays it over RTSP from its start
    ' (Require: onvif-replay) and hands the downloaded file to the recorder: the device's media.dat
    ' holds samples dated within the camera's recording, an hour back.
    <Fact>
    Public Sub EdgeRecordingOfTheCameraIsDownloadedIntoTheRecorder()
        Using camera As New StandInRun("stubs/camera", "camera.exe", "-port " & CAMERAPORT & " -rtspport " & CAMERARTSPPORT)
            Assert.True(camera.WaitText("recording recording_1 ", 10000), camera.Text)
            Dim times() As String = camera.Text.Substring(camera.Text.IndexOf("recording recording_1 ", StringComparison.Ordinal) + 22).Split({" "c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim first As Long = Long.Parse(times(0))
            Dim last As Long = Long.Parse(times(1))
            Using administrator As StandInRun = ServiceDeviceFixture.StartAdministrator(ADMINISTRATORPORT)
                Using service As ServiceRun = ServiceDeviceFixture.PrepareService(ADMINISTRATORPORT, "5")
                    service.Sql("server.db", "UPDATE DEVICES SET address='127.0.0.1:" & CAMERARTSPPORT & "', syncedge=1 WHERE id=5;")
                    service.Sql("server.db", "UPDATE DYNAMICADDRESS SET deviceservice=':" & CAMERAPORT & "/onvif/device_service' WHERE id=5;")
                    service.Start()
                    Assert.True(service.WaitLog("Devices attached - 1"), service.Log)
                    Assert.True(camera.WaitText("onvif GetRecordings", 60000), camera.Text)
                    Assert.True(camera.WaitText("onvif GetReplayUri", 20000), camera.Text)
                    Assert.True(camera.WaitText("Require: onvif-replay", 20000), camera.Text)
                    Assert.True(RecordedBetween(Path.Combine(service.Folder, "media"), 5, first, last, 30000), "no edge samples: " & service.Log)
                End Using
            End Using
        End Using
    End Sub

End Class
