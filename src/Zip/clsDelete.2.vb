#Region "IMPORTS"

Imports System.IO
Imports System.IO.Compression

#End Region

Namespace LibLorbeto.Zip
Public Class clsDelete


    Public Sub New()
    End Sub


    ''' <summary>
    ''' Delete a file stored within a zip file. Don't forget to repack the zip.
    ''' </summary>
    ''' <param name="ZipFileWithPath"></param>
    ''' <param name="FileToDelete"></param>
    Public Sub DeleteFromZip(ByVal ZipFileWithPath As String, ByVal FileToDelete As String)
        Try

            Dim fs As Stream = File.Open(ZipFileWithPath, FileMode.Open, FileAccess.ReadWrite)
            ' Update mode needs a stream that can be read and written. The removal is written when
            ' the archive is disposed.
            Dim z As New ZipArchive(fs, ZipArchiveMode.Update)

            Dim zaf As ZipArchiveEntry = z.GetEntry(FileToDelete)

            ' The name must match the stored full name exactly. A missing name is ignored.
            If Not (zaf Is Nothing) Then

                zaf.Delete()

            End If

            ' Must come before closing the stream, because disposing writes the changes.
            z.Dispose()
            fs.Close()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub


End Class
End Namespace
