' Wraps a FluentFTP FtpClient for synchronous connect, transfer and working-folder calls, and
' reports per-file progress through the TransferProgress event. OpenConnection stores the host,
' port, credentials and SSL choice in fields, then MakeNewConnection builds a fresh client from
' them. SetTransferASCII and SetTransferBinary can rebuild the client later from the same stored
' values. Each transfer method first checks Connected, which needs an authenticated client, and
' most failures come back as False with a reason in MessageString.
Option Strict On
Option Explicit On

Imports FluentFTP
Imports System.Net
Imports System.Collections.ObjectModel
Imports System.IO
Imports LibLorbeto.Globals

Namespace LibLorbeto
    Public Class clsFTPFluent
        Public Event TransferProgress(ByVal BytesUploaded As Long, ByVal PercentUploaded As Integer, ByVal FileNumber As Integer, ByVal FileCount As Integer, ByVal LocalPath As String)
        Public Event TransferStatus(ByVal Message As String)
        Public Event TransferError(ByVal Message As String, ByVal ErrNum As Integer)
        Public Event TransferringFile(ByVal Filename As String)
        Dim AsyncMode As Boolean = False
        Private FTP As FtpClient
        Private Config As FtpConfig
        Private Credentials As NetworkCredential
        Private Host As String
        Private Port As Integer = 21
        Private UseSSL As Boolean = False
        ''' <summary>
        ''' Its Log method is empty, so the client's log entries are discarded.
        ''' </summary>
        Private Logger As New clsFTPLogger

        Private Class clsFTPLogger
            Implements IFtpLogger

            Public Sub Log(ByVal entry As FtpLogEntry) Implements IFtpLogger.Log

            End Sub
        End Class

        Public Function OpenConnection(ByVal FTPHost As String, ByVal FTPPort As Integer, _
            ByVal FTPUser As String, ByVal FTPPassword As String, ByVal FTPSSL As Boolean) As Boolean
            AsyncMode = False
            UseSSL = FTPSSL
            Host = FTPHost
            ' A zero or negative port falls back to the standard FTP port 21.
            If FTPPort > 0 Then
                Port = FTPPort
            Else
                Port = 21
            End If
            Credentials = New NetworkCredential(FTPUser, FTPPassword)
            'connect
            Config = New FtpConfig
            ' Config is created once here and reused by every MakeNewConnection, which rewrites
            ' its encryption, buffer and data-type settings each time. RetryAttempts is set only
            ' here and carries over to each rebuilt client.
            Config.RetryAttempts = 2
            Return MakeNewConnection()

        End Function

        Private Function MakeNewConnection() As Boolean
            AsyncMode = False
            ' Any authenticated client is closed before FTP is replaced, so a reconnect closes the
            ' old session first.
            Disconnect()
            If UseSSL Then
                ' Explicit mode connects in plain text and then upgrades to TLS on the same port.
                Config.EncryptionMode = FtpEncryptionMode.Explicit
            Else
                Config.EncryptionMode = FtpEncryptionMode.None
            End If
            Config.ValidateAnyCertificate = False
            Config.TransferChunkSize = 128000
            Config.LocalFileBufferSize = 16384
            ' Binarymode starts False, so transfers use ASCII mode, which can rewrite line
            ' endings, unless SetTransferBinary ran earlier.
            If Binarymode Then
                Config.UploadDataType = FtpDataType.Binary
                Config.DownloadDataType = FtpDataType.Binary
            Else
                Config.UploadDataType = FtpDataType.ASCII
                Config.DownloadDataType = FtpDataType.ASCII
            End If

            ' A failed connect or login is swallowed and only False comes back. The reason is not
            ' stored in MessageString.
            Try
                FTP = New FtpClient(Host, Credentials, Port, Config, Logger)
                FTP.Connect()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub Disconnect()
            If Connected() Then
                FTP.Disconnect()
            End If

        End Sub

        ''' <summary>
        ''' Returns 0 when not connected, so a zero result does not by itself mean an empty remote
        ''' file.
        ''' </summary>
        Function GetFileSize(ByVal sFileName As String) As Long
            If Connected() Then
                Return FTP.GetFileSize(sFileName)
            Else
                Return 0
            End If

        End Function

        Private Binarymode As Boolean
        ''' <summary>
        ''' This only records the mode, which reaches Config the next time MakeNewConnection runs.
        ''' With Reconnect False, the current client keeps its old data type.
        ''' </summary>
        Public Sub SetTransferASCII(ByVal Reconnect As Boolean)
            Binarymode = False
            If Reconnect Then
                MakeNewConnection()
            End If
        End Sub

        Public Sub SetTransferBinary(ByVal Reconnect As Boolean)
            Binarymode = True
            If Reconnect Then
                MakeNewConnection()
            End If
        End Sub

        Public Function DownloadFile(ByVal sRemoteFileName As String, ByVal sLocalFileName As String) As Boolean
            If Not Connected() Then
                DownloadFile = False
            Else
                ' The local path comes first here. An existing local file is overwritten, and
                ' FtpVerify.Retry retries a download that fails verification. On failure
                ' MessageString names the remote file, while the not-connected branch leaves it
                ' unchanged.
                If FTP.DownloadFile(sLocalFileName, sRemoteFileName, FtpLocalExists.Overwrite, FtpVerify.Retry, AddressOf Progress) = FtpStatus.Success Then
                    DownloadFile = True
                Else
                    MessageString = "Failed to download " & sRemoteFileName
                    DownloadFile = False
                End If
            End If
        End Function

        Public Function DownloadFolder(ByVal LocalPath As String, ByVal RemotePath As String, ByVal MirrorMode As Boolean) As Boolean
            If Not Connected() Then
                DownloadFolder = False
            Else
                ' Mirror also deletes local files that are absent on the server, while Update only
                ' adds and refreshes. Existing local files are skipped in both modes.
                Dim FTPSync As FtpFolderSyncMode
                If MirrorMode Then
                    FTPSync = FtpFolderSyncMode.Mirror
                Else
                    FTPSync = FtpFolderSyncMode.Update
                End If
                FTP.DownloadDirectory(LocalPath, RemotePath, FTPSync, FtpLocalExists.Skip, FtpVerify.Retry, Nothing, AddressOf Progress)
                ' True means DownloadDirectory returned without throwing, because its per-file
                ' results are not examined.
                DownloadFolder = True
            End If
        End Function

        Private Sub Progress(P As FtpProgress)
            ' P.Progress is a Double percentage. CInt rounds half to even, so 49.5 gives 50 and
            ' 50.5 gives 50.
            RaiseEvent TransferProgress(P.TransferredBytes, CInt(P.Progress), P.FileIndex, P.FileCount, P.LocalPath)
        End Sub

        ''' <summary>
        ''' Asks the server for its current folder and passes it to the two-argument overload. For
        ''' example, /pub becomes /pub/, so the file lands as /pub/name.
        ''' </summary>
        Public Function UploadFile(ByVal sFileName As String) As Boolean
            If Connected() Then
                'File only, place in current working folder
                Return UploadFile(sFileName, cFile.AddForwardSlashIfMissing(FTP.GetWorkingDirectory()))
            Else
                MessageString = "Not connected"
                Return False
            End If
        End Function

        Public Function UploadFile(ByVal sFileName As String, ByVal RemotePath As String) As Boolean
            'sFileName is the Local Name and Path
            If Connected() Then
                RemotePath = cFile.AddForwardSlashIfMissing(RemotePath)
                ' The False argument leaves createRemoteDir off, so the remote folder must already
                ' exist. The remote name is RemotePath plus cFile.FileOnly of the local name. An
                ' existing remote file is overwritten and verified.
                If FTP.UploadFile(sFileName, RemotePath & cFile.FileOnly(sFileName), FtpRemoteExists.Overwrite, False, FtpVerify.OnlyVerify, AddressOf Progress) = FtpStatus.Success Then
                    Return True
                Else : MessageString = "Failed to upload " & sFileName
                    Return False
                End If
            Else : MessageString = "Not connected"
                Return False
            End If
        End Function

        Public Function UploadFiles(colFileInfos As Collection(Of FileInfo), RemotePath As String) As Boolean
            If Connected() Then
                RemotePath = cFile.AddForwardSlashIfMissing(RemotePath)
                ' The batch is uploaded without verification and with FtpError.None. Existing
                ' remote files are overwritten, and the remote folder must already exist because
                ' createRemoteDir is False.
                Dim Result As List(Of FtpResult) = FTP.UploadFiles(colFileInfos, RemotePath, FtpRemoteExists.Overwrite, False, FtpVerify.None, FtpError.None, AddressOf Progress)
                ' An empty result list counts as failure. Otherwise the first failed entry returns
                ' False, and in that case MessageString is not set.
                If Result.Count > 0 Then
                    For Each R As FtpResult In Result
                        If R.IsFailed Then Return False
                    Next
                    Return True
                Else : MessageString = "Failed to upload files to " & RemotePath
                    Return False
                End If
            Else : MessageString = "Not connected"
                Return False
            End If
        End Function

        Public Sub CloseConnection()
            Disconnect()
        End Sub

        Public Function SetFTPDirectory(ByVal sDirName As String) As Boolean
            If Connected() Then
                ' The result is True whenever connected, because a server rejection is not turned
                ' into False here.
                FTP.SetWorkingDirectory(sDirName)
                Return (True)
            Else : MessageString = "Not connected"
                Return (False)
            End If
        End Function

        Private mvarMessageString As String = ""
        ''' <summary>
        ''' Holds the text of the last failure set by the transfer methods. A later success does not
        ''' clear it, so read it only after a False result.
        ''' </summary>
        Public Property MessageString() As String
            Get
                Return (mvarMessageString)
            End Get
            Set(ByVal Value As String)
                mvarMessageString = Value
            End Set
        End Property

        ''' <summary>
        ''' False until OpenConnection has created a client and the server has accepted the login.
        ''' </summary>
        Private Function Connected() As Boolean
            If FTP Is Nothing Then
                Return False
            Else
                Return FTP.IsAuthenticated
            End If
        End Function
    End Class
End Namespace
