' Turns strings into numbers, dates and booleans and back. Every method uses one shared number
' format, so text written by the ToString overloads reads back through the matching parse method.
' Each parse method takes an optional ByRef flag that works both as a gate and as an outcome: a
' False flag coming in returns the type's default without parsing, and a failed parse sets the
' flag False. Several conversions can therefore share one flag and check it once at the end. Dates
' travel as Int64 text as a DateTime binary or a file time, or as a fixed 14-digit local
' timestamp.
Imports System.Globalization
Imports System

Public Class Converter
    ''' <summary>
    ''' A newly constructed NumberFormatInfo uses invariant symbols, '.' for decimals and ',' for
    ''' groups, whatever the machine's culture; every method here reads this one shared instance, so
    ''' changing it changes both parsing and formatting everywhere.
    ''' </summary>
    Public Shared formatinfo As New NumberFormatInfo


    Public Shared Function ToShort(ByVal value As String, Optional ByRef result As Boolean = True) As Int16
        ' Skipping on a False flag leaves the flag False, so one failure in a chain of calls
        ' sticks.
        If result = False Then Return Nothing
        ' Nothing compares equal to an empty string in Visual Basic, so null and empty input both
        ' return 0 and leave the flag untouched, unlike unparsable text, which sets it False.
        If value = "" Then Return Nothing


        Dim response As Int16
        ' NumberStyles.Integer allows only surrounding white space and a leading sign, so "1,000"
        ' or "1.5" fails; on failure TryParse leaves 0 in response, which is what gets returned.
        result = Int16.TryParse(value,
                                    NumberStyles.Integer,
                                    formatinfo,
                                    response)

        Return response
    End Function
    Public Shared Function ToUShort(ByVal value As String, Optional ByRef result As Boolean = True) As UInt16
        If result = False Then Return Nothing
        If value = "" Then Return Nothing


        Dim response As UInt16
        ' Out-of-range text such as "70000" fails the same way as non-numeric text: the flag goes
        ' False and 0 is returned.
        result = UInt16.TryParse(value,
                                    NumberStyles.Integer,
                                    formatinfo,
                                    response)

        Return response
    End Function



    Public Shared Function ToInteger(ByVal value As String, Optional ByRef result As Boolean = True) As Int32
        If result = False Then Return Nothing
        If value = "" Then Return Nothing


        Dim response As Int32
        result = Int32.TryParse(value,
                                    NumberStyles.Integer,
                                    formatinfo,
                                    response)

        Return response
    End Function

    Public Shared Function ToUInteger(ByVal value As String, Optional ByRef result As Boolean = True) As UInt32
        If result = False Then Return Nothing
        If value = "" Then Return Nothing


        Dim response As UInt32
        result = UInt32.TryParse(value,
                                    NumberStyles.Integer,
                                    formatinfo,
                                    response)

        Return response
    End Function


    Public Shared Function ToLong(ByVal value As String, Optional ByRef result As Boolean = True) As Int64
        If result = False Then Return Nothing
        If value = "" Then Return Nothing


        Dim response As Int64
        result = Int64.TryParse(value,
                                    NumberStyles.Integer,
                                    formatinfo,
                                    response)

        Return response
    End Function
    Public Shared Function ToULong(ByVal value As String, Optional ByRef result As Boolean = True) As UInt64
        If result = False Then Return Nothing
        If value = "" Then Return Nothing


        Dim response As UInt64
        result = UInt64.TryParse(value,
                                    NumberStyles.Integer,
                                    formatinfo,
                                    response)

        Return response
    End Function

    Public Shared Function ToDouble(ByVal value As String, Optional ByRef result As Boolean = True) As Double
        If result = False Then Return Nothing
        If value = "" Then Return Nothing


        Dim response As Double
        ' These styles amount to Float plus thousands separators, so " -1,234.5e2 " parses to
        ' -123450 under the invariant symbols.
        result = Double.TryParse(value,
                                    NumberStyles.AllowLeadingWhite Or
                                    NumberStyles.AllowTrailingWhite Or
                                    NumberStyles.AllowLeadingSign Or
                                    NumberStyles.AllowDecimalPoint Or
                                    NumberStyles.AllowThousands Or
                                    NumberStyles.AllowExponent,
                                    formatinfo,
                                    response)

        Return response

    End Function
    Public Shared Function ToSingle(ByVal value As String, Optional ByRef result As Boolean = True) As Single
        If result = False Then Return Nothing
        If value = "" Then Return Nothing


        Dim response As Single
        result = Single.TryParse(value,
                                    NumberStyles.AllowLeadingWhite Or
                                    NumberStyles.AllowTrailingWhite Or
                                    NumberStyles.AllowLeadingSign Or
                                    NumberStyles.AllowDecimalPoint Or
                                    NumberStyles.AllowThousands Or
                                    NumberStyles.AllowExponent,
                                    formatinfo,
                                    response)

        Return response

    End Function

    Public Shared Function ToDec(ByVal value As String, Optional ByRef result As Boolean = True) As Decimal
        If result = False Then Return Nothing
        If value = "" Then Return Nothing


        Dim response As Decimal
        result = Decimal.TryParse(value,
                                    NumberStyles.Integer Or
                                    NumberStyles.AllowDecimalPoint,
                                    formatinfo,
                                    response)

        Return response

    End Function
    Public Shared Function ToDate(ByVal value As String, Optional ByRef result As Boolean = True) As Date
        ' Zero ticks decode to the earliest DateTime, which is the fallback for a skipped, empty
        ' or unparsable input.
        Dim dateresponse As Date = Date.FromBinary(0)

        If result = False Then Return dateresponse
        If value = "" Then Return dateresponse


        ' The text is the decimal Date.ToBinary value written by ToString(Date); ToLong clears the
        ' shared flag if it is not a valid Int64.
        Dim longvalue As Int64 = ToLong(value,
                                    result)
        If result = False Then Return dateresponse


        Return Date.FromBinary(longvalue)

    End Function
    Public Shared Function ToBool(ByVal value As String, Optional ByRef result As Boolean = True) As Boolean
        If result = False Then Return Nothing

        ' Only "0" and "1" are accepted, the forms ToString(Boolean) writes; "true", "" and
        ' Nothing all fall to the else branch and clear the flag.
        Select Case value
            Case "0"
                Return False
            Case "1"
                Return True
            Case Else

                result = False
                Return Nothing
        End Select

    End Function

    Public Overloads Shared Function ToString(ByVal value As Byte) As String
        Return value.ToString(formatinfo)
    End Function
    Public Overloads Shared Function ToString(ByVal value As Int16) As String
        Return value.ToString(formatinfo)
    End Function
    Public Overloads Shared Function ToString(ByVal value As Int32) As String
        Return value.ToString(formatinfo)
    End Function
    Public Overloads Shared Function ToString(ByVal value As UInt32) As String
        Return value.ToString(formatinfo)
    End Function
    Public Overloads Shared Function ToString(ByVal value As Int64) As String
        Return value.ToString(formatinfo)
    End Function
    Public Overloads Shared Function ToString(ByVal value As UInt64) As String
        Return value.ToString(formatinfo)
    End Function
    Public Overloads Shared Function ToString(ByVal value As Double) As String
        Return value.ToString(formatinfo)
    End Function
    Public Overloads Shared Function ToString(ByVal value As Single) As String
        Return value.ToString(formatinfo)
    End Function

    Public Overloads Shared Function ToString(ByVal value As Date) As String
        ' Writes the Int64 from Date.ToBinary, which encodes the Kind as well as the ticks; ToDate
        ' reads this form back.
        Return value.ToBinary.ToString(formatinfo)
    End Function

    Public Overloads Shared Function ToString(ByVal value As String) As String
        Return value
    End Function

    Public Overloads Shared Function ToString(ByVal value As Boolean) As String
        If value = False Then Return "0"
        Return "1"
    End Function

    Public Overloads Shared Function ToString(ByVal value As Object) As String
        'toString should not have a default condition and shoud error

        Return Convert.ToString(value,
                                    formatinfo)

    End Function

    Public Shared Function ToDateFile(ByVal value As String) As Date


        ' ToLong runs with its default flag, so empty or unparsable text yields 0 instead of
        ' reporting failure, and 0 is then taken to mean no date (a Nothing Date equals
        ' Date.MinValue).
        Dim filetime As Int64 = ToLong(value)
        If filetime = Nothing Then
            Return Nothing
        Else
            ' The value is a Windows file time in UTC; the result is shifted to the machine's
            ' local zone, and a negative value makes FromFileTimeUtc throw.
            Return Date.FromFileTimeUtc(filetime).ToLocalTime
        End If

    End Function
    Public Shared Function ToStringFile(ByVal value As Date) As String
        ' Date.MinValue, the Nothing date, is written as "0", which ToDateFile maps back to
        ' Nothing.
        If value = Nothing Then
            Return "0"
        Else
            ' ToUniversalTime treats an Unspecified date as local before the file-time conversion,
            ' which pairs with the ToLocalTime in ToDateFile; dates earlier than file time can
            ' express make ToFileTimeUtc throw.
            Return ToString(value.ToUniversalTime.ToFileTimeUtc)
        End If

    End Function


    Public Shared Function ToDateLocal(ByVal value As String,
                                       Optional ByRef result As Boolean = True) As Date

        ' Expects at least 14 characters laid out yyyyMMddHHmmss, as ToStringLocal writes them;
        ' shorter text makes Substring throw. Every field shares the flag, so after the first bad
        ' field the rest return 0 without parsing.
        Dim y As Integer = ToInteger(value.Substring(0, 4), result)
        Dim mo As Integer = ToInteger(value.Substring(4, 2), result)
        Dim d As Integer = ToInteger(value.Substring(6, 2), result)
        Dim h As Integer = ToInteger(value.Substring(8, 2), result)
        Dim m As Integer = ToInteger(value.Substring(10, 2), result)
        Dim s As Integer = ToInteger(value.Substring(12, 2), result)
        If result = False Then Return Nothing


        ' Only digit failures reach the flag; a well-formed string with "13" as the month passes
        ' parsing and makes the Date constructor throw. The result's Kind is Unspecified.
        Return New Date(y, mo, d, h, m, s)
    End Function

    ''' <summary>
    ''' The year is padded to four digits, so every date gives 14 characters that read back
    ''' through ToDateLocal.
    ''' </summary>
    Public Shared Function ToStringLocal(ByVal value As Date) As String
        ' Seconds are the smallest unit written, so milliseconds are lost in a round trip.
        Return ToString(value.Year).PadLeft(4, "0") & ToString(value.Month).PadLeft(2, "0") & ToString(value.Day).PadLeft(2, "0") & ToString(value.Hour).PadLeft(2, "0") & ToString(value.Minute).PadLeft(2, "0") & ToString(value.Second).PadLeft(2, "0")
    End Function
End Class
