' Keeps named application settings in memory as a case-insensitive sorted list of clsSetting
' objects and saves them to a plain text file with one "title,value" line per setting. Every store
' path funnels into AddSetting, which replaces any existing entry. The typed sGet overloads fall
' back to the caller's default when a title is absent or its value will not convert. LoadSettings
' clears the list before reading, so a load replaces rather than merges, and SaveSettings rewrites
' the whole file. Numbered sets are stored as NAME_1..NAME_n plus a NAME_INDEX counter on top of
' plain settings, and the recent-file list functions are built on those sets.
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports LibLorbeto.SJFile

Namespace LibLorbeto
Public Class clsSettings
    ''' <summary>
    ''' Keys compare case-insensitively with the invariant culture, so "Width" and "WIDTH" are one
    ''' setting. Each value is a clsSetting holding both the key and the value, and 500 is only the
    ''' starting capacity.
    ''' </summary>
    Private slSettings As New SortedList(New System.Collections.CaseInsensitiveComparer(System.Globalization.CultureInfo.InvariantCulture), 500)
    ''' <summary>
    ''' Holds the last path passed to SaveSettings, LoadSettings or OverrideSettingsFile, and stays
    ''' empty until one of them runs.
    ''' </summary>
    Private mvarCurrentSettingsFile As String = ""
    ''' <summary>
    ''' Used only for StringsEqual when searching sets by value.
    ''' </summary>
    Private cText As New clsText
    Private cFile As New clsFile

    ''' <summary>
    ''' Hands out the live list itself, so changes made through it skip AddSetting's comma stripping
    ''' and Boolean conversion.
    ''' </summary>
    Public ReadOnly Property AllSettings() As SortedList
        Get
            AllSettings = slSettings
        End Get
    End Property
    Public ReadOnly Property CurrentSettingsFile() As String
        Get
            CurrentSettingsFile = mvarCurrentSettingsFile
        End Get
    End Property
    Public ReadOnly Property SettingsCount() As Integer
        Get
            SettingsCount = slSettings.Count
        End Get
    End Property
    ''' <summary>
    ''' Only changes the recorded path; nothing is loaded or saved.
    ''' </summary>
    Public Sub OverrideSettingsFile(ByVal NewSettingsFile As String)
        mvarCurrentSettingsFile = NewSettingsFile
    End Sub

#Region "Store-Retrieve"

    ''' <summary>
    ''' Each setting occupies one line of the file, so CRLF pairs are swapped for a marker that
    ''' sGetTextBlock turns back into line breaks.
    ''' </summary>
    Public Sub sSetTextBlock(ByVal SettingTitle As String, ByVal SettingValue As String)
        'This is a special command used to deal with UI text boxes
        SettingValue = SettingValue.Replace(vbCrLf, "<b!r>")
        AddSetting(SettingTitle, SettingValue)
    End Sub
    Public Sub sSet(ByVal SettingTitle As String, ByVal ColorValue As System.Drawing.Color)
        ' Colours are stored as their ARGB integer, which the Color overload of sGet passes back
        ' to FromArgb.
        AddSetting(SettingTitle, ColorValue.ToArgb)
    End Sub
    ''' Use when storing a StringList object or a single 'memo' - not a list of options.
    Public Sub StoreList(ByVal SettingTitle As String, ByVal ListWithCRLF As String)
        Dim s As String
        ' Uses the same one-line trick as sSetTextBlock but a different marker, so such a value
        ' must be read back with ReadList and not sGetTextBlock.
        s = ListWithCRLF.Replace(vbCrLf, "^m^p")
        Me.sSet(SettingTitle, s)
    End Sub
    Public Function ReadList(ByVal SettingTitle As String) As String
        ' A missing setting comes back as "", which Replace leaves unchanged.
        ReadList = sGet(SettingTitle, "").Replace("^m^p", vbCrLf)
    End Function
    Public Sub sSet(ByVal SettingTitle As String, ByVal SettingValue As Object)
        AddSetting(SettingTitle, SettingValue)
    End Sub
    Public Sub sSet(ByVal SettingTitle As String, ByVal SettingValue As Date)
        AddSetting(SettingTitle, SettingValue)
    End Sub

    ''' <summary>
    ''' Returns the stored object unconverted; after LoadSettings that is a string or the 0/-1 made
    ''' from boolean text, not the type that was originally stored.
    ''' </summary>
    Public Function RetrieveWithDefault(ByVal SettingTitle As String, ByVal DefaultIfZero As Object) As Object
        RetrieveWithDefault = DefaultIfZero

        Try
            If isSettingPresent(SettingTitle) = True Then
                RetrieveWithDefault = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Sub DeleteAllSettings()
        slSettings.Clear()
    End Sub

    Public Function sGet(ByVal SettingTitle As String, ByVal DefaultIfUnknown As String) As String
        'Assume default we give is right:
        sGet = DefaultIfUnknown

        Try
            If isSettingPresent(SettingTitle) = True Then
                sGet = CStr(ReadSettingClass(SettingTitle).Value)
                ' An empty stored value counts as unset only when the caller gives a non-empty
                ' default; with an empty default the empty value is returned.
                If sGet = "" And Not DefaultIfUnknown = "" Then
                    sGet = DefaultIfUnknown
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function sGetTextBlock(ByVal SettingTitle As String, ByVal DefaultIfUnknown As String) As String
        'This is for special values stored from a textbox
        sGetTextBlock = DefaultIfUnknown

        Try
            If isSettingPresent(SettingTitle) = True Then
                sGetTextBlock = CStr(ReadSettingClass(SettingTitle).Value)
                ' Only a stored value is decoded; a default returned here, whether the title is
                ' missing or the stored value is empty, comes back exactly as passed.
                If sGetTextBlock = "" And Not DefaultIfUnknown = "" Then
                    sGetTextBlock = DefaultIfUnknown
                Else
                    sGetTextBlock = sGetTextBlock.Replace("<b!r>", vbCrLf)
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function sGet(ByVal SettingTitle As String, ByVal DefaultIfUnknown As Boolean) As Boolean
        sGet = DefaultIfUnknown

        Try
            If isSettingPresent(SettingTitle) = True Then
                ' Booleans are kept as -1 or 0, or as those digits in text after a load; CBool
                ' maps any nonzero number to True.
                sGet = CBool(ReadSettingClass(SettingTitle).Value)
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function sGet(ByVal SettingTitle As String, ByVal DefaultIfUnknown As System.Drawing.Color) As System.Drawing.Color
        sGet = DefaultIfUnknown

        Try
            If isSettingPresent(SettingTitle) = True Then
                ' A value that cannot become an Integer throws here, and the caller gets the
                ' default colour.
                sGet = System.Drawing.Color.FromArgb(CInt(ReadSettingClass(SettingTitle).Value))
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' An Integer default selects this overload, which returns Double; AddToSet and LastIndexInSet
    ''' wrap it in CInt.
    ''' </summary>
    Public Function sGet(ByVal SettingTitle As String, ByVal DefaultIfUnknown As Integer) As Double
        'Assume default we give is right:
        sGet = DefaultIfUnknown

        Try
            If isSettingPresent(SettingTitle) = True Then
                sGet = CDbl(ReadSettingClass(SettingTitle).Value)
            End If
        Catch ex As Exception
            sGet = DefaultIfUnknown
        End Try
    End Function


    Public Function sGet(ByVal SettingTitle As String, ByVal DefaultIfUnknown As Double) As Double
        'Assume default we give is right:
        sGet = DefaultIfUnknown

        Try
            If isSettingPresent(SettingTitle) = True Then
                sGet = CDbl(ReadSettingClass(SettingTitle).Value)
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function sGet(ByVal SettingTitle As String, ByVal DefaultIfUnknown As Date) As Date
        'Assume default we give is right:
        sGet = DefaultIfUnknown

        Try
            If isSettingPresent(SettingTitle) = True Then
                ' After a load, dates are strings in the "yyyy-MM-dd" or "yyyy-MM-dd HH:mm" form
                ' that SaveSettings writes, and CDate parses them back.
                sGet = CDate(ReadSettingClass(SettingTitle).Value)
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function sGet(ByVal SettingTitle As String, ByVal DefaultIfUnknown As Single) As Single
        'Assume default we give is right:
        sGet = DefaultIfUnknown

        Try
            If isSettingPresent(SettingTitle) = True Then
                sGet = CSng(ReadSettingClass(SettingTitle).Value)
            End If
        Catch ex As Exception
            sGet = DefaultIfUnknown
        End Try
    End Function

    ''' <summary>
    ''' Failures are logged and swallowed, so callers get no signal that a store did not happen.
    ''' </summary>
    Private Sub AddSetting(ByVal SettingTitle As String, ByVal SettingValue As Object)
        Dim sn As clsSetting

        ' The file format splits each line at its first comma, so a comma left in a title would
        ' shift part of it into the value. Stripping it turns "a,b" into the key "ab".
        Try
            'Just in case we ever decide to include a comma or convert to a CSVFile:
            SettingTitle = SettingTitle.Replace(",", "")

            ' Booleans become -1 and 0 so they are saved as numbers, matching what LoadSettings
            ' produces from "True"/"False" text.
            If TypeOf (SettingValue) Is Boolean Then
                If CBool(SettingValue) = True Then
                    SettingValue = -1
                Else
                    SettingValue = 0
                End If
            End If

            ' SortedList.Add throws on a duplicate key, so the old entry is removed first; this is
            ' what makes every sSet an overwrite.
            If Me.isSettingPresent(SettingTitle) = True Then
                Me.DeleteSettingByName(SettingTitle)
            End If

            sn = New clsSetting(SettingTitle, SettingValue)

            slSettings.Add(SettingTitle, sn)

        Catch invalidcast As InvalidCastException
            cLog.AddAction(invalidcast, System.Reflection.MethodBase.GetCurrentMethod)
            'Tried to apply a string to something that otherwise expected numbers...
        Catch exc As Exception
            cLog.AddAction(exc, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Function isSettingPresent(ByVal SettingTitle As String) As Boolean
        ' Strips commas the same way AddSetting does, so a title given with commas finds the key
        ' it was stored under.
        SettingTitle = SettingTitle.Replace(",", "")

        Try
            Return slSettings.Contains(SettingTitle)
        Catch ex2 As ArgumentException
            ' An ArgumentException from the list's lookup is logged and the title is reported
            ' absent.
            cLog.AddAction(ex2, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Attempts to save the local settings list to the specified file
    ''' </summary>
    ''' <returns>False if failed</returns>
    Public Function SaveSettings(ByVal SettingsFile As String) As Boolean
        ' Static keeps this flag between calls on the same instance. A save started while another
        ' is still running returns True at once without writing.
        Static SaveInProgress As Boolean
        Dim d As Date
        Dim cSettingBeingWritten As clsSetting

        cLog.AddAction("Attempting save to " & SettingsFile)

        'Is a previous save still in progress?
        If SaveInProgress = True Then
            cLog.AddAction("Skipping - save already in progress")
            Return True
        End If

        SaveInProgress = True

        'Set it all to true unless we see an issue:
        SaveSettings = True

        Dim s As New System.Text.StringBuilder

        mvarCurrentSettingsFile = SettingsFile

        'Begin by deleting the existing file content:
        Try
            ' Empties the file before the new content is built. If the list is empty, the file is
            ' left empty.
            cFile.WriteTextFile(SettingsFile, "", True)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        Try
            ' With no settings, nothing more is written and the result stays True.
            If slSettings.Count > 0 Then

                ' The list is sorted, so lines come out in case-insensitive title order.
                For Each cSettingBeingWritten In slSettings.Values
                    Try
                        'Special cases if we need some special formatting:

                        If Not TypeOf (cSettingBeingWritten.Value) Is Date Then
                            'Assume we can store fine:
                            s.AppendLine(cSettingBeingWritten.Key & "," & CStr(cSettingBeingWritten.Value))
                        Else
                            Try
                                d = CDate(cSettingBeingWritten.Value)

                                ' Midnight values are written as the date alone; others add hours
                                ' and minutes only, so a time of 14:30:45 is saved as 14:30.
                                If d.TimeOfDay > New TimeSpan(0, 0, 0) Then
                                    s.AppendLine(cSettingBeingWritten.Key & "," & CompatStd.Format(d, "yyyy-MM-dd") & " " & CompatStd.Format(d, "HH:mm"))
                                Else
                                    s.AppendLine(cSettingBeingWritten.Key & "," & CompatStd.Format(d, "yyyy-MM-dd"))
                                End If
                            Catch ex As Exception
                                cLog.AddAction("Unable to write setting " & cSettingBeingWritten.Key)
                                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                            End Try

                        End If

                    Catch ex As Exception
                        cLog.AddAction("Unable to write setting " & cSettingBeingWritten.Key)
                        cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                    End Try
                Next

                'Write all this to the file
                If cFile.WriteTextFile(SettingsFile, s.ToString, True) = True Then
                    cLog.AddAction("Settings saved to " & SettingsFile)
                Else
                    cLog.AddError("Unable to write settings file", System.Reflection.MethodBase.GetCurrentMethod)
                    cLog.AddAction("Unable to write " & CurrentSettingsFile, System.Reflection.MethodBase.GetCurrentMethod)
                    SaveSettings = False
                End If
            End If
        Catch ex As Exception
            SaveSettings = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        ' Logged whether the save succeeded or not.
        cLog.AddAction("Saved to " & SettingsFile)

        ' Reset after the Try block, so a failed save does not block later ones.
        SaveInProgress = False
    End Function

    ''' <summary>
    ''' Attempts to load the settings list from the specified file
    ''' </summary>
    ''' <returns>False if failed</returns>
    Public Function LoadSettings(ByVal SettingsFile As String) As Boolean
        Dim count As Integer
        Dim sFile() As String, arrThisLine() As String
        Dim sSettingTitle As String = ""
        Dim vValue As Object

        'Assume we'll succeed
        LoadSettings = True

        ' Clearing happens before the file check, so a missing file leaves an empty list and still
        ' returns True.
        DeleteAllSettings()

        mvarCurrentSettingsFile = SettingsFile

        cLog.AddAction("Loading settings from " & SettingsFile)

        If Not cFile.FileExists(SettingsFile) Then
            cLog.AddAction(SettingsFile & " not found.")
            'We don't necessarily want to fail - this may be asked for automatically:
            Return True
        End If

        'Read it all in
        Try
            sFile = cFile.TextFileIntoArray(SettingsFile, True)

            For count = 0 To sFile.Length - 1
                ' Splits at the first comma only, so "Title,a,b" gives the title "Title" and the
                ' value "a,b". Lines with no comma are skipped.
                arrThisLine = CompatStd.Split(sFile(count), ",", 2)

                If arrThisLine.Length > 1 Then
                    Try
                        sSettingTitle = arrThisLine(0)
                        vValue = arrThisLine(1)

                        ' The title is tested for blankness but stored untrimmed, so leading
                        ' spaces stay part of the key.
                        If Not sSettingTitle.Trim = "" Then
                            'Convert a boolean to a numerical value:
                            If CStr(vValue).ToUpper = "FALSE" Or CStr(vValue).ToUpper = FalseStr Then
                                vValue = 0
                            End If
                            If CStr(vValue).ToUpper = "TRUE" Or CStr(vValue).ToUpper = TrueStr Then
                                vValue = -1
                            End If

                            ' A title repeated later in the file replaces the earlier value,
                            ' because AddSetting overwrites.
                            AddSetting(sSettingTitle, vValue)
                        End If
                    Catch ex2 As Exception
                        ' A bad line is logged and skipped, and the remaining lines still load.
                        cLog.AddAction(ex2, System.Reflection.MethodBase.GetCurrentMethod)
                    End Try
                End If

            Next

            LoadSettings = True

            cLog.AddAction("Settings loaded")

        Catch ex As Exception
            LoadSettings = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    Public Sub DeleteSettingByName(ByVal SettingName As String)
        If isSettingPresent(SettingName) Then
            ' Removal also ignores case because of the list's comparer.
            slSettings.Remove(SettingName)
        End If
    End Sub

    Public Function AddToSet(ByVal SetName As String, ByVal SettingValue As Object) As Integer
        Dim i As Integer

        ' Upper-casing fixes how set keys are written to the file; lookups ignore case anyway.
        SetName = SetName.ToUpper

        Try
            ' Raises the counter until it reaches a free slot, so items already stored past the
            ' counter are never overwritten. With INDEX 2 and NAME_3 present, 3 is taken, so the
            ' value lands in NAME_4 and INDEX becomes 4.
            Do
                i = CInt(Me.sGet(SetName & "_INDEX", 0))
                i += 1
                Me.sSet(SetName & "_INDEX", i)
            Loop Until Not Me.isSettingPresent(SetName & "_" & i)

            Me.sSet(SetName & "_" & i, SettingValue)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        ' Returns the slot used; if an exception occurred, it returns whatever i had reached.
        AddToSet = i
    End Function

    Public Function ReadFromSet(ByVal Setname As String, ByVal Index As Integer) As Object
        ' A missing index yields "", since the string overload of sGet is used.
        ReadFromSet = sGet(Setname & "_" & Index, "")
    End Function

    Private Function LastIndexInSet(ByVal SettingTitle As String) As Integer
        SettingTitle = SettingTitle.ToUpper

        ' Returns 0 when the set has no counter yet.
        LastIndexInSet = CInt(sGet(SettingTitle & "_INDEX", 0))
    End Function

    Public Sub DeleteFromSetByValue(ByVal SetName As String, ByVal Value As Object)
        Dim i, SetIndex, FoundIndex As Integer

        SetName = SetName.ToUpper

        SetIndex = LastIndexInSet(SetName)
        FoundIndex = 0

        Try
            ' Only the first matching item is removed.
            For i = 1 To SetIndex
                If cText.StringsEqual(Me.sGet(SetName & "_" & i, ""), CStr(Value)) Then
                    FoundIndex = i
                    Exit For
                End If
            Next

            If FoundIndex = 0 Then
                'Could not locate index!
            Else
                DeleteFromSetByIndex(SetName, FoundIndex)
                ' Runs after DeleteFromSetByIndex, which has already reindexed once.
                ReindexSet(SetName)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Private Sub DeleteFromSetByIndex(ByVal SetName As String, ByVal Index As Integer)
        Dim i, SetIndex As Integer
        Dim vTemp As Object

        Try
            SetName = SetName.ToUpper

            SetIndex = LastIndexInSet(SetName)

            ' Items after the deleted one shift down by one. With A, B, C, deleting index 1 moves
            ' B to _1 and C to _2, then removes _3, and INDEX becomes 2. The copies pass through
            ' the string sGet, so shifted values are stored as strings.
            If Index < SetIndex Then
                'Need to rearrange the items so there's no space
                For i = Index + 1 To SetIndex
                    If slSettings.Contains(SetName & "_" & i) Then
                        vTemp = Me.sGet(SetName & "_" & i, "")
                        Me.sSet(SetName & "_" & (i - 1), vTemp)
                    End If
                Next

                'Delete the last item from the list:
                DeleteSettingByName(SetName & "_" & SetIndex)
            Else
                'No shuffling required, just delete the setting
                DeleteSettingByName(SetName & "_" & Index)
            End If

            ' Lowers the counter by one, then ReindexSet rebuilds the set.
            Me.sSet(SetName & "_INDEX", SetIndex - 1)
            ReindexSet(SetName)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Function ValueInSet(ByVal SettingTitle As String, ByVal ValueToFind As Object) As Boolean
        Dim i, Index As Integer

        Index = -1
        SettingTitle = SettingTitle.ToUpper

        ' The search stops at the counter, so items stored beyond it are not checked.
        For i = 1 To LastIndexInSet(SettingTitle)
            If cText.StringsEqual(Me.sGet(SettingTitle & "_" & i, ""), CStr(ValueToFind)) Then
                Index = i
                Exit For
            End If
        Next

        If Index = -1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function SetCount(ByVal SettingTitle As String) As Integer
        Dim i As Long
        Dim MaxValue As Long

        SetCount = 0

        MaxValue = LastIndexInSet(SettingTitle)

        'Count all the Key+Index items
        For i = 1 To MaxValue + 10
            ' Scans up to ten slots past the counter and counts every key present, gaps or not.
            If Me.isSettingPresent(SettingTitle & "_" & i) Then
                SetCount += 1
            End If
        Next

        ' A mismatch between the counter and the real count is only logged.
        If Not MaxValue = SetCount Then
            cLog.AddAction("WARNING: LastIDX and Setcount not the same with setting '" & SettingTitle & "'")
        End If
    End Function

    Public Sub DeleteASet(ByVal SetName As String)
        Dim i As Integer

        ' Uses the same ten-slot margin, so items further out are left behind. Removing _INDEX
        ' afterwards makes the next AddToSet start again at 1.
        For i = 1 To SetCount(SetName) + 10
            If Me.isSettingPresent(SetName & "_" & i) Then
                Me.DeleteSettingByName(SetName & "_" & i)
            End If
        Next

        DeleteSettingByName(SetName & "_INDEX")
    End Sub

    ''' <summary>
    ''' Compacts a set so its items sit at 1..n in their old order, with the counter equal to n. It
    ''' keeps the clsSetting objects, deletes the set, then re-adds the values through AddToSet,
    ''' which starts at 1 because DeleteASet removed the counter.
    ''' </summary>
    Private Sub ReindexSet(ByVal SetName As String)
        Dim i As Integer
        Dim items As New clsCollection(Of clsSetting)
        Dim sName As String

        For i = 1 To SetCount(SetName)
            sName = SetName & "_" & i
            If Me.isSettingPresent(sName) Then
                items.Add(slSettings.Item(sName))
            End If
        Next

        DeleteASet(SetName)

        For i = items.FirstIndex To items.LastIndex
            Me.AddToSet(SetName, items.Item(i).Value)
        Next
    End Sub

