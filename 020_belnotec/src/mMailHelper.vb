''' <summary>
''' Fills mail templates in place. Placeholders written as ?name? are replaced with a value that can
''' be HTML-escaped, and pairs of numbered marker tags either keep or cut the text between them.
''' </summary>
Public Module mMailHelper

    Public Sub MailReplace(ByRef text As String, ByVal placeholder As String, ByVal value As String, ByVal escape As Boolean)
        Dim replacement As String = value
        If escape Then
            replacement = EscapeHTML(replacement)
        End If
        ' Every occurrence is replaced, and because text is ByRef the caller's string is changed.
        text = text.Replace("?" & placeholder & "?", replacement)
    End Sub

    Public Sub MailValidateMarker(ByRef text As String, ByVal marker As String, ByVal validvalue As Integer)
        Dim index As Integer = 1
        Dim maxindex As Integer = 50
        Do
            ' Indexes 1 to 50 are scanned. For the index equal to validvalue only its tags are
            ' deleted and the content between them stays. For every other index that appears at
            ' least twice, everything from its first tag to its last tag is removed.
            Dim tag As String = "?" & marker & solrenor.Converter.ToString(index) & "?"
            Dim firstposition As Integer = text.IndexOf(tag)
            If firstposition < 0 Then
                index += 1
            Else
                Dim lastposition As Integer = text.LastIndexOf(tag)
                ' A tag found only once is skipped, and the scan goes on with the next index.
                If lastposition <= firstposition Then
                    index += 1
                    Continue Do
                End If
                If index = validvalue Then
                    text = text.Replace(tag, "")
                Else
                    ' The removed span runs from the first to the last occurrence, so tags of
                    ' other indexes inside it disappear too.
                    text = text.Remove(firstposition, lastposition - firstposition + tag.Length)
                End If
                index += 1
            End If
        Loop While index <= maxindex
    End Sub

    Public Function EscapeHTML(ByVal text As String) As String
        ' The & is replaced first so that the ampersands in the entities added afterwards are not
        ' escaped again.
        Return solrenor.StringHelper.SafeReplace(solrenor.StringHelper.SafeReplace(solrenor.StringHelper.SafeReplace(solrenor.StringHelper.SafeReplace(solrenor.StringHelper.SafeReplace(text, "&", "&amp;", False, False), "<", "&lt;", False, False), ">", "&gt;", False, False), """", "&quot;", False, False), "'", "&#039;", False, False)
    End Function

End Module
