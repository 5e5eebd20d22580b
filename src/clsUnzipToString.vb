' Reads one named entry of a zip archive as text by extracting it to zipcontents.txt in the
' archive's folder, overwriting any earlier copy, and then reading that file with
' cFile.ReadTextAuto.
Imports System.IO
Imports System.IO.Compression
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class clsUnzipToString
    Public Function UnzipToString(ZipFile As String, Filename As String) As String
        Dim ze As ZipArchive
        Dim zippedfile As String = ""
        Dim s As String = ""

        Dim fs As Stream = File.Open(ZipFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        ze = New ZipArchive(fs, ZipArchiveMode.Read, False)

        Try
            Dim entry As ZipArchiveEntry = ze.GetEntry(Filename)
            zippedfile = Path.Combine(cFile.PathOnly(ZipFile), "zipcontents.txt")
            ' The stream is closed after extraction but before the read, and the extracted file is
            ' left in place.
            entry.ExtractToFile(zippedfile, True)
            fs.Close()
            cFile.ReadTextAuto(zippedfile, s, False)
            Return s

        Catch ex As Exception
            Throw ex

        End Try


    End Function

End Class
End Namespace
