Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.Spell
''' <summary>
''' One word list loaded from one file. AddNewWord appends to that file, so it does nothing until
''' LoadDict has set a file name.
''' </summary>
Public Class clsDict
    'One dictionary (a list - always matched case insensitive)
    Private colDict As New clsCollection(Of String)
    Private LastWord As Integer
    Public Available As Boolean
    ''' <summary>
    ''' WordOK skips an inactive dictionary, which leaves it loaded but unused.
    ''' </summary>
    Public Active As Boolean = True
    Private mvarDictFilename As String = ""
    Public Sub Clear()
        colDict.Clear()
        LastWord = 0
    End Sub

    Public ReadOnly Property Filename As String
        Get
            Filename = mvarDictFilename
        End Get
    End Property
    Public Function AddNewWord(ByVal Word As String) As Boolean
        Return AddNewWord(Word, True)
    End Function
    Public Function AddNewWord(ByVal Word As String, ByVal WithSave As Boolean) As Boolean
        'Word should not have any punctuation. We add the word just as it
        'is with the case we find in the text, to this specific dictionary.
        'Cleaning punctuation should already have been done.
        'If WithSave = True then the word is added and saved to file.
        'If WithSave = False then we add to the collection only.
        'We still test for word existence as the word may have been added by other code.
        'Return true if the word was saved
        AddNewWord = False
        ' LoadDict stores the name before checking the file, so words can be added to a list whose
        ' file is missing or empty.
        If mvarDictFilename.Length > 0 Then
            Word = Word.Trim
            If WordExists(Word) Then
                'Maybe SpellCheck already added the word
            Else
                ' With WithSave False the word is held in memory and the function returns False,
                ' since the result reports only the save.
                colDict.Add(Word, Word, Nothing, Nothing)
                If WithSave Then
                    'Append the word to the file
                    AddNewWord = cFile.AppendToUnicodeFile(mvarDictFilename, Word)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' LoadDict never clears, so a second load adds to the words already held. The Contains check
    ''' below keeps keys from repeating.
    ''' </summary>
    Public Function LoadDict(ByVal Filename As String) As Boolean
        'One word per line. Lines ending in ; or + are skipped.
        'Use Available property to determine whether the load succeeded
        mvarDictFilename = Filename
        If cFile.FileExists(Filename) = False Then
            cLog.AddAction("Could not find " & Filename)
            Available = False
        ElseIf cFile.Filesize(Filename) = 0 Then
            cLog.AddAction(Filename & " is empty")
            Available = False
        Else
            Dim strDict As String = ""
            cFile.ReadTextAuto(Filename, strDict, False)
            ' These characters are removed anywhere in the file, so "abc$" loads as "abc".
            ' Semicolon and plus survive, so "abc;$" becomes "abc;" and the line is still skipped.
            strDict = strDict.Replace("^", "")
            strDict = strDict.Replace(">", "")
            strDict = strDict.Replace("&", "")
            strDict = strDict.Replace("$", "")
            strDict = strDict.Replace("%", "")
            strDict = strDict.Replace("!", "")
            ' Must run before splitting on LF. Otherwise each word keeps a trailing CR and never
            ' matches, and a line ending ";" plus CR would not be skipped.
            strDict = strDict.Replace(vbCrLf, vbLf) 'IMPORTANT
            Dim strWord As String
            Dim arr() As String = Split(strDict, vbLf)
            For Each strWord In arr
                Dim blLine As Boolean = False
                If strWord.Length > 0 Then
                    If strWord.EndsWith(";") Then
                        blLine = True
                    ElseIf strWord.EndsWith("+") Then
                        blLine = True
                    End If
                    If blLine = False Then
                        If colDict.Contains(strWord) Then
                        Else
                            colDict.Add(strWord, strWord, Nothing, Nothing)
                        End If
                    End If
                End If
            Next

            LastWord = colDict.Count
            ' Available becomes True only when at least one word is held.
            If LastWord > 0 Then
                cLog.AddAction("Loaded dictionary '" & Filename & "' with " & LastWord & " words.")
                Available = True
            End If
        End If

        LoadDict = Available
    End Function
    ''' <summary>
    ''' The exact case is tried first, then lowercase. "The" is found through an entry "the".
    ''' </summary>
    Public Function WordExists(ByVal Word As String) As Boolean
        'Test to see if Word is in the dictionary
        'We pass clsSpell the word from the text, with the original case,
        'and clsSpell passes this exact case to clsDict to check for existence.
        'If not found, the lowercase version is tried.
        WordExists = colDict.Contains(Word)
        If WordExists = False Then
            WordExists = colDict.Contains(Word.ToLower)
        End If
    End Function
