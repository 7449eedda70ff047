''' <summary>
''' Keep tracking the input char, return its state related.
''' </summary>
''' <remarks></remarks>
Class ReportingUASM
	''' <summary>
	''' Collects the header value: only chars after the colon are added, and a folded line keeps
	''' its LF and leading blank.
	''' </summary>
	Public Shared sequence As List(Of Char) = New List(Of Char)()
	' Status Machine flow
	' sever              => report_ua: Mutt/1.5.9i
	Private Shared eatNum As Integer = 0
	''' <summary>
	''' 0 to 13 track the letters of "reporting-ua:" (11 is never used), 14 reads the value, 15
	''' follows an LF.
	''' </summary>
	Private Shared stat As Integer = 0 '' No.stat
	Public Shared result As SMResult = New SMResult()

	''' <summary>
	''' Feed one char per call; the name matches case-insensitively. A char that breaks the name
	''' gives Rejected but leaves stat as it is. All state is Shared, so only one header can be
	''' parsed at a time.
	''' </summary>
	Public Shared Sub handle(ByVal c As Char)
		eatNum += 1
		' Counts every char fed so far, rejected ones included.
		result.backTrackNum = eatNum
		' @see comments in HeaderFieldName.handle(char)
		If 0 = stat AndAlso "r"c = Char.ToLower(c) Then '' headers Reporting-UA data first char
			' initial state
			result.stat = State.Accepting
			stat = 1
			Return
		End If

		If 1 = stat AndAlso "e"c = Char.ToLower(c) Then
			' rep
			result.stat = State.Accepting
			stat = 2
			Return
		End If

		If 2 = stat AndAlso "p"c = Char.ToLower(c) Then
			' repo
			result.stat = State.Accepting
			stat = 3
			Return
		End If

		If 3 = stat AndAlso "o"c = Char.ToLower(c) Then
			' repor
			result.stat = State.Accepting
			stat = 4
			Return
		End If

		If 4 = stat AndAlso "r"c = Char.ToLower(c) Then
			' report
			result.stat = State.Accepting
			stat = 5
			Return
		End If

		If 5 = stat AndAlso "t"c = Char.ToLower(c) Then
			' report
			result.stat = State.Accepting
			stat = 6
			Return
		End If

		If 6 = stat AndAlso "i"c = Char.ToLower(c) Then
			' reporti
			result.stat = State.Accepting
			stat = 7
			Return
		End If

		If 7 = stat AndAlso "n"c = Char.ToLower(c) Then
			' reportin
			result.stat = State.Accepting
			stat = 8
			Return
		End If

		If 8 = stat AndAlso "g"c = Char.ToLower(c) Then
			' reporting
			result.stat = State.Accepting
			stat = 9
			Return
		End If

		If 9 = stat AndAlso "-"c = Char.ToLower(c) Then
			' reporting-
			result.stat = State.Accepting
			stat = 10
			Return
		End If

		If 10 = stat AndAlso "u"c = Char.ToLower(c) Then
			' reporting-u
			result.stat = State.Accepting
			stat = 12
			Return
		End If

		If 12 = stat AndAlso "a"c = Char.ToLower(c) Then
			' reporting-ua
			result.stat = State.Accepting
			stat = 13
			Return
		End If

		If 13 = stat AndAlso ":"c = Char.ToLower(c) Then
			' reporting-ua:
			result.stat = State.Accepting
			stat = 14
			Return
		End If

		' CR is not LF, so a CRLF line leaves a trailing CR in the value.
		If 14 = stat AndAlso ControlChars.Lf <> c Then
			result.stat = State.Accepting
			sequence.Add(c)
			Return
		End If

		If 14 = stat AndAlso ControlChars.Lf = c Then
			' maybe this is the end of the just one line
			result.stat = State.Accepting
			stat = 15
			Return
		End If

		' Example: "Reporting-UA: Mutt/1.5.9i", then LF and "X", gives " Mutt/1.5.9i" with the
		' leading space kept.
		If 15 = stat Then
			' but firstly, current char can not be \x0A
			If " "c = c OrElse ControlChars.Tab = c Then
				'' has spaces or indentation: unfold remove \\x0A, stay in current stat
				result.stat = State.Accepting
				sequence.Add(ControlChars.Lf)
				sequence.Add(c)
				stat = 14
				Return
			Else
				' break unfold, over
				result.stat = State.Accepted
				' The ending char is not added and stat stays 15, so later calls keep
				' returning Accepted.
				result.value = New String(sequence.ToArray())
			End If
		Else
			'' reject current char
			result.stat = State.Rejected
		End If
	End Sub

End Class

''' <summary>
''' Ths single result of char handled.
''' </summary>
Class SMResult
	Public stat As State = State.Accepting
	Public value As String = String.Empty
	Public backTrackNum As Integer = 0
End Class
