Option Explicit On
Imports System.Text

''' <summary>
''' Case-insensitive key/value settings loaded from text lines of the form key = value ; comment,
''' which can be read as typed values and written back in their original order.
''' </summary>
Public Class IniFile
	Private configpath As String
	''' <summary>
	''' Keys in file order; Write walks this list, so the written file keeps the loaded order.
	''' </summary>
	Private configlist As New List(Of String)
	''' <summary>
	''' Each entry is a two-item array of value and comment. SetString changes item 0 in place, so
	''' the comment survives updates. "Port" and "PORT" are the same key.
	''' </summary>
	Private configmap As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
	Private hascommentscore As Boolean
	'konstruktor, ktery nacte konfigurak a zpracuje jej do slovniku
	Public Sub New(path As String)
		Dim filecontent As String
		Dim linestring As String
		Dim lines As String()
		Dim delimiterpos As Integer
		Dim key As String
		Dim value As String
		Dim valcomment As String
		
		configpath = path
		'obsah souboru nacteme
		Try
			' On any read failure the constructor returns with no keys, but configpath is already
			' set, so a later Write() still targets that path.
			filecontent = System.IO.File.ReadAllText(path)
		Catch ex As Exception
			'Konfigurak asi neexistuje
			Return
		End Try
		'nacteny obsah souboru rozbijeme na reatezce podle konce radku
		If filecontent = "" Then Return	'prazdny konfigurak
	 	' RemoveEmptyEntries drops blank lines; lines holding only spaces survive the split but
	 	' are skipped later because they contain no '='.
	 	lines = filecontent.Split( New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
	 	
		For i = 0 To lines.Length - 1
			linestring = lines(i)
			'zpracujeme klic a hodnotu
			delimiterpos = linestring.IndexOf("="c)
			If delimiterpos > -1 Then
				key = linestring.Substring(0, delimiterpos).Trim()
				value = linestring.Substring(delimiterpos + 1).Trim()
				valcomment = ""
				'najdeme pripadny komentar a zbytek orezeme
				delimiterpos = value.IndexOf(";"c)
				If delimiterpos > -1 Then
					valcomment = value.Substring(delimiterpos + 1).TrimStart()
					value = value.Substring(0, delimiterpos).TrimEnd()
				End If
				'ulozime zpracovany zaznam do slovniku
				If key <> "" AndAlso Not configmap.ContainsKey(key) Then
					configlist.Add(key)
					configmap.Add( key, New String() {value, valcomment} )
					hascommentscore = hascommentscore OrElse valcomment <> ""
				End If
			End If
		Next	'For i = 0 To lines.Length - 1
	End Sub
	
	'prep nastaveni
	Public Sub Replace(other As IniFile, Optional renamestore As Dictionary(Of String, String) = Nothing)
		'Hodnoty z korige nahradime v konfiguraci tou novou
		For i = 0 To configlist.Count - 1
			' Only keys already in this object are updated; keys that exist only in other are
			' never added. If other lacks the key, renamestore may give its name in other; with no
			' mapping the key keeps its current value.
			Dim key = configlist(i)
			Dim newkey = key
			If Not other.HasString(newkey) Then
				Dim add = True
				If Not renamestore Is Nothing AndAlso renamestore.TryGetValue(key, newkey) Then add = False
				If add Then Continue For
			End If
			' For example, renamestore maps "Timeout" to "TimeoutMs" and other has "TimeoutMs =
			' 30", so Timeout here becomes "30". An empty value in other is copied as "".
			SetString(key, other.GetString(newkey, ""))
		Next
	End Sub
	
	Public Overloads Sub Write()
		Write(configpath)
	End Sub
	
	'Zapise konfiguraci do souboru
	Public Overloads Sub Write(path As String)
	   Dim sb As New StringBuilder
	   Dim pairbuffer As String() = Nothing
	   For i As Integer = 0 To configlist.Count - 1
	   		configmap.TryGetValue(configlist(i), pairbuffer)
	   		' Every line gets "; " even with no comment, for example "Port = 8080; ". Reloading
	   		' trims this back to an empty comment, so a write followed by a read keeps both values
	   		' and comments.
	   		Dim linestring = configlist(i) & " = " & pairbuffer(0) & "; " & pairbuffer(1)
	   		sb.AppendLine(linestring)
	   	Next
	   	
	   	Try
	   		' Write errors reach the caller unchanged.
	   		System.IO.File.WriteAllText(path, sb.ToString())
	   	Catch ex As Exception
	   		'Zapis se nezdaril
	   		Throw
	   	End Try
   End Sub
   
   '	Asi zbytecna metoda 
   Public Function HasComments() As Boolean
   	' Reflects only the file as loaded; SetString and Replace do not update it.
   	Return hascommentscore
   End Function
   
	Public Function HasString(key As String) As Boolean
		Return configmap.ContainsKey(key)
	End Function

	''' <summary>
	''' Unknown keys are ignored, so this can change existing values but never add a key.
	''' </summary>
	Public Sub SetString(key As String, value As String)
		Dim pairbuffer As String() = Nothing
		If configmap.TryGetValue(key, pairbuffer)	Then
			pairbuffer(0) = value
		End If
	End Sub

	'vrati hodnotu zadanou klicem.
	Public Function GetString(key As String, initial As String) As String
		Dim pairbuffer As String() = Nothing
		' A key that is present but has an empty value is treated as missing and yields initial.
		If Not configmap.TryGetValue(key, pairbuffer) OrElse pairbuffer(0) = "" Then
			Return initial
		Else
			Return pairbuffer(0)
		End If
	End Function

	Public Function GetIPString(key As String, initial As String, Optional ipv4only As Boolean = False) As String
		Dim pairbuffer As String() = Nothing
		If Not configmap.TryGetValue(key, pairbuffer) OrElse pairbuffer(0) = "" Then
			Return initial
		Else
			Dim ip As Net.IPAddress = Nothing
			' Returns the original text, not a normalized address. With ipv4only set, a valid IPv6
			' address still falls back to initial.
			If Not Net.IPAddress.TryParse(pairbuffer(0), ip) Then Return initial
			If ipv4only AndAlso ip.AddressFamily <> Net.Sockets.AddressFamily.InterNetwork Then Return initial
			Return pairbuffer(0)
		End If
	End Function
	
	'vraci hodnotu zadanou klicem, je korektni, jen pokud je v ramci stanoveneho rozsahu
	Public Function GetInt(key As String, initial As Integer) As Integer
		Dim valstring = GetString(key, "")
		If valstring = "" Then Return initial
		Dim retval As Integer
		' TryParse accepts surrounding spaces and a sign; anything that is not a whole number
		' within Integer range gives initial.
		If Not Integer.TryParse(valstring, retval) Then Return initial
		Return retval
	End Function

	Public Function GetInt(key As String, initial As Integer, min As Integer, max As Integer) As Integer
		Dim valstring = GetString(key, "")
		If valstring = "" Then Return initial
		Dim retval As Integer
		If Not Integer.TryParse(valstring, retval) Then Return initial
		' Values out of range are not clamped. With min 1 and max 65535, "70000" returns initial.
		If retval < min OrElse retval > max Then Return initial
		Return retval
	End Function
	
	Public Function GetShort(key As String, initial As Short) As Short
		Dim valstring = GetString(key, "")
		If valstring = "" Then Return initial
		Dim retval As Short
		' Short covers -32768 to 32767, so "40000" fails to parse and returns initial.
		If Not Short.TryParse(valstring, retval) Then Return initial
		Return retval
	End Function

	Public Function GetShort(key As String, initial As Short, min As Short, max As Short) As Short
		Dim valstring = GetString(key, "")
		If valstring = "" Then Return initial
		Dim retval As Short
		If Not Short.TryParse(valstring, retval) Then Return initial
		If retval < min OrElse retval > max Then Return initial
		Return retval
	End Function
	
	'vrati hodnotu booleanu, jestlize je v konfiguraci slovne zadana
	Public Function GetBoolText(key As String, initial As Boolean) As Boolean
		Dim valstring = GetString(key, "")
		If valstring = "" Then Return initial
		valstring = valstring.ToUpperInvariant()
		' Matching ignores case through ToUpperInvariant. Only ON and OFF count, so "yes" or "1"
		' returns initial.
		Select Case valstring
			Case "ON"
				Return True
			Case "OFF"
				Return False
		End Select
		Return initial
	End Function
		
	Public Function GetBoolNum(key As String, initial As Boolean) As Boolean
		' Only 0 and 1 are accepted. For example "2" is out of range, so GetInt returns initial
		' mapped to 1 or 0, and the comparison turns that back into initial.
		Return GetInt(key, If(initial, 1, 0), 0, 1) = 1
	End Function
	
End Class
