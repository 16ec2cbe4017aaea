Imports System.Net.Configuration
Imports System.Net.Mail

Namespace Polst.BusinessLogic

    Public Class ErrorHandler

        ''' <summary>
        ''' Mails the error to the address in Web.config, as Web.config's system.net/mailSettings
        ''' says. Mono's SmtpClient does not read those settings itself, so they are applied here.
        ''' </summary>
        Public Sub SendErrorEmail(ByVal ex As Exception)
            Dim settings As SmtpSection = CType(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
            Using message As New MailMessage(settings.From, ConfigurationManager.AppSettings("ErrorMailTo"))
                message.Subject = "Error: " & ex.Message
                message.Body = ex.ToString()
                Dim client As New SmtpClient()
                client.DeliveryMethod = settings.DeliveryMethod
                client.PickupDirectoryLocation = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings.SpecifiedPickupDirectory.PickupDirectoryLocation)
                client.Send(message)
            End Using
        End Sub

    End Class

End Namespace
