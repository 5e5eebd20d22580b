' Keeps named settings in memory and saves them to a text file as one "title,value" line each.
' Typed sGet overloads read a value back and return the caller's default when the title is absent
' or the stored value will not convert. The sSet overloads and the text-block and list helpers
' encode values, then store them through AddSetting. Numbered sets are built on the same store:
' NAME_INDEX holds the last index and NAME_1 to NAME_n hold the members, and the recently-used
' file list methods reuse these sets. LoadSettings clears everything before it reads, and
' SaveSettings rewrites the whole file.
Imports System.Drawing
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Namespace LibLorbeto.SJSettings
Public Class clsSettings

    ''' <summary>
    ''' Keys compare case-insensitively under the invariant culture, so "Width" and "WIDTH" name the
    ''' same setting. Each value is a clsSetting whose Key repeats the list key.
    ''' </summary>
    Private slSettings As New SortedList(New System.Collections.CaseInsensitiveComparer(System.Globalization.CultureInfo.InvariantCulture), 500)
    ''' <summary>
    ''' Set by LoadSettings, SaveSettings and OverrideSettingsFile. It is only reported back through
    ''' CurrentSettingsFile and a SaveSettings log line.
    ''' </summary>
    Private mvarCurrentSettingsFile As String = ""
    Private cText As New clsText

    Private cFile As New LibLorbeto.clsFile

#Region " Settings read / write & get / assign "

    ''' <summary>
    ''' One stored entry. It keeps its own Key so that code walking slSettings.Values, such as
    ''' SaveSettings and DeleteSettingsStartingWith, can get the title without the list key.
    ''' </summary>
    Protected Class clsSetting
        Public Key As String
        Public Value As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal NewKey As String, ByRef NewValue As Object)
            Me.Key = NewKey
            Me.Value = NewValue
        End Sub
    End Class

    ''' <summary>
    ''' Changes only the recorded path; nothing is loaded or saved.
    ''' </summary>
    Public Sub OverrideSettingsFile(NewSettingsFile As String)
        mvarCurrentSettingsFile = NewSettingsFile
    End Sub

    ''' <summary>
    ''' CR+LF pairs become the marker "&lt;b!r&gt;" so that multi-line text fits on one line of the
    ''' settings file. sGetTextBlock turns the marker back into CR+LF.
    ''' </summary>
    Public Sub sSetTextBlock(SettingTitle As String, SettingValue As String)
        SettingValue = SettingValue.Replace(vbCrLf, "<b!r>")
        AddSetting(SettingTitle, SettingValue)
    End Sub

    ''' <summary>
    ''' A colour is stored as its ARGB integer; the Color overload of sGet rebuilds it with
    ''' FromArgb.
    ''' </summary>
    Public Sub sSet(SettingTitle As String, ColorValue As Color)
        AddSetting(SettingTitle, ColorValue.ToArgb)
    End Sub

    ''' <summary>
    ''' Uses a different marker, "^m^p", so a list can only be decoded with ReadList and not with
    ''' sGetTextBlock.
    ''' </summary>
    Public Sub StoreList(SettingTitle As String, ListWithCRLF As String)
        Dim sNew As String

        sNew = ListWithCRLF.Replace(vbCrLf, "^m^p")
        sSet(SettingTitle, sNew)
    End Sub

    ''' <summary>
    ''' A missing setting gives an empty string.
    ''' </summary>
    Public Function ReadList(SettingTitle As String) As String
        Dim sNew As String

        sNew = sGet(SettingTitle, "").Replace("^m^p", vbCrLf)
        Return sNew
    End Function

    ''' <summary>
    ''' The value is stored unchanged, except that AddSetting turns a Boolean into -1 or 0.
    ''' </summary>
    Public Sub sSet(SettingTitle As String, SettingValue As Object)
        AddSetting(SettingTitle, SettingValue)
    End Sub

    Public Sub sSet(SettingTitle As String, SettingValue As DateTime)
        AddSetting(SettingTitle, SettingValue)
    End Sub

#End Region

    ''' <summary>
    ''' Returns the stored object with no conversion. The default is used only when the title is
    ''' absent or the read throws, not when the stored value is zero.
    ''' </summary>
    Public Function RetrieveWithDefault(SettingTitle As String, DefaultIfZero As Object) As Object
        Dim vaFoundValue As Object

        vaFoundValue = DefaultIfZero

        Try
            If isSettingPresent(SettingTitle) Then vaFoundValue = ReadSettingClass(SettingTitle).Value

        Catch ex As Exception

        End Try

        Return vaFoundValue

    End Function

    ''' <summary>
    ''' Clears memory only. The file keeps its contents until the next SaveSettings.
    ''' </summary>
    Public Sub DeleteAllSettings()
        slSettings.Clear()
    End Sub

