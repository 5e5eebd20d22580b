' Reads a zip archive's entry list when the object is built and extracts chosen entries or all of
' them on request. The constructors run Init, which calls LoadFileList to cache every entry and
' its full name and then sums compressed sizes. Each extraction reopens the file. UnPack goes
' through ExtractFile and ProcessFile, and UnPackAll goes through ExtractAll. Both pass every
' entry name through EntryPathInDest, so no file is written outside the destination folder. The
' test methods end in an exception saying testing is not supported, and a non-empty password makes
' construction throw.
Option Strict On
Imports System.IO.Compression
Imports LibLorbeto.Globals

Namespace LibLorbeto.Zip
    Public Class clsUnZip
        Private mDllVersion As Integer
        Public Event OnUnpack(r As ZipArchiveEntry)
        Public Shared Event Unpacking(fTotalSize As Long, fUnpackedSize As Long)

        ''' <summary>
        ''' Filled in the same loop as mFileNames, so the same position in both lists refers to the
        ''' same entry. The extraction methods reopen the file rather than reading content through
        ''' these cached entries.
        ''' </summary>
        Private mZipFiles As New clsCollection(Of ZipArchiveEntry)
        Private mFileNames As New clsCollection(Of String)

        Private mZipFile As String = ""
        Private mPassword As String = ""
        ''' <summary>
        ''' Sum of CompressedLength over all cached entries, set in Init; entries of 120 and 380
        ''' compressed bytes give 500.
        ''' </summary>
        Private mTotalArchiveSize As Long
        Private mTotalPackedSize As Long
        '
        Const ZIP_SKIP As Integer = 0
        Const ZIP_Test As Integer = 1
        Const ZIP_Extract As Integer = 2

        'constructor with only filename
        Public Sub New(ZipFile As String)
            mZipFile = ZipFile
            ' Loading happens here, so a missing file, a non-zip file or a password makes the
            ' constructor throw.
            Init()
        End Sub

        'constructor with filename and password
        Public Sub New(ZipFile As String, Password As String)
            mZipFile = ZipFile
            mPassword = Password
            Init()
        End Sub

        'property
        Public ReadOnly Property ZipFiles() As clsCollection(Of ZipArchiveEntry)
            Get
                Return mZipFiles
            End Get
        End Property


        ''' <summary>
        ''' Entry FullName strings as stored in the archive, in the same order as ZipFiles.
        ''' </summary>
        Public ReadOnly Property FileNamesWithForwardSlashes() As clsCollection(Of String)
            Get
                Return mFileNames
            End Get
        End Property


        ''' <summary>
        ''' Counts every cached entry, folder entries included; ZipTotalFiles returns the same
        ''' number.
        ''' </summary>
        Public ReadOnly Property FileCount() As Integer
            Get
                Return mZipFiles.Count
            End Get
        End Property

        Public ReadOnly Property ZipTotalFiles() As Integer
            Get
                Return mZipFiles.Count
            End Get
        End Property

        Public ReadOnly Property TotalArchiveSize() As Long
            Get
                Return mTotalArchiveSize
            End Get
        End Property

        ''' <summary>
        ''' Wraps the single name in a one-element array so it follows the same path as the list
        ''' overload.
        ''' </summary>
        Public Function UnPack(fName As String, fDest As String) As Boolean
            'unpack one filename
            Dim sOne(0) As String
            sOne(0) = fName


            Return ExtractFile(sOne, fDest)


        End Function

        Public Function UnPack(fName() As String, fDest As String) As Boolean
            'unpack list of filenames
            Return ExtractFile(fName, fDest)
        End Function

        Public Function UnPackAll(fDest As String) As Boolean
            'unpack all files
            Return ExtractAll(fDest)
        End Function


        Public Function TestArchive(fName As String) As Boolean
            Dim sOne(0) As String
            sOne(0) = fName
            Return TestFile(sOne)
        End Function
        Public Function TestArchive(fName() As String) As Boolean
            'test list of filenames
            Return TestFile(fName)
        End Function

        Public Function TestAll() As Boolean
            'test all files
            Return TestAllFiles()
        End Function


        ''' <summary>
        ''' Index goes straight to clsCollection.Item, so that collection's indexing base applies
        ''' here.
        ''' </summary>
        Public Function Filename(Index As Integer) As String
            Dim strReturn As String
            strReturn = mZipFiles.Item(Index).FullName
            Return strReturn

        End Function

        Private Sub Init()
            Dim af As ZipArchiveEntry
            ' Both lists are emptied before loading, so calling Init again rebuilds them instead
            ' of appending duplicates.
            mZipFiles.Clear()
            mFileNames.Clear()
            LoadFileList()
            mTotalArchiveSize = 0
            For Each af In mZipFiles
                mTotalArchiveSize += af.CompressedLength

            Next
        End Sub

        Private Sub LoadFileList()
            Dim zipIn As ZipArchive
            Dim x As ZipArchiveEntry
            Dim fs As System.IO.FileStream

            Try
                ' Read access with FileShare.Read lets other readers keep the file open while the
                ' list is loaded.
                fs = IO.File.Open(mZipFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Catch ex As Exception
                'can't open the file
                Throw ex
            End Try
            'open the zip archive
            Try
                zipIn = New ZipArchive(fs, ZipArchiveMode.Read)
            Catch ex As Exception
                fs.Close()
                Throw ex
            End Try
            'see if we can open the file
            If mPassword <> "" Then
                'can't deal with passwords yet so abort
                fs.Close()
                Throw New Exception("Encryption in zipfiles not supported")
            End If
            'list all the files
            For Each x In zipIn.Entries
                mZipFiles.Add(x, "", Nothing, Nothing)
                mFileNames.Add(x.FullName, "", Nothing, Nothing)
            Next
            fs.Close()
        End Sub

        Private Function ExtractFile(strFile As String(), szDest As String) As Boolean
            Return ProcessFile(strFile, szDest, ZIP_Extract)
        End Function
        Private Function TestFile(strFile As String()) As Boolean
            Return ProcessFile(strFile, "", ZIP_Test)
        End Function

        Private Function ProcessFile(strFile As String(), strDest As String, ZIPMode As Integer) As Boolean
            Dim X As Integer
            Dim zipIn As ZipArchive
            ' Each call opens its own stream and archive, and the Finally block closes the stream
            ' whether extraction succeeds or throws.
            Dim fs As System.IO.FileStream = IO.File.Open(mZipFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            zipIn = New ZipArchive(fs, ZipArchiveMode.Read)

            Try
                If ZIPMode = ZIP_Extract Then
                    For X = 0 To strFile.Length - 1
                        ' Empty names in the array are skipped; other names go to GetEntry, which
                        ' matches the exact stored entry name.
                        If strFile(X) <> "" Then
                            Try
                                Dim oEntry As ZipArchiveEntry = zipIn.GetEntry(strFile(X))
                                Dim strNewFileNameWithPath As String
                                ' EntryPathInDest throws if the entry would land outside strDest,
                                ' and that exception propagates to the caller.
                                strNewFileNameWithPath = EntryPathInDest(strDest, oEntry.FullName)
                                ' Missing parent folders are created first; ExtractToFile is
                                ' called with overwrite True, so an existing file at the target is
                                ' replaced.
                                cFile.MkMissingDir(cFile.PathOnly(strNewFileNameWithPath))
                                ZipFileExtensions.ExtractToFile(oEntry, strNewFileNameWithPath, True)
                            Catch ex As Exception
                                Throw ex
                            End Try
                            'exception thrown if canot write file
                        End If
                    Next
                ElseIf ZIPMode = ZIP_Test Then
                    ' Test mode raises this exception instead of checking entries, and the Catch
                    ' below passes it on.
                    Throw New Exception("Testing files within zip not yet supported.")
                End If
                Return True
            Catch ex As Exception
                ' The False assignment is followed by a rethrow, so callers see the exception
                ' rather than a False result.
                ProcessFile = False
                Throw ex
            Finally
                fs.Close()
            End Try


        End Function

        Private Function ExtractAll(strDest As String) As Boolean
            Dim zipIn As ZipArchive
            Dim fs As System.IO.FileStream = IO.File.Open(mZipFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            zipIn = New ZipArchive(fs, ZipArchiveMode.Read)
            Try
                ' Entries are processed in archive order, and the first failure stops the loop,
                ' leaving earlier files already written.
                For Each oEntry As ZipArchiveEntry In zipIn.Entries
                    Try
                        Dim strNewFileNameWithPath As String = EntryPathInDest(strDest, oEntry.FullName)
                        cFile.MkMissingDir(cFile.PathOnly(strNewFileNameWithPath))
                        ' A folder entry ("docs/") has no name and only needs its folder.
                        If oEntry.Name <> "" Then ZipFileExtensions.ExtractToFile(oEntry, strNewFileNameWithPath, True)
                    Catch
                        Throw
                    End Try

                Next
                fs.Close()
                Return True
            Catch ex As Exception
                ' The stream is closed before the exception is rethrown, matching the close on the
                ' success path.
                fs.Close()
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Both paths are resolved to full paths. A trailing separator is added to the base so the
        ''' prefix check compares whole folder names. With strDest "C:\out", entry "docs/a.txt"
        ''' gives "C:\out\docs\a.txt". Entry "..\outx\a.txt" resolves to "C:\outx\a.txt", which does
        ''' not start with "C:\out\" and throws; without the separator it would pass. An empty
        ''' strDest means the current directory, and the comparison ignores case.
        ''' </summary>
        Private Function EntryPathInDest(strDest As String, strEntryName As String) As String
            Dim strBase As String = IO.Path.GetFullPath(If(strDest = "", ".", strDest))
            If Not strBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then strBase &= IO.Path.DirectorySeparatorChar.ToString()
            Dim strFull As String = IO.Path.GetFullPath(IO.Path.Combine(strBase, strEntryName))
            If Not strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) Then
                Throw New IO.IOException("Entry " & strEntryName & " would be extracted outside the destination folder")
            End If
            Return strFull
        End Function

        Private Function TestAllFiles() As Boolean
            Return ProcessAll("", ZIP_Test)
        End Function
        ''' <summary>
        ''' Called from TestAllFiles with ZIP_Test, which takes the Else branch and throws.
        ''' </summary>
        Private Function ProcessAll(strDest As String, ZIPMode As Integer) As Boolean
            Dim zipIn As ZipArchive
            Dim fs As System.IO.FileStream = IO.File.Open(mZipFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            zipIn = New ZipArchive(fs, ZipArchiveMode.Read)

            If ZIPMode = ZIP_Extract Then
                zipIn.ExtractToDirectory(strDest)

                Return True
            Else
                Throw New Exception("Testing files within zip not yet supported.")
            End If

        End Function
    End Class
End Namespace
