Namespace LibLorbeto
''' <summary>
''' Opens web addresses in the desktop's browser.
''' </summary>
Public Class clsWWW
    ''' <summary>
    ''' Hands the address to the desktop, which opens it in the default browser; a failure is
    ''' logged.
    ''' </summary>
    Public Sub WebSiteVisit(ByVal Address As String)
        Try
            Using Process.Start(New ProcessStartInfo(Address) With {.UseShellExecute = True})
            End Using
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
End Class
End Namespace
