' Renders a mail message's entries as plain text. It keeps only entries at or above a chosen
' severity and frames errors and warnings with rule lines so they stand out.
Namespace Reglas.Mails
    Public Class ConvertirMensajeMailToString
        Implements IConvertirMensajeMailToString
        Friend Overloads Function ToString(mm As IMensajeMail, nivel As TraceEventType, conTimeStamp As Boolean) As String
            Dim cadena As New System.Text.StringBuilder

            Dim plantilla As String = "{0}"
            If conTimeStamp Then plantilla = "{1:dd/MM/yyyy HH:mm:ss.fff} - {0}"

            For Each cont As ContenidoMensajeMail In mm.Contenido
                ' TraceEventType values fall as severity rises (Critical 1, Error 2, Warning 4,
                ' Information 8). So with nivel Warning an Information entry (8 > 4) is dropped,
                ' while Error and Critical entries are kept.
                If cont.Tipo <= nivel Then

                    If cont.Tipo = TraceEventType.Error Then
                        cadena.AppendLine(New String("="c, 40))
                        cadena.Append("ERROR - ")
                    ElseIf cont.Tipo = TraceEventType.Warning Then
                        cadena.AppendLine(New String("-"c, 40))
                        cadena.Append("ADVERTENCIA - ")
                    End If

                    ' The timestamp is format argument {1}, so it appears only when conTimeStamp
                    ' chose the longer template. Critical entries get no rule lines.
                    cadena.AppendFormat(plantilla, cont.Mensaje, cont.TimeStamp).AppendLine()

                    If cont.Tipo = TraceEventType.Error Then
                        cadena.AppendLine(New String("="c, 40))
                    ElseIf cont.Tipo = TraceEventType.Warning Then
                        cadena.AppendLine(New String("-"c, 40))
                    End If
                End If
            Next

            Return cadena.ToString()
        End Function

        Private Function IConvertirMensajeMailToString_ToString(mm As IMensajeMail, nivel As TraceEventType, conTimeStamp As Boolean) As String Implements IConvertirMensajeMailToString.ToString
            Return Me.ToString(mm, nivel, conTimeStamp)
        End Function
    End Class
End Namespace
