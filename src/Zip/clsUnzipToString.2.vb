Imports System.IO
Imports System.IO.Compression

Namespace LibLorbeto.Zip
Public Class clsUnzipToString


    ''' <summary>
    ''' Extracts a file from a zip file and returns it as a string if it is a text file.
    ''' </summary>
    ''' <param name="ZipFile"></param>
    ''' <param name="Filename"></param>
    ''' <returns></returns>
    Public Function UnzipToString(ByVal ZipFile As String, ByVal Filename As String) As String

        Dim strFileData As String = ""

        Dim fs As FileStream = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        ' With leaveOpen False, disposing the archive would also close fs.
        Dim z As New ZipArchive(fs, ZipArchiveMode.Read, False)

        Try

            ' A missing name gives Nothing, so the Open call below throws and the error reaches
            ' the caller.
            Dim zaf As ZipArchiveEntry = z.GetEntry(Filename)

            '<<-- open the entry we want
            zaf.Open()

            ' Disposing the reader closes the entry stream. Without a byte order mark the reader
            ' assumes UTF-8.
            Using sr As New StreamReader(zaf.Open())
                strFileData = sr.ReadToEnd()
            End Using

            fs.Close()

            Return strFileData

        Catch ex As Exception

            strFileData = ""
            Throw ex

        End Try

    End Function

End Class
End Namespace
