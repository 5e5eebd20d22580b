Imports System.Text
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Module modCharsets

    ''' <summary>
    ''' Maps each font number in the font table to its \fcharset value, keyed by the font number as
    ''' text. Only fonts written as "\fN\" with one or two digits are found.
    ''' </summary>
    Public Function ExtractCharsets(cRTF As clsRTF, strRTF As String) As clsCollection(Of Integer)

        Dim colCharsets As New clsCollection(Of Integer)
        Dim strTmp As String
        Dim regCharSet As System.Text.RegularExpressions.Regex
        Dim colMatches As Text.RegularExpressions.MatchCollection
        Dim sglString As Integer
        Dim eglString As Integer
        Dim strCharSet As String
        Dim strFontNo As String

        strTmp = cXML.ExtractWithTags(strRTF, "{\fonttbl", ";}}")

        Try

            If strTmp.Length > 0 Then

                ' Get all the fontcharset sections
                regCharSet = New System.Text.RegularExpressions.Regex("\\f[0-9]{1,2}\\")
                colMatches = regCharSet.Matches(strTmp)

                sglString = 0
                eglString = 0
                strCharSet = ""
                strFontNo = ""

                For Each regMatch As System.Text.RegularExpressions.Match In colMatches

                    ' Get the charset
                    sglString = Instr(regMatch.Index + 1, strTmp, "\fcharset", CompareMethod.Text)
                    ' If no \fcharset follows, sglString is 0 and Instr throws on that start. If
                    ' no space follows, Mid gets a negative length and throws. Either way the
                    ' Catch logs it and the fonts read so far are returned.
                    eglString = Instr(sglString, strTmp, " ", CompareMethod.Text)

                    ' E.g. "\f1\froman\fcharset128\fprq1 Name;" gives "\fcharset128\fprq1". Val
                    ' stops at the first non-digit to give "128", and the font number from "\f1\"
                    ' is "1".
                    If sglString > 0 Then

                        ' We should now have a charset section
                        strCharSet = Mid(strTmp, sglString, eglString - sglString)
                        strCharSet = Replace(strCharSet, "\fcharset", "")
                        strCharSet = Val(strCharSet).ToString

                        strFontNo = Replace(regMatch.Value, "\f", "")
                        strFontNo = Replace(strFontNo, "\", "")

                        ' The first charset found for a font number is kept.
                        If Not colCharsets.Contains(strFontNo) Then
                            colCharsets.Add(CInt(strCharSet), strFontNo)
                        End If

                    End If

                Next regMatch

            End If

        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        Return colCharsets

    End Function

    ''' <summary>
    ''' Maps an RTF \fcharset value to a code page. Unlisted values, and those listed with 0, return
    ''' 0, and several charsets share one code page.
    ''' </summary>
    Public Function MapCharSet(cRTF As clsRTF, RTFCharSet As Integer) As Integer

        ' The character sets used in RTF are not exactly the same
        ' as the values used in .NET.  Below is a table of the values
        ' and their corresponding .NET code pages 
        ' Not all number are filled in (due to not being able to find their
        ' .NET CodePage Identifers)

        Select Case RTFCharSet

            ' RTF  .NET CodePage Identifer    Character Set Name
            Case Is = 0 ' ANSI
                MapCharSet = 1252
            Case Is = 1 ' Default, taken as ANSI
                MapCharSet = 1252
            Case Is = 2 ' Extended ASCII
                MapCharSet = 1252
            Case Is = 3 ' Unknown
                MapCharSet = 0
            Case Is = 77 ' Mac Roman
                MapCharSet = 10000
            Case Is = 128 ' shift JIS
                MapCharSet = 932
            Case Is = 129 ' Hangul
                MapCharSet = 949
            Case Is = 130 ' Johab
                MapCharSet = 1361
            Case Is = 134 ' GB2313
                MapCharSet = 936
            Case Is = 136 ' Big5
                MapCharSet = 950
            Case Is = 161 ' Greek
                MapCharSet = 1253
            Case Is = 162 ' Turkish
                MapCharSet = 1254
            Case Is = 163 ' Vietnamese
                MapCharSet = 1258
            Case Is = 177 ' Hebrew
                MapCharSet = 1255
            Case Is = 178 ' Arabic
                MapCharSet = 1256
            Case Is = 179 ' Arabic Traditional
                MapCharSet = 1256
            Case Is = 180 ' Arabic user
                MapCharSet = 1256
            Case Is = 181 ' Hebrew user
                MapCharSet = 1255
            Case Is = 186 ' Baltic
                MapCharSet = 1257
            Case Is = 204 ' Cyrillic
                MapCharSet = 1251
            Case Is = 222 ' Thai
                MapCharSet = 874
            Case Is = 238 ' Eastern European
                MapCharSet = 1250
            Case Is = 254 ' PC 437
                MapCharSet = 437
            Case Is = 255 ' OEM
                MapCharSet = 437
            Case Else
                MapCharSet = 0
        End Select

    End Function


End Module
End Namespace
