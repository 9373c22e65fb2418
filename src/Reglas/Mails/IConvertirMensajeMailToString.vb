' Lets a message's entries be rendered by interchangeable text formats.
Namespace Reglas.Mails
    Public Interface IConvertirMensajeMailToString
        Function ToString(mm As IMensajeMail, nivel As TraceEventType, conTimeStamp As Boolean) As String
    End Interface
End Namespace
