Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A small SMTP listener on 127.0.0.1:2526, the server in the tests' App.config: it takes each
''' mail that it is sent, one connection at a time, and keeps its headers and decoded body.
''' </summary>
Friend Class ServidorSmtp
    Implements IDisposable

    ''' <summary>
    ''' Bound to loopback only, so just processes on this machine can connect.
    ''' </summary>
    Private ReadOnly escucha As New TcpListener(IPAddress.Loopback, 2526)
    ''' <summary>
    ''' Hands each decoded mail from the background accept loop to callers of Siguiente, in arrival
    ''' order.
    ''' </summary>
    Private ReadOnly correos As New BlockingCollection(Of String)

    Public Sub New()
        ' Listening starts before the loop task runs, so a client connecting right after
        ' construction waits in the backlog instead of being refused.
        escucha.Start()
        Threading.Tasks.Task.Run(AddressOf Atender)
    End Sub

    ''' <summary>
    ''' The next mail received, or Nothing when none comes within ten seconds.
    ''' </summary>
    Public Function Siguiente() As String
        Dim correo As String = Nothing
        ' On timeout TryTake returns False and leaves correo as Nothing.
        correos.TryTake(correo, 10000)
        Return correo
    End Function

    Private Sub Atender()
        Try
            Do
                ' The Using block closes each connection before the next accept, so clients are
                ' served one after another.
                Using cliente As TcpClient = escucha.AcceptTcpClient(), flujo As NetworkStream = cliente.GetStream(),
                      lector As New StreamReader(flujo), escritor As New StreamWriter(flujo) With {.AutoFlush = True, .NewLine = vbCrLf}
                    escritor.WriteLine("220 listo")
                    Dim linea As String = lector.ReadLine()
                    ' Ends on QUIT, or when the client closes the stream and ReadLine returns
                    ' Nothing.
                    Do Until linea Is Nothing OrElse linea.StartsWith("QUIT")
                        If linea.StartsWith("DATA") Then
                            escritor.WriteLine("354 siga")
                            Dim datos As New List(Of String)
                            linea = lector.ReadLine()
                            Do Until linea = "."
                                datos.Add(linea)
                                linea = lector.ReadLine()
                            Loop
                            correos.Add(Decodificar(datos))
                        End If
                        ' Every command gets 250, including the end of DATA.
                        escritor.WriteLine("250 bien")
                        linea = lector.ReadLine()
                    Loop
                    escritor.WriteLine("221 adios")
                End Using
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' Stopped by Dispose.
        End Try
    End Sub

    Private Shared Function Decodificar(datos As List(Of String)) As String
        ' With no blank line IndexOf gives -1, so Take(-1) yields an empty header and Skip(0) puts
        ' every line in the body.
        Dim finCabecera As Integer = datos.IndexOf("")
        Dim cabecera As String = String.Join(vbLf, datos.Take(finCabecera))
        Dim cuerpo As String = String.Join(vbLf, datos.Skip(finCabecera + 1))
        If cabecera.Contains("Content-Transfer-Encoding: base64") Then
            ' Base64 lines are joined without separators before decoding, and the bytes are read
            ' as UTF-8.
            cuerpo = Text.Encoding.UTF8.GetString(Convert.FromBase64String(cuerpo.Replace(vbLf, "")))
        End If
        Return cabecera & vbLf & vbLf & cuerpo
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes the pending AcceptTcpClient throw, which ends Atender
        ' through its filtered Catch.
        escucha.Stop()
    End Sub

End Class
