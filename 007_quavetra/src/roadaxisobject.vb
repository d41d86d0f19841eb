Option Explicit On
Option Strict On

Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports belnotec

Public Class RoadAxisObject
    Public Property plateUTF8 As String
    Public Property plateCountry As String
    Public Property vehicle_info As VehicleInfo
    Public Property sensorProviderID As String
    ''' <summary>
    ''' This is a public field, which System.Text.Json ignores by default, so it is filled only by
    ''' Verify.
    ''' </summary>
    Public deviceid As Short

    Class VehicleInfo
        Public Property brand As String
        Public Property model As String
        Public Property type As String
        Public Property color As String
    End Class

    Public Shared Function Recognize(data As String) As Boolean
        ' Looks for "packetCounter" only within the first 100 characters, or in the whole string
        ' if it is shorter.
        Return data.IndexOf("packetCounter", 0, Math.Min(data.Length, 100)) > -1
    End Function

    Public Shared Function FromJSON(data As String) As RoadAxisObject
        Try
            Return JsonSerializer.Deserialize(Of RoadAxisObject)(data)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Verify() As Boolean
        If plateUTF8 = "" Then
            Return False
        End If
        If sensorProviderID = "" Then
            Return False
        End If
        ' The plate must be 1–10 characters, and sensorProviderID must parse as a Short between 1
        ' and 999, e.g. "42" passes while "1000" parses but is rejected.
        If plateUTF8.Length > 10 Then Return False
        ' TryParse writes deviceid even when the range check that follows fails.
        If Not Short.TryParse(sensorProviderID, deviceid) Then
            Return False
        End If
        If deviceid < 1 OrElse deviceid > 999 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Expects plateUTF8 to be set, as Verify checks; the plate text and its length are passed on.
    ''' Country is kept only under five characters, and brand, model and color only when non-empty
    ''' and under 20 characters; type is never copied.
    ''' </summary>
    Public Function ToMetaItem() As LicenseItem
        Dim country As String = ""
        If plateCountry <> "" AndAlso plateCountry.Length < 5 Then
            country = plateCountry
        End If
        Dim z As LicenseItem = MetaItem.FromLicenseData(1, plateUTF8, plateUTF8.Length, 0.0, country, 0, 0, 0, 0, 0L)
        If vehicle_info IsNot Nothing Then
            If vehicle_info.brand <> "" AndAlso vehicle_info.brand.Length < 20 Then
                z.carbrand = vehicle_info.brand
            End If
            If vehicle_info.model <> "" AndAlso vehicle_info.model.Length < 20 Then
                z.carmodel = vehicle_info.model
            End If
            If vehicle_info.color <> "" AndAlso vehicle_info.color.Length < 20 Then
                z.carcolor = vehicle_info.color
            End If
        End If
        Return z
    End Function
End Class
