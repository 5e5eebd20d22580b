' Runs repeated regular-expression searches over one text, remembering where the last match was so
' that the next call continues from there in either direction. FindOptions turns the entered text
' into a pattern, escaping it unless regex mode is on and adding word boundaries for whole-word
' searches. SetText and SetupSearch load the text and options, then Find or FindAll call DoFind,
' which steps the start position, matches once and stores the match index and value. A miss sets
' both position fields to -1.
Imports System.Text.RegularExpressions
Imports LibLorbeto.Globals

Namespace LibLorbeto.SJFind
Public Class clsFind
	Public MatchValue As String = ""
	Public CurrentFind As New FindOptions
	Private Content As String = ""
	Private StartFrom As Integer = 0
	Private Loc As Integer = -1
	Private Len As Integer = 0

	''' <summary>
	''' After a hit StartFrom holds the match index, so this reads the last match position, or -1
	''' after a miss.
	''' </summary>
	Public ReadOnly Property LastMatchLocation As Integer
		Get
			Return StartFrom
		End Get
	End Property

	Public Sub SetStartFrom(NewStartFrom As Integer)
		StartFrom = NewStartFrom
	End Sub

	''' <summary>
	''' The position is kept when the same text is set again, so a following Find continues rather
	''' than restarts.
	''' </summary>
	Public Sub SetText(ByVal strContent As String)
		If Content <> strContent Then
			Reset()
		End If
		Content = strContent
	End Sub

	Private Sub Reset()
		StartFrom = 0
		Loc = -1
		Len = 0
	End Sub

	Public Sub SetupSearch(FindOptions As FindOptions, WithReset As Boolean)
		CurrentFind.CopyFrom(FindOptions)
		If WithReset Then
			Reset()
		End If
	End Sub

	Public Function Find(NewSearch As Boolean) As Integer
		If NewSearch Then
			Reset()
			If CurrentFind.Direction = SearchDirection.Forwards Then
				Return FindFirst()
			Else
				Return FindLast()
			End If
		Else
			Return DoFind()
		End If
	End Function

	Public Function FindAll() As clsCollection(Of clsMatch)
		' Trace forwards over "aaa" for "a": DoFind returns 0, 1 and 2, since each call steps one
		' past the last hit, then -1, which ends the loop.
		StartFrom = If(CurrentFind.Direction = SearchDirection.Backwards, Content.Length, 0)
		Loc = -1
		Len = 0
		Dim colFound As New clsCollection(Of clsMatch)
		Do
			Loc = DoFind()
			If Loc >= 0 Then
				Dim mtch As New clsMatch With {.strMatch = MatchValue, .Loc = Loc}
				colFound.Add(mtch)
			End If
		Loop Until Loc = -1
		Return colFound
	End Function


	Private Function FindFirst() As Integer
		StartFrom = 0
		Loc = -1
		Len = 0
		Return DoFind()
	End Function

	Private Function FindLast() As Integer
		StartFrom = Content.Length
		Loc = 0
		Len = 0
		Return DoFind()
	End Function

	Private Function DoFind() As Integer

		Dim RegexOptions As RegexOptions
		If CurrentFind.Direction = SearchDirection.Backwards Then
			RegexOptions = RegexOptions.RightToLeft
		Else
			RegexOptions = RegexOptions.None
		End If
		If Not CurrentFind.Sensitive Then
			RegexOptions = RegexOptions Or Text.RegularExpressions.RegexOptions.IgnoreCase
		End If

		' A new Regex is built on every call, so option changes made through SetupSearch take
		' effect on the next step.
		Dim r As Regex = New Regex(CurrentFind.SearchStringParsed, RegexOptions) 'A match is a SUCCESSFUL regex.
		Dim m As Match

		If CurrentFind.Direction = SearchDirection.Backwards Then
			' RightToLeft searches left of the start index, so stepping back one excludes the last
			' match; at the text end or at 0 the start is left as is, and -1 after a miss becomes
			' 0.
			If StartFrom > 0 And StartFrom <> Content.Length Then
				StartFrom -= 1
			Else
				If StartFrom < 0 Then
					StartFrom = 0
				End If
			End If
		Else
			If CurrentFind.Direction = SearchDirection.Forwards Then
				' Stepping one past the last match index lets overlapping matches be found; with no
				' last match (Loc -1) the search starts at StartFrom. A miss leaves StartFrom at -1,
				' which moves it to the end.
				If StartFrom >= 0 Then
					If StartFrom < Content.Length And Loc >= 0 Then
						StartFrom += 1
					End If
				Else
					'could be -1 if at the end of the string
					If StartFrom < 0 Then StartFrom = Content.Length
				End If
			End If
		End If


		m = r.Match(Content, StartFrom)
		' An empty match where the last match was is no new match: the search can go no further.
		If m.Success AndAlso Not (m.Length = 0 AndAlso m.Index = Loc) Then
			Loc = m.Index
			StartFrom = m.Index
			MatchValue = m.Value
		Else
			Loc = -1
			StartFrom = -1
			MatchValue = ""
		End If

		Return Loc
	End Function

End Class

Public Class FindOptions
	Public Sensitive As Boolean
	Public WholeWord As Boolean
	Public UseRegex As Boolean
	Private mvarEnteredSearchString As String = ""
	Public ReplaceWith As String = ""
	Public FindType As FindType = FindType.None

	Public Direction As SearchDirection
	Public ListMatches As Boolean

	''' <summary>
	''' With WholeWord and entered text "a.b", this gives "\ba\.b\b"; in regex mode the text is used
	''' unchanged and WholeWord has no effect.
	''' </summary>
	Public ReadOnly Property SearchStringParsed() As String
		Get
			If UseRegex Then
				Return EnteredSearchString
			Else
				If WholeWord Then
					Return "\b" & Regex.Escape(EnteredSearchString) & "\b"
				Else
					Return Regex.Escape(EnteredSearchString)
				End If
			End If
		End Get
	End Property

	Public Property EnteredSearchString As String
		Get
			Return mvarEnteredSearchString
		End Get
		Set(value As String)
			' A leading "@Regex " (seven characters) switches regex mode on and is stripped, so
			' "@Regex a+" stores "a+".
			If value.StartsWith("@Regex ") Then
				UseRegex = True
				mvarEnteredSearchString = value.Substring(7)
			Else
				mvarEnteredSearchString = value
			End If
		End Set
	End Property

	Public Sub CopyFrom(FO As FindOptions)
		' The string is copied before UseRegex, so the source's flag, not one set by a prefix, is
		' the one kept.
		Me.EnteredSearchString = FO.EnteredSearchString
		Me.Sensitive = FO.Sensitive
		Me.WholeWord = FO.WholeWord
		Me.UseRegex = FO.UseRegex
		Me.ReplaceWith = FO.ReplaceWith
		Me.FindType = FO.FindType
		Me.Direction = FO.Direction
		Me.ListMatches = FO.ListMatches
	End Sub

End Class

Public Class clsMatch
	Public strMatch As String
	Public Loc As Integer
End Class
End Namespace
