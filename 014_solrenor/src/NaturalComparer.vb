''' <summary>
''' Orders strings so that runs of digits compare by numeric value, which puts "file2" before
''' "file10". Compare first lets getnaturalsplit record where each digit or non-digit run starts.
''' Then readnaturalsplit fills in each run's text and parsed number, and it needs those offsets
''' from the step before. Finally comparenaturalsplits compares the runs pairwise.
''' </summary>
Public Class NaturalComparer
	Implements IComparer(Of String)

	Private Class SortContext
		Implements IComparable(Of SortContext)

		''' <summary>
		''' 0 marks a digit run and 1 a text run; CompareTo throws for any other value.
		''' </summary>
		Public sorttype As Integer
		Public sortoffset As Integer
		Public sorttext As String
		Public sortnumber As Integer


		Public Function CompareTo(other As SortContext) As Integer Implements IComparable(Of SortContext).CompareTo

			Dim resultvalue As Integer

			' When run types differ, a number run (0) sorts before a text run (1), so "1a" comes
			' before "a1".
			If sorttype <> other.sorttype Then

				resultvalue = sorttype.CompareTo(other.sorttype)

			Else
				Select Case sorttype
					Case 0 'number

						' Leading zeros are lost in parsing, so "007" and "7" tie at this run.
						resultvalue = sortnumber.CompareTo(other.sortnumber)

					Case 1 'text

						resultvalue = sorttext.CompareTo(other.sorttext)

					Case Else
						Throw New InvalidOperationException
				End Select

			End If

			Return resultvalue

		End Function


	End Class

	Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare

		' In VB, Nothing also equals "", so an empty or Nothing argument is settled by ordinal
		' comparison before any splitting.
		If x = "" OrElse y = "" Then Return String.Compare(x, y, StringComparison.Ordinal)

		Dim xsplit As List(Of SortContext) = getnaturalsplit(x)
		Dim ysplit As List(Of SortContext) = getnaturalsplit(y)

		readnaturalsplit(x, xsplit)
		readnaturalsplit(y, ysplit)

		Return comparenaturalsplits(xsplit, ysplit)

	End Function

	Private Function getnaturalsplit(s As String) As List(Of SortContext)

		Dim splitlist As New List(Of SortContext)
		Dim lastsorttype As Integer = -1
		Dim currentsorttype As Integer
		Dim context As SortContext

		For n As Integer = 0 To s.Length - 1
			' A new run starts at each switch between digit and non-digit, for example "file10b"
			' gives "file" at 0, "10" at 4 and "b" at 6.
			currentsorttype = If(Char.IsDigit(s(n)), 0, 1)
			If currentsorttype <> lastsorttype Then
				context = New SortContext With {.sorttype = currentsorttype, .sortoffset = n}
				splitlist.Add(context)
				lastsorttype = currentsorttype
			End If
		Next

		Return splitlist

	End Function

	Private Sub readnaturalsplit(s As String, splitlist As List(Of SortContext))

		Dim endoffset As Integer
		Dim splittext As String
		Dim splitnumber As Integer

		For n As Integer = 0 To splitlist.Count - 1

			Dim splitcontext As SortContext = splitlist(n)

			'get text end offset for context
			endoffset = If(n = splitlist.Count - 1, s.Length, splitlist(n + 1).sortoffset)

			'read text
			splittext = s.Substring(splitcontext.sortoffset, endoffset - splitcontext.sortoffset)

			'copy text
			splitcontext.sorttext = splittext

			'if number try to parse
			If splitcontext.sorttype = 0 Then

				' Digits too large for Integer, such as "99999999999", fall back to text
				' comparison.
				If Integer.TryParse(splittext, splitnumber) = False Then

					'parsing number failed - if we set type to 1 (text) it will allow 
					'us to compare it as a string - which covers the numbers can't be 
					'parsed as integer case
					splitcontext.sorttype = 1

				Else

					'parsing number succeeded - copying number
					splitcontext.sortnumber = splitnumber

				End If

			End If

		Next

	End Sub

	Private Function comparenaturalsplits(xlist As List(Of SortContext), ylist As List(Of SortContext)) As Integer

		Dim comparevalue As Integer

		' Runs are compared in order, and the first pair that differs decides the result.
		For n As Integer = 0 To Math.Min(xlist.Count, ylist.Count) - 1

			'compare
			comparevalue = xlist(n).CompareTo(ylist(n))

			If comparevalue <> 0 Then Return comparevalue

		Next

		' If all shared runs tie, the string with fewer runs sorts first, so "a1" comes before
		' "a1b".
		Return xlist.Count.CompareTo(ylist.Count)

	End Function

End Class
