' Mail message that also writes each entry to the application log, because every AgregarContenido
' overload reaches this override.
Namespace Reglas.Mails
    Public Class MensajeMailConLog
        Inherits MensajeMail
        Public Overrides Function AgregarContenido(mensaje As String, timeStamp As Date, tipo As TraceEventType) As MensajeMail
            My.Application.Log.WriteEntry(mensaje, tipo)
            Return MyBase.AgregarContenido(mensaje, timeStamp, tipo)
        End Function
    End Class
End Namespace
