' Holds named event parameters, each with a real name, a display name, a value and an order index,
' and matches incoming values against them. DynamicEventItem turns its value into a match mode in
' Compile and tests another item's value in Check. Until Compile has run, Check only does a plain
' comparison. DynamicEventSource groups items into a source section and a data section keyed by
' real name, round-trips them through a pipe- and caret-separated string, and compiles all items
' at once. DynamicDataSource pairs a start source and a stop source under a name.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports solrenor

Public Class DynamicEventItem
    Implements IComparable(Of DynamicEventItem)

    ''' <summary>
    ''' True for items read from the data section of a serialized source and False for the source
    ''' section; DynamicEventSource.Deserialize sets it, while FromNames and Deserialize here leave
    ''' it False.
    ''' </summary>
    Public dynamicisdata As Boolean
    Public dynamicrealname As String
    Public dynamicnicename As String
    Public dynamicvalue As String
    Public dynamicindex As Integer

    ''' <summary>
    ''' Match-mode flags set by Compile, which stops at the first mode that succeeds; Check tests
    ''' them in the same order, regex first.
    ''' </summary>
    Public isregexp As Boolean
    Public isnumeric As Boolean
    Public istextwild As Boolean
    Public istextadvanced As Boolean

    Public regexpvalue As String
    Public regexp As System.Text.RegularExpressions.Regex

    ''' <summary>
    ''' Index into the operator table in compilenumeric: 0 =, 1 &gt;, 2 &lt;, 3 &gt;=, 4 &lt;=, 5
    ''' !=, 6 &lt;&gt;, 7 IN; -1 when no operator was found.
    ''' </summary>
    Public numericoperator As Integer
    ''' <summary>
    ''' The single operand, or for IN the inclusive lower bound, with numericnextvalue as the
    ''' inclusive upper bound.
    ''' </summary>
    Public numericfirstvalue As Double
    Public numericnextvalue As Double

    ''' <summary>
    ''' Filled only in the advanced text mode, with quoted phrases in the exact list and the
    ''' remaining space-separated words in the other. Neither list holds wildcards, since a value
    ''' containing *, ? or # is compiled as a wildcard pattern first.
    ''' </summary>
    Public textexactmatchlist As List(Of String)
    Public textwildmatchlist As List(Of String)

    Public Function CompareTo(other As DynamicEventItem) As Integer _
        Implements IComparable(Of DynamicEventItem).CompareTo

        ' Orders by dynamicindex, then by dynamicisdata with False before True, so at equal index
        ' a source item precedes a data item; orderedlist.Sort in DynamicEventSource.Deserialize
        ' uses this.
        If dynamicindex <> other.dynamicindex Then
            Return dynamicindex.CompareTo(other.dynamicindex)
        End If

        Return dynamicisdata.CompareTo(other.dynamicisdata)

    End Function

    Public Shared Function FromNames(realname As String, nicename As String, value As String,
                                     index As Integer) As DynamicEventItem

        Dim rc As New DynamicEventItem

        rc.dynamicrealname = realname
        rc.dynamicnicename = nicename
        rc.dynamicvalue = value
        rc.dynamicindex = index

        Return rc

    End Function

    ''' <summary>
    ''' The shorter overloads default the index to 0, which Serialize leaves out, and the
    ''' two-argument form also sets an empty value.
    ''' </summary>
    Public Shared Function FromNames(realname As String, nicename As String, value As String) As DynamicEventItem

        Dim rc As New DynamicEventItem

        rc.dynamicrealname = realname
        rc.dynamicnicename = nicename
        rc.dynamicvalue = value
        rc.dynamicindex = 0

        Return rc

    End Function

    Public Shared Function FromNames(realname As String, nicename As String) As DynamicEventItem

        Dim rc As New DynamicEventItem

        rc.dynamicrealname = realname
        rc.dynamicnicename = nicename
        rc.dynamicvalue = ""
        rc.dynamicindex = 0

        Return rc

    End Function

    Public Function Serialize() As String

        ' Escaping is needed because '=' separates an item's fields, '^' separates items and '|'
        ' separates a source's sections; '-' is escaped as well, and Deserialize reverses all
        ' four.
        Dim encodevalue = dynamicvalue.Replace("=", "&eqs;").Replace("-", "&min;").Replace("|", "&pip;") _
                              .Replace("^", "&crt;")

        ' Example: real name Temp, value a=b, nice name T and index 2 give Temp=a&eqs;b=T=2; with
        ' index 0 the last field is omitted and Deserialize leaves the index at 0.
        Return dynamicrealname & "=" & encodevalue & "=" & dynamicnicename &
               If(dynamicindex > 0,
                  "=" & solrenor.Converter.ToString(dynamicindex),
                  "")

    End Function

    Public Shared Function Deserialize(item As String) As DynamicEventItem

        ' The string must contain at least one '=' because parts(1) is read unconditionally; the
        ' nice name and index fields are optional.
        Dim parts = item.Split("="c)
        Dim rc As New DynamicEventItem With {.dynamicrealname = parts(0),
                                             .dynamicvalue = parts(1).Replace("&eqs;", "=").Replace("&min;", "-"c) _
                                                                 .Replace("&pip;", "|"c).Replace("&crt;", "^"c)}

        If UBound(parts) >= 2 Then
            rc.dynamicnicename = parts(2)
        End If

        If UBound(parts) >= 3 Then
            rc.dynamicindex = solrenor.Converter.ToInteger(parts(3), True)
        End If

        ' An empty or missing nice name falls back to the real name.
        If rc.dynamicnicename = "" Then
            rc.dynamicnicename = rc.dynamicrealname
        End If

        Return rc

    End Function

    ''' <summary>
    ''' Copies only the real name, nice name, value and index, so the copy has no data flag or
    ''' compiled match state and needs Compile before Check uses anything beyond plain comparison.
    ''' </summary>
    Public Function Copy() As DynamicEventItem

        Dim rc As New DynamicEventItem With {.dynamicrealname = dynamicrealname, .dynamicnicename = dynamicnicename,
                                             .dynamicvalue = dynamicvalue, .dynamicindex = dynamicindex}

        Return rc

    End Function

    ''' <summary>
    ''' Keeps the first mode that applies: regex (REGEX= prefix), then numeric (a leading operator
    ''' plus a number), then wildcard (*, ? or #), and only when advanced is True the
    ''' phrase-and-word mode. If none applies, Check does case-insensitive equality. Example: =5*
    ''' fails the numeric test because 5* is not a number, so it becomes a wildcard pattern.
    ''' </summary>
    Public Sub Compile(deep As Boolean, advanced As Boolean)

        isregexp = compileregexp(deep)

        If isregexp Then Return

        isnumeric = compilenumeric()

        If isnumeric Then Return

        istextwild = compiletextwild()

        If istextwild Then Return

        If Not advanced Then Return

        istextadvanced = True

        textexactmatchlist = New List(Of String)
        textwildmatchlist = New List(Of String)

        ' Quoted phrases are cut out of rest one by one, and an empty pair of quotes is removed
        ' without adding anything. Example: "red car" fast gives the exact list [red car] and
        ' leaves " fast", which splits into the word list [fast].
        Dim rest = dynamicvalue
        Dim match = ""

        While extractexactmatch(rest, match)

            If match <> "" Then
                textexactmatchlist.Add(match)
            End If

        End While

        ' An unpaired quote stays in rest and becomes part of a word; for example, a "b gives the
        ' words a and "b.
        Dim parts = rest.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim j As Integer

        For j = 0 To parts.Length - 1
            textwildmatchlist.Add(parts(j))
        Next

    End Sub

    '1. Find first "
    ' 2. iStart = position
    ' 3. Find next " starting from iStart + 1
    ' 4. if not found = false
    ' 5. take string from iStart until iEnd = ""
    ' 6. value = value.remove(iStart, iEnd - istart + 1)

    Private Function extractexactmatch(ByRef value As String, ByRef match As String) As Boolean

        ' Returns False with value unchanged when fewer than two quote characters remain.
        ' Otherwise match gets the text between the first two quotes, and value loses that text
        ' together with both quotes.
        Dim istart = value.IndexOf(""""c)

        If istart = -1 Then
            Return False
        End If

        Dim iend = value.IndexOf(""""c, istart + 1)

        If iend = -1 Then
            Return False
        End If

        match = value.Substring(istart + 1, iend - istart - 1)
        value = value.Remove(istart, iend - istart + 1)

        Return True

    End Function

    Private Function compileregexp(deep As Boolean) As Boolean

        If dynamicvalue = "" Then
            Return False
        End If

        ' Only values starting with REGEX=, in any case, qualify; the text after those six
        ' characters is trimmed and must not be empty.
        If Not dynamicvalue.StartsWith("REGEX=", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        regexpvalue = dynamicvalue.Substring(6).Trim()

        If regexpvalue = "" Then
            Return False
        End If

        ' ExplicitCapture makes only named groups capture, and Singleline lets '.' match newlines.
        ' Compiled is added only for deep compiles.
        Dim options = Text.RegularExpressions.RegexOptions.ExplicitCapture Or Text.RegularExpressions.RegexOptions.Singleline

        If deep Then
            options = options Or Text.RegularExpressions.RegexOptions.Compiled
        End If

        ' A pattern that fails to build returns False, so Compile goes on to try the numeric and
        ' text modes. Matching is limited to ten seconds, and a timeout in Check counts as no
        ' match.
        Try
            regexp = New System.Text.RegularExpressions.Regex(regexpvalue, options, TimeSpan.FromSeconds(10))

        Catch ex As Exception

            Return False

        End Try

        Return True

    End Function

    Private Function compilenumeric() As Boolean

        If dynamicvalue = "" Then
            Return False
        End If

        Dim operators = New String() {"=", ">", "<", ">=", "<=", "!=", "<>", "IN"}
        Dim lengths = New Integer() {1, 1, 1, 2, 2, 2, 2, 2}
        Dim i As Integer

        numericoperator = -1

        ' Operators are searched from the end of the table so two-character forms win over their
        ' one-character prefixes. For >=5, the search finds >= (index 3) before > (index 1), and
        ' rest becomes 5. IN is matched in any case.
        For i = operators.Length - 1 To 0 Step -1

            If dynamicvalue.StartsWith(operators(i), StringComparison.OrdinalIgnoreCase) Then
                numericoperator = i
                Exit For
            End If

        Next

        If numericoperator = -1 Then
            Return False
        End If

        Dim rest = dynamicvalue.Substring(lengths(numericoperator)).Trim()

        Select Case numericoperator

            Case 7 ' in

                ' IN needs parenthesised bounds separated by one semicolon, since commas are read
                ' as decimal marks. Example: IN (1;10) gives bounds 1 and 10, and Check accepts 1
                ' to 10 inclusive.
                If (Not rest.StartsWith("(")) OrElse (Not rest.EndsWith(")")) Then
                    Return False
                End If

                rest = rest.Substring(1, rest.Length - 2).Trim()

                Dim parts = rest.Split(";"c)

                If parts.Length <> 2 Then
                    Return False
                End If

                If Not getopnumber(parts(0).Trim(), numericfirstvalue) Then
                    Return False
                End If

                If Not getopnumber(parts(1).Trim(), numericnextvalue) Then
                    Return False
                End If

            Case Else

                If Not getopnumber(rest, numericfirstvalue) Then
                    Return False
                End If

        End Select

        Return True

    End Function

    Private Function compiletextwild() As Boolean

        If dynamicvalue = "" Then
            Return False
        End If

        ' *, ? and # are the Like-operator wildcards that Check uses for this mode: any run of
        ' characters, one character and one digit.
        Return solrenor.StringHelper.ContainsAnyOf(dynamicvalue, New Char() {"*"c, "?"c, "#"c})

    End Function

    Private Function getopnumber(source As String, ByRef num As Double) As Boolean

        ' Commas become periods before parsing, and only a decimal point and a leading sign are
        ' allowed, so thousands separators, exponents and leading spaces make the parse fail.
        source = source.Replace(",", ".")

        Return Double.TryParse(source, NumberStyles.AllowDecimalPoint Or NumberStyles.AllowLeadingSign,
                               solrenor.Converter.formatinfo, num)

    End Function

    ''' <summary>
    ''' Uses the first mode flag that is set; a value that fails to parse or a regex error gives
    ''' False rather than an exception.
    ''' </summary>
    Public Function Check(realitem As DynamicEventItem) As Boolean

        Dim res As Boolean

        If isregexp Then
            Try
                res = regexp.IsMatch(realitem.dynamicvalue)
            Catch ex As Exception

                res = False

            End Try

            Return res
        End If

        If isnumeric Then
            Dim number = realitem.dynamicvalue

            ' Only the text before the first space is parsed, so a unit suffix is ignored: 12,5 kg
            ' becomes 12.5, with commas turned into periods as in getopnumber, and is then
            ' compared.
            Dim idx = number.IndexOf(" "c)

            If idx > -1 Then
                number = number.Substring(0, idx)
            End If

            number = number.Replace(",", ".")

            Dim cmp As Double

            If Not [Double].TryParse(number,
                                     NumberStyles.AllowDecimalPoint Or NumberStyles.AllowLeadingSign,
                                     solrenor.Converter.formatinfo, cmp) Then

                Return False

            End If

            Select Case numericoperator

                Case 0

                    Return (cmp = numericfirstvalue)

                Case 1

                    Return (cmp > numericfirstvalue)

                Case 2

                    Return (cmp < numericfirstvalue)

                Case 3

                    Return (cmp >= numericfirstvalue)

                Case 4

                    Return (cmp <= numericfirstvalue)

                ' Both != and <> mean not equal.
                Case 5, 6

                    Return Not (cmp = numericfirstvalue)

                Case 7

                    Return (cmp >= numericfirstvalue AndAlso cmp <= numericnextvalue)

            End Select

            Return False

        End If

        If istextwild Then

            ' Lowercasing both sides makes the Like match ignore case, and the compiled value
            ' itself is the pattern, so temp* matches TEMP_1.
            Return (realitem.dynamicvalue.ToLowerInvariant() Like dynamicvalue.ToLowerInvariant())

        End If

        If istextadvanced Then

            ' Every quoted phrase and every word must occur somewhere in the value, ignoring case;
            ' order and position do not matter.
            Dim allexact = True
            Dim allwild = True

            For Each sexact In textexactmatchlist

                If realitem.dynamicvalue.IndexOf(sexact, StringComparison.OrdinalIgnoreCase) = -1 Then

                    allexact = False
                    Exit For

                End If

            Next

            For Each swild In textwildmatchlist

                If realitem.dynamicvalue.IndexOf(swild, StringComparison.OrdinalIgnoreCase) = -1 Then

                    allwild = False
                    Exit For

                End If

            Next

            Return If(allexact, allwild, False)

        End If

        ' Plain mode: whole-value equality ignoring case.
        Return (String.Compare(dynamicvalue, realitem.dynamicvalue, True) = 0)

    End Function

End Class

''' <summary>
''' A named event with two sets of items, source and data, each keyed by real name; orderedlist
''' holds the items of both sets in sort order and is filled by Deserialize.
''' </summary>
Public Class DynamicEventSource
    Implements IComparable(Of DynamicEventSource)

    Public realname As String
    Public nicename As String
    Public namespacename As String
    Public sourcestore As New Dictionary(Of String, DynamicEventItem)
    Public datastore As New Dictionary(Of String, DynamicEventItem)
    Public orderedlist As New List(Of DynamicEventItem)

    ''' <summary>
    ''' Produces realname|sources|data|nicename|namespace, where each set is its items joined by
    ''' '^', and an empty set or namespace is written as NONE.
    ''' </summary>
    Public Function Serialize() As String

        Dim stepone = "NONE"
        Dim steptwo = "NONE"
        Dim stepthree = ""

        If sourcestore.Count > 0 Then

            stepone = ""

            For Each evt In sourcestore

                stepone &= evt.Value.Serialize() & "^"

            Next

            stepone = stepone.TrimEnd("^"c)

        End If

        If datastore.Count > 0 Then

            steptwo = ""

            For Each evt In datastore

                steptwo &= evt.Value.Serialize() & "^"

            Next

            steptwo = steptwo.TrimEnd("^"c)

        End If

        stepthree = namespacename

        If stepthree = "" Then
            stepthree = "NONE"
        End If

        Return realname & "|" & stepone & "|" & steptwo & "|" & nicename & "|" & stepthree

    End Function

    Public Shared Function Deserialize(eventsource As String) As DynamicEventSource

        Dim rc As New DynamicEventSource
        ' At least three '|' fields are required; with fewer than five, the nice name falls back
        ' to the real name and the namespace is empty.
        Dim parts = eventsource.Split("|"c)
        Dim eventparts As String()

        rc.realname = parts(0)

        If parts(1) <> "NONE" Then

            eventparts = parts(1).Split("^"c)

            For i = 0 To eventparts.Length - 1

                Dim evt = DynamicEventItem.Deserialize(eventparts(i))
                evt.dynamicisdata = False

                ' A real name repeated within one section makes Dictionary.Add throw.
                rc.sourcestore.Add(evt.dynamicrealname, evt)
                rc.orderedlist.Add(evt)

            Next

        End If

        If parts(2) <> "NONE" Then

            eventparts = parts(2).Split("^"c)

            For i = 0 To eventparts.Length - 1

                Dim evt = DynamicEventItem.Deserialize(eventparts(i))
                evt.dynamicisdata = True

                rc.datastore.Add(evt.dynamicrealname, evt)
                rc.orderedlist.Add(evt)

            Next

        End If

        ' Sort uses DynamicEventItem.CompareTo: index first, then source items before data items.
        rc.orderedlist.Sort()

        rc.nicename = ""
        rc.namespacename = ""

        If UBound(parts) >= 4 Then
            rc.nicename = parts(3)
            rc.namespacename = parts(4)
        End If

        If rc.nicename = "" Then
            rc.nicename = rc.realname
        End If

        ' NONE marks an empty namespace in the serialized form, so it is turned back into an empty
        ' string.
        If rc.namespacename = "NONE" Then
            rc.namespacename = ""
        End If

        Return rc

    End Function

    ''' <summary>
    ''' With withparams False only the three names are copied. Item copies come from
    ''' DynamicEventItem.Copy and are not compiled, and orderedlist is not filled here.
    ''' </summary>
    Public Function Copy(Optional withparams As Boolean = True) As DynamicEventSource

        Dim rc As New DynamicEventSource With {.realname = realname, .namespacename = namespacename,
                                               .nicename = nicename}

        If withparams Then

            For Each evt In sourcestore
                rc.sourcestore.Add(evt.Key, evt.Value.Copy())
            Next

            For Each evt In datastore
                rc.datastore.Add(evt.Key, evt.Value.Copy())
            Next

        End If

        Return rc

    End Function

    Public Function CompareTo(other As DynamicEventSource) _
        As Integer Implements IComparable(Of DynamicEventSource).CompareTo

        ' Sources sort by real name using the culture-sensitive String.CompareTo.
        Return realname.CompareTo(other.realname)

    End Function

    ''' <summary>
    ''' Compiles every item in both sets with the same options; this must run before the items'
    ''' Check can use regex, numeric or text modes.
    ''' </summary>
    Public Sub Compile(deep As Boolean, advanced As Boolean)

        For Each evt In sourcestore

            evt.Value.Compile(deep, advanced)

        Next

        For Each evt In datastore

            evt.Value.Compile(deep, advanced)

        Next

    End Sub

End Class

''' <summary>
''' Holds a named pairing of a start and a stop event source; the constructor sets only the name,
''' and the other fields keep their defaults until assigned.
''' </summary>
Public Class DynamicDataSource

    Public dynamicname As String
    Public dynamicsourceid As Integer
    Public dynamicstartsource As DynamicEventSource
    Public dynamicstopsource As DynamicEventSource
    Public dynamicinclude As Integer

    Public Sub New(name As String)

        dynamicname = name

    End Sub

End Class
