' Builds or updates a zip archive from files on disk. Files are first collected as clsEntry
' records, each holding a source path and a root folder that is cut from that path to form the
' name inside the archive; RemoveMatchingEntries can prune the list. MakeZipFile then writes each
' collected file that still exists, replacing entries of the same name when the archive already
' exists, and raises ZipProgress once per record.
Imports System.IO
Imports System.IO.Compression
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class clsZip
    Private mvarEntries As New clsCollection(Of clsEntry)
    Private mvarZipfilename As String
    Public Event ZipProgress(ByVal Current As Integer, ByVal TotalToZip As Integer)
    Public Event Message(ByVal Statusstring As String)
    ''' <summary>
    ''' After Setup the filename is empty, so MakeZipFile returns False until ZipFilename is set
    ''' again.
    ''' </summary>
    Public Sub Setup()
        mvarEntries.Clear()
        mvarZipfilename = ""
    End Sub
    Public Sub New(ByVal ZipFile As String)
        ZipFilename = ZipFile
    End Sub

    ''' <summary>
    ''' Unlike AddEntry, these records are added without checking that the file exists; missing ones
    ''' are only skipped when the zip is written.
    ''' </summary>
    Public Sub AddEntries(ByVal SourceFolder As String, ByVal ValidExtensions As String, ByVal ZipRoot As String, ByVal Recursed As Boolean)
        Dim ff As New clsCollection(Of String)

        If Recursed = True Then
            cFile.FillFilesRecursed(SourceFolder, ValidExtensions, ff)
        Else
            cFile.FillFiles(SourceFolder, ValidExtensions, ff)
        End If

        For Each s As String In ff
            Dim te As New clsEntry
            te.Filename = cFile.FileOnly(s)
            te.FileWithPath = Path.Combine(SourceFolder, s)
            te.Rootfolder = ZipRoot
            mvarEntries.Add(te, Nothing, Nothing, Nothing)
        Next
    End Sub

    Public Sub AddEntries(ByVal SourceFolder As String, ByVal ValidExtensions As String, ByVal Recursed As Boolean)
        AddEntries(SourceFolder, ValidExtensions, "", Recursed)

    End Sub

    ''' <summary>
    ''' Each combined path goes through AddEntry, so a path naming no existing file is dropped
    ''' without error.
    ''' </summary>
    Public Sub AddEntriesRelativePaths(ByVal Basefolder As String, ByVal colFilesWithRelativePaths As clsCollection(Of String), ByVal ZipRoot As String)
        For Each s As String In colFilesWithRelativePaths
            s = Path.Combine(Basefolder, s)
            AddEntry(s, ZipRoot)
        Next
    End Sub
    ''' <summary>
    ''' Both criteria are compared as lowercase text, so matching ignores case. An empty criterion
    ''' matches every entry, so two empty strings clear the list, and an entry is removed only when
    ''' both criteria match.
    ''' </summary>
    Public Sub RemoveMatchingEntries(ByVal StartsWith As String, ByVal WithExtension As String)
        Dim ix As Integer
        Dim s As String
        Dim sw As Boolean
        Dim we As Boolean

        StartsWith = StartsWith.ToLower
        WithExtension = WithExtension.ToLower

        ' Walks from Count down to 1 so a removal only shifts records already visited.
        For ix = mvarEntries.Count To 1 Step -1
            s = mvarEntries(ix).FileWithPath

            If StartsWith = "" Or cFile.FileOnly(s).ToLower.StartsWith(StartsWith) Then
                sw = True
            Else
                sw = False
            End If

            If WithExtension = "" Or cFile.ExtOnly(s).ToLower = WithExtension Then
                we = True
            Else
                we = False
            End If

            If sw And we Then mvarEntries.Remove(ix)
        Next
    End Sub

    Public Sub AddEntry(ByVal FileWithPath As String)
        AddEntry(FileWithPath, "")

    End Sub

    ''' <summary>
    ''' A Nothing path, or one naming no existing file, is ignored without error.
    ''' </summary>
    Public Sub AddEntry(ByVal FileWithPath As String, ByVal ZipRoot As String)
        If FileWithPath IsNot Nothing AndAlso cFile.FileExists(FileWithPath) Then
            Dim te As New clsEntry
            te.Filename = cFile.FileOnly(FileWithPath)
            te.FileWithPath = FileWithPath
            te.Rootfolder = ZipRoot
            mvarEntries.Add(te, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when no zip filename is set; otherwise it creates the zip's folder if
    ''' needed and returns True or throws.
    ''' </summary>
    Public Function MakeZipFile() As Boolean
        If mvarZipfilename = "" Then Return False

        Try
            cFile.MkMissingDir(cFile.PathOnly(mvarZipfilename))
            Return ZipFiles()

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    Private Class clsEntry
        Public Filename As String
        Public FileWithPath As String

        Private mvarRootFolder As String

        ''' <summary>
        ''' The setter strips the drive and gives a non-empty value a trailing slash, putting the
        ''' root in the same drive-less form that ZipEntryName makes from FileWithPath.
        ''' </summary>
        Public Property Rootfolder() As String
            Get
                Return mvarRootFolder
            End Get
            Set(value As String)
                mvarRootFolder = cFile.RemoveDrive(value)
                If mvarRootFolder.Length > 0 Then
                    mvarRootFolder = cFile.AddSlashIfMissing(mvarRootFolder)
                End If
            End Set
        End Property

        Public Function ZipEntryName() As String
            Dim s As String

            ' An empty root needs its own branch because String.Replace rejects an empty search
            ' string.
            If Rootfolder.Length = 0 Then
                s = cFile.RemoveDrive(FileWithPath)
            Else
                ' Replace drops each occurrence of the root text from the drive-less path, leaving
                ' the part below the root as the entry name.
                s = cFile.RemoveDrive(FileWithPath).Replace(Rootfolder, "")
            End If

            Return s
        End Function
    End Class

    Public Property ZipFilename() As String
        Get
            ZipFilename = mvarZipfilename
        End Get
        Set(ByVal value As String)
            mvarZipfilename = value
        End Set
    End Property

    Private Function ZipFiles() As Boolean
        Dim ok As Boolean = False
        Dim i As Integer
        Dim TotalItems As Integer = mvarEntries.Count

        Try
            Dim ZipMode As ZipArchiveMode

            ' An existing file is opened in Update mode so its other entries are kept; otherwise a
            ' new archive is created.
            If cFile.FileExists(mvarZipfilename) Then
                ZipMode = ZipArchiveMode.Update
            Else
                ZipMode = ZipArchiveMode.Create
            End If

            ' Disposing the archive at End Using is what writes it to disk.
            Using zip = ZipFile.Open(mvarZipfilename, ZipMode)
                For Each e As clsEntry In mvarEntries
                    i += 1

                    If cFile.FileExists(e.FileWithPath) Then
                        Try
                            'in update mode, so zip class will add, or update, as needed
                            If ZipMode = ZipArchiveMode.Update Then
                                ' In Update mode an entry with the same name is deleted first, so
                                ' adding a file again replaces it rather than adding a second
                                ' entry of that name.
                                Dim zae As ZipArchiveEntry = (From f As ZipArchiveEntry In zip.Entries Where f.FullName = e.ZipEntryName Select f).FirstOrDefault
                                If zae IsNot Nothing Then zae.Delete()
                            End If

                            zip.CreateEntryFromFile(e.FileWithPath, e.ZipEntryName, CompressionLevel.Optimal)

                        Catch ex As Exception
                            Throw ex
                        End Try
                    End If

                    ' Raised for every record, including skipped missing files, so Current always
                    ' reaches TotalItems; with three records and the second missing it reports
                    ' 1/3, 2/3 and 3/3.
                    RaiseEvent ZipProgress(i, TotalItems)

                Next

            End Using

            Return True

        Catch ex As Exception
            Throw ex

        End Try

    End Function

End Class
End Namespace