#Region " Get setting value "

    ''' <summary>
    ''' A stored empty string counts as unknown when the default is non-empty, so an empty value
    ''' never replaces a non-empty default. A failed conversion is swallowed and the default is
    ''' returned.
    ''' </summary>
    Public Function sGet(SettingTitle As String, DefaultIfUnknown As String) As String
        Dim sFound As String

        sFound = DefaultIfUnknown

        Try

            If isSettingPresent(SettingTitle) Then
                sFound = ReadSettingClass(SettingTitle).Value
                If sFound = "" And DefaultIfUnknown <> "" Then sFound = DefaultIfUnknown
            End If

        Catch ex As Exception

        End Try

        Return sFound
    End Function

    ''' <summary>
    ''' Uses the same empty-value rule as sGet. Markers are turned back into CR+LF only when the
    ''' stored value is the one returned.
    ''' </summary>
    Public Function sGetTextBlock(SettingTitle As String, DefaultIfUnknown As String) As String
        Dim sFound As String

        sFound = DefaultIfUnknown

        Try

            If isSettingPresent(SettingTitle) Then
                sFound = ReadSettingClass(SettingTitle).Value
                If sFound = "" And DefaultIfUnknown <> "" Then
                    sFound = DefaultIfUnknown
                Else
                    sFound = sFound.Replace("<b!r>", vbCrLf)
                End If
            End If

        Catch ex As Exception

        End Try

        Return sFound
    End Function

    ''' <summary>
    ''' After a load the value is -1 or 0, so it converts to True or False. A value that will not
    ''' convert to Boolean leaves the default in place.
    ''' </summary>
    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Boolean) As Boolean
        Dim fFound As Boolean

        fFound = DefaultIfUnknown

        Try

            If isSettingPresent(SettingTitle) Then
                fFound = ReadSettingClass(SettingTitle).Value
            End If

        Catch ex As Exception

        End Try

        Return fFound
    End Function


    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Color) As Color
        Dim sColor As Color

        sColor = DefaultIfUnknown
        Try

            If isSettingPresent(SettingTitle) Then
                ' A value read from a file is a numeric string, which CInt parses before FromArgb.
                sColor = System.Drawing.Color.FromArgb(CInt(ReadSettingClass(SettingTitle).Value))
            End If

        Catch ex As Exception

        End Try

        Return sColor
    End Function

    ''' <summary>
    ''' An Integer default selects this overload, which returns a Double. Calls such as sGet(name
    ''' &amp; "_INDEX", 0) in the set code rely on it and assign the result to an Integer.
    ''' </summary>
    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Integer) As Double
        Dim dblFound As Double

        dblFound = DefaultIfUnknown
        Try

            If isSettingPresent(SettingTitle) Then
                dblFound = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception
            dblFound = DefaultIfUnknown
        End Try

        Return dblFound
    End Function

    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Double) As Double
        Dim dblFound As Double

        dblFound = DefaultIfUnknown
        Try

            If isSettingPresent(SettingTitle) Then
                dblFound = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception

        End Try

        Return dblFound

    End Function

    ''' <summary>
    ''' A loaded value is a "yyyy-MM-dd" or "yyyy-MM-dd HH:mm" string, as SaveSettings writes it,
    ''' and is converted on assignment to Date.
    ''' </summary>
    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Date) As Date
        Dim dtFound As Date

        dtFound = DefaultIfUnknown
        Try

            If isSettingPresent(SettingTitle) Then
                dtFound = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception

        End Try

        Return dtFound
    End Function

    Public Function sGet(SettingTitle As String, DefaultIfUnknown As Single) As Single
        Dim fltFound As Single

        fltFound = DefaultIfUnknown
        Try

            If isSettingPresent(SettingTitle) Then
                fltFound = ReadSettingClass(SettingTitle).Value
            End If
        Catch ex As Exception
            fltFound = DefaultIfUnknown
        End Try

        Return fltFound
    End Function

#End Region

    ''' <summary>
    ''' Every store passes through here. Commas are removed from the title because the file
    ''' separates title and value at the first comma. A Boolean becomes -1 or 0 so that it saves as
    ''' a number and loads back the same way. Any existing entry is removed first because
    ''' SortedList.Add throws on a duplicate key. On an error the setting is not stored and the
    ''' exception is logged.
    ''' </summary>
    Private Sub AddSetting(SettingTitle As String, SettingValue As Object)
        Dim NewSetting As clsSetting

        Try
            SettingTitle = SettingTitle.Replace(",", "")

            If TypeOf (SettingValue) Is Boolean Then
                If CBool(SettingValue) Then
                    SettingValue = -1
                Else
                    SettingValue = 0
                End If
            End If
            ' delete existing setting if it's already there
            If isSettingPresent(SettingTitle) Then DeleteSettingByName(SettingTitle)
            ' The stored Key is the comma-free title, which matches the list key.
            NewSetting = New clsSetting(SettingTitle, SettingValue)
            slSettings.Add(SettingTitle, NewSetting)

        Catch ex As InvalidCastException
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Strips commas the same way AddSetting does, so lookups find what was stored. Any exception
    ''' from the lookup is logged and reported as absent.
    ''' </summary>
    Public Function isSettingPresent(SettingTitle As String) As Boolean

        SettingTitle = SettingTitle.Replace(",", "")

        Try
            Return slSettings.Contains(SettingTitle)

        Catch ex As ArgumentException
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False   ' means no setting with that name
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try

    End Function

    Public ReadOnly Property CurrentSettingsFile As String
        Get
            Return mvarCurrentSettingsFile
        End Get
    End Property

    Public ReadOnly Property SettingsCount As Integer
        Get
            Return slSettings.Count
        End Get
    End Property

    ''' <summary>
    ''' Blocks a second SaveSettings while one is running; that call returns False without writing.
    ''' </summary>
    Private fSaveInProgress As Boolean ' so that we don't have conflicting saves of the one file

    ''' <summary>
    ''' Empties the file first, then builds every line in a buffer and writes it once. An empty
    ''' settings list therefore leaves an empty file and still returns True. A setting that cannot
    ''' be formatted is logged and skipped, and the others are still written.
    ''' </summary>
    Public Function SaveSettings(SettingsFile As String) As Boolean
        Dim sBuffer As New System.Text.StringBuilder
        Dim SetRead As clsSetting
        Dim dtTmp As Date

        cLog.AddAction("Attempting save to " & SettingsFile)
        If fSaveInProgress Then
            cLog.AddAction("Skipping - save already in progress")
            Return False
        End If
        fSaveInProgress = True
        ' Assumes success. The result becomes False only when the final write fails or an
        ' exception escapes the loop.
        SaveSettings = True
        mvarCurrentSettingsFile = SettingsFile
        Try
            cFile.WriteTextFile(SettingsFile, "", True)    ' empty contents of file

        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        Try
            If (slSettings.Count > 0) Then
                For Each SetRead In slSettings.Values
                    Try
                        If TypeOf (SetRead.Value) Is DateTime Then

                            Try
                                dtTmp = SetRead.Value
                                ' A midnight value writes the date alone. Any other time adds
                                ' hours and minutes, so seconds are not kept.
                                If dtTmp.TimeOfDay > New TimeSpan(0, 0, 0) Then
                                    sBuffer.AppendLine(SetRead.Key & "," & CompatStd.Format(dtTmp, "yyyy-MM-dd") & " " & CompatStd.Format(dtTmp, "HH:mm"))
                                Else
                                    sBuffer.AppendLine(SetRead.Key & "," & CompatStd.Format(dtTmp, "yyyy-MM-dd"))
                                End If
                                Continue For

                            Catch ex As Exception
                                cLog.AddAction("Unable to write setting " & SetRead.Key)
                                cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
                                ' Continue on regardless
                                Continue For
                            End Try
                        End If

                        ' Booleans are already stored as -1 or 0, so CStr writes a number here. A
                        ' value that contains commas is safe because loading splits only at the
                        ' first comma.
                        sBuffer.AppendLine(SetRead.Key & "," & CStr(SetRead.Value))
                    Catch ex As Exception
                        cLog.AddAction("Unable to write setting " & SetRead.Key)
                        cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
                        ' Continue on regardless
                    End Try
                Next

                ' The file is written once here with the whole buffer, replacing the empty file
                ' written earlier.
                If Not cFile.WriteTextFile(SettingsFile, sBuffer.ToString, True) Then
                    cLog.AddError("Unable to write settings file", Reflection.MethodBase.GetCurrentMethod)
                    cLog.AddAction("Unable to write " & CurrentSettingsFile, Reflection.MethodBase.GetCurrentMethod)
                    SaveSettings = False
                Else
                    cLog.AddAction("Settings saved to " & SettingsFile)
                End If
            End If
        Catch ex As Exception
            SaveSettings = False
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

        cLog.AddAction("Saved to " & SettingsFile)
        ' Cleared on every path, because each exception inside is caught.
        fSaveInProgress = False

    End Function


    ''' <summary>
    ''' Clears the current settings first, so a missing file leaves an empty store and the function
    ''' returns its default False. String values are kept as text and are converted later by the
    ''' typed sGet overloads. An error on one line is logged, and that line is skipped.
    ''' </summary>
    Public Function LoadSettings(SettingsFile As String) As Boolean
        Dim sFileContents() As String, sContents() As String
        Dim iLineCounter As Integer
        Dim SettingName As String = ""
        Dim SettingValue As Object

        DeleteAllSettings()

        mvarCurrentSettingsFile = SettingsFile

        cLog.AddAction("Loading settings from " & SettingsFile)

        If Not cFile.FileExists(SettingsFile) Then
            cLog.AddAction(SettingsFile & " not found.")
        Else
            Try
                sFileContents = cFile.TextFileIntoArray(SettingsFile, True)

                For iLineCounter = 0 To sFileContents.Length - 1
                    ' The split limit of 2 splits only at the first comma: "Title,a,b" gives the
                    ' title "Title" and the value "a,b". A line with no comma yields one part and
                    ' is skipped.
                    sContents = CompatStd.Split(sFileContents(iLineCounter), ",", 2)
                    If sContents.Length > 1 Then
                        Try
                            SettingName = sContents(0)
                            SettingValue = sContents(1)

                            If SettingName.Trim <> "" Then
                                ' The value is uppercased and compared with both the literal words
                                ' and FalseStr/TrueStr as they stand. A match becomes 0 or -1, as
                                ' AddSetting would store a Boolean.
                                If CStr(SettingValue).ToUpper = "FALSE" Or CStr(SettingValue).ToUpper = FalseStr Then SettingValue = 0
                                If CStr(SettingValue).ToUpper = "TRUE" Or CStr(SettingValue).ToUpper = TrueStr Then SettingValue = -1

                                AddSetting(SettingName, SettingValue)
                            End If
                        Catch ex As Exception
                            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)

                        End Try
                    End If
                Next
                LoadSettings = True
                cLog.AddAction("Settings loaded")
            Catch ex As Exception
                LoadSettings = False
                cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If

    End Function


    ''' <summary>
    ''' A missing name is ignored. The same comma stripping keeps the removed key in step with
    ''' AddSetting.
    ''' </summary>
    Public Sub DeleteSettingByName(SettingName As String)
        If isSettingPresent(SettingName) Then
            slSettings.Remove(SettingName.Replace(",", ""))
        End If

    End Sub

#Region " Sets "

    ''' <summary>
    ''' The set name is uppercased. NAME_INDEX is raised by one until it reaches an index with no
    ''' member, the value is stored there, and that index is returned. Example: INDEX 3 with members
    ''' 1 to 3 gives 4. With INDEX 3 and a stray member 4, the loop goes on to 5. The index is saved
    ''' on each pass, so it stays advanced even if the final store fails.
    ''' </summary>
    Public Function AddToSet(SetName As String, SettingValue As Object) As Integer
        Dim iNextIndex As Integer

        SetName = SetName.ToUpper
        Try
            Do
                iNextIndex = sGet(SetName & "_INDEX", 0)
                iNextIndex += 1
                sSet(SetName & "_INDEX", iNextIndex)
            Loop While isSettingPresent(SetName & "_" & iNextIndex)
            sSet(SetName & "_" & iNextIndex, SettingValue)
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return iNextIndex

    End Function

    ''' <summary>
    ''' A missing member returns an empty string.
    ''' </summary>
    Public Function ReadFromSet(Setname As String, Index As Integer) As Object

        ReadFromSet = sGet(Setname & "_" & Index, "")

    End Function

    ''' <summary>
    ''' Gives 0 when the set has no NAME_INDEX entry. The Double returned by the Integer overload of
    ''' sGet is converted to Integer here.
    ''' </summary>
    Private Function LastIndexInSet(SettingTitle As String) As Integer

        SettingTitle = SettingTitle.ToUpper
        LastIndexInSet = sGet(SettingTitle & "_INDEX", 0)

    End Function

    ''' <summary>
    ''' Only the first member whose text matches Value under cText.StringsEqual is removed, and only
    ''' indexes 1 to NAME_INDEX are searched. When nothing matches, nothing is changed.
    ''' </summary>
    Public Sub DeleteFromSetByValue(SetName As String, Value As Object)
        Dim iCounter, iLastIDX, iExistingValueIdx As Integer

        SetName = SetName.ToUpper
        iLastIDX = LastIndexInSet(SetName)
        Try

            For iCounter = 1 To iLastIDX
                If cText.StringsEqual(sGet(SetName & "_" & iCounter, ""), CStr(Value)) Then
                    iExistingValueIdx = iCounter
                    Exit For
                End If
            Next

            If iExistingValueIdx = 0 Then Exit Sub   ' was not found - don't delete
            DeleteFromSetByIndex(SetName, iExistingValueIdx)

            ReindexSet(SetName)

        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Moves each later member down one slot, deletes the top slot and lowers NAME_INDEX by one.
    ''' Example: members 1 to 4, delete 2: 3 moves to 2, 4 moves to 3, 4 is deleted, INDEX becomes
    ''' 3. When a later member is missing, the slot below it is deleted instead, so the gap moves
    ''' down, and ReindexSet closes it.
    ''' </summary>
    Private Sub DeleteFromSetByIndex(SetName As String, Index As Integer)
        Dim iCounter, iLastIDX As Integer
        Dim vaRead As Object

        Try

            SetName = SetName.ToUpper
            iLastIDX = LastIndexInSet(SetName)
            If Index < iLastIDX Then   ' move all later settings down 1
                For iCounter = Index + 1 To iLastIDX
                    If slSettings.Contains(SetName & "_" & iCounter) Then
                        vaRead = sGet(SetName & "_" & iCounter, "")
                        sSet(SetName & "_" & iCounter - 1, vaRead)
                    Else
                        DeleteSettingByName(SetName & "_" & iCounter - 1)
                    End If
                Next iCounter
                DeleteSettingByName(SetName & "_" & iLastIDX)
            Else
                DeleteSettingByName(SetName & "_" & Index)
            End If
            sSet(SetName & "_INDEX", iLastIDX - 1)

            ReindexSet(SetName)

        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Scans only indexes 1 to NAME_INDEX.
    ''' </summary>
    Public Function ValueInSet(SettingTitle As String, ValueToFind As Object) As Boolean
        Dim iCounter As Integer
        Dim iFoundAt As Integer = -1

        SettingTitle = SettingTitle.ToUpper()
        For iCounter = 1 To LastIndexInSet(SettingTitle)
            If cText.StringsEqual(sGet(SettingTitle & "_" & iCounter, ""), CStr(ValueToFind)) Then
                iFoundAt = iCounter : Exit For
            End If
        Next
        If iFoundAt = -1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Counts members present from 1 to NAME_INDEX+10, so members a little above a stale index are
    ''' still counted. Example: INDEX 3 with members 1 and 2 gives 2 and logs the warning.
    ''' </summary>
    Public Function SetCount(SettingTitle As String) As Integer
        Dim iCounter, iLastIDX As Long
        Dim iTotal As Integer = 0

        iLastIDX = LastIndexInSet(SettingTitle)
        For iCounter = 1 To iLastIDX + 10
            If isSettingPresent(SettingTitle & "_" & iCounter) Then iTotal += 1
        Next
        If iLastIDX <> iTotal Then cLog.AddAction("WARNING: LastIDX and Setcount not the same with setting '" & SettingTitle & "'")
        Return iTotal
    End Function

    ''' <summary>
    ''' Scans past the count by 10 so that members above a gap are also removed. The INDEX entry is
    ''' removed last.
    ''' </summary>
    Public Sub DeleteASet(SetName As String)
        Dim iCounter As Integer

        For iCounter = 1 To SetCount(SetName) + 10
            If isSettingPresent(SetName & "_" & iCounter) Then DeleteSettingByName(SetName & "_" & iCounter)
        Next
        DeleteSettingByName(SetName & "_INDEX")

    End Sub

    ''' <summary>
    ''' Collects the members in index order, deletes the whole set and re-adds the members through
    ''' AddToSet, which renumbers them from 1. Example: members 1, 3 and 4 become 1, 2 and 3, with
    ''' INDEX 3.
    ''' </summary>
    Private Sub ReindexSet(SetName As String)
        Dim col As New clsCollection(Of clsSetting)
        Dim SettingName As String
        Dim iSetCount, iCounter As Integer
        Dim SetItm As clsSetting

        ' The same range SetCount scans, so items after a gap are kept.
        iSetCount = LastIndexInSet(SetName) + 10
        For iCounter = 1 To iSetCount
            SettingName = SetName & "_" & iCounter
            If isSettingPresent(SettingName) Then col.Add(CType(slSettings.Item(SettingName), clsSetting))
        Next
        ' Removing NAME_INDEX makes sGet return 0 inside AddToSet, so the re-added members restart
        ' at 1.
        DeleteASet(SetName)
        For Each SetItm In col
            AddToSet(SetName, SetItm.Value)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the title is missing. The public readers call isSettingPresent before
    ''' they call this.
    ''' </summary>
    Private Function ReadSettingClass(SettingTitle As String) As clsSetting
        Try
            Return CType(slSettings(SettingTitle.Replace(",", "")), clsSetting)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The prefix match ignores case. Matches are collected first and removed afterwards, because
    ''' removing entries from slSettings while looping over its Values would break the loop.
    ''' </summary>
    Public Sub DeleteSettingsStartingWith(SettingPrefix As String)
        Dim colToDelete As New clsCollection(Of clsSetting)
        Dim SetItm As clsSetting

        For Each SetItm In slSettings.Values
            If SetItm.Key.StartsWith(SettingPrefix, True, System.Globalization.CultureInfo.CurrentCulture) Then
                colToDelete.Add(SetItm)
            End If
        Next
        For Each SetItm In colToDelete
            DeleteSettingByName(SetItm.Key)
        Next
    End Sub

