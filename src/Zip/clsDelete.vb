Option Strict On
Imports System.IO
Imports System.IO.Compression

Namespace LibLorbeto.Zip
    Public Class clsDelete

        ''' <summary>
        ''' Delete the specified file from the zip file without opening the zip file
        ''' </summary>
        ''' <param name="ZipFileWithPath"></param>
        ''' <param name="FileToDelete"></param>
        Public Sub DeleteFromZip(ZipFileWithPath As String, FileToDelete As String)
            Try

                ' ReadWrite is needed because Update mode reads the archive and rewrites it.
                ' Changes reach the file when the archive is disposed, so that has to happen
                ' before the stream is closed.
                Dim closeStream As Stream = File.Open(ZipFileWithPath, FileMode.Open, FileAccess.ReadWrite)
                Dim OpenZip As New ZipArchive(closeStream, ZipArchiveMode.Update)
                Dim oEntry As ZipArchiveEntry

                'if we can get the zip entry we delete it
                oEntry = OpenZip.GetEntry(FileToDelete)
                ' A name not in the zip is ignored without error.
                If oEntry IsNot Nothing Then oEntry.Delete()
                'write the changes back to the zip file
                OpenZip.Dispose()
                closeStream.Close()
            Catch ex As Exception
                Throw
            End Try


        End Sub
    End Class
End Namespace
