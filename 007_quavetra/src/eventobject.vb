Option Strict On

Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.Encodings.Web
Imports System.Text.Unicode

Public Class EventObject
    Public Property Action As String
    Public Property ID As String
    Public Property Time As Time
    Public Property Type As String
    Public Property Server As Server
    Public Property Device As Device
    Public Property Source As Integer?
    Public Property Input As Input
    Public Property LicensePlate As LicensePlate
    Public Property WagonNumber As WagonNumber
    Public Property Face As Face

    Public Property Image As Image

    ''' <summary>
    ''' IgnoreNullValues drops unset parts, so a STOP event carries only Action, ID and Time, and
    ''' Input, LicensePlate and the rest appear only once an Add method sets them.
    ''' </summary>
    Private options As New JsonSerializerOptions() With {
            .WriteIndented = False,
            .IgnoreNullValues = True,
            .Encoder = JavaScriptEncoder.Create(UnicodeRanges.All)
        }

    ''' <summary>
    ''' Protected, so callers build instances through FromStart or FromStop.
    ''' </summary>
    Protected Sub New()
    End Sub

    Public Shared Function FromStart(id As String, time As Date, level As Integer, serverid As Short, servername As String,
                                     deviceid As Short, devicename As String, source As Integer) As EventObject
        Dim t As New EventObject()

        t.Action = "START"
        t.ID = id
        ' Timestamp is the UTC file time; LocalValue is the short date and long time in the
        ' current culture, joined by a space.
        t.Time = New Time() With {.Timestamp = time.ToFileTimeUtc, .LocalValue = time.ToShortDateString() + " " + time.ToLongTimeString}
        ' Only level 2 maps to ALARM; any other level, including 0 or 3, becomes EVENT.
        t.Type = If(level = 2, "ALARM", "EVENT")
        t.Server = New Server() With {.ID = serverid, .Name = servername}
        t.Device = New Device() With {.ID = deviceid, .Name = devicename}
        ' Source codes are remapped: 3–6 and 12–19 collapse to 3, 7–11 shift up by three (8
        ' becomes 11), and all others pass through, so an input of 9 ends as 12 while an input of
        ' 12 ends as 3.
        Select Case source
            Case 3 To 6, 12 To 19
                source = 3
            Case 7 To 11
                source += 3
        End Select
        t.Source = source
        Return t
    End Function

    Public Shared Function FromStop(id As String, time As Date) As EventObject
        Return New EventObject() With {.Action = "STOP", .ID = id, .Time = New Time() With {.Timestamp = time.ToFileTimeUtc, .LocalValue = time.ToShortDateString() + " " + time.ToLongTimeString}}
    End Function


    Public Sub AddInput(input As Integer)
        Me.Input = New Input() With {.Number = input}
    End Sub

    ''' <summary>
    ''' Expects the plate followed by an optional country in parentheses and a direction in square
    ''' brackets, e.g. "AB-123 (D) [NEAR]" gives NiceText "AB-123", RawText "AB123", Country "D" and
    ''' Direction "NEAR".
    ''' </summary>
    Public Sub AddLicensePlate(eventdata As String)
        Dim country As String = ""
        Dim direction As String = ""

        Dim p1 As Integer = eventdata.IndexOf("("c)
        Dim p2 As Integer = eventdata.IndexOf("["c)

        If p1 > -1 Then
            Dim p3 As Integer = eventdata.IndexOf(")"c, p1 + 1)
            ' Without a closing parenthesis the country stays empty, but the text is still cut at
            ' the "(".
            If p3 > -1 Then
                country = eventdata.Substring(p1 + 1, p3 - p1 - 1)
            End If
        End If
        If (p2 > -1) Then
            Dim p4 As Integer = eventdata.IndexOf("]"c, p2 + 1)
            If (p4 > -1) Then
                direction = eventdata.Substring(p2 + 1, p4 - p2 - 1)
            End If
        End If

        Dim bracketcontent As String = ""
        ' NEAR is tested first, so a bracket containing both words yields NEAR; anything else
        ' leaves Direction empty.
        If (direction.Contains("NEAR")) Then
            bracketcontent = "NEAR"
        ElseIf (direction.Contains("FAR")) Then
            bracketcontent = "FAR"
        End If

        ' Missing markers become Integer.MaxValue so that Math.Min picks whichever marker occurs
        ' first.
        If (p1 = -1) Then p1 = Integer.MaxValue
        If (p2 = -1) Then p2 = Integer.MaxValue

        Dim firstsymbol As Integer = Math.Min(p1, p2)

        If (firstsymbol < Integer.MaxValue) Then
            eventdata = eventdata.Substring(0, firstsymbol).TrimEnd()
        End If

        Me.LicensePlate = New LicensePlate() With {.RawText = eventdata.Replace(" ", "").Replace("-", ""), .NiceText = eventdata, .Country = country, .Direction = bracketcontent}
    End Sub

    ''' <summary>
    ''' Example: "31 80 123-4 [LEFT FAIL]" gives RawText "31801234", Direction "LEFT" and CheckSum
    ''' 0.
    ''' </summary>
    Public Sub AddWagonNumber(eventdata As String)
        Dim bracketcontent As String = ""

        Dim p1 As Integer = eventdata.IndexOf("["c)

        If (p1 > -1) Then
            Dim p3 As Integer = eventdata.IndexOf("]"c, p1 + 1)
            If p3 > -1 Then
                bracketcontent = eventdata.Substring(p1 + 1, p3 - p1 - 1)
            End If
        End If

        Dim shortdirection As String = ""
        ' CheckSum stays 1 unless the bracket contains FAIL, including when there is no bracket at
        ' all.
        Dim checksum As Integer = 1

        If (bracketcontent.Contains("LEFT")) Then
            shortdirection = "LEFT"
        ElseIf (bracketcontent.Contains("RIGHT")) Then
            shortdirection = "RIGHT"
        End If

        If (bracketcontent.Contains("FAIL")) Then
            checksum = 0
        End If

        If p1 > -1 Then
            eventdata = eventdata.Substring(0, p1).TrimEnd()
        End If

        Me.WagonNumber = New WagonNumber() With {.RawText = eventdata.Replace(" ", "").Replace("-", ""), .NiceText = eventdata, .Direction = shortdirection, .CheckSum = checksum}
    End Sub

    Public Sub AddFace(uuid As String, eventdata As String)
        ' Everything up to and including the first " - " is dropped, and the group comes from the
        ' last bracket pair, e.g. "Zone 1 - Visitor [Guests]" gives Name "Visitor" and Group
        ' "Guests".
        Dim p1 As Integer = eventdata.IndexOf(" - ")
        If p1 > -1 Then
            eventdata = eventdata.Substring(p1 + 3)
        End If

        Dim name As String = eventdata
        Dim group As String = ""

        p1 = eventdata.LastIndexOf("["c)
        If p1 > -1 Then
            name = eventdata.Substring(0, p1).Trim
            Dim p2 As Integer = eventdata.LastIndexOf("]"c)
            ' If "]" is missing or comes before "[", Group stays empty but Name is still cut at
            ' the "[".
            If p2 > p1 Then
                group = eventdata.Substring(p1 + 1, p2 - p1 - 1).Trim
            End If
        End If

        Me.Face = New Face() With {.UUID = uuid, .Name = name, .Group = group}
    End Sub

    Public Sub AddImage(detail As String, image As String)
        Me.Image = New Image() With {.[Detail] = detail, .[Image] = image}
    End Sub

    Public Function ToJSON() As String
        Return JsonSerializer.Serialize(Me, options)
    End Function

End Class
