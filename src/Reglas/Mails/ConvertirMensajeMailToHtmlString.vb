' Renders a mail message's lines as an HTML body. Only lines whose TraceEventType is at or below
' the chosen level are kept. Errors are wrapped in bold with an ERROR prefix and warnings in
' italics with an ADVERTENCIA prefix, and each line can be prefixed with its timestamp.
Imports System.Text

Namespace Reglas.Mails
Public Class ConvertirMensajeMailToHtmlString : Implements IConvertirMensajeMailToString

    Friend Overloads Function ToString(ByVal mm As IMensajeMail, ByVal nivel As TraceEventType, ByVal conTimeStamp As Boolean) As String

        Dim stbRet As New StringBuilder

        Dim salidaLinea As String = "{0}<BR>"

        If conTimeStamp Then
            salidaLinea = "{1:dd/MM/yyyy HH:mm:ss.fff} - {0}<BR>"
        End If

        stbRet.AppendLine("<BODY>")
        For Each linea As Mails.ContenidoMensajeMail In mm.Contenido

            ' Lower TraceEventType values are more severe (Critical 1, Error 2, Warning 4,
            ' Information 8, Verbose 16), so a level of Information keeps everything except
            ' Verbose.
            If linea.Tipo <= nivel Then

                If linea.Tipo = TraceEventType.Error Then
                    stbRet.AppendLine("<B>")
                    stbRet.Append("ERROR - ")
                ElseIf linea.Tipo = TraceEventType.Warning Then
                    stbRet.AppendLine("<I>")
                    stbRet.Append("ADVERTENCIA - ")
                End If

                ' Argument {0} is the message and {1} the timestamp, which is used only by the
                ' timestamped format.
                stbRet.AppendFormat(salidaLinea, linea.Mensaje, linea.TimeStamp)

                If linea.Tipo = TraceEventType.Error Then
                    stbRet.AppendLine("</B>")
                ElseIf linea.Tipo = TraceEventType.Warning Then
                    stbRet.AppendLine("</I>")
                End If

            End If

        Next

        stbRet.AppendLine("</BODY>")

        Return stbRet.ToString

    End Function


    ''' <summary>
    ''' Interface entry point; it forwards to the Friend overload, so both give the same output.
    ''' </summary>
    Private Function IConvertirMensajeMailToString_ToString(ByVal mm As IMensajeMail, ByVal nivel As TraceEventType, ByVal conTimeStamp As Boolean) As String Implements IConvertirMensajeMailToString.ToString

        Return Me.ToString(mm, nivel, conTimeStamp)

    End Function
End Class
End Namespace
