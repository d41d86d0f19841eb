' Holds one licence-plate record read from JSON with System.Text.Json and turns it into a
' LicenseItem. Verify checks the plate text and splits sensorProviderID into the serverid and
' deviceid fields. ToMetaItem then copies the plate, a short country code and short vehicle
' details through MetaItem.FromLicenseData. Call Verify before reading serverid or deviceid, and
' before ToMetaItem, which reads plateUnicode.Length.
Imports belnotec
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Class RoadWiseObject

    ''' <summary>
    ''' {
    '''  "plateUnicode": "B0000AAA",
    '''      "plateCountry": "it",
    '''      "vehicle_info": {
    '''      "brand": "BMW",
    '''        "model": "123 Coupe",
    '''        "type": "Coupe",
    '''        "color": "White"
    '''    },
    '''    "sensorProviderID": "sp-id-1, it-riga-1, 0001-0001"
    '''  }
    ''' </summary>
    Public Property plateUnicode As String


    Public Property plateCountry As String
    Public Property vehicle_info As VehicleInfo

    Public Property sensorProviderID As String


    ''' <summary>
    ''' Create RoadWiseObject Instance from JSON data. If not parseable then returns Nothing
    ''' </summary>
    ''' <param name="data">JSON data</param>
    ''' <returns>RoadWiseObject Instance if parsed successfully, Nothing</returns>
    Public Shared Function FromJSON(ByVal data As String) As RoadWiseObject
        Try
            ' Malformed or null input makes Deserialize throw, which is caught here. JSON names
            ' must match the property names exactly, because the default options are
            ' case-sensitive.
            Return System.Text.Json.JsonSerializer.Deserialize(Of RoadWiseObject)(data)
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convert this runtime object to JSON text
    ''' </summary>
    Public Function ToJson() As String
        ' serverid and deviceid are public fields, so default serializer options leave them out of
        ' the output.
        Return System.Text.Json.JsonSerializer.Serialize(Of RoadWiseObject)(Me)
    End Function

    Public serverid As Short
    Public deviceid As Short

    ''' <summary>
    ''' Verify RoadWiseObject data
    ''' </summary>
    ''' <returns>True if object is valid, False otherwise</returns>
    Public Function Verify() As Boolean
        ' In Visual Basic, Nothing = "" is True, so a missing plate or provider ID also fails
        ' here.
        If _plateUnicode = "" Then Return False
        If _sensorProviderID = "" Then Return False
        If _plateUnicode.Length > 10 Then Return False

        ' "12-345" gives server 12 and device 345, and "345" gives server 1 and device 345. Three
        ' or more parts, as in "0001-0001-2", return False.
        Dim parts As String() = _sensorProviderID.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)

        Dim serveridString As String
        Dim deviceidString As String

        If parts.Length = 1 Then
            serveridString = "1"
            deviceidString = parts(0)
        ElseIf parts.Length = 2 Then
            serveridString = parts(0)
            deviceidString = parts(1)
        Else
            Return False
        End If

        ' TryParse writes into the public fields even on failure, setting them to 0. So a False
        ' result can still leave serverid and deviceid changed.
        Dim bServerId As Boolean = Short.TryParse(serveridString, serverid)
        If bServerId = False Then Return False

        Dim bDeviceId As Boolean = Short.TryParse(deviceidString, deviceid)
        If bDeviceId = False Then Return False

        If serverid < 1 OrElse serverid > 9999 Then Return False
        If deviceid < 1 OrElse deviceid > 999 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Convert this object to compact structure
    ''' </summary>
    ''' <returns>Compact structure</returns>
    Public Function ToMetaItem() As LicenseItem
        Dim country As String = ""

        ' Only a country code of one to four characters is kept, and a missing one becomes "".
        If _plateCountry <> "" AndAlso _plateCountry.Length < 5 Then
            country = _plateCountry
        End If

        Dim meta As LicenseItem = MetaItem.FromLicenseData(1, _plateUnicode, _plateUnicode.Length, 0, country, 0, 0, 0, 0, 0)

        ' Each detail is copied only when it is 1 to 19 characters long. The vehicle type is never
        ' copied.
        If _vehicle_info IsNot Nothing Then
            If _vehicle_info.brand <> "" Then
                If _vehicle_info.brand.Length < 20 Then
                    meta.carbrand = _vehicle_info.brand
                End If
            End If
            If _vehicle_info.model <> "" Then
                If _vehicle_info.model.Length < 20 Then
                    meta.carmodel = _vehicle_info.model
                End If
            End If
            If _vehicle_info.color <> "" Then
                If _vehicle_info.color.Length < 20 Then
                    meta.carcolor = _vehicle_info.color
                End If
            End If
        End If
        Return meta
    End Function

    Public Class VehicleInfo
        Public Property brand As String
        Public Property model As String
        Public Property [type] As String
        Public Property color As String
    End Class


End Class
