Imports System.Reflection

Namespace LibLorbeto.Globals
''' <summary>
''' A log of actions and of caught errors. It is called inside Catch blocks, so no member throws.
''' </summary>
Public Class clsLog
    ''' <summary>
    ''' Every entry, oldest first, for a caller to read.
    ''' </summary>
    Public ReadOnly Entries As New List(Of String)

    Public Sub Add(Text As String)
        Try
            SyncLock Entries
                Entries.Add(DateTime.Now.ToString("s") & " " & Text)
            End SyncLock
        Catch
        End Try
    End Sub

    Public Sub AddAction(Text As String, Optional Method As MethodBase = Nothing)
        Add(Text & Where(Method))
    End Sub

    Public Sub AddAction(ex As Exception, Method As MethodBase)
        Add("Error: " & If(ex Is Nothing, "", ex.Message) & Where(Method))
    End Sub

    Public Sub AddDebug(Text As String)
        Add("Debug: " & Text)
    End Sub

    Public Sub AddError(Text As String, Method As MethodBase)
        Add("Error: " & Text & Where(Method))
    End Sub

    Public Sub AddWarning(ex As Exception, Method As MethodBase)
        Add("Warning: " & If(ex Is Nothing, "", ex.Message) & Where(Method))
    End Sub

    Public Sub AddWarning(Text As String, Method As MethodBase)
        Add("Warning: " & Text & Where(Method))
    End Sub

    Private Function Where(Method As MethodBase) As String
        If Method Is Nothing Then Return ""
        Return " (" & If(Method.DeclaringType Is Nothing, "", Method.DeclaringType.Name & ".") & Method.Name & ")"
    End Function
End Class
End Namespace
