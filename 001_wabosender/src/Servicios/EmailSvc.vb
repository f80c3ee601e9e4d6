Imports System.Configuration
Imports System.Net.Mail
Imports Cytenor.Application.eSFA.Data

Namespace Servicios
    ''' <summary>
    ''' Mails a text from MailFrom to MailTo (app settings) through the SMTP settings of the
    ''' configuration file (system.net/mailSettings).
    ''' </summary>
    Public Class EmailSvc

        Public Sub New(ByVal manager As DBManager)
        End Sub

        Public Sub sendMail(ByVal text As String)
            Using mail As New MailMessage(ConfigurationManager.AppSettings("MailFrom"), ConfigurationManager.AppSettings("MailTo"), "Cytenor Data Sender", text)
                Using client As New SmtpClient()
                    client.Send(mail)
                End Using
            End Using
        End Sub

    End Class
End Namespace