#Region "Module functions"

    Private Function ReadSettingClass(ByVal SettingTitle As String) As clsSetting
        Try
            ' The non-generic SortedList indexer returns Nothing for an unknown key. Callers then
            ' fail on .Value inside their own Try and fall back to the default.
            ReadSettingClass = slSettings(SettingTitle)
        Catch
            ReadSettingClass = Nothing
        End Try
    End Function
#End Region

#Region "MRU list functions"
    Public Sub DeleteSettingsStartingWith(ByVal SettingPrefix As String)
        Dim i As Integer
        Dim colSettings As New clsCollection(Of clsSetting)
        Dim cSetting As clsSetting

        ' Matches are collected first because removing entries from slSettings while enumerating
        ' its Values would break the enumeration. The prefix test ignores case and uses the
        ' current culture.
        For Each cSetting In slSettings.Values
            If cSetting.Key.StartsWith(SettingPrefix, True, System.Globalization.CultureInfo.CurrentCulture) Then
                colSettings.Add(cSetting)
            End If
        Next

        For i = colSettings.FirstIndex To colSettings.LastIndex
            cSetting = colSettings.Item(i)
            DeleteSettingByName(cSetting.Key)
        Next
    End Sub

    Public Sub SaveRecentFileList(ByVal Prefix As String, ByVal colFilenames As clsCollection(Of String))
        Dim i As Integer
        Dim SetName As String

        'It's an array of filenames. Save each one.
        'Delete the existing entries:
        SetName = MakeMRUSetName(Prefix)

        ' Clears the old list, then adds the filenames in collection order, so the first one lands
        ' in slot 1.
        DeleteASet(SetName)

        For i = colFilenames.FirstIndex To colFilenames.LastIndex
            Me.AddToSet(SetName, colFilenames.Item(i))
        Next
    End Sub

    Public Function LoadRecentFileList(ByVal Prefix As String) As clsCollection(Of String)
        Dim i As Integer
        Dim MaxValue As Integer

        Dim SetName As String

        ' A prefix of "Main" gives "Main_MRU", whose items AddToSet stores as MAIN_MRU_1,
        ' MAIN_MRU_2 and so on.
        SetName = MakeMRUSetName(Prefix)

        LoadRecentFileList = New clsCollection(Of String)

        'Count all the Key+Index items
        MaxValue = LastIndexInSet(SetName)
        ' Reads slots 1 up to the counter; an empty slot contributes "".
        For i = 1 To MaxValue
            LoadRecentFileList.Add(ReadFromSet(SetName, i).ToString)
        Next
    End Function

    Public Sub AddToRecentFileList(ByVal Prefix As String, ByVal Filename As String)
        Dim SetName As String

        SetName = MakeMRUSetName(Prefix)
        ' Removing any existing copy first moves a reopened file to the end, the highest index,
        ' instead of listing it twice.
        DeleteFromSetByValue(SetName, Filename)
        AddToSet(SetName, Filename)
    End Sub
    Public Sub DeleteFromRecentFileList(ByVal Prefix As String, ByVal Filename As String)
        Dim SetName As String

        SetName = MakeMRUSetName(Prefix)
        DeleteFromSetByValue(SetName, Filename)
    End Sub

    Private Function MakeMRUSetName(ByVal Prefix As String) As String
        Return Prefix & "_MRU"
    End Function
#End Region

    Private ReadOnly Property SettingTitleByIndex(ByVal Index As Integer) As String
        Get
            Try
                ' The index is a position in sorted key order; an out-of-range index gives "".
                SettingTitleByIndex = CType(slSettings.GetByIndex(Index), clsSetting).Key
            Catch
                SettingTitleByIndex = ""
            End Try
        End Get
    End Property

    Private Sub DeleteByIndex(ByVal Index As Integer)
        Try
            ' An out-of-range index is logged and the list is left unchanged.
            slSettings.RemoveAt(Index)
        Catch ex2 As Exception
            cLog.AddAction(ex2, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

End Class

End Namespace
