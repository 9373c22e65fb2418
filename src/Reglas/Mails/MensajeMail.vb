' Collects timestamped, severity-tagged entries for a mail and records whether any error or
' warning was added, leaving the rendering to a pluggable converter. Every AgregarContenido
' overload funnels into the overridable three-argument one, which stores the entry and sets the
' flags. ContenidoToString then hands the instance itself to a converter, which reads the entries
' through IMensajeMail. The default converter is fixed at construction but can be replaced on each
' call.
Option Explicit On
Option Strict On

Namespace Reglas.Mails
    Public Class MensajeMail
        Implements IMensajeMail

        Private _ConError As Boolean = False
        ''' <summary>
        ''' Set only by AgregarContenido and never reset once True; Critical entries set neither
        ''' this flag nor ConWarning.
        ''' </summary>
        Public Property ConError As Boolean
            Get
                Return _ConError
            End Get
            Private Set(value As Boolean)
                _ConError = value
            End Set
        End Property

        Private _ConWarning As Boolean = False
        Public Property ConWarning As Boolean
            Get
                Return _ConWarning
            End Get
            Private Set(value As Boolean)
                _ConWarning = value
            End Set
        End Property

        Public Property Asunto As String

        ''' <summary>
        ''' Private on the class, so outside code reaches the list only through the IMensajeMail
        ''' interface.
        ''' </summary>
        Private Property Contenido As New List(Of ContenidoMensajeMail) Implements IMensajeMail.Contenido

        Private Property ToStringConverter As IConvertirMensajeMailToString

        Public Sub New()
            Me.New(New ConvertirMensajeMailToString)
        End Sub

        Public Sub New(converter As IConvertirMensajeMailToString)
            ToStringConverter = converter
        End Sub

        Public Function AgregarContenido(mensaje As String) As MensajeMail
            ' The timestamp defaults to the local Now, and the type to Information through the
            ' next overload.
            Return Me.AgregarContenido(mensaje, Now)
        End Function

        Private Function AgregarContenido(mensaje As String, timeStamp As DateTime) As MensajeMail
            Return Me.AgregarContenido(mensaje, timeStamp, TraceEventType.Information)
        End Function

        Public Function AgregarContenido(mensaje As String, tipo As TraceEventType) As MensajeMail
            Return Me.AgregarContenido(mensaje, Now, tipo)
        End Function

        Public Overridable Function AgregarContenido(mensaje As String, timeStamp As DateTime, tipo As TraceEventType) As MensajeMail
            Contenido.Add(New ContenidoMensajeMail With {.Mensaje = mensaje, .TimeStamp = timeStamp, .Tipo = tipo})
            If tipo = TraceEventType.Error Then
                ConError = True
            ElseIf tipo = TraceEventType.Warning Then
                ConWarning = True
            End If
            ' Returning the instance lets calls chain, e.g.
            ' m.AgregarContenido("a").AgregarContenido("b", TraceEventType.Error).
            Return Me
        End Function

        Public Function ContenidoToString(nivel As TraceEventType, conTimeStamp As Boolean) As String
            Return ContenidoToString(nivel, conTimeStamp, ToStringConverter)
        End Function

        ''' <summary>
        ''' This overload ignores the stored converter; MailSender uses it to pick text or HTML
        ''' rendering on each send.
        ''' </summary>
        Public Function ContenidoToString(nivel As TraceEventType, conTimeStamp As Boolean, converter As IConvertirMensajeMailToString) As String
            Return converter.ToString(Me, nivel, conTimeStamp)
        End Function
    End Class
End Namespace
