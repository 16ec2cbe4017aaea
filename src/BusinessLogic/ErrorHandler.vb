Imports System.Net.Mail

Namespace Polst.BusinessLogic

    Public Class ErrorHandler

        ''' <summary>
        ''' Mails the error to the address in Web.config, through the delivery that Web.config's
        ''' system.net/mailSettings sets.
        ''' </summary>
        Public Sub SendErrorEmail(ByVal ex As Exception)
            Using message As New MailMessage(ConfigurationManager.AppSettings("ErrorMailFrom"), ConfigurationManager.AppSettings("ErrorMailTo"))
                message.Subject = "Error: " & ex.Message
                message.Body = ex.ToString()
                Dim client As New SmtpClient()
                client.Send(message)
            End Using
        End Sub

    End Class

End Namespace
