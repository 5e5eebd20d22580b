' Backs up a list of files into one zip archive through clsZip and remembers the archive path
' after a successful write. BackupToZip adds each source path to the clsZip for the target file,
' relative to RootFolder, then asks it to write the archive. It returns False for an empty list, a
' failed write or a caught exception.
Option Strict On
Imports LibLorbeto.Globals
Namespace LibLorbeto.Zip
    Public Class clsBackup
        Private mvarLatestBackupFile As String

        Public ReadOnly Property LatestBackupFile As String
            Get
                Return mvarLatestBackupFile
            End Get
        End Property


        Public Function BackupToZip(SourceFilesWithPaths As clsCollection(Of String), ZipFilename As String, RootFolder As String) As Boolean
            Dim bCompletedOK As Boolean
            Dim PathToBackup As String
            Dim i As Integer
            Try
                ' An empty list returns before any clsZip is created, so LatestBackupFile keeps
                ' its earlier value.
                If SourceFilesWithPaths.Count() = 0 Then
                    Return False
                Else
                    Dim cZip As New clsZip(ZipFilename)
                    Dim NumFiles As Integer
                    bCompletedOK = False

                    NumFiles = SourceFilesWithPaths.Count()
                    PathToBackup = cFile.PathOnly(SourceFilesWithPaths.Item(1))

                    ' The collection is read from index 1 up to Count, the same base used for
                    ' Item(1) just above.
                    For i = 1 To SourceFilesWithPaths.Count()
                        cZip.AddEntry(SourceFilesWithPaths.Item(i), RootFolder)
                    Next

                    cLog.Add("Backing up to " & ZipFilename)


                    If cZip.MakeZipFile Then
                        bCompletedOK = True
                        ' Set only after MakeZipFile reports success, so a failed or throwing
                        ' backup leaves the earlier path in place.
                        mvarLatestBackupFile = ZipFilename
                        cLog.Add("Backup successful")
                    Else
                        cLog.Add("Backup FAILED")
                        bCompletedOK = False
                    End If

                End If
            Catch ex As System.Exception
                ' Exceptions are logged, not rethrown; the caller gets whatever bCompletedOK held
                ' at that moment, which is False for any failure before the write succeeds.
                cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            End Try
            Return bCompletedOK

        End Function

    End Class

End Namespace
