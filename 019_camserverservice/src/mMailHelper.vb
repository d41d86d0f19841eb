' Fills mail templates in place: placeholders written as ?name? receive values, HTML-escaped when
' requested, and each numbered marker pair ?markerN? keeps its enclosed content only for the
' chosen number, otherwise the whole block is cut out.
Imports solrenor

Module mMailHelper

#Region "Platzhalter und Validierung"

  ''' <summary>
  ''' The caller's string is rewritten, and every occurrence of the placeholder is replaced.
  ''' </summary>
  Public Sub MailReplace(ByRef text As String, placeholder As String, value As String, escape As Boolean)
    Dim v As String = value
    If escape Then v = EscapeHTML(v)
    text = text.Replace("?" & placeholder & "?", v)
  End Sub

  Public Sub MailValidateMarker(ByRef text As String, marker As String, validvalue As Integer)
    Dim idx0 As Integer
    Dim idx1 As Integer
    Dim m As String

    ' A number counts only when its marker appears at least twice, and the block runs from the
    ' first to the last occurrence.
    For i As Integer = 1 To 50
      m = "?" & marker & cConvert.ToString(i) & "?"
      idx0 = text.IndexOf(m)
      If idx0 < 0 Then Continue For

      idx1 = text.LastIndexOf(m)
      If idx1 <= idx0 Then Continue For

      If i = validvalue Then
        text = text.Replace(m, "")
      Else
        'remove content between markers
        text = text.Remove(idx0, idx1 - idx0 + m.Length)
      End If

    Next

  End Sub

  Public Function EscapeHTML(ByVal text As String) As String
    ' The ampersand is replaced first, so entities added afterwards are not escaped again.
    Return StringHelper.SafeReplace(StringHelper.SafeReplace(StringHelper.SafeReplace(StringHelper.SafeReplace(StringHelper.SafeReplace(text, "&", "&amp;", False, False), "<", "&lt;", False, False), ">", "&gt;", False, False), """", "&quot;", False, False), "'", "&#039;", False, False)
  End Function

#End Region

End Module
