' Reads a zip archive's entry list when constructed, then extracts chosen entries or the whole
' archive to a folder using System.IO.Compression. Construction runs Init and LoadFileList once to
' fill two parallel collections, the entries and their full names, and to sum compressed sizes.
' Each later extraction reopens the file, so the cached entries serve for names and counts.
' ProcessFile and ExtractAll pass each entry name through EntryTargetPath before writing. The
' Boolean methods return True or throw, never False.
Imports System.IO.Compression
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class clsUnZip

    Const ZIP_SKIP As Integer = 0
    Const ZIP_TEST As Integer = 1
    Const ZIP_EXTRACT As Integer = 2

    Private mDllVersion As Integer
    Private mZipFiles As New clsCollection(Of ZipArchiveEntry)
    Private mFileNames As New clsCollection(Of String)
    Private mZipFile As String = ""
    Private mPassword As String = ""
    Private mTotalArchiveSize As Long
    Private mTotalPackedSize As Long

    Public Event OnUnpack(ByVal r As ZipArchiveEntry)
    Public Shared Event Unpacking(ByVal fTotalSize As Long, ByVal fUnpackedSize As Long)

    ''' <summary>
    ''' Loading happens in the constructor, so a missing or unreadable archive throws from New.
    ''' </summary>
    Public Sub New(ZipFile As String)
        mZipFile = ZipFile
        Call Init()
    End Sub

    Public Sub New(ZipFile As String, Password As String)
        mZipFile = ZipFile
        mPassword = Password
        Call Init()
    End Sub

    Public ReadOnly Property ZipFiles As clsCollection(Of ZipArchiveEntry)
        Get
            Return mZipFiles
        End Get
    End Property
    ''' <summary>
    ''' Holds each entry's FullName exactly as stored in the archive, in the same order as ZipFiles,
    ''' so index n in both refers to the same entry; these are the names UnPack looks up.
    ''' </summary>
    Public ReadOnly Property FileNamesWithForwardSlashes As clsCollection(Of String)
        Get
            Return mFileNames
        End Get
    End Property

    Public ReadOnly Property FileCount As Integer
        Get
            Return mZipFiles.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the same count as FileCount.
    ''' </summary>
    Public ReadOnly Property ZipTotalFiles As Integer
        Get
            Return mZipFiles.Count
        End Get
    End Property

    ''' <summary>
    ''' Sum of CompressedLength over all entries, computed once in Init; for entries of 100 and 250
    ''' compressed bytes it is 350.
    ''' </summary>
    Public ReadOnly Property TotalArchiveSize As Long
        Get
            Return mTotalArchiveSize
        End Get
    End Property

    Public Function UnPack(ByVal fName As String, ByVal fDest As String) As Boolean
        Return ExtractFile(New String() {fName}, fDest)
    End Function

    Public Function UnPack(ByVal fName() As String, ByVal fDest As String) As Boolean
        Return ExtractFile(fName, fDest)
    End Function

    Public Function UnPackAll(ByVal fDest As String) As Boolean
        Return ExtractAll(fDest)
    End Function

    Public Function TestArchive(ByVal fName As String) As Boolean
        Return TestFile(New String() {fName})
    End Function

    Public Function TestArchive(ByVal fName() As String) As Boolean
        Return TestFile(fName)
    End Function

    Public Function TestAll() As Boolean
        Return TestAllFiles()
    End Function

    Public Function Filename(ByVal Index As Integer) As String
        Return ZipFiles.Item(Index).FullName
    End Function

    ''' <summary>
    ''' Both collections are cleared first so they hold only the entries of mZipFile, and the size
    ''' total is summed only after LoadFileList has filled mZipFiles.
    ''' </summary>
    Private Sub Init()
        mZipFiles.Clear()
        mFileNames.Clear()
        Call LoadFileList()

        mTotalArchiveSize = 0
        For Each ze As ZipArchiveEntry In mZipFiles
            mTotalArchiveSize += ze.CompressedLength
        Next
    End Sub

    ''' <summary>
    ''' FileShare.Read lets other readers keep the archive open meanwhile. If ZipArchive can't read
    ''' the stream, the stream is closed before the error is rethrown.
    ''' </summary>
    Private Sub LoadFileList()
        Dim zipin As ZipArchive
        Dim entry As ZipArchiveEntry
        Dim fs As IO.Stream

        Try
            fs = IO.File.Open(mZipFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Catch ex As Exception
            Throw ex
        End Try

        Try
            zipin = New ZipArchive(fs, ZipArchiveMode.Read)
        Catch ex As Exception
            fs.Close()
            Throw ex
        End Try

        ' Any non-empty password throws here, after the archive has already opened, which is then
        ' closed. So the password constructor only works with "".
        If mPassword <> "" Then
            fs.Close()
            Throw New Exception("Encryption in zipfiles not supported")
        End If

        ' Entries and names are added in the same loop, keeping the two collections aligned by
        ' index.
        For Each entry In zipin.Entries
            mZipFiles.Add(entry, Nothing, Nothing, Nothing)
            mFileNames.Add(entry.FullName, Nothing, Nothing, Nothing)
        Next
        fs.Close()
    End Sub

    Private Function ExtractFile(ByVal strFile() As String, ByVal szDest As String) As Boolean
        Return ProcessFile(strFile, szDest, ZIP_EXTRACT)
    End Function

    Private Function TestFile(ByVal strFile() As String) As Boolean
        Return ProcessFile(strFile, "", ZIP_TEST)
    End Function

    ''' <summary>
    ''' Opens its own stream on the archive; the Finally closes it after success or after any
    ''' exception inside the Try.
    ''' </summary>
    Private Function ProcessFile(ByVal strFile() As String, ByVal strDest As String, ByVal ZIPMode As Integer) As Boolean
        Dim ix As Integer
        Dim fs As IO.Stream
        Dim zipin As ZipArchive

        fs = IO.File.Open(mZipFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        zipin = New ZipArchive(fs, ZipArchiveMode.Read)

        Try
            If ZIPMode = ZIP_EXTRACT Then

                'need to enumerate all files in zip, but only extract the matching rquired files
                For ix = 0 To strFile.Length - 1
                    ' Empty names are skipped. A name is looked up exactly as stored, so a name
                    ' not in the archive leaves entry as Nothing and reading FullName throws,
                    ' ending the whole call; files already written stay on disk.
                    If strFile(ix) <> "" Then
                        Try
                            Dim entry As ZipArchiveEntry = zipin.GetEntry(strFile(ix))
                            ' The target is resolved and checked before its folder is created, so
                            ' a rejected name creates nothing; ExtractToFile then overwrites any
                            ' existing file.
                            Dim newFile = EntryTargetPath(strDest, entry.FullName)
                            cFile.MkMissingDir(cFile.PathOnly(newFile))
                            entry.ExtractToFile(newFile, True)
                        Catch ex As Exception
                            Throw ex

                        End Try
                    End If
                Next


            ElseIf ZIPMode = ZIP_TEST Then

                throw new Exception("Testing files within zip not yet supported.")

            End If

            Return True

        Catch ex As Exception
            Throw ex
        Finally
            fs.Close()
        End Try
    End Function


    ''' <summary>
    ''' Extracts entries in archive order; the first failure stops the loop and rethrows after
    ''' closing the stream, leaving earlier files in place.
    ''' </summary>
    Private Function ExtractAll(ByVal strDest As String) As Boolean
        Dim zipin As ZipArchive
        Dim entry As ZipArchiveEntry
        Dim fs As IO.Stream
        Dim ff As String

        fs = IO.File.Open(mZipFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        zipin = New ZipArchive(fs, ZipArchiveMode.Read)

        Try
            For Each entry In zipin.Entries
                Try
                    ff = EntryTargetPath(strDest, entry.FullName)
                    cFile.MkMissingDir(cFile.PathOnly(ff))
                    ' A folder entry ("docs/") has no name and only needs its folder.
                    If entry.Name <> "" Then entry.ExtractToFile(ff, True)
                Catch ex As Exception
                    Throw

                End Try
            Next

            fs.Close()
            Return True

        Catch ex As Exception
            fs.Close()
            Throw

        End Try
    End Function

    Private Function TestAllFiles() As Boolean
        Return ProcessAll("", ZIP_TEST)
    End Function

    ''' <summary>
    ''' Resolves entryName against the destination, or against the current directory when strDest is
    ''' empty, and requires the result to stay inside it. With strDest C:\out, entry sub/a.txt
    ''' becomes C:\out\sub\a.txt and passes, while ../a.txt becomes C:\a.txt and throws. The
    ''' separator appended to prefix stops C:\outside from matching C:\out, and the comparison
    ''' ignores case.
    ''' </summary>
    Private Shared Function EntryTargetPath(ByVal strDest As String, ByVal entryName As String) As String
        Dim baseDir As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(strDest), ".", strDest))
        Dim target As String = IO.Path.GetFullPath(IO.Path.Combine(baseDir, entryName))
        Dim prefix As String = baseDir.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar

        If Not target.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
            Throw New IO.IOException("Zip entry resolves outside the destination folder: " & entryName)
        End If

        Return target
    End Function

    Private Function ProcessAll(ByVal strDest As String, ByVal ZIPMode As Integer) As Boolean

        Dim zipin As ZipArchive
        Dim fs As IO.Stream

        fs = IO.File.Open(mZipFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        zipin = New ZipArchive(fs, ZipArchiveMode.Read)

        If ZIPMode = ZIP_EXTRACT Then
            zipin.ExtractToDirectory(strDest)
            Return True
        Else
            throw new Exception("Testing files within zip not yet supported.")
        End If

    End Function

End Class
End Namespace
