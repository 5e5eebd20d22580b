Option Explicit On
Imports System.IO
Imports System.Text
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports LibLorbeto.SJFileWatcher

Namespace LibLorbeto
Public Class clsSettings

    ''' <summary>
    ''' Keys compare case-insensitively under the invariant culture, so "Width" and "WIDTH" are one
    ''' setting. The set methods' upper-casing therefore doesn't change which entry is found.
    ''' </summary>
    Private slSettings As New SortedList(New System.Collections.CaseInsensitiveComparer(System.Globalization.CultureInfo.InvariantCulture), 500) 'Was 1024, smaller seems to open quicker
    Private mvarCurrentSettingsFile As String = "" 'Local copy of file name
    Private mvarIniWriteTime As DateTime
    Private WithEvents IniWatch As clsFileWatcher

    ''' <summary>
    ''' This returns the live list itself. Changes made through it skip the comma stripping and the
    ''' boolean conversion.
    ''' </summary>
    Public ReadOnly Property AllSettings As System.Collections.SortedList
        Get
            Return slSettings
        End Get
    End Property

    Public ReadOnly Property CurrentSettingsFile() As String
        Get
            CurrentSettingsFile = mvarCurrentSettingsFile
        End Get
    End Property

    Public ReadOnly Property SettingsCount As Integer
        Get
            SettingsCount = slSettings.Count
        End Get
    End Property

    ''' <summary>
    ''' Only the stored name changes; nothing is loaded or saved here.
    ''' </summary>
    Public Sub OverrideSettingsFile(ByVal NewSettingsFile As String)
        mvarCurrentSettingsFile = NewSettingsFile
    End Sub

    Public Sub sSetTextBlock(ByVal SettingTitle As String, ByVal SettingValue As String)
        ' Only CRLF pairs become the marker; a lone CR or LF is kept as is. This marker differs
        ' from the one StoreList uses, so text blocks and lists are not interchangeable.
        SettingValue = SettingValue.Replace(vbCrLf, "<b!r>")
        AddSetting(SettingTitle, SettingValue)
    End Sub

    Public Sub sSet(ByVal SettingTitle As String, ByVal ColorValue As System.Drawing.Color)
        ' Colours are kept as their signed ARGB integer. For example, opaque red is 0xFFFF0000,
        ' which is -65536.
        AddSetting(SettingTitle, ColorValue.ToArgb())
    End Sub

    Public Sub StoreList(ByVal SettingTitle As String, ByVal ListWithCRLF As String)
        'Replaces CRLFs with ^m^p
        Dim stTemp As String = ListWithCRLF.Replace(vbCrLf, "^m^p")
        sSet(SettingTitle, stTemp)
    End Sub

    Public Function ReadList(SettingTitle As String) As String
        ReadList = sGet(SettingTitle, "").Replace("^m^p", vbCrLf)
    End Function

    Public Sub sSet(ByVal SettingTitle As String, ByVal SettingValue As Object)
        AddSetting(SettingTitle, SettingValue)
    End Sub

    Public Sub sSetEncoded(ByVal SettingTitle As String, ByVal settingvalue As String)
        'This is OBSOLETE! And should only be used when moving to new format
        'Encoded when saving to circumvent silliness in VB
        'The only reason we put it in is that it was screwing up toolbar images
        AddSetting(SettingTitle, Uri.EscapeDataString(settingvalue))
    End Sub

    Public Sub sSet(SettingTitle As String, SettingValue As DateTime)
        AddSetting(SettingTitle, SettingValue)
    End Sub

    Public Sub sSet(SettingTitle As String, SettingValue As TimeSpan)
        AddSetting(SettingTitle, SettingValue)
    End Sub

    ''' <summary>
    ''' This returns the stored object without conversion. After a load that is the file text (or
    ''' -1/0 for booleans), not the type that was originally saved.
    ''' </summary>
    Public Function RetrieveWithDefault(SettingTitle As String, DefaultIfZero As Object) As Object
        RetrieveWithDefault = DefaultIfZero
        Try
            If isSettingPresent(SettingTitle) Then
                RetrieveWithDefault = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
        End Try
    End Function

    Public Sub DeleteAllSettings()
        slSettings.Clear()
    End Sub

    Public Function sGet(SettingTitle As String, DefaultIfUnknown As String) As String

        sGet = DefaultIfUnknown

        Try
            If isSettingPresent(SettingTitle) Then
                sGet = ReadSettingClass(SettingTitle).Value
                ' A stored empty string counts as missing whenever the default is non-empty. An
                ' empty value therefore cannot override a non-empty default.
                If sGet = "" And DefaultIfUnknown <> "" Then
                    sGet = DefaultIfUnknown
                End If
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
        End Try
    End Function

    Public Function sGetTextBlock(SettingTitle As String, DefaultIfUnknown As String) As String
        sGetTextBlock = DefaultIfUnknown
        Try
            If isSettingPresent(SettingTitle) Then
                sGetTextBlock = ReadSettingClass(SettingTitle).Value
                ' An empty value that falls back to the default skips the line-break conversion,
                ' so the default is returned exactly as passed.
                If sGetTextBlock = "" And DefaultIfUnknown <> "" Then
                    sGetTextBlock = DefaultIfUnknown
                Else
                    sGetTextBlock = sGetTextBlock.Replace("<b!r>", vbCrLf)
                End If
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
        End Try
    End Function

    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Boolean) As Boolean
        sGet = DefaultIfUnknown
        Try
            If isSettingPresent(SettingTitle) Then
                sGet = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
        End Try
    End Function

    Public Function sGetEncoded(SettingTitle As String, DefaultIfUnknown As String) As String
        Try
            If isSettingPresent(SettingTitle) Then
                ' A value that cannot be unescaped falls through to the default.
                sGetEncoded = Uri.UnescapeDataString(ReadSettingClass(SettingTitle).Value)
                Exit Function
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
        End Try
        sGetEncoded = DefaultIfUnknown
    End Function

    Public Function sGet(SettingTitle As String, DefaultIfUnknown As System.Drawing.Color) As System.Drawing.Color
        sGet = DefaultIfUnknown
        Try
            If isSettingPresent(SettingTitle) Then
                sGet = System.Drawing.Color.FromArgb(ReadSettingClass(SettingTitle).Value)
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
        End Try
    End Function

    Public Function sGet(SettingTitle As String, DefaultIfUnknown As TimeSpan) As TimeSpan
        sGet = DefaultIfUnknown
        Try
            If isSettingPresent(SettingTitle) Then
                sGet = TimeSpan.Parse(ReadSettingClass(SettingTitle).Value)
            End If
        Catch ex As Exception
            ' Not a TimeSpan text: a number is read as ticks, anything else gives the default.
            Dim Ticks As Long
            If Long.TryParse(ReadSettingClass(SettingTitle).Value, Ticks) Then sGet = New TimeSpan(Ticks)
        End Try
    End Function

    Public Function sGet_Int(SettingTitle As String, DefaultIfUnknown As Integer) As Integer
        Try
            If isSettingPresent(SettingTitle) Then
                ' Any conversion failure returns the default.
                sGet_Int = ReadSettingClass(SettingTitle).Value
            Else
                sGet_Int = DefaultIfUnknown
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
            sGet_Int = DefaultIfUnknown
        End Try
    End Function

    ''' <summary>
    ''' An Integer default such as the literal 0 selects this overload, so the result is a Double.
    ''' Callers assigning it to an Integer get it converted.
    ''' </summary>
    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Integer) As Double
        sGet = DefaultIfUnknown
        Try
            If isSettingPresent(SettingTitle) Then
                sGet = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
            sGet = DefaultIfUnknown
        End Try
    End Function

    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Double) As Double
        sGet = DefaultIfUnknown
        Try
            If isSettingPresent(SettingTitle) Then
                sGet = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
        End Try
    End Function

    Public Function sGet(SettingTitle As String, DefaultIfUnknown As DateTime) As DateTime
        sGet = DefaultIfUnknown
        Try
            If isSettingPresent(SettingTitle) Then
                sGet = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
        End Try
    End Function

    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Single) As Single
        sGet = DefaultIfUnknown
        Try
            If isSettingPresent(SettingTitle) Then
                sGet = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
            sGet = DefaultIfUnknown
        End Try
    End Function

    Private Sub AddSetting(SettingTitle As String, SettingValue As Object)
        'Adds a Setting to the colcurrentSettings collection
        Dim mySetting As clsSetting
        Try
            ' Commas are stripped from titles because the file is read back by splitting each line
            ' at its first comma. A comma left in a title would move the rest of the title into
            ' the value.
            SettingTitle = SettingTitle.Replace(",", "")
            If TypeOf SettingValue Is Boolean Then
                ' Booleans are stored as -1 and 0, and the loader maps TRUE/FALSE text to the same
                ' numbers. The Boolean sGet turns them back by conversion.
                If SettingValue Then SettingValue = -1 Else SettingValue = 0
            ElseIf TypeOf SettingValue Is TimeSpan Then
                ' TimeSpans are stored in the constant "c" format, which TimeSpan.Parse reads
                ' back. For example, 90 minutes is written as 01:30:00.
                SettingValue = DirectCast(SettingValue, TimeSpan).ToString("c")
            End If
            ' SortedList.Add throws on a key that is already present, so an existing entry is
            ' removed first. This makes every write replace the old value.
            If isSettingPresent(SettingTitle) Then
                'Has already been added to settings list
                DeleteSettingByName(SettingTitle)
            End If
            mySetting = New clsSetting(SettingTitle, SettingValue)
            slSettings.Add(SettingTitle, mySetting)
        Catch ex As InvalidCastException
            'Normal exit
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Function isSettingPresent(SettingTitle As String) As Boolean
        SettingTitle = SettingTitle.Replace(",", "")
        Try
            isSettingPresent = slSettings.Contains(SettingTitle)
        Catch ex As ArgumentException
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            isSettingPresent = False
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            isSettingPresent = False
        End Try
    End Function

    Public Function SaveSettings(SettingsFile As String) As Boolean
        'Just a wrapper for consistency and legacy support
        Return SaveSettingsAsIni(SettingsFile)
    End Function

    ''' <summary>
    ''' A backup is made before anything is written. The file name becomes the current settings file
    ''' even if the write fails.
    ''' </summary>
    Private Function SaveSettingsAsIni(SettingsFile As String) As Boolean
        Dim oSetting As clsSetting
        cLog.AddAction("Attempting save to " & SettingsFile)
        SaveSettingsAsIni = True
        Dim stOut As New StringBuilder
        mvarCurrentSettingsFile = SettingsFile
        cFile.MakeBak(SettingsFile)
        Try
            ' An empty store still writes a file, so a later load sees no settings instead of
            ' stale ones.
            If slSettings.Count = 0 Then
                'No settings have been stored
                cFile.WriteUnicodeForced(SettingsFile, "")
            Else
                'Write each setting
                For Each oSetting In slSettings.Values
                    Try
                        If TypeOf oSetting.Value Is Date Then
                            Dim dtDate As Date
                            Try
                                dtDate = oSetting.Value
                                ' Dates keep only hours and minutes, and seconds are dropped. A
                                ' value at exactly midnight is written as the date alone.
                                If dtDate.TimeOfDay > New TimeSpan(0, 0, 0) Then
                                    stOut.AppendLine(oSetting.Key & "," & CompatStd.Format(dtDate, "yyyy-MM-dd") & " " & CompatStd.Format(dtDate, "HH:mm"))
                                Else
                                    stOut.AppendLine(oSetting.Key & "," & CompatStd.Format(dtDate, "yyyy-MM-dd"))
                                End If
                            Catch ex As Exception
                                cLog.AddAction("Unable to write setting " & oSetting.Key)
                                cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
                            End Try
                        Else
                            'Not a date
                            stOut.AppendLine(oSetting.Key & "," & oSetting.Value)
                        End If
                    Catch ex As Exception
                        cLog.AddAction("Unable to write setting " & oSetting.Key)
                        cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
                    End Try
                Next
                If cFile.WriteTextFile(SettingsFile, stOut.ToString, True) Then
                    cLog.AddAction("Settings saved to " & SettingsFile)
                    'Whilst we've got the file open, remember the time.
                    mvarIniWriteTime = cFile.FileModifiedDate(SettingsFile)
                Else
                    cLog.AddError("Unable to write settings file", System.Reflection.MethodBase.GetCurrentMethod)
                    cLog.AddAction("Unable to write " & CurrentSettingsFile, System.Reflection.MethodBase.GetCurrentMethod)
                    SaveSettingsAsIni = False
                End If
            End If
        Catch ex As Exception
            SaveSettingsAsIni = False
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    Public Function LoadSettings(SettingsFile As String, Optional ClearFirst As Boolean = True) As Boolean
        'Just a wrapper for consistency and legacy support
        IniWatch = Nothing
        Return LoadSettingsAsIni(SettingsFile, ClearFirst)
    End Function

    Private Function LoadSettingsAsIni(SettingsFile As String, ClearFirst As Boolean) As Boolean

        'Clear any existing settings from collection
        If ClearFirst Then DeleteAllSettings()

        'Get current settings file
        mvarCurrentSettingsFile = SettingsFile

        cLog.AddAction("Loading settings from " & SettingsFile)

        ' A missing file still counts as success. Settings stay cleared if ClearFirst is set, and
        ' no watcher is created.
        If Not cFile.FileExists(SettingsFile) Then
            'If settings file is not found, it gets created in the Close procedure
            cLog.AddAction(SettingsFile & " not found.")
            LoadSettingsAsIni = True
            Exit Function
        End If

        'Open settings file for reading
        Dim stTemp As String = ""
        Try

            IniWatch = New clsFileWatcher(cFile.PathOnly(SettingsFile), cFile.FileOnly(SettingsFile), False)

            mvarIniWriteTime = cFile.FileModifiedDate(SettingsFile)

            'Create collection of settings from file
            Dim stSettingsArray = cFile.TextFileIntoArray(SettingsFile, True)
            Dim stSplitLine() As String
            For i As Integer = 0 To stSettingsArray.Length - 1
                ' The split keeps at most two parts, so only the first comma divides name from
                ' value. Values may hold commas, lines with no comma are skipped, and a later line
                ' with the same name replaces an earlier one.
                stSplitLine = CompatStd.Split(stSettingsArray(i), ",", 2)
                If stSplitLine.Length > 1 Then
                    Try
                        Dim vaTemp As Object
                        stTemp = stSplitLine(0)
                        vaTemp = stSplitLine(1)
                        If stTemp.Trim <> "" Then
                            ' The comparison uses the upper-cased value, so these checks match
                            ' regardless of the case used in the file.
                            If CStr(vaTemp).ToUpper = "FALSE" Or CStr(vaTemp).ToUpper = FalseStr Then vaTemp = 0
                            If CStr(vaTemp).ToUpper = "TRUE" Or CStr(vaTemp).ToUpper = TrueStr Then vaTemp = -1
                            AddSetting(stTemp, vaTemp)
                        End If
                    Catch ex As Exception
                        cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
                    End Try
                End If
            Next
            cLog.AddAction("Settings loaded")
            LoadSettingsAsIni = True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            ' Failures outside the per-line handler are passed back to the caller.
            Throw
        End Try

    End Function

    Public Sub DeleteSettingByName(ByVal SettingName As String)
        If isSettingPresent(SettingName) Then
            slSettings.Remove(SettingName.Replace(",", ""))
        End If
    End Sub

    ''' <summary>
    ''' Set entries are stored as NAME_1 to NAME_n, and NAME_INDEX holds the last index used. The
    ''' loop raises and saves the index until it reaches a free slot. For example, with INDEX 2 and
    ''' entries _1 to _3 present, the new value goes to _4 and INDEX becomes 4.
    ''' </summary>
    Public Function AddToSet(ByVal SetName As String, ByVal SettingValue As Object) As Integer
        Dim Idx As Integer

        SetName = SetName.ToUpper

        Try
            'Find next free index in set
            Do
                Idx = sGet(SetName & "_INDEX", 0)
                Idx = Idx + 1
                sSet(SetName & "_INDEX", Idx)
            Loop Until Not isSettingPresent(SetName & "_" & Idx)

            sSet(SetName & "_" & Idx, SettingValue)
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        AddToSet = Idx
    End Function

    Public Function ReadFromSet(ByVal Setname As String, ByVal Index As Integer) As Object
        Dim result As Object

        result = sGet(Setname & "_" & Index, "")

        Return result
    End Function

    ''' <summary>
    ''' This is the last index used, not a count; entries below it may be missing.
    ''' </summary>
    Private Function LastIndexInSet(SettingTitle As String) As Integer
        SettingTitle = SettingTitle.ToUpper
        'Returns number of last entry in set
        LastIndexInSet = sGet(SettingTitle & "_INDEX", 0)
    End Function

    ''' <summary>
    ''' Only the first matching entry is removed, and the rest of the set is then renumbered without
    ''' a gap.
    ''' </summary>
    Public Sub DeleteFromSetByValue(ByVal SetName As String, ByVal Value As Object)
        'Subroutine finds a setting in a set by this value, and deletes it
        'all the setins in the set will be reindexed.
        SetName = SetName.ToUpper
        Dim Idx As Integer
        Dim WordIdx As Integer = 0
        Dim SetLength As Integer = LastIndexInSet(SetName)
        Try
            For Idx = 1 To SetLength
                If cText.StringsEqual(sGet(SetName & "_" & Idx, ""), Value) Then
                    WordIdx = Idx
                    Exit For
                End If
            Next
            If WordIdx = 0 Then Exit Sub  'If item not found
            DeleteFromSetByIndex(SetName, WordIdx)
            ReindexSet(SetName)
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Later entries move down one place. For example, deleting 2 from a set of 4 copies _3 to _2
    ''' and _4 to _3, deletes _4, and sets INDEX to 3. The copied values are read back through sGet,
    ''' so they become strings.
    ''' </summary>
    Private Sub DeleteFromSetByIndex(ByVal SetName As String, ByVal Index As Integer)
        'Subroutine deletes a setting by index number. All the settings in the set will
        'automatically be reset
        'Only deletes it if it's present
        Dim Idx As Integer
        Try
            SetName = SetName.ToUpper
            Dim SetLength As Integer = LastIndexInSet(SetName)
            If Index < SetLength Then
                Dim vaTemp As Object
                'Move everything down by one item
                For Idx = Index + 1 To SetLength
                    If slSettings.Contains(SetName & "_" & Idx) Then
                        vaTemp = sGet(SetName & "_" & Idx, "")
                        sSet(SetName & "_" & (Idx - 1), vaTemp)
                    Else
                        DeleteSettingByName(SetName & "_" & (Idx - 1))
                    End If
                Next Idx
                'Now delete the last item from the Set
                DeleteSettingByName(SetName & "_" & SetLength)
            Else
                'We are searching for the last item in the list, just delete it.
                DeleteSettingByName(SetName & "_" & Index)
            End If
            'Reduce the size of the last entry
            sSet(SetName & "_INDEX", (SetLength - 1))
            ReindexSet(SetName)
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Function ValueInSet(ByVal SettingTitle As String, ByVal ValueToFind As Object) As Boolean
        Dim Idx As Integer
        Dim WordIdx As Integer = -1
        SettingTitle = SettingTitle.ToUpper
        For Idx = 1 To LastIndexInSet(SettingTitle)
            If cText.StringsEqual(sGet(SettingTitle & "_" & Idx, ""), ValueToFind) Then
                WordIdx = Idx
                Exit For
            End If
        Next
        If WordIdx = -1 Then
            ValueInSet = False
        Else
            ValueInSet = True
        End If
    End Function

    ''' <summary>
    ''' Entries up to ten past INDEX are counted as well. A warning is logged when the count differs
    ''' from INDEX; for example, INDEX 5 with _3 missing gives 4.
    ''' </summary>
    Public Function SetCount(ByVal SettingTitle As String) As Integer
        'Puts a small apparent overhead on the set as it trawls for items following
        Dim idx As Long
        Dim LastIdx As Long
        Dim foundCount As Integer = 0
        LastIdx = LastIndexInSet(SettingTitle)
        For idx = 1 To LastIdx + 10
            If isSettingPresent(SettingTitle & "_" & idx) Then foundCount += 1
        Next
        If LastIdx <> foundCount Then cLog.AddAction("WARNING: LastIDX and Setcount not the same with setting '" & SettingTitle & "'")
        SetCount = foundCount
    End Function

    Public Sub DeleteASet(ByVal SetName As String)
        Dim idx As Integer
        ' INDEX is removed as well, so the next AddToSet starts again at 1.
        For idx = 1 To SetCount(SetName) + 10
            If isSettingPresent(SetName & "_" & idx) Then DeleteSettingByName(SetName & "_" & idx)
        Next
        DeleteSettingByName(SetName & "_INDEX")
    End Sub

    ''' <summary>
    ''' Entries are copied out before DeleteASet clears the set. AddToSet then re-adds them in their
    ''' old order as 1 to n, starting from a fresh INDEX.
    ''' </summary>
    Private Sub ReindexSet(ByVal SetName As String)
        Dim idx As Integer
        Dim sett As clsSetting
        Dim sName As String
        Dim colSets As New clsCollection(Of clsSetting)

        ' The same range SetCount scans, so entries after a gap are kept.
        For idx = 1 To LastIndexInSet(SetName) + 10
            sName = SetName & "_" & idx
            If isSettingPresent(sName) Then colSets.Add(slSettings(sName))
        Next

        'Now delete them
        DeleteASet(SetName)

        'Now re-add them
        For idx = colSets.FirstIndex To colSets.LastIndex
            sett = colSets(idx)
            AddToSet(SetName, sett.Value)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the key is absent. Callers check isSettingPresent first, and their own
    ''' Catch handles a failed read.
    ''' </summary>
    Private Function ReadSettingClass(SettingTitle As String) As clsSetting
        Dim mySetting As clsSetting
        'Returns the value of a setting, by title
        Try
            mySetting = slSettings(SettingTitle.Replace(",", ""))
            ReadSettingClass = mySetting
        Catch ex As Exception
            'We'll get errors if value doesn't exist in registry, that's OK
            ReadSettingClass = Nothing
        End Try
    End Function

    Public Sub DeleteSettingsStartingWith(SettingPrefix As String)
        Dim colDeletes As New clsCollection(Of clsSetting)

        'Find all entries in collection starting with SettingPrefix
        For Each setValue As clsSetting In slSettings.Values
            ' The prefix match ignores case under the current culture.
            If setValue.Key.StartsWith(SettingPrefix, True, Globalization.CultureInfo.CurrentCulture) Then
                'Add to our delete-me collection
                colDeletes.Add(setValue)
            End If
        Next

        'Now delete each item in the collection
        For idx As Integer = colDeletes.FirstIndex To colDeletes.LastIndex
            DeleteSettingByName(colDeletes(idx).Key)
        Next
    End Sub

    ''' <summary>
    ''' The whole stored list is replaced, and its order becomes the collection's order.
    ''' </summary>
    Public Sub SaveRecentFileList(Prefix As String, colFilenames As clsCollection(Of String))
        'Save a list of recently opened files (MRU List)
        Dim stMRUSetName As String = MakeMRUSetName(Prefix)

        'Delete any existing setting
        DeleteASet(stMRUSetName)

        'Store current files
        For idx As Integer = colFilenames.FirstIndex To colFilenames.LastIndex
            AddToSet(stMRUSetName, colFilenames(idx))
        Next

    End Sub

    Public Function LoadRecentFileList(Prefix As String) As clsCollection(Of String)
        'Read the most recently used file list
        'MRU = Multiple File Recently used list
        Dim stMRUSetName As String = MakeMRUSetName(Prefix)

        LoadRecentFileList = New clsCollection(Of String)
        ' This reads 1 to INDEX. A missing entry comes back as an empty string.
        For idx As Integer = 1 To LastIndexInSet(stMRUSetName)
            LoadRecentFileList.Add(ReadFromSet(stMRUSetName, idx).ToString)
        Next
    End Function

    ''' <summary>
    ''' Any earlier copy of the name is removed first, so the list holds no duplicates. The newest
    ''' file always ends up with the highest index.
    ''' </summary>
    Public Sub AddToRecentFileList(Prefix As String, Filename As String)
        'Add an file to the recently used list
        Dim stMRUSetName As String = MakeMRUSetName(Prefix)

        'Save the list, but remove the recently added file it intact
        'There's an outside chance that the new filename is already in the MRU list
        'and that is wasn't at the top. DeleteFromSetByValue takes care of this.
        DeleteFromSetByValue(stMRUSetName, Filename)
        AddToSet(stMRUSetName, Filename)
    End Sub

    Public Sub DeleteFromRecentFileList(Prefix As String, Filename As String)
        'Remove a file from the recently used list
        Dim stMRUSetName As String = MakeMRUSetName(Prefix)

        'Save the list, but remove the recently added file it intact
        DeleteFromSetByValue(stMRUSetName, Filename)
    End Sub


    ''' <summary>
    ''' Each prefix gets its own set, so several recent-file lists can coexist.
    ''' </summary>
    Private Function MakeMRUSetName(Prefix As String) As String
        'Allows us to have different multiply last used lists in same document
        Return Prefix & "_MRU"
    End Function

    Private ReadOnly Property SettingTitleByIndex(Index As Integer) As String
        Get
            Try
                SettingTitleByIndex = DirectCast(slSettings(Index), clsSetting).Key
            Catch ex As Exception
                SettingTitleByIndex = ""
            End Try
        End Get
    End Property

    Private Sub DeleteByIndex(Index As Integer)
        Try
            'through error if we pass a null value.
            slSettings.Remove(Index)
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Sub IniWatch_FileChanged(sender As Object, e As FileSystemEventArgs) Handles IniWatch.FileChanged
        cLog.Add("Ini file " & e.Name & " was changed")
        ' A change that this store did not write is read back in.
        Try
            If mvarIniWriteTime <> cFile.FileModifiedDate(e.FullPath) Then LoadSettingsAsIni(mvarCurrentSettingsFile, True)
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Sub IniWatch_FileCreated(sender As Object, e As FileSystemEventArgs) Handles IniWatch.FileCreated
        'We could add detection if we were not the person saving it - here
        cLog.Add("Ini file " & e.Name & " was created")
        ' Equal times mean the file is the one last saved or loaded here.
        If mvarIniWriteTime = cFile.FileModifiedDate(e.FullPath) Then
            'We didn't save it
        Else
            cLog.Add("(By another program)")
        End If
    End Sub

    Private Sub IniWatch_FileDeleted(sender As Object, e As FileSystemEventArgs) Handles IniWatch.FileDeleted
        'We could add detection if we were not the person saving it - here
        cLog.Add("Ini file " & e.Name & " was deleted")
    End Sub

    Private Sub IniWatch_FileRenamed(sender As Object, e As RenamedEventArgs) Handles IniWatch.FileRenamed
        'We could add detection if we were not the person saving it - here
        cLog.Add("Ini file " & e.Name & " was renamed")
    End Sub
End Class
End Namespace
