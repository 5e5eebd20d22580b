' Builds a semicolon-separated wildcard list from extensions, adding a missing leading dot, so
' {"txt", ".log"} gives "*.txt;*.log"; an empty collection yields no patterns.
Imports System.IO

Namespace LibLorbeto.SJFile
Public Module modFileSubs

	Public SEPCHAR As String = Path.DirectorySeparatorChar

	Public Function CollectionToFileExtensions(colExt As clsCollection(Of String)) As String
		Dim sRtn As String = ""
		For Each x In colExt
			If Not x.StartsWith(".") Then
				x = "." & x
			End If
			sRtn &= "*" & x & ";"
		Next
		If sRtn.Length > 0 Then
			sRtn = sRtn.Substring(0, sRtn.Length - 1)
		End If
		Return sRtn
	End Function

End Module
End Namespace
