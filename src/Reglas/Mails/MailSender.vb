Namespace Reglas.Mails
    Public Class MailSender
        Public Sub SendMail(mensajeMail As MensajeMail, nivel As TraceEventType, isBodyHtml As Boolean)
        End Sub
    End Class
End Namespace
