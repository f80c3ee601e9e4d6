Imports System.Configuration
Imports System.Net.Configuration
Imports System.Net.Mail
Imports Cytenor.Application.eSFA.Data

Namespace Servicios
    ''' <summary>
    ''' Mails a text to MailTo (app settings) with the SMTP settings of the configuration file
    ''' (system.net/mailSettings/smtp), which Mono's SmtpClient does not read by itself.
    ''' </summary>
    Public Class EmailSvc

        Public Sub New(ByVal manager As DBManager)
        End Sub

        Public Sub sendMail(ByVal text As String)
            Dim smtp As SmtpSection = CType(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
            Using mail As New MailMessage(smtp.From, ConfigurationManager.AppSettings("MailTo"), "Cytenor Data Sender", text)
                Using client As New SmtpClient()
                    client.DeliveryMethod = smtp.DeliveryMethod
                    client.PickupDirectoryLocation = smtp.SpecifiedPickupDirectory.PickupDirectoryLocation
                    client.Send(mail)
                End Using
            End Using
        End Sub

    End Class
End Namespace
