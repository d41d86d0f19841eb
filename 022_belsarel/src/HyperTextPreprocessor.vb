' Rewrites a page's text by finding each "<?ats ... ?>" tag, running the command inside it and
' putting the command's result where the tag was. Process walks the tags in order and passes each
' trimmed body to processactivepart. That method looks at the first word and either fetches a text
' or opens or closes a conditional block. The conditional state lives in two instance fields, so
' it carries over between tags and across Process calls on the same instance. Text lookups read
' from the object given to AttachData, so AttachData must run before any page that uses gettext is
' processed.
Option Explicit On
Option Strict On

Imports solrenor
Imports solrenor.StringHelper

Public Class HyperTextPreprocessor
    ''' <summary>
    ''' The marker is six characters long, and the literal 6 in Process skips exactly this marker.
    ''' </summary>
    Private Const ATSFIRSTMARK As String = "<?ats "
    Private Const ATSLASTMARK As String = "?>"
    Private splitspace() As Char = {" "c}
    Private webclientdata As pelverex.cASQLData
    ''' <summary>
    ''' Holds a non-empty name while a startif block is open; while conditionstatus is False,
    ''' literal text and tag output are dropped until endif.
    ''' </summary>
    Private conditionname As String
    Private conditionstatus As Boolean

    Public Sub AttachData(data As pelverex.cASQLData)
        webclientdata = data
    End Sub
    Public Sub Process(request As HTTPState)
        Dim processed As New System.Text.StringBuilder
        Dim firstindex, lastindex, lastappend As Integer
        Dim activehyperparts As String
        firstindex = request.activehypertext.IndexOf(ATSFIRSTMARK, StringComparison.Ordinal)
        While (firstindex > -1)
            ' The search for "?>" starts after the marker. For "ab<?ats gettext menu 5?>cd",
            ' firstindex is 2, the body is Substring(8, 14) = "gettext menu 5", and lastindex is
            ' 22.
            lastindex = request.activehypertext.IndexOf(ATSLASTMARK, firstindex + 6, StringComparison.Ordinal)
            ' An unterminated tag ends the scan, and the final Append copies everything from
            ' lastappend onward unchanged, that tag included.
            If (lastindex = -1) Then
                Exit While
            End If
            ' The check uses the condition state left by earlier tags, so text just before an
            ' endif is still dropped and text after it is kept.
            If (conditionname = "" OrElse conditionstatus = True) Then
                processed.Append(request.activehypertext.Substring(lastappend, firstindex - lastappend))
            End If
            activehyperparts = request.activehypertext.Substring(firstindex + 6, lastindex - firstindex - 6).Trim
            activehyperparts = processactivepart(request, activehyperparts)
            If (conditionname = "" OrElse conditionstatus = True) Then
                processed.Append(activehyperparts)
            End If
            ' The next copy starts past the two characters of "?>"; in the example above this is
            ' 24.
            lastappend = lastindex + 2
            firstindex = request.activehypertext.IndexOf(ATSFIRSTMARK, lastappend, StringComparison.Ordinal)
        End While
        ' Text after the last tag is appended without checking the condition state.
        processed.Append(request.activehypertext.Substring(lastappend))
        request.activehypertext = processed.ToString
    End Sub
    Private Function processactivepart(request As HTTPState, activepart As String) As String
        ' Get the parts of the active hyper part...
        Dim parts() As String = activepart.Split(splitspace, StringSplitOptions.RemoveEmptyEntries)
        ' Only spaces separate words, so a body made only of spaces yields no parts and produces
        ' nothing.
        If (UBound(parts) = -1) Then
            Return ""
        End If
        ' Depending on the first part, process using a subroutine...
        Select Case (parts(0))
            Case "gettext"
                Return processgettext(request, parts)
            Case "startif"
                Return processstartif(request, parts)
            Case "endif"
                Return processendif(request)
            Case Else
                Return "" ' Invalid part type...
        End Select
    End Function
    Private Function processgettext(request As HTTPState, parts() As String) As String
        Dim languagecode As String = ""
        ' The command needs a dictionary name and an id, as in "gettext menu 5", which splits into
        ' parts 0 to 2.
        If (UBound(parts) < 2) Then
            Return "" ' Missing information
        End If
        Dim dictionary As String = parts(1)
        Dim id As Integer
        If (parsevalue(parts(2), id) = False) Then
            Return ""
        End If
        ' The language is found once per request and kept in prelanguageused. A missing or unknown
        ' "lang" keeps 1.
        If (request.prelanguageused = -1) Then
            request.prelanguageused = 1 ' Set default value (cz)
            request.requestqueries.TryGetValue("lang", languagecode)
            Select Case (languagecode)
                Case "en"
                    request.prelanguageused = 0
                Case "cz"
                    request.prelanguageused = 1
                Case "de"
                    request.prelanguageused = 2
                Case "tr"
                    request.prelanguageused = 3
                Case "sk"
                    request.prelanguageused = 4
                Case "mn"
                    request.prelanguageused = 5
            End Select
        End If
        Return htmlescape(getwebclienttext(request.prelanguageused, dictionary, id))
    End Function
    ''' <summary>
    ''' A second startif before endif replaces the first name, so blocks do not nest.
    ''' </summary>
    Private Function processstartif(request As HTTPState, parts() As String) As String
        If (UBound(parts) < 1) Then
            Return ""
        End If
        conditionname = parts(1)
        ' If no handler is attached, conditionstatus keeps whatever value it already had.
        RaiseEvent VerifyCondition(conditionname, conditionstatus)
        Return ""
    End Function
    Private Function processendif(request As HTTPState) As String
        conditionname = ""
        conditionstatus = False
        Return ""
    End Function
    Private Function getwebclienttext(languageused As Integer, languagecode As String, id As Integer) As String
        Dim result As String = ""
        Dim rs As pelverex.cASQLResultSet
        ' Single quotes in the class name are doubled, and the id reaching here is digits only.
        rs = webclientdata.RunResult("SELECT * FROM TEXTS WHERE class='" & Replace(languagecode, "'", "''") & "' AND id=" & cConvert.ToString(id))
        If (rs.Read) Then
            ' Language index n reads column n+2: en (0) reads column 2 and mn (5) reads column 7.
            ' An empty value falls back to column 2, and a missing row gives "".
            result = rs.Item(languageused + 2)
            If (result = "") Then
                result = rs.Item(2)
            End If
        End If
        Return result
    End Function
    Private Function htmlescape(text As String) As String
        ' The ampersand is replaced first so that the entities added by the later replacements are
        ' not escaped a second time.
        Return SafeReplace(SafeReplace(SafeReplace(SafeReplace(SafeReplace(text, "&", "&amp;", False, False), "<", "&lt;", False, False), ">", "&gt;", False, False), """", "&quot;", False, False), "'", "&#039;", False, False)
    End Function
    Private Function parsevalue(value As String, ByRef result As Integer) As Boolean
        ' Ten digits is the most 2147483647 has. "3000000000" passes this check and the digit
        ' check, then fails at the Long comparison.
        If (value.Length > 10) Then
            Return False
        End If
        For ind As Integer = 0 To value.Length - 1
            Dim chr As Char = value(ind)
            If (Char.IsDigit(chr) = False) Then
                Return False
            End If
        Next
        Dim longvalue As Long = cConvert.ToLong(value, True)
        If (longvalue > 2147483647) Then
            Return False
        End If
        result = CInt(longvalue)
        Return True
    End Function
    Public Event VerifyCondition(name As String, ByRef status As Boolean)
End Class
