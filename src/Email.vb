Namespace Passwordstate

    Public Class Email

        ''' <summary>
        ''' Mails the alert to the AlertEmailAddresses appSetting, if any, through web.config's mail settings.
        ''' </summary>
        Public Shared Sub AlertPasswordListDeleted(ByVal sTreePath As String)

            Dim sAddresses As String = ConfigurationManager.AppSettings("AlertEmailAddresses")

            If String.IsNullOrEmpty(sAddresses) Then Exit Sub

            Dim message As New MailMessage() With {.Subject = "Password List Deleted", .Body = "The Password List '" + sTreePath + "' has been deleted."}
            message.To.Add(sAddresses)

            Using client As New SmtpClient()
                client.Send(message)
            End Using

        End Sub

    End Class

End Namespace
