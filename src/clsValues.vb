' Stores string values by string key, where setting an existing key replaces its value and reading
' a missing key returns "". DataAsXML writes each pair as a URL-encoded element between the A_VALS
' tags. CreateFromXML reads such a block back with a regex and URL-decodes the values, so the two
' methods round-trip. clsYaml's only method returns an empty string for any input.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports LibLorbeto.Globals

Namespace LibLorbeto

    Public Class clsValues
        Private mvarValues As New Dictionary(Of String, String)
        Public Const OpenTag As String = "<A_VALS>"
        Public Const CloseTag As String = "</A_VALS>"

        Public Sub Clear()
            mvarValues.Clear()
        End Sub

        'count
        Public ReadOnly Property Count() As Integer
            Get
                Return mvarValues.Count
            End Get
        End Property

        'add
        Public Function Add(ByVal Key As String, ByVal Value As String) As Boolean
            ' Removing first makes Add overwrite a duplicate key instead of throwing.
            mvarValues.Remove(Key)
            mvarValues.Add(Key, Value)
            Add = True
        End Function

        'VALUE property
        Default Public Property Value(Key As String) As String
            Get
                If mvarValues.ContainsKey(Key) Then
                    Return mvarValues(Key)
                Else
                    Return ""
                End If
            End Get
            Set(value As String)
                Remove(Key)
                mvarValues.Add(Key, value)
            End Set
        End Property

        Public Function Contains(strKey As String) As Boolean
            Return mvarValues.ContainsKey(strKey)
        End Function

        Public Sub Remove(strKey As String)
            If mvarValues.ContainsKey(strKey) Then mvarValues.Remove(strKey)
        End Sub

        Public Function DataAsXML() As String

            Dim strOut As New StringBuilder

            strOut.AppendLine(OpenTag)
            For Each kvp In mvarValues
                strOut.Append("<")
                ' Keys are trimmed on write, so " a " is saved as <a> and reads back as "a".
                strOut.Append(kvp.Key.Trim)
                strOut.Append(">")
                ' Encoding keeps '<' out of element content, so the reader's lazy match cannot
                ' stop early; "a<b c" is written as "a%3cb+c".
                strOut.Append(HttpUtility.UrlEncode(kvp.Value))
                strOut.Append("</")
                strOut.Append(kvp.Key.Trim)
                strOut.AppendLine(">")
            Next
            strOut.AppendLine(CloseTag)

            Return strOut.ToString
        End Function

        Public Function CreateFromXML(XML As String, Clearfirst As Boolean) As Boolean
            'extract all nodes from the values block
            Dim strXML As String
            strXML = cXML.ExtractBetweenTags(XML, OpenTag, CloseTag)


            If Clearfirst Then Clear()
            ' The tag name may not contain '>' or '/'. The backreference requires the same closing
            ' tag, Singleline lets values span lines, and the lazy group stops at the first
            ' matching close. "<x>1</x><y>2</y>" gives x=1 and y=2.
            Dim r As New Regex("<([^>/]+)>(.*?)</\1>", RegexOptions.Singleline)

            For Each m As Match In r.Matches(strXML)
                Dim Key As String = m.Groups(1).Value
                Dim Value As String = HttpUtility.UrlDecode(m.Groups(2).Value)
                ' A key that is already present, when Clearfirst is False, takes the loaded value.
                mvarValues(Key) = Value
            Next

            Return True
        End Function
    End Class

    Public Class clsYaml
        'convert values to YAML

        Public Function ExtractYamlSection(Yaml As String, SectionTitle As String) As String
            'not implemented
            'assume sectioned entries are sperated by ~~
            Return ""
        End Function

    End Class

End Namespace
