' Static helpers convert strings to and from numbers, booleans and dates, always passing one
' shared NumberFormatInfo so that text written by a ToString overload parses back with the
' matching To... function whatever the current culture is. The parsers share a ByRef success flag.
' A flag that is already False on entry makes a parser return a default at once, so a caller can
' chain several parses on one flag and check it once at the end, as ToDate and ToDateLocal do.
' Dates have three encodings: DateTime.ToBinary longs, UTC file times, and fixed 14-digit local
' text.
Imports System.Globalization


''' <summary>Convert class isnt compatible with framework</summary>
Public Class cConvert

    ''' <summary>
    ''' A new NumberFormatInfo has culture-independent settings, with "." as the decimal point and
    ''' "," as the group separator, and every parse and format below uses it.
    ''' </summary>
    Private Shared formatinfo As New NumberFormatInfo

    Public Shared Function ToShort(ByVal value As String, Optional ByRef result As Boolean = True) As Short
        ' An earlier failure in a chain returns 0 and leaves result False.
        If Not result Then Return Nothing
        ' Empty text, or Nothing, which VB compares equal to "", returns 0 without touching
        ' result, so it counts as success.
        If value = "" Then Return Nothing
        Dim b As Short
        ' NumberStyles.Integer allows surrounding whitespace and a leading sign but no decimal
        ' point or group separator, so " -12 " gives -12, while "1,000" sets result False and
        ' returns 0.
        result = Short.TryParse(value, NumberStyles.Integer, formatinfo, b)
        Return b
    End Function

    Public Shared Function ToInteger(ByVal value As String, Optional ByRef result As Boolean = True) As Integer
        If Not result Then Return Nothing
        If value = "" Then Return Nothing
        Dim b As Integer
        result = Integer.TryParse(value, NumberStyles.Integer, formatinfo, b)
        Return b
    End Function

    Public Shared Function ToUInteger(ByVal value As String, Optional ByRef result As Boolean = True) As UInteger
        If Not result Then Return Nothing
        If value = "" Then Return Nothing
        Dim b As UInteger
        result = UInteger.TryParse(value, NumberStyles.Integer, formatinfo, b)
        Return b
    End Function

    Public Shared Function ToLong(ByVal value As String, Optional ByRef result As Boolean = True) As Long
        If Not result Then Return Nothing
        If value = "" Then Return Nothing
        Dim b As Long
        result = Long.TryParse(value, NumberStyles.Integer, formatinfo, b)
        Return b
    End Function

    Public Shared Function ToULong(ByVal value As String, Optional ByRef result As Boolean = True) As ULong
        If Not result Then Return Nothing
        If value = "" Then Return Nothing
        Dim b As ULong
        result = ULong.TryParse(value, NumberStyles.Integer, formatinfo, b)
        Return b
    End Function

    Public Shared Function ToDouble(ByVal value As String, Optional ByRef result As Boolean = True) As Double
        If Not result Then Return Nothing
        If value = "" Then Return Nothing
        Dim b As Double
        ' Unlike the integer parsers, this accepts a decimal point, thousands separators and an
        ' exponent, so "1,234.5e2" gives 123450.
        result = Double.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, formatinfo, b)
        Return b
    End Function

    Public Shared Function ToSingle(ByVal value As String, Optional ByRef result As Boolean = True) As Single
        If Not result Then Return Nothing
        If value = "" Then Return Nothing
        Dim b As Single
        result = Single.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, formatinfo, b)
        Return b
    End Function

    Public Shared Function ToDate(ByVal value As String, Optional ByRef result As Boolean = True) As System.DateTime
        ' FromBinary(0) is DateTime.MinValue with unspecified Kind, the value returned on empty
        ' text or failure.
        Dim dt As Date = Date.FromBinary(0)
        If Not result Then Return dt
        If value = "" Then Return dt
        ' The text is expected to be the ToBinary long written by ToString(Date), which also
        ' carries the Kind; a failed parse clears result here.
        Dim l As Long = ToLong(value, result)
        If Not result Then Return dt
        dt = Date.FromBinary(l)
        Return dt
    End Function

    Public Shared Function ToBool(ByVal value As String, Optional ByRef result As Boolean = True) As Boolean
        If Not result Then Return Nothing
        ' Only exactly "0" and "1" are accepted, matching ToString(Boolean); any other text,
        ' including "", sets result False.
        Select Case value
            Case "0"
                Return False
            Case "1"
                Return True
            Case Else
                result = False
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Shadows hides Object.ToString by name, and these Shared overloads format with the
    ''' culture-independent formatinfo.
    ''' </summary>
    Public Shared Shadows Function ToString(ByVal value As Byte) As String
        Return value.ToString(formatinfo)
    End Function

    Public Shared Shadows Function ToString(ByVal value As Short) As String
        Return value.ToString(formatinfo)
    End Function

    Public Shared Shadows Function ToString(ByVal value As Integer) As String
        Return value.ToString(formatinfo)
    End Function

    Public Shared Shadows Function ToString(ByVal value As UInteger) As String
        Return value.ToString(formatinfo)
    End Function

    Public Shared Shadows Function ToString(ByVal value As Long) As String
        Return value.ToString(formatinfo)
    End Function

    Public Shared Shadows Function ToString(ByVal value As Double) As String
        Return value.ToString(formatinfo)
    End Function

    Public Shared Shadows Function ToString(ByVal value As Single) As String
        Return value.ToString(formatinfo)
    End Function

    Public Shared Shadows Function ToString(ByVal value As Date) As String
        ' A date is written as its ToBinary long, the form ToDate reads back.
        Return value.ToBinary.ToString(formatinfo)
    End Function

    Public Shared Shadows Function ToString(ByVal value As String) As String
        Return value
    End Function

    Public Shared Shadows Function ToString(ByVal value As Boolean) As String
        If value = False Then
            Return "0"
        Else
            Return "1"
        End If
    End Function

    Public Shared Shadows Function ToString(ByVal value As Object) As String
        ' Types without their own overload fall back to Convert.ToString with the same format
        ' info.
        Return Convert.ToString(value, formatinfo)
    End Function

    Public Shared Function ToDateFile(ByVal value As String) As Date
        Dim ticks As Long = ToLong(value)
        ' "0", and also empty or unparseable text because ToLong then returns 0, maps to
        ' Date.MinValue, mirroring ToStringFile.
        If ticks = 0 Then Return Date.MinValue
        ' A file time counts 100-nanosecond ticks from 1601 UTC and is shown here in local time.
        Return Date.FromFileTimeUtc(ticks).ToLocalTime
    End Function

    Public Shared Function ToStringFile(ByVal value As Date) As String
        If value = Date.MinValue Then Return "0"
        ' ToFileTimeUtc throws for dates before 1601, apart from MinValue, which was handled
        ' above.
        Dim ticks As Long = value.ToUniversalTime.ToFileTimeUtc
        Return ToString(ticks)
    End Function

    Public Shared Function ToDateLocal(ByVal value As String, Optional ByRef result As Boolean = True) As Date
        ' Expects the yyyyMMddHHmmss layout; Substring throws on text shorter than 14 characters,
        ' and once a field fails the later fields are skipped through the shared flag.
        Dim y As Integer = ToInteger(value.Substring(0, 4), result)
        Dim m As Integer = ToInteger(value.Substring(4, 2), result)
        Dim d As Integer = ToInteger(value.Substring(6, 2), result)
        Dim h As Integer = ToInteger(value.Substring(8, 2), result)
        Dim n As Integer = ToInteger(value.Substring(10, 2), result)
        Dim s As Integer = ToInteger(value.Substring(12, 2), result)
        If Not result Then Return Nothing
        ' The constructor still throws on out-of-range fields such as month 13, even though result
        ' is True.
        Dim dt As New Date(y, m, d, h, n, s)
        Return dt
    End Function

    Public Shared Function ToStringLocal(ByVal value As Date) As String
        ' Zero-padding keeps every field at the fixed width that ToDateLocal slices by position,
        ' so month 3 becomes "03"; the Kind is not recorded.
        Dim y As String = ToString(value.Year).PadLeft(4, "0"c)
        Dim m As String = ToString(value.Month).PadLeft(2, "0"c)
        Dim d As String = ToString(value.Day).PadLeft(2, "0"c)
        Dim h As String = ToString(value.Hour).PadLeft(2, "0"c)
        Dim n As String = ToString(value.Minute).PadLeft(2, "0"c)
        Dim s As String = ToString(value.Second).PadLeft(2, "0"c)
        Return y & m & d & h & n & s
    End Function

End Class
