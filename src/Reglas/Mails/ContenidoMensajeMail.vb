' One mail log line: its text, its timestamp and its severity.
Namespace Reglas.Mails
Public Class ContenidoMensajeMail

    Public Property Mensaje As String

    Public Property TimeStamp As DateTime

    Public Property Tipo As TraceEventType

End Class
End Namespace
