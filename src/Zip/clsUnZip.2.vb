' Opens a zip archive when constructed, caches its entries and their names, and totals their
' compressed sizes. It then extracts selected entries or all of them into a destination folder.
' UnPack and UnPackAll each reopen the archive file for reading and close it afterward, and they
' send every output path through EntryDestination, which refuses entries that resolve outside the
' destination. Passwords and the test operations are not supported and end in exceptions.
#Region "IMPORTS"


Imports System.IO
Imports System.IO.Compression
Imports LibLorbeto.Globals

#End Region

Namespace LibLorbeto.Zip
Public Class clsUnZip

#Region "EVENTS/DELEGATES"


    Public Event OnUnpack(ByVal fEntry As ZipArchiveEntry)


    Public Shared Event Unpacking(ByVal fTotalSize As Long, ByVal fUnpackedSize As Long)

#End Region

#Region "VARIABLES"

    Private mDllVersion As Integer

    ''' <summary>
    ''' LoadFileList fills this and mFileNames together, so the same position in both collections
    ''' refers to the same entry.
    ''' </summary>
    Private mZipFiles As New clsCollection(Of ZipArchiveEntry)
    Private mFileNames As New clsCollection(Of String)
    Private mZipFile As String = ""
    Private mPassword As String = ""

    Private mTotalArchiveSize As Long
    Private mTotalPackedSize As Long

    Private Const ZIP_SKIP As Integer = 0
    Private Const ZIP_TEST As Integer = 1
    Private Const ZIP_EXTRACT As Integer = 2

#End Region

#Region "CONSTRUCTOR"

    ''' <summary>
    ''' Init runs at once, so a missing or unreadable file makes construction throw.
    ''' </summary>
    Public Sub New(ZipFile As String)

        mZipFile = ZipFile
        Init()

    End Sub

    ''' <summary>
    ''' A non-empty password makes LoadFileList throw, because encrypted archives are not handled.
    ''' An empty password behaves like the other constructor.
    ''' </summary>
    Public Sub New(ZipFile As String, Password As String)

        mZipFile = ZipFile : mPassword = Password
        Init()

    End Sub

#End Region

#Region "PUBLIC PROPERTIES"

    ''' <summary>
    ''' Collection of zip entries.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ZipFiles As clsCollection(Of ZipArchiveEntry)
        Get
            Return mZipFiles
        End Get
    End Property

    ''' <summary>
    ''' Collection of filenames using forward slashes that are stored within the zip file.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property FileNamesWithForwardSlashes As clsCollection(Of String)
        Get
            Return mFileNames
        End Get
    End Property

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

    ''' <summary>
    ''' This is the sum of the compressed entry lengths, not the unpacked size.
    ''' </summary>
    Public ReadOnly Property TotalArchiveSize() As Long
        Get
            Return mTotalArchiveSize
        End Get
    End Property

#End Region


#Region "FUNCTIONS"

    Public Function UnPack(ByVal fName As String, ByVal fDest As String) As Boolean

        Return ExtractFile({fName}, fDest)

    End Function

    Public Function UnPack(ByVal fName() As String, ByVal fDest As String) As Boolean

        Return ExtractFile(fName, fDest)

    End Function

    Public Function UnPackAll(ByVal fDest As String) As Boolean

        Return ExtractAll(fDest)

    End Function

    Public Function TestArchive(ByVal fName As String) As Boolean

        Return TestFile({fName})

    End Function

    Public Function TestArchive(ByVal fName() As String) As Boolean

        Return TestFile(fName)

    End Function

    Public Function TestAll() As Boolean

        Return TestAllFiles()

    End Function

    ''' <summary>
    ''' Index is passed straight to the entry collection, so its base follows clsCollection's
    ''' indexing.
    ''' </summary>
    Public Function Filename(ByVal Index As Integer) As String

        Return ZipFiles(Index).FullName

    End Function

#End Region

