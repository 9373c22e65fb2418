Imports System.Net.Mail

Namespace Reglas.Mails
    Public Class MailSender
        ''' <summary>
        ''' The SMTP server, its port and the sender come from system.net/mailSettings in the
        ''' configuration file; the recipients from My.Settings.DestinatariosMail.
        ''' </summary>
        Public Sub SendMail(mensajeMail As MensajeMail, nivel As TraceEventType, isBodyHtml As Boolean)
            Dim converter As IConvertirMensajeMailToString = New ConvertirMensajeMailToString
            If isBodyHtml Then converter = New ConvertirMensajeMailToHtmlString

            Using mail As New MailMessage With {.Subject = mensajeMail.Asunto, .IsBodyHtml = isBodyHtml, .Body = mensajeMail.ContenidoToString(nivel, True, converter)}
                mail.To.Add(My.Settings.DestinatariosMail)
                Using cliente As New SmtpClient
                    cliente.Send(mail)
                End Using
            End Using
        End Sub
    End Class
End Namespace
