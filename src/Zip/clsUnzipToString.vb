Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace LibLorbeto.Zip
    Public Class clsUnzipToString
        ''' <summary>
        ''' A missing entry makes GetEntry return Nothing, and the call throws.
        ''' </summary>
        Public Function UnzipToString(ZipFile As String, Filename As String) As String
            ' extracts the contents of "Filename" from the zip to a string
            Dim strContents As String = ""
            'open the file
            Dim fileStream As FileStream
            fileStream = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            'open the zip
            Dim z As ZipArchive = New ZipArchive(fileStream, ZipArchiveMode.Read, False)
            'read the file - throw the error back up if not
            Try
                Dim f As ZipArchiveEntry = z.GetEntry(Filename)
                f.Open()
                ' With detection on, a byte order mark picks the encoding, for example UTF-16.
                ' Text with no mark is read as UTF-8.
                Using zr = New StreamReader(f.Open(), Encoding.UTF8, True)
                    strContents = zr.ReadToEnd()
                End Using

                fileStream.Close()
                Return strContents
            Catch ex As Exception
                strContents = ""
                fileStream.Close()
                ' The error goes back up to the caller. No partial text is returned.
                Throw ex
            End Try




        End Function

        ''' <summary>
        ''' The Using blocks close the entry, the archive and the file even when an exception is
        ''' thrown. leaveOpen is False, so disposing the archive also closes the file stream.
        ''' </summary>
        Public Function UnzipToBytes(ZipFile As String, Filename As String) As Byte()
            ' extracts the bytes of filename from the zip file
            'open the file
            Using fileStream = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using z As ZipArchive = New ZipArchive(fileStream, ZipArchiveMode.Read, False)
                    'read the file - throw the error back up if not
                    Dim archiveEntry As ZipArchiveEntry = z.GetEntry(Filename)
                    ' Checked explicitly so the error names both the entry and the zip.
                    If archiveEntry Is Nothing Then Throw New System.IO.FileNotFoundException("Unable to locate " & Filename & " in " & ZipFile)
                    Using entryStream As Stream = archiveEntry.Open()
                        Using memory As New MemoryStream()
                            entryStream.CopyTo(memory)
                            ' The whole entry is held in memory. ToArray returns only the bytes
                            ' written.
                            Return memory.ToArray()
                        End Using
                    End Using
                End Using
            End Using
        End Function

    End Class
End Namespace
