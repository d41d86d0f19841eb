' Polls digital inputs and drives outputs of a device through CGI paths. The version given to the
' constructor picks one of two query paths and one of two reply line formats, so Check and
' inputdatacallback depend on the same setting. Check, Activate and Deactivate build a command
' string and hand it to the inherited executeget. inputdatacallback parses the text reply into
' input items and forwards them through metadatacallback.
Imports belnotec
Imports solrenor

Public Class cAxisPullIOParser
    Inherits cPullIOParser

    Private Const CMDCHECKINPUT0 As String = "/axis-cgi/io/input.cgi?check="
    Private Const CMDCHECKINPUT1 As String = "/axis-cgi/io/port.cgi?check="
    Private Const CMDACTIONOUTPUT As String = "/axis-cgi/io/output.cgi?action="

    Private Const INPUT0 As String = "input"
    Private Const INPUT1 As String = "port"

    Private Const LINER As String = vbLf

    ''' <summary>
    ''' Zero selects the input.cgi path and input lines. Any other value selects port.cgi and port
    ''' lines.
    ''' </summary>
    Private parserversion As Integer

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Int16, ByVal pullinterval As Integer, ByVal version As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, pullinterval)

        parserversion = version

    End Sub

    Public Overrides Sub Check(ByVal clientcontext As Int16, ByVal inputs() As Integer)
        ' first starts False and becomes True after the first number is added. It both places the
        ' commas and tells whether anything was requested.
        Dim first As Boolean
        Dim cmd As String

        If (Me.parserversion = 0) Then
            cmd = CMDCHECKINPUT0
        Else
            cmd = CMDCHECKINPUT1
        End If

        Dim i As Integer

        For i = 0 To UBound(inputs)
            ' Only positive entries are requested. For example, inputs {1, 0, 3} with version 0
            ' give input.cgi?check=1,3, and an array with no positive entry sends nothing.
            If (inputs(i) > 0) Then
                If (first) Then
                    cmd = cmd & ","
                End If
                cmd = cmd & cConvert.ToString(inputs(i))
                first = True
            End If
        Next

        If (first) Then
            Me.executeget(clientcontext, cmd, "CMDCHECKINPUT", True, Nothing, Nothing, "", "")
        End If

    End Sub

    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        Dim cmd As String
        ' Without a pulse the command ends in output:/, e.g. 2:/. With pulse1 set to 500 it
        ' becomes 2:/500\. Integer.MaxValue is the default that means no pulse.
        cmd = CMDACTIONOUTPUT + cConvert.ToString(output) + ":/"
        If (pulse1 < Integer.MaxValue) Then
            cmd = cmd + cConvert.ToString(pulse1) + "\"
        End If

        ' Output commands use client context -2 and pass False where Check passes True.
        Me.executeget(-2, cmd, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        Dim cmd As String
        ' Mirrors Activate with the slash characters swapped, e.g. 2:\ or 2:\500/.
        cmd = CMDACTIONOUTPUT + cConvert.ToString(output) + ":\"
        If (pulse1 < Integer.MaxValue) Then
            cmd = cmd + cConvert.ToString(pulse1) + "/"
        End If

        Me.executeget(-2, cmd, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")
    End Sub

    Protected Overrides Function inputdatacallback(ByVal clientcontext As Int16, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean
        Dim io As Char
        Dim state As Char

        Dim resp As String = System.Text.Encoding.ASCII.GetString(data, 0, datasize)

        Dim lines() As String = Split(resp, LINER)

        ' A reply with no line feed splits into a single element and yields nothing, but True is
        ' still returned.
        If (UBound(lines) <= 0) Then
            Return True
        End If

        Dim metaList As MetaItemList = New MetaItemList

        Dim i As Integer
        ' The last element, which is the text after the final line feed, is never parsed.
        For i = 0 To UBound(lines) - 1
            If (Me.parserversion = 0) Then
                ' Version 0 lines must be exactly eight characters starting with input, such as
                ' input1=1. The input number is at index 5 and the state at index 7, and the fixed
                ' length means only single-digit input numbers are read.
                If (lines(i).Length <> 8) Then
                    Continue For
                End If
                If (lines(i).Substring(0, 5) <> INPUT0) Then
                    Continue For
                End If

                io = lines(i)(5)
                state = lines(i)(7)
            Else
                ' Version 1 lines must be exactly seven characters starting with port, such as
                ' port1=0, with the number at index 4 and the state at index 6.
                If (lines(i).Length <> 7) Then
                    Continue For
                End If
                If (lines(i).Substring(0, 4) <> INPUT1) Then
                    Continue For
                End If

                io = lines(i)(4)
                state = lines(i)(6)
            End If

            ' Lines whose number or state character is not a digit are skipped.
            If (Char.IsDigit(io) AndAlso Char.IsDigit(state)) Then
                Dim ib As Integer = cConvert.ToInteger(io)
                Dim stat As Integer = cConvert.ToInteger(state)

                Dim input As InputItem = MetaItem.FromInputData(ib, stat)
                metaList.Add(input)
            End If
        Next

        ' Items are reported under this callback's client context, and only when at least one line
        ' matched.
        If (metaList.Count > 0) Then
            metadatacallback(clientcontext, deviceid, metaList, Nothing)
        End If

        ' True is returned on every path, including empty or unmatched replies.
        Return True
    End Function

End Class
