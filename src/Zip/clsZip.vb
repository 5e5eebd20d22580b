' Collects files to be zipped as entries and writes them into one archive when MakeZipFile is
' called. Each entry pairs a source path with an optional root folder that is cut from its name
' inside the archive. Entries come from folder scans, relative-path lists or single files, and
' they can be filtered by name prefix and extension before writing. Writing updates an existing
' archive in place, replacing entries with the same name, or creates a new one, and it reports
' progress for each entry.
#Region "IMPORTS"


Imports System.IO
Imports System.IO.Compression
Imports LibLorbeto.Globals

#End Region
Namespace LibLorbeto.Zip
Public Class clsZip

#Region "EVENTS"


    Public Event ZipProgress(ByVal Current As Integer, ByVal TotalToZip As Integer)

    Public Event Message(ByVal Statusstring As String)


#End Region

#Region "Classes"

    ''' <summary>
    ''' Holds one file queued for zipping and works out its name inside the archive.
    ''' </summary>
    Private Class clsEntry

        Public Filename As String
        Public FileWithPath As String
        Private mvarRootFolder As String
        Public Property Rootfolder() As String
            Get
                Return mvarRootFolder
            End Get
            Set(ByVal value As String)
                ' The drive is removed so the root compares against paths that ZipEntryName also
                ' strips of their drive. An empty root stays empty.
                mvarRootFolder = cFile.RemoveDrive(value)
                If mvarRootFolder.Length > 0 Then
                    mvarRootFolder = cFile.AddSlashIfMissing(mvarRootFolder)
                End If
            End Set
        End Property

        Public Function ZipEntryName() As String

            If Rootfolder.Length = 0 Then
                Return cFile.RemoveDrive(FileWithPath)
            Else
                ' Replace removes every occurrence of the root text, not only a leading one, and
                ' it is case-sensitive.
                Return cFile.RemoveDrive(FileWithPath).Replace(Rootfolder, "")
            End If


        End Function

    End Class

#End Region

#Region "VARIABLES"

    Private mvarEntries As New clsCollection(Of clsEntry)
    Private mvarZipfilename As String

#End Region


#Region "CONSTRUCTOR"

    Public Sub New(ByVal ZipFile As String)
        ' Goes through the property, which stores the name without checks; an empty name makes
        ' MakeZipFile return False.
        ZipFilename = ZipFile
    End Sub

#End Region

#Region "PUBLIC FUNCTIONS"

    Public Sub Setup()

        mvarEntries.Clear()
        ' After Setup, ZipFilename must be set again before MakeZipFile can write.
        mvarZipfilename = ""

    End Sub

    Public Sub AddEntries(ByVal SourceFolder As String, ByVal ValidExtensions As String, ByVal ZipRoot As String, ByVal Recursed As Boolean)

        Dim FileArray As New clsCollection(Of String)
        Dim FileName As String
        Dim NewEntry As clsEntry
        Dim i As Integer

        If Recursed Then
            ' Both fillers write into FileArray. Path.Combine below returns the file name
            ' unchanged when it is rooted, so both relative and full names give a path.
            cFile.FillFilesRecursed(SourceFolder, ValidExtensions, FileArray)
        Else
            cFile.FillFiles(SourceFolder, ValidExtensions, FileArray)
        End If

        For i = FileArray.FirstIndex To FileArray.LastIndex

            FileName = FileArray(i)

            NewEntry = New clsEntry With {.Filename = cFile.FileOnly(FileName),
                                          .FileWithPath = System.IO.Path.Combine(SourceFolder, FileName),
                                          .Rootfolder = ZipRoot}

            ' Unlike AddEntry, this does not check that the file exists; ZipFiles skips missing
            ' files when writing.
            mvarEntries.Add(NewEntry)

        Next

    End Sub

    Public Sub AddEntries(ByVal SourceFolder As String, ByVal ValidExtensions As String, ByVal Recursed As Boolean)

        AddEntries(SourceFolder, ValidExtensions, "", Recursed)

    End Sub

    Public Sub AddEntriesRelativePaths(ByVal Basefolder As String, ByVal colFilesWithRelativePaths As clsCollection(Of String), ByVal ZipRoot As String)

        For i As Integer = colFilesWithRelativePaths.FirstIndex To colFilesWithRelativePaths.LastIndex

            Dim RelativePath As String = colFilesWithRelativePaths.Item(i)

            ' Each relative name is joined to Basefolder, and AddEntry then drops any file that
            ' does not exist.
            RelativePath = IO.Path.Combine(Basefolder, RelativePath)

            AddEntry(RelativePath, ZipRoot)

        Next

    End Sub


    Public Sub RemoveMatchingEntries(ByVal StartsWith As String, ByVal WithExtension As String)

        ' Lowercasing both filters and each name makes the matching case-insensitive.
        StartsWith = StartsWith.ToLower : WithExtension = WithExtension.ToLower

        ' Walking backward keeps the indices of unvisited entries stable while items are removed.
        For i As Integer = Me.mvarEntries.Count To 1 Step -1

            Dim Filename As String = mvarEntries.Item(i).FileWithPath
            Dim Match1 As Boolean
            Dim Match2 As Boolean

            'test filename for startswith
            If StartsWith = "" Or cFile.FileOnly(Filename).ToLower.StartsWith(StartsWith) Then
                Match1 = True
            Else
                Match1 = False
            End If

            ' An empty filter matches everything, so when both filters are empty every entry is
            ' removed. For example, StartsWith "tmp" with no extension removes every entry whose
            ' file name begins with "tmp".
            If WithExtension = "" Or cFile.ExtOnly(Filename).ToLower = WithExtension Then
                Match2 = True
            Else
                Match2 = False
            End If


            If Match1 And Match2 Then
                'remove from collection
                Me.mvarEntries.Remove(i)
            End If

        Next

    End Sub

    Public Sub AddEntry(ByVal FileWithPath As String)

        AddEntry(FileWithPath, "")

    End Sub


    Public Sub AddEntry(ByVal FileWithPath As String, ByVal ZipRoot As String)

        'Adds a single entry

        Dim NewEntry As clsEntry

        ' Null or missing files are ignored without error, so the caller gets no sign that nothing
        ' was queued.
        If (Not FileWithPath Is Nothing) AndAlso cFile.FileExists(FileWithPath) Then

            NewEntry = New clsEntry With {.Filename = cFile.FileOnly(FileWithPath),
                                          .FileWithPath = FileWithPath,
                                          .Rootfolder = ZipRoot}

            mvarEntries.Add(NewEntry)
        End If

    End Sub

    Public Function MakeZipFile() As Boolean

        'Saves the zip file to the filename specified in the class instance.

        If mvarZipfilename = "" Then
            Return False
        End If

        Try

            Dim success As Boolean

            cFile.MkMissingDir(cFile.PathOnly(mvarZipfilename))

            success = ZipFiles()

            Return success

        Catch ex As Exception
            Throw ex
        End Try


    End Function

    Public Property ZipFilename() As String
        Get
            Return mvarZipfilename
        End Get
        Set(ByVal value As String)
            mvarZipfilename = value
        End Set
    End Property


#End Region


    Private Function ZipFiles() As Boolean

        Dim success As Boolean = False
        Dim Total As Integer = mvarEntries.Count
        Dim ZipMode As ZipArchiveMode

        Try

            ' An existing archive is opened for update so that its other entries are kept.
            If cFile.FileExists(mvarZipfilename) Then
                ZipMode = ZipArchiveMode.Update
            Else
                ZipMode = ZipArchiveMode.Create
            End If

            'Update mode replaces files that already exist
            Using zip As ZipArchive = ZipFile.Open(mvarZipfilename, ZipMode)

                For i As Integer = Me.mvarEntries.FirstIndex To Me.mvarEntries.LastIndex

                    Dim cEntry As clsEntry = mvarEntries(i)

                    If cFile.FileExists(cEntry.FileWithPath) Then

                        Try

                            If ZipMode = ZipArchiveMode.Update Then

                                ' Entries are matched by exact, case-sensitive FullName. The old
                                ' entry is deleted so that CreateEntryFromFile does not leave two
                                ' entries with the same name.
                                Dim QueryzipEntry = From F In zip.Entries
                                                    Where F.FullName = cEntry.ZipEntryName
                                                    Select F

                                Dim zE As ZipArchiveEntry = QueryzipEntry.FirstOrDefault

                                If zE IsNot Nothing Then zE.Delete()

                            End If

                            zip.CreateEntryFromFile(cEntry.FileWithPath, cEntry.ZipEntryName, CompressionLevel.Optimal)

                        Catch ex As Exception
                            Throw ex
                        End Try

                    End If

                    ' Raised for every queued entry, including skipped missing files, with i as
                    ' the collection index and Total as the entry count.
                    RaiseEvent ZipProgress(i, Total)

                Next

            End Using

            ' The archive's changes are completed when the Using block disposes it, which happens
            ' before True is returned.
            Return True


        Catch ex As Exception
            ZipFiles = False
            Throw ex
        End Try


    End Function


End Class
End Namespace
