Imports System.Reflection
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Namespace LibLorbeto
''' <summary>
''' colLanguageFiles and colLanguages hold one entry per language file at the same index.
''' colLoadedLanguage maps English to the current language, and colBackToEnglish maps translated
''' text back to English.
''' </summary>
Public Class clsLang

    ' Handles the loading of strings in different languages.
    '
    ' Usage: thisTranslation = cLang.GetTranslation(thatText)
    ' Usage: cLang.SetLanguage(LanguageNumber)
    '
    ' cLang.CurrentLanguage enables comparisons such as
    ' If cLang.CurrentLanguage = "English"
    '
    ' Change the language using cLang.SetLanguage(<language number in folder>)

    Private Initialised As Boolean
    Protected colLanguageFiles As New clsCollection(Of String) ' Filename without path part.
    Protected colLanguages As New clsCollection(Of String)   ' Language displayed in combobox
    Protected colLoadedLanguage As New Dictionary(Of String, String)
    Friend colBackToEnglish As New Dictionary(Of String, String) ' This dictionary contains the matching english strings for translated strings.
    Protected LoadedLanguageName As String = ""
    Private mvarLanguagesFolder As String = ""


    Public Sub Init(ApplicationPath As String)
        ' Initialise this object
        ' - Find the Languages folder.

        mvarLanguagesFolder = IO.Path.Combine(ApplicationPath, "Languages")
        LoadedLanguageName = "English"
        ScanLanguageFiles()

    End Sub


    Public ReadOnly Property CurrentLanguage As String
        Get
            CurrentLanguage = LoadedLanguageName
        End Get
    End Property


    Public ReadOnly Property LanguagesFolder As String
        Get
            LanguagesFolder = mvarLanguagesFolder
        End Get
    End Property


    Public ReadOnly Property LanguageCount As Integer
        Get
            LanguageCount = colLanguages.Count
        End Get
    End Property


    ''' <summary>
    ''' Index is the language number SetLanguage(Integer) takes, counted here from 1 to
    ''' LanguageCount.
    ''' </summary>
    Default Public ReadOnly Property LanguageTitle(Index As Integer) As String
        Get
            LanguageTitle = colLanguages.Item(Index)
        End Get
    End Property


    ''' <summary>
    ''' The suffix is appended to whatever comes back, including "".
    ''' </summary>
    Public Function GetTranslation(WordToTranslate As String, AppendtoResult As String) As String
        ' Same as GetTranslation but adds the append string to the result (the translated word).
        GetTranslation = GetTranslation(WordToTranslate) & AppendtoResult
    End Function


    Public Function GetTranslation(WordToTranslate As String) As String
        ' Purpose : If there is a translated version of WordToTranslate, return this.
        '           Otherwise, return WordToTranslate.

        Dim Quickly As Boolean

        'performance: return if no language loaded
        Try
            ' With nothing loaded, the input is returned as-is, including Nothing. After
            ' RevertToEnglish the dictionary is normally not empty, so calls still run the lookups
            ' below.
            If (colLoadedLanguage.Count = 0) Then GetTranslation = WordToTranslate : Exit Function
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

        Try
            ' Links are returned unchanged, before the CrLf and trailing-space handling below.
            If WordToTranslate.ToLower.Contains("www.") _
                    Or WordToTranslate.ToLower.Contains("http:") _
                    Or WordToTranslate.ToLower.Contains("https:") _
                    Or WordToTranslate.ToLower.Contains("lorbeto.com") Then
                GetTranslation = WordToTranslate
                Exit Function
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

        ' This is set before the Try, so an exception below returns "" rather than the input text.
        GetTranslation = ""
        Quickly = False

        Try
            ' CrLf becomes ^m before the lookup because file keys are single lines. ^m is turned
            ' back into CrLf only after the lookup, so a translation written with ^m also gets
            ' line breaks. With a language loaded, a Nothing input also ends here with "", since
            ' VB compares Nothing equal to "".
            If WordToTranslate = "" Then GetTranslation = "" : Exit Function
            ' change vbCrLf to ^m as that is where the language files break for anything but blank lines (||)
            If WordToTranslate.Contains(vbCrLf) Then WordToTranslate = CompatStd.Replace(WordToTranslate, vbCrLf, "^m")
            ' when stripping away a trailing space, set equal to True,
            ' so that the space is added back on, in the same format as went in.
            If WordToTranslate.EndsWith(" ") Then
                ' TrimEnd removes all trailing whitespace, but only one space is added back:
                ' "Name:  " comes back as the translation of "Name:" plus one space. Leading
                ' spaces are not trimmed and make the lookup miss.
                Quickly = True
                WordToTranslate = WordToTranslate.TrimEnd
            End If
            ' Convert localised phrase back to english phrase, if it exists.
            If colBackToEnglish.ContainsKey(WordToTranslate) Then
                ' Mapping localised text back to English first lets an already translated caption
                ' be translated again after a language switch. After RevertToEnglish this step
                ' alone turns localised text back into English, because the swapped
                ' colLoadedLanguage no longer has English keys.
                WordToTranslate = colBackToEnglish(WordToTranslate)
            End If

            If colLoadedLanguage.ContainsKey(WordToTranslate) Then
                GetTranslation = colLoadedLanguage.Item(WordToTranslate)
            Else
                GetTranslation = WordToTranslate
            End If
            ' Translate ^m back to vbCrLf
            If GetTranslation.Contains("^m") Then GetTranslation = CompatStd.Replace(GetTranslation, "^m", vbCrLf)

            If Quickly Then GetTranslation = GetTranslation & " " ' add the trailing space back.
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

    End Function


    Public Sub SetLanguage(ByVal LanguageName As String)
        ' Set language to LanguageName, if it exists.

        Dim iLanguageNumber As Integer

        For iLanguageNumber = 1 To LanguageCount
            ' The first file whose name matches wins. An unknown name changes nothing.
            If colLanguages.Item(iLanguageNumber) = LanguageName Then
                SetLanguage(iLanguageNumber)
                Exit Sub
            End If
        Next

    End Sub

    Public Sub SetLanguage(ByVal LanguageNum As Integer)
        ' Set language to LanguageNum (language file). To return to English, set value to 0.
        ' Otherwise, SetLanguage(iLanguage) uses the filename from colLanguageFiles
        ' collection to open the array of words indexed to each language.
        Dim LangFilename As String

        Try

            If LoadedLanguageName = "English" And LanguageNum = 0 Then Exit Sub ' nothing to do

            ' Zero and negative numbers both return to English. Other numbers index colLanguages
            ' from 1 to LanguageCount.
            If LanguageNum < 1 Then RevertToEnglish() : Exit Sub

            ' Languages are compared by display name, so two files with the same name count as
            ' loaded once either one is.
            If LoadedLanguageName = colLanguages.Item(LanguageNum) Then
                ' Nothing to do, the current language is this language.
                ' Could also be true if the initialisation failed for this language.
                Exit Sub
            End If

            LangFilename = IO.Path.Combine(LanguagesFolder, colLanguageFiles.Item(LanguageNum))
            ' colBackToEnglish is not cleared here, so it keeps the reverse entries of every
            ' language loaded so far. That lets GetTranslation map text shown in an earlier
            ' language back to English. When two languages share a translation, the first one
            ' loaded keeps its English.
            colLoadedLanguage.Clear() ' prevents accumulation of language translations from several language files.
            LoadLanguagefile(LangFilename, LoadedLanguageName, colLoadedLanguage, colBackToEnglish)

        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub


    Private Sub LoadLanguagefile(LanguageFilename As String, ByRef LanguageName As String, ByRef colLang As Dictionary(Of String, String), ByRef colEng As Dictionary(Of String, String))
        ' Purpose: load the requested language file. Populates the relevant info in the language class.
        ' Fills the colLang and colEng collections.
        ' The LanguageName is plain text in the first valid line of each language file and is populated here.

        Dim strLine As String
        Dim strLanguageField As String
        Dim LanguageStarted As Boolean

        LanguageStarted = False
        Dim strData = ""

        Try

            If cFile.IsUnicodeFile(LanguageFilename) Then
                cFile.ReadUnicodeForced(LanguageFilename, strData)
            Else
                cFile.ReadAsciiForced(LanguageFilename, strData)
            End If

            'Then loop through the file to the dictionary.
            Dim engString As String
            Dim langString As String
            ' Tabs are removed anywhere in a line, not only at the ends. A line is a comment only
            ' when # is its first character after trimming.
            For Each strLine In CompatStd.Split(strData, vbCrLf)

                ' Read each text line in file...
                strLine = strLine.Trim
                strLine = CompatStd.Replace(strLine, vbTab, "")
                If strLine = "" Then Continue For
                If strLine.StartsWith("#") Then Continue For

                ' The first non-blank, non-comment line is the native name and goes into
                ' LanguageName, which is ByRef and so overwrites LoadedLanguageName. If there is
                ' no such line, the previous name stays.
                If LanguageStarted = False Then
                    ' First valid line contains the language native name. (for hr_HR it is "Hrvatski", and for en_US is "English")
                    LanguageName = strLine
                    LanguageStarted = True
                Else

                    ' First column is the English text, second is the translated language text

                    langString = AfterBreak(strLine)
                    engString = BeforeBreak(strLine)

                    ' A line without "||", or with either side empty, is ignored. For a repeated
                    ' key the first line wins in colLang, and for a repeated translation the first
                    ' English text wins in colEng.
                    If langString <> "" And engString <> "" Then
                        If colLang.ContainsKey(engString) = False Then
                            colLang.Add(engString, langString)  ' key by original English text.
                        End If
                        If colEng.ContainsKey(langString) = False Then
                            colEng.Add(langString, engString)   ' key by text in the current language.
                        End If
                    End If

                End If

            Next strLine

        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ScanLanguageFiles()
        ' Scans the language folder for language files.
        ' Populates colLanguageFiles with each file name
        ' Populates colLanguages with the language name of each language file
        ' ("Croatian" for Croatian)

        colLanguageFiles.Clear()
        colLanguages.Clear()

        cFile.FillFiles(LanguagesFolder, "*.txt", colLanguageFiles)

        If colLanguageFiles.Count = 0 Then
            cLog.AddWarning("No translation files found in " & LanguagesFolder, MethodBase.GetCurrentMethod())
            Exit Sub
        End If

        ' **** Load the LanguageNames collection from the language files.
        ' **** Purpose is to get the LanguageNames for the Language Selection combobox.
        ' **** That is, once only when the collections required are created.

        Dim oSorted As New clsCollection(Of String)
        Dim strPathAndFile As String
        Dim iCandidate As Integer
        Dim fInFile As IO.StreamReader
        Dim strLine As String
        Dim blnFound As Boolean

        'skip template file
        'due missing key in lang list => string index out of range
        Try
            ' Removing the template before names are read keeps colLanguages and colLanguageFiles
            ' the same length and order. SetLanguage and ForceConformLanguageFiles use one index
            ' into both. Errors from the removal are ignored.
            If colLanguageFiles.Contains("template.txt") = True Then
                colLanguageFiles.Remove("template.txt")    'skip template file
            End If
        Catch ex As Exception

        End Try

        Try
            ' READ THE LANGUAGE NAME OF EACH LANGUAGE FILE.
            For iCandidate = 1 To colLanguageFiles.Count

                strPathAndFile = IO.Path.Combine(LanguagesFolder, colLanguageFiles.Item(iCandidate))

                ' ** Read the next language file...
                fInFile = cFile.OpenAutoFile(strPathAndFile)

                ' ** Find its language name... (the first row in the text file with the language name in it)
                blnFound = False

                ' Only the first non-blank line not starting with # is read here. An empty file
                ' ends at the first ReadLine returning Nothing.
                Do
                    strLine = fInFile.ReadLine
                    If strLine Is Nothing Then Exit Do
                    strLine = strLine.Trim()
                    strLine = CompatStd.Replace(strLine, vbTab, "")

                    If strLine = "" Then Continue Do
                    If CompatStd.Left(strLine, 1) = "#" Then Continue Do
                    ' Exactly one name is added per file, here or as the placeholder below, so
                    ' language number n always refers to file n.
                    colLanguages.Add(strLine, "", Nothing, Nothing)
                    oSorted.Add(strLine, "", Nothing, Nothing)
                    blnFound = True
                    Exit Do
                Loop Until fInFile.EndOfStream = True

                fInFile.Close()

                ' ** No language name found...
                If blnFound = False Then
                    ' Add something in its place so that the language number corresponds to the language file.
                    strLine = "Language " & iCandidate
                    ' For example, a third file with no name line is listed as "Language 3".
                    ' Loading it leaves LoadedLanguageName unchanged, because LoadLanguagefile
                    ' finds no name line either.
                    colLanguages.Add(strLine, "", Nothing, Nothing)
                End If

            Next

        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub


    Private Function BeforeBreak(LineOfData As String) As String
        ' Purpose : Return the text before the break

        Dim Position As Integer

        ' Instr is 1-based and finds the first "||". For "Open||Ouvrir" Position is 5, Left takes
        ' 4 characters ("Open"), and AfterBreak's Mid starts at 7 ("Ouvrir"). Text after a second
        ' "||" stays in the translation.
        Position = CompatStd.Instr(LineOfData, "||", CompatStd.CompareMethod.Text)

        If Position > 0 Then
            BeforeBreak = CompatStd.Left(LineOfData, Position - 1).Trim
        Else
            BeforeBreak = ""
        End If

    End Function


    Private Function AfterBreak(LineOfData As String) As String
        ' Purpose : return the text after the break

        Dim Position As Integer

        Position = CompatStd.Instr(LineOfData, "||", CompatStd.CompareMethod.Text)

        If Position > 0 Then
            AfterBreak = CompatStd.Trim(CompatStd.Mid(LineOfData, Position + 2))
        Else
            AfterBreak = ""
        End If

    End Function


    Public Sub RevertToEnglish()
        ' Convert a loaded language back to English.
        ' colBackToEnglish values are English words / phrases.
        ' Replace each English key in colLoadedLanguage with its localised word, keeping the English word as value.

        Dim EnglishWord As String
        Dim LocalisedWord As String

        Try

            If LoadedLanguageName = "English" Then Exit Sub
            ' The name is set before the empty check, so English is reported even when nothing had
            ' been loaded.
            LoadedLanguageName = "English"
            If colLoadedLanguage.Count = 0 Then Exit Sub ' Nothing to revert to English.

            ' Values are the English texts of every language loaded so far. Texts that are no
            ' longer keys in colLoadedLanguage fail the ContainsKey check and are skipped.
            For Each EnglishWord In colBackToEnglish.Values

                Try
                    If colLoadedLanguage.ContainsKey(EnglishWord) Then
                        LocalisedWord = colLoadedLanguage.Item(EnglishWord)
                        colLoadedLanguage.Remove(EnglishWord)
                        ' Removing an entry already keyed by the localised text keeps Add from
                        ' throwing on a duplicate key. After the swap an entry maps localised text
                        ' to English, e.g. "Ouvrir" -> "Open".
                        If colLoadedLanguage.ContainsKey(LocalisedWord) Then
                            colLoadedLanguage.Remove(LocalisedWord)
                        End If
                        colLoadedLanguage.Add(LocalisedWord, EnglishWord)
                    End If
                Catch ex As Exception
                    ' It's safe to ignore this error.

                End Try
            Next

        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
        End Try

    End Sub


    Protected Function FilterString(Str As String) As String
        ' Purpose : Removes the troublesome strings for translation capability.
        '         : Return "" if qualifies for removal.
        '
        ' Do not translate strings with these things in them: (c) lorbeto www. iinet \ Haynes, or numbers

        Dim Num As Double

        ' The Instr checks are case-insensitive (CompareMethod.Text), so "(C)" matches too. Any
        ' text Double.TryParse accepts, such as "42", also returns "".
        Try

            ' gets rid of (c) and other copyright notices...
            If CompatStd.Instr(Str, "(c)", CompatStd.CompareMethod.Text) > 0 Then FilterString = "" : Exit Function
            ' gets rid of 'lorbeto' and more copyright notices...
            If CompatStd.Instr(Str, "lorbeto", CompatStd.CompareMethod.Text) > 0 Then FilterString = "" : Exit Function
            ' gets rid of 'www' links everywhere...
            If CompatStd.Instr(Str, "www.", CompatStd.CompareMethod.Text) > 0 Then FilterString = "" : Exit Function
            ' gets rid of 'iinet' links...
            If CompatStd.Instr(Str, "iinet", CompatStd.CompareMethod.Text) > 0 Then FilterString = "" : Exit Function
            ' gets rid of file paths with \ in them...
            If CompatStd.Instr(Str, "\", CompatStd.CompareMethod.Text) > 0 Then FilterString = "" : Exit Function
            ' gets rid of Haynes text...
            If CompatStd.Instr(Str, "Haynes", CompatStd.CompareMethod.Text) > 0 Then FilterString = "" : Exit Function
            ' gets rid of numbers
            If Double.TryParse(Str, Num) Then FilterString = "" : Exit Function

            ' Default return
            FilterString = Str

        Catch ex As Exception
            ' On an error the input is returned unchanged and stays translatable.
            FilterString = Str
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)

        End Try

    End Function


    ''' <summary>
    ''' This writes "text||" with an empty translation side. LoadLanguagefile ignores such a line,
    ''' while ForceConformLanguageFiles takes the text as a template key.
    ''' </summary>
    Public Sub AddStringToTemplate(strResource As String, TemplateFile As String)
        ' Purpose: opens the existing template file and adds the resource string

        cFile.AppendToTextFile(TemplateFile, strResource & "||", False)

    End Sub


    ''' <summary>
    ''' The "# " prefix makes both loaders skip the line.
    ''' </summary>
    Public Sub AddCommentToTemplate(strComment As String, TemplateFile As String)
        ' Purpose: opens the existing template file and adds the comment

        cFile.AppendToTextFile(TemplateFile, "# " & strComment, False)

    End Sub


    ''' <summary>
    ''' Files on disk are rewritten, but colLoadedLanguage and colBackToEnglish are not reloaded.
    ''' Loaded translations stay as before until a language is loaded again.
    ''' </summary>
    Public Sub ForceConformLanguageFiles()
        ' Purpose: make every language file look like the same as the Template.txt order, whilst
        '          keeping all known translations, and new blank entries for new items.
        ' notes  : 1. Remember NOT to include any final version numbers in the actual strings to be keyed.
        '          2. Restart the system after you perform this task.

        ' Create a fast key search for each entry in the Template.txt file...
        Dim iLangFile As Integer
        Dim colDictEng As New Dictionary(Of String, String)
        Dim colDictLang As New Dictionary(Of String, String)
        Dim colDictNewLang As New clsCollection(Of String)
        Dim strTemplateData As String = ""
        Dim strLangData As String = ""
        Dim strValue, strNewStr, strOldStr As String
        Dim iLine As Integer ' used when comments and blank rows are in the template.
        Dim blnStarted As Boolean
        Dim strLanguage As String = ""
        Dim blnHadBOM As Boolean
        Dim strPathAndName As String    ' full name of language file including path from application folder.
        Dim varLine As String
        Dim lines() As String

        Try

            ' ******************************************************************************
            ' ** 1. Gather ALL the keys from the Template.txt file
            ' ******************************************************************************
            strPathAndName = IO.Path.Combine(LanguagesFolder, "Template.txt")
            cFile.ReadUnicodeForced(strPathAndName, strTemplateData)
            'Added in UTF-8 support for language files
            lines = cText.TextStringToArray(strTemplateData)
            iLine = 0
            'Then loop through the file to the dictionary.
            For Each varLine In lines
                ' Read each text line in file...
                iLine += 1
                varLine = varLine.Trim
                varLine = CompatStd.Replace(varLine, vbTab, "")

                ' Lines without "||" (blanks, comments, the name line) get a "Key_<line number>"
                ' key, so repeats are kept in place. Step 3 writes lines in the order
                ' colDictEng.Values enumerates them.
                If CompatStd.Instr(varLine, "||", CompatStd.CompareMethod.Text) = 0 Then
                    ' lines without a break (comments, blank lines, language name)
                    ' get a unique key (such a line can exist more than once)
                    colDictEng.Add("Key_" & iLine, varLine)
                Else
                    'just add if missed
                    strNewStr = BeforeBreak(varLine)
                    ' A repeated English key is kept once, at its first position.
                    If colDictEng.ContainsKey(strNewStr) = False Then colDictEng.Add(strNewStr, strNewStr)
                End If
            Next

        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
        End Try

        Try

            ' ******************************************************************************
            For iLangFile = 1 To LanguageCount

                ' ******************************************************************************
                ' ** 2. Gather ALL the keys from the Specified language file being process by the iLangFile number
                ' ******************************************************************************
                strPathAndName = IO.Path.Combine(LanguagesFolder, colLanguageFiles.Item(iLangFile))
                blnStarted = False ' the language is supposed to be first thing in file.
                ' empty the dictionary and the collection for each language file
                colDictLang.Clear()
                ' These are cleared per file so keys and lines from one language file do not leak
                ' into the next.
                colDictNewLang.Clear()
                ' *** Load key information from the language file (as iLangFile) being processed into the 'old' Dictionary.
                If cFile.IsUnicodeFile(strPathAndName) = True Then
                    cFile.ReadUnicodeForced(strPathAndName, strTemplateData)
                    blnHadBOM = True
                Else
                    cFile.ReadAsciiForced(strPathAndName, strTemplateData)
                    blnHadBOM = False
                End If
                'Then loop through the file to the dictionary.
                'Added in UTF-8 support for language files
                lines = cText.TextStringToArray(strTemplateData)
                iLine = 0
                For Each varLine In lines ' Read each text line in file...
                    iLine += 1
                    varLine = varLine.Trim
                    varLine = varLine.Replace(vbTab, "")
                    If varLine Is Nothing Then
                        colDictLang.Add("Key_" & iLine, String.Empty)
                    ElseIf varLine.StartsWith("#") Then   'do not translate comments
                        'comment lines are kept with a unique key
                        colDictLang.Add("Key_" & iLine, varLine)
                    ElseIf varLine = "" Then ' blank lines are kept with a unique key
                        colDictLang.Add("Key_" & iLine, varLine)
                    Else
                        If blnStarted = False Then
                            blnStarted = True
                            strLanguage = varLine
                        Else
                            ' First column is the English text, second is the translated language text

                            strNewStr = AfterBreak(varLine)
                            strOldStr = BeforeBreak(varLine)

                            ' After the name line, a line without "||" gives an empty English side
                            ' and is dropped. The first of repeated keys wins.
                            If strOldStr <> "" And strNewStr <> "" AndAlso (colDictLang.ContainsKey(strOldStr) = False) Then
                                ' only add to dictionary if it was not yet added and neither part is empty
                                colDictLang.Add(strOldStr, strNewStr)
                            End If
                        End If
                    End If
                Next
                ' ******************************************************************************
                ' ** 3. Interweave keys between template and language files, and make NewLang File
                ' ******************************************************************************
                blnStarted = False
                'iterate template file
                For Each strValue In colDictEng.Values
                    If strValue Is Nothing Then
                        ' Comments and 'emptys' are carried into the new language file.
                        colDictNewLang.Add("", "", Nothing, Nothing)
                    ElseIf strValue.StartsWith("#") Or strValue = "" Then   'no translating of comments and empty lines
                        colDictNewLang.Add(strValue, "", Nothing, Nothing)
                    Else
                        ' The first template value that is neither blank nor a comment is taken as
                        ' the template's language name and replaced by this file's own name. The
                        ' template must therefore start with a name line before any "||" line.
                        If blnStarted = False Then
                            blnStarted = True
                            colDictNewLang.Add(strLanguage, "", Nothing, Nothing)
                        Else
                            ' if the value from the template is also in the old language file...
                            If colDictLang.ContainsKey(strValue) Then
                                ' Value in old language file is also in the template file, so ... ADD it.
                                strNewStr = colDictLang.Item(strValue) ' existing Translated string into NewStr
                                If Not (colDictNewLang.Contains(strNewStr)) Then
                                    ' Entries whose translation equals the English text, and
                                    ' template keys this file lacks, are both written as "#
                                    ' English||English" comments. The loaders skip them, and
                                    ' translators can spot them.
                                    If strValue = strNewStr Then ' Put an untranslated string as a comment so that it can easily be spotted.
                                        colDictNewLang.Add("# " & strValue & "||" & strNewStr, "", Nothing, Nothing)
                                    Else
                                        colDictNewLang.Add(strValue & "||" & strNewStr, strNewStr, Nothing, Nothing)   ' Add the English, Language Key pair.
                                    End If
                                End If
                            Else
                                ' key found in template file but not in this language file.
                                colDictNewLang.Add("# " & strValue & "||" & strValue, "", Nothing, Nothing) ' Add as a comment so that the missing translation can be spotted.
                            End If
                        End If
                    End If
                Next

                ' All the strings found in the template go above.
                ' Strings not in the template are at the bottom.
                colDictNewLang.Add(vbCrLf, "", Nothing, Nothing)
                colDictNewLang.Add("# Unknown translation strings - - - - - - - - -", "", Nothing, Nothing)
                ' vbCrLf items end up as blank lines once each line gets its own vbCrLf.
                colDictNewLang.Add(vbCrLf, "", Nothing, Nothing)

                ' Values that colDictNewLang.Contains does not report and that are neither blank
                ' nor comments go below the marker as "# translation", without the English part.
                ' Old comments and blank lines are skipped, so the rewritten file carries the
                ' template's comments, not its own.
                For Each strValue In colDictLang.Values

                    ' add any unused old language translations
                    If strValue <> "" Then
                        If (colDictNewLang.Contains(strValue) = False) Then
                            If strValue.StartsWith("#") = False Then
                                colDictNewLang.Add("# " & strValue, "", Nothing, Nothing)
                            End If
                        End If
                    End If
                Next

                colDictNewLang.Add(vbCrLf, "", Nothing, Nothing)
                colDictNewLang.Add("# - - - - - - - - - - - - - - - - - - - - - -", "", Nothing, Nothing)

                Dim stbTemp As New Text.StringBuilder
                For i As Integer = colDictNewLang.FirstIndex To colDictNewLang.LastIndex
                    stbTemp.Append(colDictNewLang.Item(i) & vbCrLf)
                Next
                ' Each file is written back the way it was read: Unicode when IsUnicodeFile
                ' reported so, otherwise ANSI (code page 1252). The template is always read as Unicode.
                If blnHadBOM = True Then
                    cFile.WriteUnicodeForced(strPathAndName, stbTemp.ToString)
                Else
                    cFile.WriteAsciiForced(strPathAndName, stbTemp.ToString)
                End If

            Next

        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)

        End Try

    End Sub


End Class
End Namespace
