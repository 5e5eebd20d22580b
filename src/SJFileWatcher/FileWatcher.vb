Namespace LibLorbeto.SJFileWatcher
''' <summary>
''' The switch shared by every clsFileWatcher: while SuppressOutput is True, no watcher raises its events.
''' </summary>
Public Module FileWatcher
    Public SuppressOutput As Boolean
End Module
End Namespace
