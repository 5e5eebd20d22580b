Option Strict Off
Option Explicit On
Imports System.IO
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals.modGlobals
Namespace LibLorbeto
''' <summary>
''' File and folder helpers. Most methods log errors through cLog and return False, an empty value
''' or Nothing instead of throwing. CopyFile is the exception: it rethrows.
''' </summary>
Public Class clsFile
    Dim cText As clsText = New clsText()
    Private mvarStopFill As Boolean
    Public Event Progress(ByVal ProgressString As String, ByVal Count As Long, ByVal Total As Long)
    Public Event Warning(ByVal Message As String)
    Public Event Count(ByVal ItemCount As Long)
    Public Event FillingFolder(ByVal FolderName As String)

    Public Function CopyFile(ByVal Sourcefilename As String, ByVal DestFilename As String) As Boolean
        Dim blnRes As Boolean
        blnRes = False
        Try
            ' Overwrites an existing destination. Every failure is rethrown to the caller, so this
            ' never returns False.
            File.Copy(Sourcefilename, DestFilename, True)
            blnRes = True
        Catch ex As System.Exception
            Throw ex
        End Try
        CopyFile = blnRes
    End Function

    Public Sub StopFillFiles()
        ' -----------------------------------
        ' Stops the FillFiles routine after current batch of results gathered
        ' -----------------------------------
        Me.StopFill = True
    End Sub

    ''' <summary>
    ''' Set to True by StopFillFiles and reset to False at the start of every file fill. The fill
    ''' loops read it between batches.
    ''' </summary>
    Public Property StopFill() As Boolean
        Get
            StopFill = mvarStopFill
        End Get
        Set(ByVal Value As Boolean)
            mvarStopFill = Value
        End Set
    End Property

    Public Function FileExists(ByVal Filename As String) As Boolean
        Try
            FileExists = IO.File.Exists(Filename)
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            FileExists = False
        End Try
    End Function

    Public Function FileWithoutExt(ByVal Filename As String) As String
        ' Returns the full path to the specified file, but strips off the file extension
        Try
            'Need to guard against "Name.Txt." fnames
            'Functions such as GetFilenameWithoutExtension
            ' assume any extension (eg ".txt.") is valid
            FileWithoutExt = IO.Path.Combine(IO.Path.GetDirectoryName(Filename),
                                             IO.Path.GetFileNameWithoutExtension(Filename))
        Catch ex As System.Exception
            FileWithoutExt = Filename
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Function Fileroot(ByVal Filename As String) As String
        ' Same as FileWithoutExt, for backwards compatibility
        ' Use FileWithoutExt instead for future applications
        Try
            Fileroot = FileWithoutExt(Filename)
        Catch ex As System.Exception
            Fileroot = Filename
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Function FileExPath(ByVal Filename As String) As String
        ' -----------------------------------
        ' Basically same as FileOnly below, for backwards compatibility
        ' Use FileOnly instead for future applications
        ' -----------------------------------
        FileExPath = FileOnly(Filename)
    End Function

    Public Function FileModifiedDate(ByVal Filename As String) As Date
        ' Returns the date the file was last written
        Try
            FileModifiedDate = IO.File.GetLastWriteTime(Filename)
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            FileModifiedDate = New Date(0)
        End Try
    End Function

    ''' <summary>
    ''' The size of a file that another program may still hold open and be writing; 0 on failure.
    ''' </summary>
    Public Function FileSizeWhenOpen(ByVal Filename As String) As Long
        Try
            Using fs As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Return fs.Length
            End Using
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' True when the file exists and no other program holds it open for writing.
    ''' </summary>
    Public Function FileIsClosed(ByVal Filename As String) As Boolean
        Try
            Using fs As New FileStream(Filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Return True
            End Using
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the file aside as Filename.bak before it is overwritten; a missing file needs no backup.
    ''' </summary>
    Public Function MakeBak(ByVal Filename As String) As Boolean
        Try
            If Not FileExists(Filename) Then Return False
            IO.File.Copy(Filename, Filename & ".bak", True)
            Return True
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    Public Function FileDate(ByVal Filename As String) As Date
        ' -----------------------------------
        ' Returns date file was saved/created
        '
        ' -----------------------------------
        Try
            FileDate = IO.File.GetCreationTime(Filename)
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' A failure gives Date(0). A missing file does not take this path, because
            ' GetCreationTime returns a fixed early time instead of throwing.
            FileDate = New Date(0)
        End Try
    End Function

    ''' <summary>
    ''' Reads in a text file (or any file using default windows encoding)
    ''' to a string.
    ''' </summary>
    ''' <param name="Filename">Any file to read.</param>
    ''' <param name="TextString">If the file is ok, this is filled with the text.</param>
    ''' <param name="UseSystemEncoding">Not used: the file is always read with the system default encoding.</param>
    ''' <returns>True if all OK (but could be empty file) else false.</returns>
    Public Function LoadTextFile(ByVal Filename As String,
                                 ByRef TextString As String,
                                 Optional ByVal UseSystemEncoding As Boolean = False) As Boolean
        '-----------------------------------------------------------------
        'Purpose:  Reads in a text file (or any file using default windows encoding)
        '           to a string.
        'Inputs:   Filename - any file to read
        '          UseSystemEncoding - not used, system default encoding is always used
        'Outputs:  Passed string is filled with the text
        '          TRUE if all OK (but could be empty file) else FALSE
        '----------------------------------------------------------------
        TextString = ""
        LoadTextFile = False

        Try
            ' A missing file is not an error: the function returns True with an empty string. The
            ' FileNotFoundException catch covers a file that disappears between the check and the
            ' read.
            If (FileExists(Filename) = True) Then
                ' Encoding.Default is the ANSI code page on .NET Framework but UTF-8 on .NET Core,
                ' so the same bytes can decode differently depending on the host runtime. A byte
                ' order mark in the file overrides it either way.
                TextString = IO.File.ReadAllText(Filename, Text.Encoding.Default)
            End If
            LoadTextFile = True
            Exit Function
        Catch ex As System.UnauthorizedAccessException
            cLog.AddAction("Access denied: " & Filename, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Function
        Catch ex As System.IO.FileNotFoundException
            cLog.AddAction("File not found: " & Filename, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Function
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Function
        End Try
    End Function

    Public Function ReadTextFile(ByVal Filename As String,
                                 ByRef strToFill As String,
                                 ByVal UseSysEncoding As Boolean) As Boolean
        strToFill = ""
        Return LoadTextFile(Filename, strToFill, UseSysEncoding)

    End Function

    Public Overloads Function SaveTextFile(ByVal Filename As String,
                                           ByVal TextString As String,
                                           Optional ByVal UseSystemEncoding As Boolean = False) As Boolean
        '---------------------------------------------------------
        ' Obsolete name for WriteTextFile, aliased for compatibility.
        '---------------------------------------------------------
        SaveTextFile = WriteTextFile(Filename, TextString, UseSystemEncoding)
    End Function

    Public Function WriteTextFile(ByVal Filename As String,
                                  ByVal TextString As String,
                                  Optional ByVal UseSystemEncoding As Boolean = False) As Boolean
        Try
            'Any old file is erased
            Try
                ' Erasing first also clears a read-only attribute through EraseFile, which lets
                ' the write that follows replace a read-only file. Errors from the erase are
                ' ignored, so the write itself reports any failure.
                EraseFile(Filename)
            Catch ex As System.Exception
            End Try


            If UseSystemEncoding Then
                ' VB6 style, if system default encoding is unicode
                ' some characters will be (incorrectly) shoved into unicode
                IO.File.WriteAllText(Filename, TextString, Text.Encoding.Default)
            Else
                ' ASCII system - unicode characters replaced with ascii approximation
                IO.File.WriteAllText(Filename, TextString, Text.Encoding.ASCII)
            End If
            Return True
        Catch ex As System.Exception
            WriteTextFile = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Function

    Public Function WriteTextFile(ByVal Filename As String,
                                  ByVal TextString As String,
                                  ByVal Encoding As Text.Encoding) As Boolean
        ' -----------------------------------
        ' Writes text to a file using the passed encoding
        ' -----------------------------------
        Try
            'Any old file is erased
            Try
                EraseFile(Filename)
            Catch ex As System.Exception
            End Try
            System.IO.File.WriteAllText(Filename, TextString, Encoding)
            WriteTextFile = True
        Catch ex As System.Exception
            WriteTextFile = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Function WriteAsciiForced(ByVal Filename As String, ByVal TextString As String) As Boolean
        '-----------------------------------------------------------------
        'Purpose: Same as WriteTextFile but with an alternate return value
        '   Uses ANSI text (code page 1252, as ReadAsciiForced reads) regardless of Windows default encoding
        '      Writes TextString to file, creating missing folders as necessary
        '       Will delete any existing file first
        'Inputs: Filename - name of ascii text file to save
        '        TextString - String to save to file
        'Outputs: returns TRUE if all OK, FALSE for any errors
        '-----------------------------------------------------------------
        Try
            'Make sure folder exists, any old file is erased
            MkMissingDir(PathOnly(Filename))
            ' The folder is created first, so a missing folder does not make the write fail.
            EraseFile(Filename)
            IO.File.WriteAllText(Filename, TextString, VB6TextEncoding)
            Return True
        Catch ex As System.Exception
            WriteAsciiForced = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Function EraseFile(ByVal Filename As String) As Boolean
        Try
            ' A name containing wildcards erases every match in its folder, then still tries the
            ' literal name below.
            If Filename.Contains("*") Or Filename.Contains("?") Then
                EraseMultiFiles(PathOnly(Filename), FileOnly(Filename))
            End If
            ' An empty name, or a file that does not exist, still counts as success and returns
            ' True.
            If Filename <> "" Then
                If FileExists(Filename) Then
                    ' The read-only attribute is cleared first, because File.Delete fails on a
                    ' read-only file.
                    MakeReadWrite(Filename)
                    IO.File.Delete(Filename)
                End If
            End If
            Return True
        Catch exFNF As System.IO.FileNotFoundException
            cLog.AddAction(exFNF, System.Reflection.MethodBase.GetCurrentMethod())
            Return True
        Catch exAV As AccessViolationException
            'probably flagged as readonly, fix and retry, once
            Try
                System.IO.File.SetAttributes(Filename, System.IO.FileAttributes.Normal)
                System.IO.File.Delete(Filename)
                Return True
            Catch ex As System.Exception
                cLog.AddAction("Unable to delete " & Filename)
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
                Return False
            End Try
        Catch ex As System.Exception
            cLog.AddAction(ex.Message, System.Reflection.MethodBase.GetCurrentMethod())
            cLog.AddAction("Unable to delete " & Filename)
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function


    Public Function EraseMultiFiles(ByVal strFolder As String,
                                    ByVal Wildcards As String) As Boolean
        Try
            For Each strFile As String In IO.Directory.GetFiles(strFolder, Wildcards, SearchOption.TopDirectoryOnly)
                ' A file that cannot be deleted is only logged. The result is False only when the
                ' folder itself cannot be listed.
                Try
                    EraseFile(strFile)
                Catch ex As System.Exception
                    cLog.AddAction("Unable to delete " & strFile, System.Reflection.MethodBase.GetCurrentMethod())
                End Try
            Next
            EraseMultiFiles = True
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EraseMultiFiles = False
        End Try
    End Function

    Public Function PathOnly(ByVal PathPlusFile As String) As String
        Dim Position As Integer

        ' The position is 1-based, so Substring keeps the trailing separator: "C:\Data\a.txt"
        ' gives "C:\Data\". A name without any separator gives "." plus the separator.
        Position = InStrRev(PathPlusFile, SEPCHAR(), -1, CompatStd.CompareMethod.Binary)
        Try
            If Position <= 0 Then
                PathOnly = "." & SEPCHAR()
            Else
                PathOnly = PathPlusFile.Substring(0, Position)
            End If
        Catch ex As System.Exception
            PathOnly = PathPlusFile
        End Try
    End Function

    Public Function FileOnly(ByVal PathPlusFile As String) As String
        FileOnly = IO.Path.GetFileName(PathPlusFile)
    End Function

    Public Function MakeReadWrite(ByVal Filename As String) As Boolean
        MakeReadWrite = False
        Try
            System.IO.File.SetAttributes(Filename, System.IO.FileAttributes.Normal)
            MakeReadWrite = True
        Catch exFNF As System.IO.FileNotFoundException
            MakeReadWrite = False
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Function ReadTextAuto(ByVal Filename As String,
                                 ByRef TextString As String,
                                 ByVal UseSysEncoding As Boolean) As Boolean
        '-----------------------------------------------------------------
        'Purpose:  Reads in a text file (.txt) as string
        '          Autodetect ASCII/ Unicode file
        'Inputs:   Filename - name of ascii text file to load
        '          passed string - to be filled with text from file
        '          UseSysEncoding - when the file is NOT unicode, read it with
        '               the system default encoding instead of ASCII
        'Outputs:  TRUE if all OK (but could be empty file), FALSE on errors
        '-----------------------------------------------------------------
        TextString = ""
        ReadTextAuto = False
        Try
            If (FileExists(Filename) = True) Then
                ' IsUnicodeFile is True for UTF-16 as well as UTF-8, yet the file is read as UTF8
                ' here. ReadAllText still detects a UTF-16 byte order mark and decodes by that
                ' mark.
                If IsUnicodeFile(Filename) Then
                    TextString = File.ReadAllText(Filename, System.Text.Encoding.UTF8)
                Else
                    If UseSysEncoding Then
                        TextString = File.ReadAllText(Filename, System.Text.Encoding.Default)
                    Else
                        TextString = File.ReadAllText(Filename, System.Text.Encoding.ASCII)
                    End If
                End If
            End If
            ReadTextAuto = True
            Exit Function

        Catch ex As System.UnauthorizedAccessException
            cLog.AddAction("Access denied: " & Filename, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Function
        Catch ex As System.IO.FileNotFoundException
            cLog.AddAction("File not found: " & Filename, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Function
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Function
        End Try
    End Function

    Public Function IsUnicodeFile(ByVal Filename As String) As Boolean
        '-----------------------------------------------------------------
        'Purpose: Finds out if Filename is likely unicode or not
        'Inputs:  Filename - file to check
        'Outputs: TRUE if files is unicode (might be!)
        '         FALSE if file doesn't exist, isn't unicode, or error reading file
        'Notes: Test is based on magic numbers at start of file
        '       UTF-8, and UTF-16 are detected here
        '       Ascii (non-unicode) files return FALSE even if > 7 bit characters present
        '-----------------------------------------------------------------

        Dim bin As FileStream
        Dim intReadLength As Integer
        Dim arrBuffer(2) As Byte
        IsUnicodeFile = False

        If FileExists(Filename) Then
            Try
                'open file for READONLY access - no write lock
                bin = New FileStream(Filename,
                                     FileMode.Open,
                                     FileAccess.Read,
                                     FileShare.Read)
                'read in the (up to) first 3 bytes
                Dim br As BinaryReader = New BinaryReader(bin)
                ' Files shorter than 2 bytes leave intReadLength at 0 and always give False. A
                ' 2-byte file can only match the UTF-16 marks.
                If bin.Length >= 3 Then
                    intReadLength = br.Read(arrBuffer, 0, 3)
                Else
                    If bin.Length = 2 Then
                        intReadLength = br.Read(arrBuffer, 0, 2)
                    End If
                End If
                If intReadLength >= 2 Then
                    If intReadLength = 3 Then
                        If Hex(arrBuffer(0)) = "EF" And
                        Hex(arrBuffer(1)) = "BB" And
                        Hex(arrBuffer(2)) = "BF" Then 'UTF-8 magic number
                            IsUnicodeFile = True
                        End If
                    End If
                    'UTF-16 magic numbers (both 2 characters, Little and Big Endian)
                    If Hex(arrBuffer(0)) = "FF" And Hex(arrBuffer(1)) = "FE" Then
                        IsUnicodeFile = True
                    ElseIf Hex(arrBuffer(0)) = "FE" And Hex(arrBuffer(1)) = "FF" Then
                        IsUnicodeFile = True
                    End If
                End If
                br.Close()
                bin.Close()

            Catch ex As System.Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End If

    End Function

    Public Sub FillFiles(ByVal BasePath As String,
                         ByVal ValidExtensionList As String,
                         ByRef AllFiles As clsCollection(Of String))
        ' Both date flags are False, so the date passed here is never compared.
        LocalFillFilesStart(BasePath, ValidExtensionList, AllFiles, False, False, #12:00:00 AM#, False)

    End Sub
    Public Sub FillFilesAfterDate(ByVal BasePath As String,
                                  ByVal ValidExtensionList As String,
                                  ByRef AllFiles As clsCollection(Of String),
                                  ByVal CutoffDate As Date)
        LocalFillFilesStart(BasePath, ValidExtensionList, AllFiles, True, False, CutoffDate, False)
    End Sub
    Public Sub FillFilesBeforeDate(ByVal BasePath As String,
                                   ByVal ValidExtensionList As String,
                                   ByRef AllFiles As clsCollection(Of String),
                                   ByVal CutoffDate As Date)
        LocalFillFilesStart(BasePath, ValidExtensionList, AllFiles, False, True, CutoffDate, False)

    End Sub
    Public Sub FillFilesRecursed(ByVal BasePath As String,
                                 ByVal ValidExtensionList As String,
                                 ByRef AllFiles As clsCollection(Of String))
        LocalFillFilesRecursedStart(BasePath, ValidExtensionList, AllFiles, False, False, #12:00:00 AM#, False)
    End Sub

    Public Sub FillFilesAfterDateRecursed(ByVal BasePath As String,
                                          ByVal ValidExtensionList As String,
                                          ByRef AllFiles As clsCollection(Of String),
                                          ByVal CutoffDate As Date)
        LocalFillFilesRecursedStart(BasePath, ValidExtensionList, AllFiles, True, False, CutoffDate, False)
    End Sub

    Public Sub FillFilesBeforeDateRecursed(ByVal BasePath As String,
                                           ByVal ValidExtensionList As String,
                                           ByRef AllFiles As clsCollection(Of String),
                                           ByVal CutoffDate As Date)
        LocalFillFilesRecursedStart(BasePath, ValidExtensionList, AllFiles, False, True, CutoffDate, False)
    End Sub

    Private Sub LocalFillFilesStart(ByVal BasePath As String,
                                    ByVal ValidExtensionList As String,
                                    ByRef AllFiles As clsCollection(Of String),
                                    ByVal AfterDate As Boolean,
                                    ByVal BeforeDate As Boolean,
                                    ByVal CutoffDate As Date,
                                    ByVal UseObjects As Boolean)
        ' AllFiles is passed ByRef, so a new collection created here reaches the caller. Existing
        ' entries are kept, and results are appended to them.
        If AllFiles Is Nothing Then AllFiles = New clsCollection(Of String)
        Dim intLenBasePath As Integer
        ValidExtensionList = ReformatExtensionList(ValidExtensionList)
        Dim Extarr() As String
        Extarr = Split(ValidExtensionList, ";")

        BasePath = AddSlashIfMissing(BasePath)

        ' A relative base path is resolved against the current directory. An empty BasePath stays
        ' empty after AddSlashIfMissing, and GetFullPath then throws an exception that is not
        ' caught here.
        If Not IO.Path.IsPathRooted(BasePath) Then
            BasePath = System.IO.Path.GetFullPath(BasePath)
        End If

        ' Doubled separators after the first character are collapsed. InStr reports only the first
        ' match, so a path that starts with "\\", as a UNC path does, is left entirely as is.
        If InStr(BasePath, "\\", CompatStd.CompareMethod.Text) > 1 Then BasePath = Replace(BasePath, "\\", "\", 2, -1, CompatStd.CompareMethod.Binary)
        ' Measured after every normalization step, because LocalFillFiles uses this length to
        ' strip the prefix from the paths that GetFiles returns.
        intLenBasePath = Len(BasePath)

        ' The flag is reset at every start, so a StopFillFiles call made before a fill begins has
        ' no effect on it.
        StopFill = False
        LocalFillFiles(BasePath, intLenBasePath, Extarr, AllFiles, AfterDate, BeforeDate, CutoffDate, UseObjects)
    End Sub

    Private Sub LocalFillFilesRecursedStart(ByVal BasePath As String,
                                            ByVal ValidExtensionList As String,
                                            ByRef AllFiles As clsCollection(Of String),
                                            ByVal AfterDate As Boolean,
                                            ByVal BeforeDate As Boolean,
                                            ByVal CutoffDate As Date,
                                            ByVal UseObjects As Boolean)
        Dim BaseFolder As String = ""
        Dim ExtArr() As String
        Dim intLenBasePath As Integer
        If AllFiles Is Nothing Then AllFiles = New clsCollection(Of String)
        ValidExtensionList = ReformatExtensionList(ValidExtensionList)
        BasePath = AddSlashIfMissing(BasePath)
        StopFill = False
        If Not IO.Path.IsPathRooted(BasePath) Then
            BasePath = System.IO.Path.GetFullPath(BasePath)
        End If

        If InStr(BasePath, "\\", CompatStd.CompareMethod.Text) > 1 Then BasePath = Replace(BasePath, "\\", "\", 2, -1, CompatStd.CompareMethod.Binary)
        intLenBasePath = Len(BasePath)
        ExtArr = Split(ValidExtensionList, ";")

        LocalFillFilesRecursed(BasePath, intLenBasePath, BaseFolder, ExtArr, AllFiles, AfterDate, BeforeDate, CutoffDate, UseObjects)
    End Sub
    Private Function ReformatExtensionList(ByVal ExtensionList As String) As String
        ' Make sure ExtensionList starts with "*." for each valid extention, seperated by ";"
        If ExtensionList = "" Then
            ExtensionList = "*.*" 'all files
        ElseIf ExtensionList <> "*.*" Then
            ' Each of "*.", ";", ".", "," and "*" becomes a space, so any of them can separate
            ' extensions. Input "txt" gives "*.txt", an empty list gives "*.*", and "*.*" itself
            ' is left untouched.
            ExtensionList = Replace(ExtensionList, "*.", " ")
            ExtensionList = Replace(ExtensionList, ";", " ")
            ExtensionList = Replace(ExtensionList, ".", " ")
            ExtensionList = Replace(ExtensionList, ",", " ")
            ExtensionList = Replace(ExtensionList, "*", " ")
            ExtensionList = cText.RemoveDblSpaces(ExtensionList)
            Dim ex() As String = Split(ExtensionList, " ")
            If ex.Length <= 1 Then
                ExtensionList = "*." & ExtensionList.Trim
            Else
                ' Empty entries (an input starting with "*.") are left out: "*.txt;doc" gives
                ' "*.txt;*.doc".
                ExtensionList = "*." & Join(ex.Where(Function(e) e <> "").ToArray, ";*.")
            End If
            ex = Nothing
        End If
        ReformatExtensionList = ExtensionList
    End Function

    Public Function AddSlashIfMissing(ByVal PathToCheck As String) As String
        ' Blank or whitespace-only input is returned unchanged, without a separator. Nothing
        ' throws on Trim.
        If PathToCheck.Trim <> "" Then
            If Not PathToCheck.EndsWith(SEPCHAR()) Then
                PathToCheck = PathToCheck & SEPCHAR()
            End If
        End If
        AddSlashIfMissing = PathToCheck
    End Function

    Private Sub LocalFillFiles(ByVal BasePath As String,
                               ByVal BasePathLen As Integer,
                               ByVal ExtArr() As String,
                               ByRef AllFiles As clsCollection(Of String),
                               ByVal AfterDate As Boolean,
                               ByVal BeforeDate As Boolean,
                               ByVal CutoffDate As Date,
                               ByVal UseObjects As Boolean)
        ' Get matching files in folder
        Dim FileColl As New clsCollection(Of String)
        If UseObjects Then
            cLog.AddAction("FIXME: Filling using objects not supported")
        End If

        Dim i As Integer
        Dim FileStr As String
        Dim FinalFilename As String
        Dim OkAdd As Boolean
        Dim FilDate As Date
        Dim intLoopCount As Integer

        If FolderExists(BasePath) Then
            Try
                If mvarStopFill Then Exit Sub
                For i = 0 To ExtArr.Length - 1
                    For Each fname As String In IO.Directory.GetFiles(BasePath, ExtArr(i), System.IO.SearchOption.TopDirectoryOnly)
                        FileColl.Add(fname)
                    Next
                Next
                For Each FileStr In FileColl
                    OkAdd = True
                    If AfterDate Or BeforeDate Then
                        ' Uses creation time, not last write time. If FileDate fails it returns
                        ' Date(0), which is earlier than any cutoff, so such a file is dropped by
                        ' AfterDate and kept by BeforeDate.
                        FilDate = FileDate(FileStr)
                        If AfterDate Then
                            ' The cutoff is exclusive in both directions, so a file dated exactly
                            ' at CutoffDate is in neither the After list nor the Before list.
                            If FilDate <= CutoffDate Then
                                OkAdd = False
                            End If
                        Else
                            ' BeforeDate is only looked at when AfterDate is False. No public
                            ' caller sets both flags.
                            If BeforeDate Then
                                If FilDate >= CutoffDate Then
                                    OkAdd = False
                                End If
                            End If
                        End If
                    End If
                    If OkAdd Then
                        ' Cuts the top base path off so that entries are relative. With BasePath
                        ' "C:\Data\" (8 characters), "C:\Data\sub\a.txt" becomes "sub\a.txt".
                        ' BasePathLen must be the length of the same normalized path that the
                        ' listing was built from.
                        FinalFilename = Mid(FileStr, BasePathLen + 1)
                        ' Each entry is keyed by its own relative name. A file matched by two
                        ' entries of the extension list reaches Add twice with the same key.
                        AllFiles.Add(FinalFilename, FinalFilename)
                    End If
                    intLoopCount = intLoopCount + 1
                    ' The stop flag is checked once every 100 files, so a stop takes effect within
                    ' 100 files of the request.
                    If intLoopCount = 100 Then
                        intLoopCount = 0
                        If mvarStopFill Then Exit Sub
                    End If
                Next
            Catch ex As System.IO.DirectoryNotFoundException
            Catch ex As System.Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            End Try
        End If
    End Sub

    Private Sub LocalFillFilesRecursed(ByVal BasePath As String,
                                       ByVal BasePathLen As Integer,
                                       ByVal BaseFolder As String,
                                       ByRef ExtArr() As String,
                                       ByRef AllFiles As clsCollection(Of String),
                                       ByVal AfterDate As Boolean,
                                       ByVal BeforeDate As Boolean,
                                       ByVal CutoffDate As Date,
                                       ByVal UseObjects As Boolean)
        If UseObjects Then
            cLog.AddAction("FIXME: Filling using objects not supported")
        End If
        Dim ThisFolder As String
        Dim cSubfolders As clsCollection(Of String)
        Dim cWorkingFilecollection As clsCollection(Of String)
        Try
            ' The stop flag is checked before and after each step, so a stop request ends the walk
            ' within the current folder. Files already added to AllFiles stay there.
            If mvarStopFill Then Exit Sub ' Help speed up closing of app
            cWorkingFilecollection = New clsCollection(Of String)

            'Add all files in current folder
            LocalFillFiles(Path.Combine(BasePath, BaseFolder), BasePathLen, ExtArr, cWorkingFilecollection, AfterDate, BeforeDate, CutoffDate, UseObjects)
            If mvarStopFill Then Exit Sub
            For Each ThisFolder In cWorkingFilecollection
                AllFiles.Add(ThisFolder, ThisFolder)
            Next
            ' Raised once per folder with the running total of AllFiles, not the number of files
            ' found in that folder.
            RaiseEvent Count(AllFiles.Count)
            cWorkingFilecollection.Clear()

            'Find all sub-folders 
            cSubfolders = New clsCollection(Of String)
            If (mvarStopFill) Then Exit Sub 'Don't waste time if app is trying to quit
            RaiseEvent FillingFolder(Path.Combine(BasePath, BaseFolder))
            LocalFillFolders(Path.Combine(BasePath, BaseFolder), cSubfolders, False)

            'For each subfolder, check all sub folders as well
            For Each ThisFolder In cSubfolders
                If mvarStopFill Then Exit Sub
                'Add all files, all subfolders
                LocalFillFilesRecursed(BasePath, BasePathLen, Path.Combine(BaseFolder, ThisFolder), ExtArr, AllFiles, AfterDate, BeforeDate, CutoffDate, UseObjects)
                If mvarStopFill Then Exit Sub

            Next

            cSubfolders.Clear()

        Catch ex As ArgumentNullException
            cLog.AddAction("Fillfiles failed: One of the supplied extensions is blank")
            Exit Sub
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Exit Sub
        End Try
    End Sub

    Public Function FolderExists(ByVal Foldername As String) As Boolean
        Try
            FolderExists = System.IO.Directory.Exists(Foldername)
        Catch ex As System.Exception
            FolderExists = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Function FillFolders(ByVal BasePath As String,
                                ByRef Subfolders As clsCollection(Of String)) As Boolean
        ' Returns a collection of all folders found
        FillFolders = LocalFillFolders(BasePath, Subfolders, False)
    End Function

    Public Function FillFoldersRecursed(ByVal BasePath As String,
                                        ByVal BaseFolder As String,
                                        ByRef Subfolders As clsCollection(Of String)) As Boolean
        ' Returns collection of all folders or subfolders of BaseFolder (within BasePath) found, recursing into all subfolders
        FillFoldersRecursed = LocalFillFolders(PathCombine(BasePath, BaseFolder), Subfolders, True)
    End Function

    Public Function FillFoldersRecursed(ByVal BasePath As String,
                                        ByRef Subfolders As clsCollection(Of String)) As Boolean
        ' Returns collection of all folders or subfolders found, recursing into all subfolders
        FillFoldersRecursed = LocalFillFolders(BasePath, Subfolders, True)
    End Function

    Private Function LocalFillFolders(ByVal BasePath As String,
                                      ByRef Subfolders As clsCollection(Of String),
                                      ByVal Recurse As Boolean) As Boolean

        'Returns collection of all folders or subfolders found, recursing into subfolders as specified
        LocalFillFolders = False
        Dim intBasePathLen As Integer
        Try
            BasePath = AddSlashIfMissing(BasePath)

            If Not IO.Path.IsPathRooted(BasePath) Then
                BasePath = System.IO.Path.GetFullPath(BasePath)
            End If

            If InStr(BasePath, "\\", CompatStd.CompareMethod.Text) > 1 Then BasePath = Replace(BasePath, "\\", "\", 2, -1, CompatStd.CompareMethod.Binary)
            intBasePathLen = Len(BasePath)
            Dim Subfolderpaths() As String
            Dim j As Integer
            If Recurse Then
                Try
                    ' With AllDirectories, one folder that cannot be read anywhere in the tree
                    ' makes GetDirectories throw. The whole listing then fails and returns False.
                    Subfolderpaths = IO.Directory.GetDirectories(BasePath, "*", SearchOption.AllDirectories)
                Catch ex As System.Exception
                    cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
                    ' Exits before Subfolders is reassigned, so the caller's collection is
                    ' returned unchanged when the listing fails.
                    Exit Function
                End Try
            Else
                Try
                    Subfolderpaths = IO.Directory.GetDirectories(BasePath, "*", SearchOption.TopDirectoryOnly)
                Catch ex As System.Exception
                    cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
                    Exit Function
                End Try
            End If
            Subfolders = New clsCollection(Of String)
            For Each Entry As String In Subfolderpaths
                j = j + 1

                ' Makes each entry relative and gives it a trailing separator. With base
                ' "C:\Data\", "C:\Data\sub\deeper" becomes "sub\deeper\".
                Entry = Mid(Entry, intBasePathLen + 1)

                If Entry <> "." And Entry <> ".." Then
                    Entry = Entry & SEPCHAR()
                    Subfolders.Add(Entry, Entry)
                End If

                ' The stop flag is checked every 10 entries. An early exit returns False with
                ' Subfolders partly filled. This routine does not reset the flag, so a True left
                ' over from an earlier stop also ends a later listing.
                If j = 10 Then
                    j = 0
                    If mvarStopFill Then Exit Function
                End If
            Next
            LocalFillFolders = True

        Catch ex As System.IO.DirectoryNotFoundException
            LocalFillFolders = False
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            LocalFillFolders = False
        End Try
    End Function

    Public Function ReadTextFileIntoArray(ByVal Filename As String) As String()

        '---------------------------------------------------------
        ' Obsolete name for TextFileIntoArray, aliased for compatibility.
        '---------------------------------------------------------
        ReadTextFileIntoArray = TextFileIntoArray(Filename)
    End Function

    Public Function TextFileIntoArray(ByVal Filename As String) As String()
        'Reads the passed text file into an array

        'INPUTS:  Filename = name of ascii text file to load
        ' OUTPUTS: returns the lines of the file
        Dim TextString As String = ""
        LoadTextFile(Filename, TextString)
        Return cText.TextStringToArray(TextString)
    End Function

    Public Function TextFileIntoArray(ByVal Filename As String,
                                      ByVal UseSystemEncoding As Boolean) As String()
        '-----------------------------------------------------------------
        'Purpose: Reads the whole file as array
        ' UseSystemEncoding is not used
        '-----------------------------------------------------------------
        'INPUTS:  Filename = name of ascii text file to load
        ' OUTPUTS: returns the lines of the file
        Dim TextString As String = ""
        LoadTextFile(Filename, TextString)
        Return cText.TextStringToArray(TextString)
    End Function

    Public Function MkMissingDir(ByVal Foldername As String) As Boolean
        'Creates Foldername if and only if Foldername doesn't exist
        'May create more than one folder - CreateDirectory creates one complete path
        MkMissingDir = False
        Try
            ' An existing folder returns False, so False does not always mean failure. True means
            ' only that a folder was created here.
            If FolderExists(Foldername) Then Exit Function
            'Check for no name
            If Foldername.Trim = "" Then Exit Function
            IO.Directory.CreateDirectory(Foldername)
            Return True
        Catch ex As System.Exception
            ' check permission, filename
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    Public Function LastFolder(ByVal StringToCheck As String) As String
        '--------------------------------------------------------------------------------
        ' Purpose: Return last folder name (after last \ that isn't last character)
        ' Inputs: StringToCheck - can be file or folder - no trailing "\" expected
        ' Outputs: Last part after last \ that isn't last character
        ' eg LastFolder("c:\User\Documents") = "Documents"
        '--------------------------------------------------------------------------------
        Dim NextFolder As String
        Dim intFolderPos As Integer
        NextFolder = StringToCheck

        ' Starting the search one character before the end skips a trailing separator. For
        ' "C:\User\Docs\" (13 characters) the search starts at 12, finds the separator at 8, and
        ' Mid gives "Docs\".
        intFolderPos = InStrRev(NextFolder, SEPCHAR, Len(NextFolder) - 1, CompatStd.CompareMethod.Binary)
        If intFolderPos = 0 Then
            LastFolder = StringToCheck
        Else
            LastFolder = Mid(NextFolder, intFolderPos + 1)
        End If

        ' Removes every separator left in the result, so "Docs\" becomes "Docs".
        LastFolder = Replace(LastFolder, SEPCHAR, "")

    End Function

    Public Function FirstFolder(ByVal StringToCheck As String) As String
        '--------------------------------------------------------------------------------
        ' Purpose: Return first part of the path (before the first \ found
        '          from the 4th character on)
        ' Inputs: StringToCheck - can be file or folder
        '                         Path can start with a drive letter
        '                         Path can start with \
        ' Outputs: First part above i.e. First folder found
        '          Returns Stringtocheck if "\" isn't found
        ' eg FirstFolder("c:\User\Documents") = "c:\User"
        '
        '--------------------------------------------------------------------------------
        Dim intPosBackslash As Integer

        ' Starting at character 4 skips a drive root such as "c:\". In "c:\User\Documents" the
        ' separator at 8 gives "c:\User".
        intPosBackslash = InStr(4, StringToCheck, SEPCHAR, CompatStd.CompareMethod.Text)
        If intPosBackslash = 0 Then
            FirstFolder = StringToCheck
        Else
            FirstFolder = Left(StringToCheck, intPosBackslash - 1)
        End If
    End Function

    Public Function RemoveFirstFolder(ByVal Folder As String) As String

        ' Returns folder after first folder on first level relative to base
        ' eg RemoveFirstFolder("c:\Documents\Word\") will return "\Word\"
        'Deletes one level only, not leading "\"
        Dim FirstF As String = FirstFolder(Folder)

        If Len(FirstF) > 0 Then
            ' When Folder has no separator after the drive root, FirstFolder returns the whole
            ' string, and Mid then returns "".
            RemoveFirstFolder = Mid(Folder, Len(FirstF) + 1)
        Else
            RemoveFirstFolder = Folder
        End If
    End Function

    Public Function RemoveLastFolder(ByVal Folder As String) As String
        'Chops off last folder before a \ or end of string
        ' eg RemoveLastFolder("c:\User\Doc") wil return "c:\User"
        ' Ignore any trailing \ before checking

        'Short folders containing only initial \
        If Folder.Length <= 3 Then
            ' Three characters or fewer, such as "c:\" or "\", are returned unchanged.
            RemoveLastFolder = Folder
            Exit Function
        End If

        Dim LastF As String = LastFolder(Folder)

        If Len(LastF) > 0 Then
            ' A trailing separator is kept: "c:\User\Doc\" (12 characters) minus "Doc" and one
            ' more character gives "c:\User\".
            RemoveLastFolder = Left(Folder, Len(Folder) - Len(LastF) - 1)
        Else
            RemoveLastFolder = Folder
        End If
    End Function

    Public Function RemoveSlashFromEnd(ByVal Folder As String) As String
        If Folder = "" Then
            RemoveSlashFromEnd = ""
        ElseIf Folder.EndsWith(SEPCHAR) Then
            ' Removes one trailing separator only.
            RemoveSlashFromEnd = Left(Folder, Len(Folder) - 1)
        Else
            RemoveSlashFromEnd = Folder
        End If
    End Function

    Public Function Filesize(ByVal Filename As String) As Long
        Try
            Dim fi As System.IO.FileInfo = New System.IO.FileInfo(Filename)
            Filesize = fi.Length
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Returns 0 on failure, which cannot be told apart from an empty file.
            Filesize = 0
        End Try
    End Function

    Public Function PathCombine(ByVal Part1 As String, ByVal Part2 As String) As String
        ' Path.Combine returns Part2 alone when it is rooted, so a leading separator is dropped
        ' first. "C:\Data" plus "\a.txt" gives "C:\Data\a.txt", not "\a.txt".
        If Part2.StartsWith(SEPCHAR) Then Part2 = Part2.Substring(1)
        PathCombine = IO.Path.Combine(Part1, Part2)
    End Function

    Public Sub MoveIfMissingAndDelete(ByVal SourceFolder As String,
                                      ByVal FileOnly As String,
                                      ByVal Destfolder As String)
        ' Moves file if missing to destination, deletes if exists already
        Try
            ' Without this check the destination would always exist when the two folders match,
            ' and the branch below would erase the only copy of the file. The comparison ignores
            ' case and a trailing separator.
            If AddSlashIfMissing(SourceFolder).ToLower =
               AddSlashIfMissing(Destfolder).ToLower Then
                cLog.AddAction("Source and dest folders the same in MoveIfMissingAndDelete")
                Exit Sub
            End If
            Dim SourcePath As String = System.IO.Path.Combine(SourceFolder, FileOnly)
            Dim DestPath As String = System.IO.Path.Combine(Destfolder, FileOnly)
            MkMissingDir(Destfolder)
            ' When the destination already has the file, the source is deleted rather than moved,
            ' so the copy in the destination is the one kept.
            If FileExists(DestPath) Then
                EraseFile(SourcePath)
            ElseIf FileExists(SourcePath) Then
                MoveFile(SourcePath, DestPath)
            End If
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Function AddForwardSlashIfMissing(ByVal URL As String) As String
        ' Adds "/" to the end of the path if its missing from the end
        ' For use with URL paths
        If URL <> "" Then
            If Not URL.EndsWith("/") Then
                URL = URL & "/"
            End If
        End If
        AddForwardSlashIfMissing = URL
    End Function

    Public Function MoveFile(ByVal Sourcefilename As String,
                             ByVal DestFilename As String) As Boolean
        ' -----------------------------------
        ' Moves Sourcefilename to destfilename
        ' Will overwrite existing destination file
        ' -----------------------------------
        Try
            ' File.Move throws when the destination exists and has no overwrite option on .NET
            ' Standard 2.0, so any old destination file is erased first.
            If FileExists(DestFilename) Then
                EraseFile(DestFilename)
            End If
            System.IO.File.Move(Sourcefilename, DestFilename)
            Return True

        Catch ex As System.IO.FileNotFoundException
            ' A missing source gives False without any log entry, unlike other failures.
            Return False
        Catch ex As System.Exception
            MoveFile = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Function StripBadFileChar(ByVal ProposedFilename As String) As String
        'Removes illegal filename characters from proposed filename
        'Legal:  A-Z 0-9 _ . ! @ # $ % ^ ( ) { } - ` ~ ' ( not \ / : * ? " < > | )
        'Deletes " > < | * ? / : " and "\"
        ' INPUTS: ProposedFilename - string to remove bad characters from (can include full path)
        ' OUTPUTS: returns Filename with bad characters removed
        ' NOTE: Not foolproof, because doesn't detect super long filenames, invalid drive chars
        '  no fullpath, reserervd files like "coM1" etc.
        ' Needs UNC version of call for paths > 260 characters.
        Dim filebit As String 'file part of FullPath
        Dim pathbit As String 'path part of Fullpath

        pathbit = PathOnly(ProposedFilename)

        ' PathOnly reports a bare file name as "." plus the separator, so both that result and an
        ' empty one mean there is no folder part.
        If pathbit = "" Or pathbit = "." & SEPCHAR Then
            'Empty or just . always implies relative folder
            pathbit = ""
            filebit = ProposedFilename
        Else
            filebit = FileOnly(ProposedFilename)
        End If

        ' Only the file part is stripped; the folder part is kept as is. So the drive colon in
        ' "C:\Out\a?b.txt" survives and the result is "C:\Out\ab.txt".
        filebit = Replace(filebit, "?", "")
        filebit = Replace(filebit, "\", "")
        filebit = Replace(filebit, "/", "")
        filebit = Replace(filebit, "*", "")
        filebit = Replace(filebit, ":", "")
        filebit = Replace(filebit, ">", "")
        filebit = Replace(filebit, "<", "")
        filebit = Replace(filebit, "|", "")
        filebit = Replace(filebit, SEPCHAR, "")
        filebit = Replace(filebit, ascii_DblQuote, "")

        If pathbit = "" Then
            StripBadFileChar = filebit
        Else
            StripBadFileChar = Path.Combine(pathbit, filebit)
        End If
    End Function

    Private Const IllegalFileChars As String = "\/:*?""<>|"

    ''' <summary>
    ''' Strips the characters that are illegal in a file name: \ / : * ? " < > |
    ''' </summary>
    Public Function RemoveIllegalChars(ByVal Filename As String) As String
        Return New String(Filename.Where(Function(c) Not IllegalFileChars.Contains(c)).ToArray)
    End Function

    ''' <summary>
    ''' The older form of RemoveIllegalChars: one replacement for each illegal character.
    ''' </summary>
    Public Function RemoveIllegalCharsOld(ByVal Filename As String) As String
        For Each c As Char In IllegalFileChars
            Filename = Filename.Replace(c.ToString, "")
        Next
        Return Filename
    End Function

    Public Sub CleanString(ByRef StringToClean As String)
        'obsolete for StripBad function. Does not fix file paths properly!
        ' Replaces " > < | \ / : * ? & , % " and "\" with a space
        Try
            StringToClean = Replace(StringToClean, "\", " ")
            StringToClean = Replace(StringToClean, SEPCHAR, " ")
            StringToClean = Replace(StringToClean, "/", " ")
            StringToClean = Replace(StringToClean, ":", " ")
            StringToClean = Replace(StringToClean, "*", " ")
            StringToClean = Replace(StringToClean, "?", " ")
            StringToClean = Replace(StringToClean, "<", " ")
            StringToClean = Replace(StringToClean, ">", " ")
            StringToClean = Replace(StringToClean, "|", " ")
            StringToClean = Replace(StringToClean, "&", " ")
            StringToClean = Replace(StringToClean, ",", " ")
            StringToClean = Replace(StringToClean, "%", " ")
            ' To handle reserved file names .. shouldn't be happening
            ' so only here to prevent a crash or possible generation of UNC path?
            If StringToClean = "PRN" Then StringToClean = "PRN1"
            If StringToClean = "CON" Then StringToClean = "CON1"
            If StringToClean = "NUL" Then StringToClean = "NUL1"
            If StringToClean = "AUX" Then StringToClean = "AUX1"
            ' Quotes are replaced last, and then surrounding spaces are trimmed, including those
            ' created by the replacements above.
            StringToClean = Replace(StringToClean, ascii_DblQuote, " ").Trim
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Function form of CleanString.
    ''' </summary>
    Public Function CleanStringF(ByVal StringToClean As String) As String
        CleanString(StringToClean)
        Return StringToClean
    End Function

    ''' <summary>
    ''' The path without its drive: "C:\Docs\a.txt" gives "\Docs\a.txt"; a path with no drive is unchanged.
    ''' </summary>
    Public Function RemoveDrive(ByVal PathWithDrive As String) As String
        If PathWithDrive.Length >= 2 AndAlso PathWithDrive(1) = ":" AndAlso Char.IsLetter(PathWithDrive(0)) Then
            Return PathWithDrive.Substring(2)
        End If
        Return PathWithDrive
    End Function

    Public Function ExtOnly(ByVal Filename As String) As String
        ' returns extention WITHOUT period since .NET adds it to GetExtension
        Dim Extension As String = ""
        Try
            ' GetExtension returns only the last extension with its dot, so "a.tar.gz" gives "gz"
            ' here.
            Extension = System.IO.Path.GetExtension(Filename)
            If Extension Is Nothing Then
                Extension = ""
            Else
                Extension = Extension.Replace(".", "")
            End If
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return Extension
    End Function

    Public Function ExtWithDot(ByVal Filename As String) As String
        ' returns extension WITH period as preferred by .NET
        Dim Extension As String = ""
        Try
            Extension = System.IO.Path.GetExtension(Filename)
            If Extension Is Nothing Then
                Extension = ""
            End If
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return Extension
    End Function

    Public Function ReadUnicodeForced(ByVal Filename As String,
                                      ByRef TextString As String) As Boolean
        ' For use when ReadAuto fails for ASCII/Unicode autodetection.
        ' or if fails for user override
        '-----------------------------------------------------------------------
        Try
            TextString = File.ReadAllText(Filename, System.Text.Encoding.UTF8)
            Return True
        Catch ex As System.Exception
            ReadUnicodeForced = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    ''' <summary>
    ''' Function form of ReadUnicodeForced: the file's text, or "" when it can't be read.
    ''' </summary>
    Public Function ReadUnicodeForcedF(ByVal Filename As String) As String
        Dim TextString As String = ""
        ReadUnicodeForced(Filename, TextString)
        Return TextString
    End Function

    Public Function ReadAsciiForced(ByVal Filename As String,
                                    ByRef TextString As String) As Boolean
        ' For use when ReadAuto fails for ASCII/Unicode autodetection.
        ' or if fails for user override
        '-----------------------------------------------------------------------
        Try
            TextString = File.ReadAllText(Filename, VB6TextEncoding)
            Return True
        Catch ex As System.Exception
            ReadAsciiForced = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Function OpenAutoFile(ByVal Filename As String) As StreamReader
        '-----------------------------------------------------------------
        ' Opens the file with the best system encoding
        ' by auto-detection, or by using system encoding
        '-----------------------------------------------------------------
        Try
            ' The caller owns the returned reader and must close it. The result is Nothing on any
            ' failure.
            If IsUnicodeFile(Filename) Then
                Return New StreamReader(Filename, System.Text.Encoding.UTF8)
            Else
                Return New StreamReader(Filename, VB6TextEncoding)
            End If
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function

    Public Function OpenAppendFile(ByVal Filename As String) As StreamWriter
        '-----------------------------------------------------------
        ' Opens a file for appending, creating it if it doesn't exist
        '-----------------------------------------------------------------
        Try
            If Not FileExists(Filename) Then
                ' A new file is created by CreateOutputFile with the same VB6TextEncoding, so both
                ' branches write the same encoding.
                Return CreateOutputFile(Filename)
            Else
                Return New StreamWriter(Filename, True, VB6TextEncoding)
            End If

        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            cLog.AddAction("Unable to open file for append: " & Filename)
            Return Nothing
        End Try
    End Function

    Public Function AppendToTextFile(ByVal Filename As String,
                           ByRef TextString As String,
                           Optional ByVal UseSystemEncoding As Boolean = False) As Boolean
        ' For compatibility with VB6 text files, set UseSystemEncoding
        '-----------------------------------------------------------------
        Try
            If UseSystemEncoding Then
                ' vbCrLf is added after TextString each time, so each call writes one line. The
                ' file is created when missing.
                IO.File.AppendAllText(Filename, TextString & vbCrLf, Text.Encoding.Default)
            Else
                IO.File.AppendAllText(Filename, TextString & vbCrLf, VB6TextEncoding)
            End If
            AppendToTextFile = True
        Catch ex As System.Exception
            AppendToTextFile = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Function

    ''' <summary>
    ''' Appends TextString and a line break to a UTF-8 file, creating it when missing.
    ''' </summary>
    Public Function AppendToUnicodeFile(ByVal Filename As String, ByVal TextString As String) As Boolean
        Try
            IO.File.AppendAllText(Filename, TextString & vbCrLf, System.Text.Encoding.UTF8)
            Return True
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    Public Function FileExistsRecursed(ByVal Folder As String, ByVal Filename As String) As Boolean
        '-----------------------------------------------------------------
        ' Purpose: Determine if passed file exists anywhere in directory tree
        ' Inputs: Folder - top folder to start with
        '         Filename - filename to find
        ' Outputs: Returns true if file found (first instance) or false
        '-----------------------------------------------------------------

        FileExistsRecursed = False

        Try
            ' Keep full path only, delete filename if given; a folder is kept whole
            Dim strFolder As String = If(System.IO.Directory.Exists(Folder), Folder, System.IO.Path.GetDirectoryName(Folder))
            If strFolder = "" Then
                strFolder = "." & SEPCHAR()
            End If
            ' Filename may hold wildcards. A single subfolder that cannot be read makes GetFiles
            ' throw, and the result is then False.
            Dim intFilesFound As Integer = System.IO.Directory.GetFiles(strFolder, Filename, SearchOption.AllDirectories).Length
            If intFilesFound > 0 Then
                FileExistsRecursed = True
            Else
                FileExistsRecursed = False
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Function

    Public Function WriteUnicodeForced(ByVal Filename As String,
                                       ByVal TextString As String) As Boolean
        ' For use when WriteTextFunction fails for unicode.
        '-----------------------------------------------------------------------
        Try
            'Any old file is erased
            Try
                EraseFile(Filename)
            Catch ex As System.Exception
            End Try

            ' Encoding.UTF8 writes the EF BB BF byte order mark first, which is what IsUnicodeFile
            ' looks for when the file is read back.
            System.IO.File.WriteAllText(Filename, TextString, System.Text.Encoding.UTF8)
            Return True
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        WriteUnicodeForced = False
    End Function

    Public Function OpenOutputStream(ByVal Filename As String) As StreamWriter
        OpenOutputStream = CreateOutputFile(Filename)
    End Function

    Public Function CloseFile(ByVal AnyFileStreamObject As System.IO.Stream) As Boolean
        Try
            AnyFileStreamObject.Close()
            CloseFile = True
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            CloseFile = False
        End Try
    End Function

    Function CreateOutputFile(ByVal Filename As String) As StreamWriter
        Try
            ' False makes the StreamWriter overwrite an existing file rather than append to it.
            Dim mStream As New StreamWriter(Filename, False, VB6TextEncoding)
            Return mStream
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try

    End Function

    Function CreateOutputUnicodeFile(ByVal Filename As String) As StreamWriter
        Try
            ' A StreamWriter created without an encoding writes UTF-8 with no byte order mark, so
            ' IsUnicodeFile returns False for files made here.
            Dim mStream As New StreamWriter(Filename, False)
            Return mStream
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    Public Function EraseFolder(ByVal Foldername As String, Optional ByVal Recursive As Boolean = False) As Boolean
        '-----------------------------------------------------------------
        ' Purpose: Delete the passed folder, but only if empty (unless Recursive is set)
        ' Inputs: Foldername - folder to DELETE if empty
        '               Opttional: If Recursive if true, delete EVERYTHING!!
        ' Outputs: Returns true if ok to delete empty folder
        '-----------------------------------------------------------------

        Try
            If Recursive Then
                ' A recursive delete removes every file and subfolder without any confirmation.
                IO.Directory.Delete(Foldername, Recursive)
                EraseFolder = True
            Else
                Try
                    ' Without Recursive, Directory.Delete throws for a folder that is not empty.
                    ' That is logged and the result is False.
                    IO.Directory.Delete(Foldername, Recursive)
                    EraseFolder = True
                Catch ex As System.Exception
                    Throw ex
                End Try
            End If
        Catch ex As System.Exception
            ' Windows prevents deletion of "root" folders
            If Recursive Then
                cLog.AddAction("Unable to recursive delete folder " & Foldername)
            Else
                cLog.AddAction("Unable to delete folder " & Foldername)
            End If
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            EraseFolder = False
        End Try
    End Function

    Public Function LinesInFile(ByVal Filename As String) As Long
        '-----------------------------------------------------------------------
        ' Purpose: Opens file and reads how many lines found in file.
        ' Inputs: Filename
        ' Output: Number of lines found (0 or valid number)
        '-----------------------------------------------------------------------
        Try
            Dim intRetVal As Long = 0
            ' A missing file returns 0. A last line without a line break is still counted as one
            ' line.
            If FileExists(Filename) = False Then Exit Function
            Dim intNumOfLines As Long
            Dim sr As StreamReader = OpenAutoFile(Filename)
            Try
                While sr.EndOfStream = False
                    sr.ReadLine()
                    intNumOfLines = intNumOfLines + 1
                End While
                intRetVal = intNumOfLines
            Catch ex As System.Exception
                'print an error
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Finally
                sr.Close()
            End Try
            Return intRetVal
        Catch ex As System.Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Function TextFileIntoCollection(ByVal Filename As String,
                                      ByVal WithKey As String) As clsCollection(Of String)
        'Reads the passed text file into a collection
        'INPUTS:  Filename = name of ascii text file to load
        ' OUTPUTS: returns the non-blank lines of the file
        Dim cCol As New clsCollection(Of String)
        Dim strArr() As String
        Dim i As Long
        Dim TextString As String = ""
        LoadTextFile(Filename, TextString)
        strArr = cText.TextStringToArray(TextString)
        For i = 0 To strArr.Length - 1
            If strArr(i).Trim <> "" Then
                If WithKey Then
                    If Not cCol.Contains(strArr(i)) Then
                        cCol.Add(strArr(i), strArr(i))
                    End If
                Else
                    cCol.Add(strArr(i))
                End If
            End If
        Next
        Return cCol
    End Function

    Public Sub WriteCollectionToFile(ByVal Filename As String,
                                     ByVal cCol As clsCollection(Of String))
        '-----------------------------------------------------------
        'Purpose: Write contents of cCol into the file using newline characters
        'Inputs: Filename = file name to create
        '        cCol = collection of strings to write out
        '-----------------------------------------------------------
        Dim [cStr] As New Text.StringBuilder
        Try
            For Each Entry As String In cCol
                ' AppendLine ends every entry, including the last, with Environment.NewLine.
                [cStr].AppendLine(Entry)
            Next
            ' Written through the default WriteTextFile, so the text is ASCII. The result is
            ' ignored, and a failure is only logged inside WriteTextFile.
            WriteTextFile(Filename, [cStr].ToString)
        Catch
            'Shouldn't encounter errors here
        End Try

    End Sub

    Public Sub WriteCollectionToUnicodeFile(ByVal Filename As String,
                                            ByVal cCol As clsCollection(Of String))
        '-----------------------------------------------------------
        'Purpose: Write contents of cCol into the file using newline characters
        'Inputs: Filename = file name to create
        '        cCol = collection of strings to write out
        'Outputs: none
        '-----------------------------------------------------------
        Dim [cStr] As New Text.StringBuilder
        Try
            For Each Entry As String In cCol
                [cStr].AppendLine(Entry)
            Next
            ' The result is ignored, and a failure is only logged inside WriteUnicodeForced.
            WriteUnicodeForced(Filename, [cStr].ToString)
        Catch
            'Shouldn't encounter errors here
        End Try

    End Sub

End Class
End Namespace