#End Region


#Region " Most Recently Used (MRU) files "

    ''' <summary>
    ''' Replaces the whole set, so the file names are stored at indexes 1 to n in collection order.
    ''' </summary>
    Public Sub SaveRecentFileList(Prefix As String, colFilenames As clsCollection(Of String))
        Dim RecentSet As String = MakeMRUSetName(Prefix)
        Dim fscTmp As String

        DeleteASet(RecentSet)
        For Each fscTmp In colFilenames
            AddToSet(RecentSet, fscTmp)
        Next

    End Sub

    ''' <summary>
    ''' Reads indexes 1 to NAME_INDEX in order; a missing member adds an empty string.
    ''' </summary>
    Public Function LoadRecentFileList(Prefix As String) As clsCollection(Of String)
        Dim RecentSet As String = MakeMRUSetName(Prefix)
        Dim col As New clsCollection(Of String)
        Dim iLastIndex, iCount As Integer

        iLastIndex = LastIndexInSet(RecentSet)
        For iCount = 1 To iLastIndex
            col.Add(ReadFromSet(RecentSet, iCount).ToString)
        Next
        Return col

    End Function

    ''' <summary>
    ''' Removes any existing copy and then appends the name, so it moves to the highest index. The
    ''' list has no size limit.
    ''' </summary>
    Public Sub AddToRecentFileList(Prefix As String, Filename As String)
        Dim RecentSet As String = MakeMRUSetName(Prefix)

        DeleteFromSetByValue(RecentSet, Filename)
        AddToSet(RecentSet, Filename)

    End Sub

    Public Sub DeleteFromRecentFileList(Prefix As String, Filename As String)
        Dim RecentSet As String = MakeMRUSetName(Prefix)

        DeleteFromSetByValue(RecentSet, Filename)

    End Sub

    ''' <summary>
    ''' AddToSet uppercases the name later, and keys ignore case, so the case of the prefix does not
    ''' matter.
    ''' </summary>
    Private Function MakeMRUSetName(Prefix As String) As String

        Return Prefix & "_MRU"

    End Function

#End Region

    Private ReadOnly Property SettingTitleByIndex(Index As Integer) As String
        Get
            Try
                Return CType(slSettings(Index), clsSetting).Key
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Private Sub DeleteByIndex(Index As Integer)

        Try
            slSettings.Remove(Index)
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

End Class
End Namespace