#Region "PRIVATE METHODS"


    Private Sub Init()

        mZipFiles.Clear() : mFileNames.Clear()

        ' The list is loaded first because the size total below walks the entries it fills.
        LoadFileList()

        mTotalArchiveSize = 0

        For Each cEntry As ZipArchiveEntry In mZipFiles


            mTotalArchiveSize += cEntry.CompressedLength

        Next

    End Sub

    Private Sub LoadFileList()

        Dim strm As Stream

        Try
            strm = File.Open(mZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As Exception
            Throw ex
        End Try

        Dim ZipF As ZipArchive

        Try
            ZipF = New ZipArchive(strm, ZipArchiveMode.Read)
        Catch ex As Exception
            strm.Close()
            Throw ex
        End Try

        ' Checked only after the archive has opened, so a bad file reports its own error before
        ' the password error.
        If mPassword <> "" Then

            strm.Close()
            Throw New Exception("Encryption in zipfiles not supported")

        End If

        Dim zfe As ZipArchiveEntry

        For Each zfe In ZipF.Entries

            mZipFiles.Add(zfe)
            mFileNames.Add(zfe.FullName)

        Next
        ' Entries stay cached for later lookups, but each extraction opens its own archive
        ' instance.
        strm.Close()

    End Sub

    Private Function ExtractFile(ByVal strFile() As String, ByVal szDest As String) As Boolean

        Return ProcessFile(strFile, szDest, ZIP_EXTRACT)

    End Function

    Private Function TestFile(ByVal strFile() As String) As Boolean

        Return ProcessFile(strFile, "", ZIP_TEST)

    End Function

    Private Function ProcessFile(ByVal strFile() As String, ByVal strDest As String, ByVal ZIPMode As Integer) As Boolean

        Dim ndx As Integer
        Dim strm As Stream = File.Open(mZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim ZipF As ZipArchive = New ZipArchive(strm, ZipArchiveMode.Read)

        Try

            ' Entries are looked up by their exact name inside the archive, and an empty name in
            ' the array is skipped.
            If ZIPMode = ZIP_EXTRACT Then

                For ndx = 0 To strFile.Length - 1

                    If strFile(ndx) <> "" Then

                        Try
                            ' GetEntry returns Nothing for a name that is not in the archive.
                            ' Reading FullName on the next line then throws, and the call ends
                            ' with that exception after Finally closes the stream.
                            Dim zfe As ZipArchiveEntry = ZipF.GetEntry(strFile(ndx))
                            Dim szDestination As String = EntryDestination(strDest, zfe.FullName)
                            cFile.MkMissingDir(cFile.PathOnly(szDestination))
                            ' Overwrite is allowed, so an existing file at the destination is
                            ' replaced.
                            zfe.ExtractToFile(szDestination, True)
                        Catch ex As Exception
                            Throw ex
                        End Try

                    End If

                Next

            ElseIf ZIPMode = ZIP_TEST Then

                ' Test mode always ends here, so TestArchive never returns True.
                Throw New Exception("Testing files within zip not yet supported.")

            End If

            Return True

        Catch ex As Exception
            ' The result is set before rethrowing, so the caller sees the exception rather than
            ' False.
            ProcessFile = False
            Throw ex
        Finally
            strm.Close()

        End Try

    End Function

    Private Function ExtractAll(ByVal strDest As String) As Boolean

        Dim strm As Stream = File.Open(mZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim ZipF As ZipArchive = New ZipArchive(strm, ZipArchiveMode.Read)

        Try


            ' Unlike ProcessFile, this walks every entry. The first failure stops the loop and
            ' leaves any files already written in place.
            For Each zfe As ZipArchiveEntry In ZipF.Entries
                Try
                    Dim DestinationName As String = EntryDestination(strDest, zfe.FullName)

                    cFile.MkMissingDir(cFile.PathOnly(DestinationName))

                    ' A folder entry ("docs/") has no name and only needs its folder.
                    If zfe.Name <> "" Then zfe.ExtractToFile(DestinationName, True)
                Catch ex As Exception
                    ' Throw without an argument keeps the original stack trace for the outer
                    ' handler, which closes the stream.
                    Throw
                End Try
            Next

            strm.Close()

            Return True

        Catch ex As Exception

            strm.Close()

            Throw
        End Try

    End Function

    Private Function TestAllFiles() As Boolean

        ' ProcessAll throws in test mode, so TestAll always ends in an exception.
        Return ProcessAll("", ZIP_TEST)

    End Function

    ''' <summary>
    ''' Works out where an entry should land and rejects any entry that escapes the destination. For
    ''' example, destination "C:\out" with entry "docs/a.txt" gives "C:\out\docs\a.txt". Entry
    ''' "../x.txt" resolves to "C:\x.txt", which fails the prefix check and raises IOException. An
    ''' empty destination means the current directory.
    ''' </summary>
    Private Shared Function EntryDestination(ByVal strDest As String, ByVal EntryName As String) As String

        Dim BaseFolder As String = Path.GetFullPath(If(String.IsNullOrEmpty(strDest), ".", strDest))

        ' The trailing separator stops a sibling folder such as "C:\outside" from passing the
        ' prefix check against "C:\out".
        If Not BaseFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) AndAlso
           Not BaseFolder.EndsWith(Path.AltDirectorySeparatorChar.ToString()) Then
            BaseFolder &= Path.DirectorySeparatorChar
        End If

        Dim Destination As String = Path.GetFullPath(Path.Combine(BaseFolder, EntryName))

        If Not Destination.StartsWith(BaseFolder, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Zip entry is outside the destination folder: " & EntryName)
        End If

        Return Destination

    End Function

    ''' <summary>
    ''' Extract mode unpacks the whole archive with ExtractToDirectory, and any other mode throws.
    ''' </summary>
    Private Function ProcessAll(ByVal strDest As String, ByVal ZIPMode As Integer) As Boolean

        Dim strm As Stream = File.Open(mZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim ZipF As ZipArchive = New ZipArchive(strm, ZipArchiveMode.Read)

        If ZIPMode = ZIP_EXTRACT Then

            ZipF.ExtractToDirectory(strDest)

            Return True

        Else

            Throw New Exception("Testing files within zip not yet supported.")

        End If

    End Function


#End Region


End Class
End Namespace
