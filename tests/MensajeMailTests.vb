''' <summary>
''' Mensaje builds one message with a line at each of four levels, and both tests read it back at a
''' chosen level. As text at Information and without time, the Verbose line is dropped, the warning
''' sits between two lines of 40 dashes after "ADVERTENCIA - ", and the error sits between two lines
''' of 40 equals signs after "ERROR - ". At Warning with time, the Information line goes and a date
''' and time to the millisecond come before " - falla". Through ConvertirMensajeMailToHtmlString,
''' the body is wrapped in BODY, each line ends in &lt;BR&gt;, the warning is in &lt;I&gt; and the
''' error in &lt;B&gt;. Newlines are normalized first so the comparisons hold on any platform.
''' </summary>
Public Class MensajeMailTests

    Private Shared Function Mensaje() As MensajeMail
        Dim resultado As New MensajeMail
        resultado.AgregarContenido("detalle", TraceEventType.Verbose)
        resultado.AgregarContenido("informe")
        resultado.AgregarContenido("cuidado", TraceEventType.Warning)
        resultado.AgregarContenido("falla", TraceEventType.Error)
        Return resultado
    End Function

    <Fact>
    Public Sub ElTextoGuardaElNivelPedidoYEnmarcaErroresYAdvertencias()
        Dim linea As String = New String("="c, 40)
        Dim guiones As String = New String("-"c, 40)

        Assert.Equal(String.Join(vbCrLf, "informe", guiones, "ADVERTENCIA - cuidado", guiones, linea, "ERROR - falla", linea, ""),
                     Mensaje().ContenidoToString(TraceEventType.Information, False).Replace(Environment.NewLine, vbCrLf))

        Dim conHora As String = Mensaje().ContenidoToString(TraceEventType.Warning, True)
        Assert.DoesNotContain("informe", conHora)
        Assert.Matches("\d\d/\d\d/\d{4} \d\d:\d\d:\d\d\.\d{3} - falla", conHora)
    End Sub

    <Fact>
    Public Sub ElHtmlGuardaElNivelPedidoYMarcaErroresYAdvertencias()
        Dim html As String = Mensaje().ContenidoToString(TraceEventType.Information, False, New ConvertirMensajeMailToHtmlString).Replace(Environment.NewLine, "")

        Assert.Equal("<BODY>informe<BR><I>ADVERTENCIA - cuidado<BR></I><B>ERROR - falla<BR></B></BODY>", html)
    End Sub

End Class
