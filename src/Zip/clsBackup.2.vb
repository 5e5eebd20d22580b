' Backs up a list of files into one zip archive by handing them to clsZip, then logs the outcome
' and remembers the archive name after a successful write. Errors are logged rather than thrown,
' so callers learn of a failure only through the False result.
#Region "IMPORTS"

Imports LibLorbeto.Globals

#End Region

Namespace LibLorbeto.Zip
Public Class clsBackup


    Public Sub New()

    End Sub


    Private mvarLatestBackupFile As String
    Public ReadOnly Property LatestBackupFile As String
        Get
            Return mvarLatestBackupFile
        End Get

    End Property

    Public Function BackupToZip(ByVal SourceFilesWithPaths As clsCollection(Of String), ByVal ZipFilename As String, ByVal RootFolder As String) As Boolean

        Dim blnSuccess As Boolean = False

        Try

            ' An empty list returns False before any archive is opened or anything is logged.
            If SourceFilesWithPaths.Count = 0 Then Return False

            Dim cZip As New clsZip(ZipFilename)
            Dim i As Integer

            Dim SourceRoot As String = cFile.PathOnly(SourceFilesWithPaths(1))
            For i = 1 To SourceFilesWithPaths.Count
                cZip.AddEntry(SourceFilesWithPaths(i), RootFolder)
            Next

            cLog.Add("Backing up to " & ZipFilename)

            If cZip.MakeZipFile Then
                blnSuccess = True
                ' Set only on success, so after a failure it still holds the previous archive
                ' name.
                mvarLatestBackupFile = ZipFilename
                cLog.Add("Backup successful")
            Else
                cLog.Add("Backup FAILED")
                blnSuccess = False
            End If

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        Return blnSuccess

    End Function

End Class
End Namespace
