' Stand-in for the members of Xamarin.Essentials that SendEmail uses. The real Email.ComposeAsync
' opens a phone's mail composer, a device this machine lacks; this one shows the composed message
' (subject, recipients, body, attachment names) on standard output instead.
Imports System.Threading.Tasks

Namespace Xamarin.Essentials
    Public Class EmailMessage
        Public Property Subject As String
        Public Property Body As String
        Public Property [To] As List(Of String) = New List(Of String)
        Public Property Attachments As List(Of EmailAttachment) = New List(Of EmailAttachment)
    End Class

    Public Class EmailAttachment
        Public ReadOnly Property FullPath As String

        Public Sub New(FullPath As String)
            Me.FullPath = FullPath
        End Sub
    End Class

    Public Class FeatureNotSupportedException
        Inherits Exception
    End Class

    Public Module Email
        Public Function ComposeAsync(Message As EmailMessage) As Task
            Console.WriteLine("Subject: " & Message.Subject)
            Console.WriteLine("To: " & String.Join("; ", Message.To))
            Console.WriteLine(Message.Body)
            For Each Attachment As EmailAttachment In Message.Attachments
                Console.WriteLine("Attachment: " & IO.Path.GetFileName(Attachment.FullPath))
            Next
            Return Task.CompletedTask
        End Function
    End Module
End Namespace
