' Sends one plain message to a single recipient through System.Net.Mail's SmtpClient, with
' optional login, SSL and file attachments. It returns True on success and passes any exception
' back to the caller, so it never returns False.
Imports System.Net.Mail

Namespace LibLorbeto.Mail
	Public Class clsSendMailDotNet

		Public Function SendMail(ByVal SMTPServer As String, ByVal SMTPPort As String, ByVal EnableSSL As Boolean, ByVal SMTPUser As String, ByVal SMTPPass As String,
					ByVal Sendername As String, ByVal SenderEmail As String, ByVal RecipientName As String, ByVal RecipientEmail As String,
					ByVal Subject As String, ByVal Bodytext As String, ByVal colAttachmentFilenames As clsCollection(Of String)) As Boolean

            Try

                ' Empty display names fall back to the address, and an empty subject becomes "No
                ' subject".
                If Sendername.Length = 0 Then Sendername = SenderEmail
                If RecipientName.Length = 0 Then RecipientName = RecipientEmail
                If Subject.Length = 0 Then Subject = "No subject"

                ' The port arrives as text; a non-numeric value makes CInt throw before anything
                ' is sent.
                Dim smtp As New SmtpClient(SMTPServer, CInt(SMTPPort))
                smtp.EnableSsl = EnableSSL

                ' Credentials are set only when a user name is given, so an empty one sends
                ' without login.
                If SMTPUser.Length > 0 Then
                    smtp.Credentials = New System.Net.NetworkCredential(SMTPUser, SMTPPass)
                End If

                Dim mail As New MailMessage
                mail.Sender = New MailAddress(SenderEmail, Sendername)
                mail.From = New MailAddress(SenderEmail, Sendername)
                mail.To.Add(New MailAddress(RecipientEmail, RecipientName))
                mail.Subject = Subject
                mail.Body = Bodytext
                ' Attachments
                Dim mailAttachment As Attachment
                For i As Integer = colAttachmentFilenames.FirstIndex To colAttachmentFilenames.LastIndex
                    mailAttachment = New Attachment(colAttachmentFilenames.Item(i))
                    mail.Attachments.Add(mailAttachment)
                Next
                smtp.Send(mail)

                Return True

            Catch ex As Exception
                Throw ex
            End Try

        End Function

    End Class
End Namespace