End Class
''' <summary>
''' Lookup order is custom list first, then active dictionaries in collection order, stopping at the
''' first hit.
''' </summary>
Public Class clsSpell
    'Wrapper class which deals with strings to spell check
    'and maintains a collection of clsDict classes (dictionaries) and one custom dictionary.
    'This is the only class any code should interface to, as custom dictionary will get precedence, below which any
    'number of dictionaries should be looked through.
    Private Initialised As Boolean
    Private colDicts As New clsCollection(Of clsDict)
    Private CustomDict As New clsDict
    Public DictSettingTitle As String = "SuppressDict"
    Private CurrentPos As Integer
    ''' <summary>
    ''' This set only decides whether CleanPunctuationF cleans at all. Once any one of these is
    ''' present, every character is judged by its Unicode category.
    ''' </summary>
    Private strInvalid As String = modSpellConst.DefaultPunctuationChars & modSpellConst.ExtraPunctuationChars
    Public DictAvailable As Boolean
    Private Const CustomDictFileOnly As String = "custom.txt"
    ''' <summary>
    ''' Before InitDict or OverridePath, DictPath is empty and this is just "custom.txt".
    ''' </summary>
    Public Function CustomDictFile() As String
        Return System.IO.Path.Combine(DictPath, CustomDictFileOnly)
    End Function
    Private _DictPath As String = ""    'The root directory which contains subfolders a, ba, bc, etc. of text files.
    ''' <summary>
    ''' InitDict fills the path only when it is empty, so an override made before it is kept.
    ''' </summary>
    Public Sub OverridePath(ByVal FullDictPath As String)
        'This only works if the calling software calls InitDict after setting the path
        _DictPath = FullDictPath
    End Sub
    Public ReadOnly Property DictPath As String
        Get
            DictPath = _DictPath
        End Get
    End Property
    ReadOnly Property DictionaryFolder As String
        Get
            DictionaryFolder = DictPath
        End Get
    End Property
    ''' <summary>
    ''' Returns each misspelled word once, in first-seen order, with no positions. The cleaned text
    ''' is split on single spaces, so empty pieces are skipped.
    ''' </summary>
    Public Function GetSpellingMistakes(ByVal strContent As String) As clsCollection(Of String)
        GetSpellingMistakes = New clsCollection(Of String)
        strContent = CleanPunctuationF(strContent)
        'Currently, this includes numbers.
        Dim arrContent() As String
        Dim strThis As String
        arrContent = Split(strContent, " ")
        For Each strThis In arrContent
            strThis = strThis.Trim
            If strThis.Length > 0 Then
                ' Any failure on a word is swallowed, including the "not initialised" error from
                ' WordOK. Before InitDict this returns an empty collection.
                Try
                    strThis = cText.StripDblQuotes(strThis) 'Because dictionary has single "Z" which would appear as "'Z'"
                    strThis = cText.StripSingleQuotes(strThis)
                    If WordOK(strThis) Then
                    Else
                        'Not found
                        If GetSpellingMistakes.Contains(strThis) Then
                        Else
                            GetSpellingMistakes.Add(strThis, strThis, Nothing, Nothing)
                        End If
                    End If
                Catch ex As Exception
                    'Keep going
                End Try
            End If
        Next
    End Function
    ''' <summary>
    ''' Numbers and dates pass. Next comes the word as given, then a second pass with quotes
    ''' converted and "'s" removed. Anything still holding an apostrophe is accepted.
    ''' </summary>
    Public Function WordOK(ByVal Word As String) As Boolean
        'Returns true if found in any valid dictionary (Custom, or just another)
        Try
            WordOK = False
            If Initialised = False Then Throw New Exception("Initialise the dictionary before spell checking")
            If IsNumeric(Word) Then
                'Don't currently have a numbers dictionary
                WordOK = True
            ElseIf IsDate(Word) Then
                WordOK = True
            Else
                WordOK = CustomDict.WordExists(Word)
                If WordOK = False Then
                    For intIndex As Integer = colDicts.FirstIndex To colDicts.LastIndex
                        Dim objDictionary As clsDict = colDicts.Item(intIndex)
                        ' WordOK changes only for an active dictionary, so an inactive one cannot
                        ' end the loop.
                        If objDictionary.Active Then WordOK = objDictionary.WordExists(Word)
                        If WordOK Then Exit For
                    Next
                End If

                Dim strTmp As String
                If WordOK = False Then
                    'Try removing curly quotes and replacing with straights
                    strTmp = cText.ConvertFancyQuotes(Word)
                    'Allow possessives - they would then appear as s'
                    strTmp = strTmp.Replace("'s", "")
                    WordOK = CustomDict.WordExists(strTmp)
                    If WordOK = False Then
                        For intIndex As Integer = colDicts.FirstIndex To colDicts.LastIndex
                            Dim objDictionary As clsDict = colDicts.Item(intIndex)
                            If objDictionary.Active Then WordOK = objDictionary.WordExists(strTmp)
                            If WordOK Then Exit For
                        Next
                        If WordOK = False Then
                            'Single quotes for grammar
                            If strTmp.Contains("'") Then WordOK = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns True whenever no exception occurs, including when the folder is missing.
    ''' DictAvailable tells whether dictionaries were found.
    ''' </summary>
    Public Function InitDict(ByVal ProgramDataPath As String) As Boolean
        'Call initialise ONLY AFTER DictPath has been set
        Initialised = True
        InitDict = False
        Try
            ' Only the ordinary dictionaries are cleared. The custom list keeps its words and file
            ' name across calls.
            colDicts.Clear()
            If DictPath = "" Then _DictPath = System.IO.Path.Combine(ProgramDataPath, "Dict")
            If cFile.FolderExists(DictPath) Then
                'We are self-contained, with supplementary dictionaries
                Dim objDictionary As clsDict
                Dim arrFiles As New clsCollection(Of String)
                Dim strFile As String
                Dim strKey As String
                Dim strFileWithPath As String
                cFile.FillFilesRecursed(_DictPath, "*.txt", arrFiles)
                For intIndex As Integer = arrFiles.FirstIndex To arrFiles.LastIndex
                    strFile = arrFiles.Item(intIndex)
                    strFileWithPath = System.IO.Path.Combine(DictPath, strFile)
                    ' These are substring tests on the path as listed, so a matching folder name
                    ' excludes every file under it. "2+2" is case sensitive, the rest are not.
                    If strFile.Contains("2+2") Then
                        'Don't load these in the main dictionary
                    ElseIf strFile.ToLower.Contains("agid") Then
                        'Don't load these dictionaries into the index!
                    ElseIf strFile.ToLower.Contains("ignore") Then
                        'Don't load dialect, which has duplicates & may confuse the user, e.g. UKA/USA, etc.
                    ElseIf strFile.ToLower.Contains("6phrase") Then
                        'Don't load these dictionaries
                    ElseIf strFile.ToLower.Contains("neol2") Then
                        'Don't load these dictionaries
                    Else
                        ' The whole listed name must equal "custom.txt". A custom.txt listed with
                        ' a subfolder is loaded as an ordinary dictionary.
                        If strFile.ToLower = "custom.txt" Then
                            CustomDict.LoadDict(strFileWithPath)
                            ' Marked available even if the file was missing or empty, so words can
                            ' still be added to it.
                            CustomDict.Available = True
                            cLog.AddAction("Added Custom dictionary")
                        Else
                            'A dictionary file from the Dictionary data folder. strFile may contain subfolders,
                            'so keep the dictionary key name unique by just using the file name minus ext
                            strKey = DictKey(strFileWithPath)
                            ' Keys come from the file name without its folder. When two folders
                            ' hold the same name, only the first listed file loads.
                            If colDicts.Contains(strKey) Then
                                cLog.AddAction("Skipping duplicate dictionary file: " & strKey)
                            Else
                                objDictionary = New clsDict
                                ' A failed load is still added and active; it simply never finds a
                                ' word.
                                objDictionary.LoadDict(strFileWithPath)
                                ' The setting holds the keys of lists the user switched off, so
                                ' the key must stay the same as the one used in colDicts.
                                If cSettings.ValueInSet(DictSettingTitle, DictKey(strFileWithPath)) Then
                                    'Turned OFF by the user
                                    objDictionary.Active = False
                                Else
                                    objDictionary.Active = True
                                End If
                                colDicts.Add(objDictionary, strKey, Nothing, Nothing)
                                cLog.AddAction("Added dictionary " & strKey & " (Active = " & objDictionary.Active.ToString & ")")
                            End If
                        End If
                    End If

                Next
                ' With no custom.txt in the folder, this points the custom list at its default
                ' file. LoadDict sets the name even when the file is missing, so later additions
                ' create it.
                If CustomDict.Filename.Length = 0 Then
                    CustomDict.LoadDict(CustomDictFile)
                End If

                ' True whenever the folder exists, even if it held no .txt files.
                DictAvailable = True
                cLog.AddAction(colDicts.Count & " dictionary files initialised from " & DictPath)
            Else
                DictAvailable = False
            End If
            InitDict = True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            InitDict = False
        End Try
    End Function
    Public Function DictKey(ByVal DictFileWithPath As String) As String
        'On setting suppress AGID directories, uses the NON unique dictionary filename to 
        'distinguish dictionary files in different folders.
        Return cFile.FileOnly(cFile.FileWithoutExt(DictFileWithPath))
    End Function
    ''' <summary>
    ''' The set is rebuilt from the defaults each call, so extras from an earlier call are dropped.
    ''' Characters already present are not repeated.
    ''' </summary>
    Public Sub UpdateInvalidChars(ByVal strExtraPunctuation As String)
        'Allow for vbTab & all vbWhitespace characters to exist as invalid words (e.g. after cheap paste and autocorrect)
        Try
            strInvalid = modSpellConst.DefaultPunctuationChars & modSpellConst.ExtraPunctuationChars
            Dim strChar As String
            For intCount = 0 To strExtraPunctuation.Length - 1
                strChar = strExtraPunctuation.Substring(intCount, 1)
                If strInvalid.Contains(strChar) = False Then strInvalid &= strChar
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' This overload always saves the word to the custom file.
    ''' </summary>
    Public Function AddWordToCustomDict(ByVal Word As String) As Boolean
        Try
            AddWordToCustomDict = CustomDict.AddNewWord(Word)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function AddWordToCustomDict(ByVal Word As String, ByVal WithSave As Boolean) As Boolean
        Try
            AddWordToCustomDict = CustomDict.AddNewWord(Word, WithSave)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ReloadCustomDict() As Boolean
        Try
            ' Words already in memory, including unsaved ones, stay. Returns False for a missing
            ' or empty file.
            ReloadCustomDict = CustomDict.LoadDict(CustomDictFile)
        Catch
            ReloadCustomDict = False
        End Try
    End Function
    Public Function CleanPunctuationF(ByVal StringToClean As String) As String
        Try
            ' Blank input is returned as is, without quote conversion.
            If StringToClean.Trim.Length = 0 Then
                CleanPunctuationF = StringToClean
                Exit Function
            End If
            Dim strBuilder As New System.Text.StringBuilder
            StringToClean = cText.ConvertFancyQuotes(StringToClean)
            'Is there any punctuation to clean?
            Dim blPunctuation As Boolean
            Dim strChar As String
            Dim intCount As Integer
            For intCount = 0 To strInvalid.Length - 1
                strChar = strInvalid(intCount)
                If StringToClean.Contains(strChar) Then
                    blPunctuation = True
                    Exit For
                End If
            Next
            If blPunctuation Then
                ' One character is appended per input character, so the result keeps the converted
                ' text's length and positions. "don't, go" becomes "don't  go".
                For intCount = 0 To StringToClean.Length - 1
                    strChar = StringToClean(intCount)
                    If Char.IsLetterOrDigit(strChar) Then
                        strBuilder.Append(strChar)
                    ElseIf Char.IsWhiteSpace(strChar) Then
                        strBuilder.Append(" ")
                    ElseIf Char.IsPunctuation(strChar) Then
                        ' Only the straight apostrophe is kept; curly ones were converted above.
                        If strChar = "'" Then
                            'Keep apostrophes, because dictionary has single "Z" which would appear as "'Z'"
                            strBuilder.Append(strChar)
                        Else
                            strBuilder.Append(" ")
                        End If
                    Else
                        strBuilder.Append(" ")
                    End If
                Next
                StringToClean = strBuilder.ToString
            End If
            Return StringToClean
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This is the live collection. Setting Active on its dictionaries changes what WordOK accepts.
    ''' </summary>
    Public Function Dicts() As clsCollection(Of clsDict)
        Return colDicts
    End Function
End Class
End Namespace
