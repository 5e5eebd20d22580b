' Wraps a FileSystemWatcher on one existing folder and re-raises its change, create, delete and
' rename notifications as this object's own events. CreateWatch, called by every constructor,
' first drops any previous watcher, then builds a new one that watches names, last writes and
' sizes, and starts it. Each handler forwards only when the shared FileWatcher.SuppressOutput flag
' is off, so that one flag silences every instance at once. CancelWatch unhooks the handlers and
' drops the watcher, after which a new CreateWatch is needed before the other setters can be used.
Imports System.IO
Imports LibLorbeto.Globals

Namespace LibLorbeto.SJFileWatcher
Public Class clsFileWatcher

	Public Event FileChanged As EventHandler(Of FileSystemEventArgs)
	Public Event FileDeleted As EventHandler(Of FileSystemEventArgs)
	Public Event FileCreated As EventHandler(Of FileSystemEventArgs)
	Public Event FileRenamed As EventHandler(Of RenamedEventArgs)
	Private watcher As FileSystemWatcher

	''' <summary>
	''' Replaces the default mask set in CreateWatch, and acts on the current watcher only.
	''' </summary>
	Public Sub SetNotifyFilter(NF As NotifyFilters)
		watcher.NotifyFilter = NF
	End Sub

	Public Sub ScanSubFolders(Recurse As Boolean)
		watcher.IncludeSubdirectories = Recurse
	End Sub

	Public Sub New(path As String)
		CreateWatch(path, "", False)
	End Sub
	Public Sub New(path As String, filter As String)
		CreateWatch(path, filter, False)
	End Sub
	Public Sub New(path As String, filter As String, WatchSubfolders As Boolean)
		CreateWatch(path, filter, WatchSubfolders)
	End Sub

	Public Sub CreateWatch(path As String)
		CreateWatch(path, "", False)
	End Sub
	Public Sub CreateWatch(path As String, filter As String, ScanSubFolders As Boolean)
		Try
			' Calling CancelWatch first keeps the old watcher's handlers from still firing into
			' this object when the watch moves to another folder.
			CancelWatch()
			If cFile.FolderExists(path) Then
				watcher = New FileSystemWatcher()
				watcher.Path = path
				watcher.NotifyFilter = NotifyFilters.DirectoryName Or
								   NotifyFilters.FileName Or
								   NotifyFilters.LastWrite Or
								   NotifyFilters.Size
				' An empty filter falls back to "*.*", which matches every file.
				If filter.Length > 0 Then
					watcher.Filter = filter
				Else
					watcher.Filter = "*.*"
				End If
				watcher.IncludeSubdirectories = ScanSubFolders

				AddHandler watcher.Changed, AddressOf OnChanged
				AddHandler watcher.Created, AddressOf OnCreated
				AddHandler watcher.Deleted, AddressOf OnDeleted
				AddHandler watcher.Renamed, AddressOf OnRenamed
				watcher.EnableRaisingEvents = True
			Else
				cLog.Add("Unable to start path watcher, as path does not exist")
			End If

		Catch ex As Exception
			cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub

	Public Sub CancelWatch()
		If watcher IsNot Nothing Then
			RemoveHandler watcher.Changed, AddressOf OnChanged
			RemoveHandler watcher.Created, AddressOf OnCreated
			RemoveHandler watcher.Deleted, AddressOf OnDeleted
			RemoveHandler watcher.Renamed, AddressOf OnRenamed
		End If
		watcher = Nothing
	End Sub


	' Define the event handlers.
	Private Sub OnChanged(source As Object, e As FileSystemEventArgs)
		If Not FileWatcher.SuppressOutput Then
			' The ChangeType check keeps each event limited to its own kind of change.
			If e.ChangeType = WatcherChangeTypes.Changed Then
				RaiseEvent FileChanged(Me, e)
			End If
		End If
	End Sub

	Private Sub OnCreated(source As Object, e As FileSystemEventArgs)
		If Not FileWatcher.SuppressOutput Then
			If e.ChangeType = WatcherChangeTypes.Created Then
				RaiseEvent FileCreated(Me, e)
			End If
		End If
	End Sub

	Private Sub OnDeleted(source As Object, e As FileSystemEventArgs)
		If Not FileWatcher.SuppressOutput Then
			If e.ChangeType = WatcherChangeTypes.Deleted Then
				RaiseEvent FileDeleted(Me, e)
			End If
		End If
	End Sub

	Private Sub OnRenamed(source As Object, e As RenamedEventArgs)
		If Not FileWatcher.SuppressOutput Then
			RaiseEvent FileRenamed(Me, e)
		End If
	End Sub

	Public Sub DisableWatching()
		watcher.EnableRaisingEvents = False
	End Sub

	Public Sub EnableWatching()
		watcher.EnableRaisingEvents = True
	End Sub

	Public Enum WatchType
		Deleted
		Created
		Changed
	End Enum

End Class
End Namespace
