''' <summary>
''' Checks that MailSender.SendMail mails a message through ServidorSmtp, read back with Siguiente,
''' with its subject and the recipient tareas@localhost. At level Information it keeps the
''' Information line and drops the Verbose one. With the third argument False the body is
''' text/plain; with True it is text/html, with &lt;BR&gt; after each line.
''' </summary>
Public Class MailSenderTests

    <Fact>
    Public Sub SendMailEnviaLasLineasDelNivelPedidoEnTextoOHtml()
        Using servidor As New ServidorSmtp
            Dim mensaje As New MensajeMail With {.Asunto = "Tareas"}
            mensaje.AgregarContenido("detalle", TraceEventType.Verbose)
            mensaje.AgregarContenido("informe")

            Dim enviador As New MailSender
            enviador.SendMail(mensaje, TraceEventType.Information, False)
            Dim texto As String = servidor.Siguiente()
            Assert.Contains("Subject: Tareas", texto)
            Assert.Contains("To: tareas@localhost", texto)
            Assert.Contains("text/plain", texto)
            Assert.Contains(" - informe", texto)
            Assert.DoesNotContain("detalle", texto)

            enviador.SendMail(mensaje, TraceEventType.Information, True)
            Dim html As String = servidor.Siguiente()
            Assert.Contains("text/html", html)
            Assert.Contains(" - informe<BR>", html)
        End Using
    End Sub

End Class
