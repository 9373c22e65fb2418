' Exposes a message's entry list so converters can read it.
Namespace Reglas.Mails
    Public Interface IMensajeMail
        Property Contenido As List(Of ContenidoMensajeMail)
    End Interface
End Namespace
