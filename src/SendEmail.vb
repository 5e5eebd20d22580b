' Builds an email from a subject, body and recipient list and opens the platform compose screen
' through Xamarin.Essentials. Both overloads share this flow; the second also attaches listed
' files. Errors are logged through the global log instead of being thrown, so the awaited task
' completes normally.
Imports Xamarin.Essentials
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class SendEmail
#Region "Public Methods"
    Public Async Function AsyncPopulateAndSendEmail(subject As String, body As String, recipients As List(Of String)) As Task

        Try
            Dim message = New EmailMessage With {
                .Subject = subject,
                .Body = body,
                .To = recipients
            }

            ' ComposeAsync only opens the compose screen; the user decides whether the message is
            ' actually sent.
            Await Email.ComposeAsync(message)
        Catch ex As FeatureNotSupportedException
            'email was not suported on this devices
            modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        Catch ex As Exception
            ' Any other failure is logged the same way, so callers never see an exception from
            ' this method.
            modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Async Function AsyncPopulateAndSendEmail(subject As String, body As String, recipients As List(Of String), AttachmentFiles As List(Of String)) As Task

        Try
            Dim message = New EmailMessage With {
            .Subject = subject,
            .Body = body,
            .To = recipients
        }
            For Each f In AttachmentFiles
                ' Paths failing the existence check are skipped silently, so the email still opens
                ' with the remaining attachments.
                If modGlobals.cFile.FileExists(f) Then

                    message.Attachments.Add(New Xamarin.Essentials.EmailAttachment(f))

                End If
            Next f

            Await Email.ComposeAsync(message)
        Catch ex As FeatureNotSupportedException
            'email was not suported on this devices
            modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        Catch ex As Exception
            modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Function

#End Region
#Region "Private Properties"
#End Region
#Region "Private Methods"
#End Region
End Class
End Namespace
