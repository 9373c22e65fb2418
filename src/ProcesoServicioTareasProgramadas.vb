' Runs the service's polling loop on a BackgroundWorker kept as one shared instance. Each pass
' walks every configured database, asks TareasProgramadasRegla for the tasks due there, runs each
' through EjecutaProcesoBatch, and then records its last execution date. Progress and errors go
' into one MensajeMail per pass. That message is mailed only when a task ran or an error occurred,
' and then the loop sleeps for the configured interval. The running executor is kept in a field so
' that Dispose, called from another thread, can stop its child process.
Imports Brivitia.ServicioTareasProgramadas.Proceso.Reglas
Imports Brivitia.ServicioTareasProgramadas.Proceso.Reglas.Mails

Public Class ProcesoServicioTareasProgramadas
    Inherits System.ComponentModel.BackgroundWorker

    Private Property Configuracion As Entidades.Configuracion
    Private Shared _instancia As ProcesoServicioTareasProgramadas
    Private ejecucionActual As EjecutaProcesoBatch

#Region "Singleton"

    Private Shared _lockObject As New Object

    ''' <summary>
    ''' Double-checked locking: the outer test skips the lock once the instance exists, and the
    ''' inner test stops two threads that both saw Nothing from creating two instances.
    ''' </summary>
    Public Shared Function GetInstancia() As ProcesoServicioTareasProgramadas
        If _instancia Is Nothing Then

            SyncLock _lockObject
                If _instancia Is Nothing Then
                    _instancia = New ProcesoServicioTareasProgramadas
                End If
            End SyncLock

        End If

        Return _instancia
    End Function

    Public Shared Sub DisposeInstance()

        SyncLock _lockObject

            _instancia.Dispose()
            _instancia = Nothing

        End SyncLock

    End Sub

    ''' <summary>
    ''' Private, so instances come only from GetInstancia; the configuration file is read once here
    ''' and reused on every pass.
    ''' </summary>
    Private Sub New()

        Configuracion = ConfiguracionSerializacion.Leer

        Me.WorkerSupportsCancellation = True
        Me.WorkerReportsProgress = True

    End Sub

#End Region

    ''' <summary>
    ''' MyBase.OnDoWork raises any DoWork handlers before the loop starts. Cancellation is seen only
    ''' at the top of each pass, so a request made during the sleep waits for the sleep to end.
    ''' </summary>
    Protected Overrides Sub OnDoWork(e As System.ComponentModel.DoWorkEventArgs)

        MyBase.OnDoWork(e)

        Dim contador As Integer = 0

        Do Until CancellationPending

            contador += 1

            Dim mensaje As MensajeMail = New MensajeMailConLog

            mensaje.AgregarContenido(String.Format("Iteración {0} - Hora: {1:dd/MM/yyyy HH:mm:ss fff}", contador, Now), TraceEventType.Information)

            mensaje.AgregarContenido(String.Format("Cantidad de bases a procesar: {0}", Configuracion.Bases.Count), TraceEventType.Verbose)

            Dim huboEnvioDeMail As Boolean = False

            ' An exception anywhere ends the current pass, and the remaining tasks and databases
            ' wait for the next pass.
            Try

                For Each base As String In Configuracion.Bases

                    mensaje.AgregarContenido(String.Format("Procesando base: {0}", base), TraceEventType.Verbose)

                    Dim taskReglas As New TareasProgramadasRegla(Configuracion, base)

                    Dim TareasAEjecutar As IEnumerable(Of Entidades.TareaProgramada) = taskReglas.GetTareas

                    mensaje.AgregarContenido(String.Format("Cantidad de tareas a ejecutar ahora: {0}", TareasAEjecutar.Count), TraceEventType.Information)

                    For Each unaTask As Entidades.TareaProgramada In TareasAEjecutar

                        huboEnvioDeMail = True

                        mensaje.AgregarContenido(String.Format("Ejecutando tarea: {0} con usuario {1} ultima ejecución {2:dd/MM/yyyy HH:mm:ss}", unaTask.IdFuncion, unaTask.Usuario, unaTask.UltimaFechaEjecucion), TraceEventType.Information)

                        Using ejecutaProceso As New EjecutaProcesoBatch

                            ' Published so that Dispose can stop the child process while Ejecutar
                            ' is blocked waiting for it.
                            ejecucionActual = ejecutaProceso

                            mensaje.AgregarContenido(String.Format("Inicia ejecución de tarea: {0}", unaTask.IdFuncion), TraceEventType.Verbose)

                            ejecutaProceso.Ejecutar(unaTask)

                            mensaje.AgregarContenido(String.Format("Finaliza ejecución de tarea: {0}", unaTask.IdFuncion), TraceEventType.Verbose)

                        End Using

                        ejecucionActual = Nothing

                        mensaje.AgregarContenido(String.Format("Actualizamos ultima fecha de ejeción a la tarea: {0}", unaTask.IdFuncion), TraceEventType.Verbose)

                        ' Reached only after Ejecutar returns without throwing. Ejecutar also
                        ' returns without running anything when the executable is missing, and the
                        ' date is updated in that case too.
                        taskReglas.ActualizarUltimaFechaEjecucion(unaTask)

                    Next

                Next

            Catch ex As Exception
                huboEnvioDeMail = True
                mensaje.AgregarContenido(New String("="c, 40), TraceEventType.Error)
                mensaje.AgregarContenido(String.Format("ERROR: {0}", ex.ToString), TraceEventType.Error)
                mensaje.AgregarContenido(New String("="c, 40), TraceEventType.Error)
            Finally
                mensaje.AgregarContenido(String.Format("Dormimos ejecición por {0} minutos  ({1} segundos)", Configuracion.IntervaloEntreEjecuciones, Configuracion.IntervaloEntreEjecuciones * 60), TraceEventType.Information)

                ' A pass in which no task ran and nothing failed sends no mail.
                If huboEnvioDeMail Then
                    Dim enviador As New Mails.MailSender
                    enviador.SendMail(mensaje, TraceEventType.Information, False)
                End If

                ' Minutes become milliseconds, so 5 gives 5 * 60 * 1000 = 300,000 ms. The Integer
                ' product overflows above 35,791 minutes and throws OverflowException here.
                Threading.Thread.Sleep(Configuracion.IntervaloEntreEjecuciones * 60 * 1000)

            End Try

        Loop

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Disposing the current executor stops a child process that is still running.
        If disposing AndAlso ejecucionActual IsNot Nothing Then
            ejecucionActual.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub


End Class
