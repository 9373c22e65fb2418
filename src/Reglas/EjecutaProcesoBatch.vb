' Runs one scheduled task as an external program and blocks until that program exits. Ejecutar
' checks that the executable exists, starts it in its own folder with user, password and function
' arguments, waits, and then releases the process. If the file is missing, nothing runs and no
' error is raised. The Process is kept in a field so that Dispose, possibly called from another
' thread, can reach a program that is still running.
Imports System.IO
Imports System.Text
Imports Brivitia.ServicioTareasProgramadas.Proceso.Entidades

Namespace Reglas
Public Class EjecutaProcesoBatch : Implements IEjecutorDeTareas

    Private proceso As System.Diagnostics.Process

    Public Sub Ejecutar(ByVal tarea As TareaProgramada) Implements IEjecutorDeTareas.Ejecutar

        My.Application.Log.WriteEntry(String.Format("Creando FileInfo para: {0}", tarea.EjecutableTareaProgramada), TraceEventType.Verbose)

        Dim fileInfo As New FileInfo(tarea.EjecutableTareaProgramada)

        My.Application.Log.WriteEntry(String.Format("Verificando si existe: {0} - Existe: {1}", tarea.EjecutableTareaProgramada, fileInfo.Exists), TraceEventType.Verbose)

        If fileInfo.Exists Then

            Dim parametros As New Text.StringBuilder

            '            /u <usuario> /c <contraseña> /f <función>
            parametros.AppendFormat("/u {0} /c {1} /f {2}", tarea.Usuario, tarea.Contrasena, tarea.IdFuncion)

            proceso = New System.Diagnostics.Process

            ' Working directory is the executable's own folder, so relative paths inside the
            ' program resolve there.
            proceso.StartInfo.WorkingDirectory = fileInfo.DirectoryName
            proceso.StartInfo.FileName = fileInfo.FullName
            proceso.StartInfo.Arguments = parametros.ToString

            My.Application.Log.WriteEntry("Comienza ejecución de tarea programada", TraceEventType.Verbose)
            My.Application.Log.WriteEntry(String.Format("    Working Directory: {0}", proceso.StartInfo.WorkingDirectory), TraceEventType.Verbose)
            My.Application.Log.WriteEntry(String.Format("            File Name: {0}", proceso.StartInfo.FileName), TraceEventType.Verbose)
            ' The password appears as asterisks only in this log text; the real value goes into
            ' Arguments.
            My.Application.Log.WriteEntry(String.Format("            Arguments: {0}", String.Format("/u {0} /c {1} /f {2}", tarea.Usuario, "****", tarea.IdFuncion)), TraceEventType.Verbose)

            'Start process.
            proceso.Start()
            ' Blocks the calling thread until the program ends; Dispose is the way to end it
            ' early.
            proceso.WaitForExit()

            DisposeProceso()

        End If

    End Sub

    ''' <summary>
    ''' Closes and kills the program if it is still running, then releases it and clears the field,
    ''' so a second call finds Nothing and does nothing.
    ''' </summary>
    Private Sub DisposeProceso()

        ' Any exception during cleanup is swallowed, so this method does not throw to its callers.
        Try

            If proceso IsNot Nothing Then
                ' Both throw on a process that has exited, which would skip Close and Dispose.
                If Not proceso.HasExited Then
                    proceso.CloseMainWindow()
                    proceso.Kill()
                End If
                proceso.Close()
                proceso.Dispose()
                proceso = Nothing
            End If

        Catch ex As Exception
        End Try

    End Sub

#Region " IDisposable Support "

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                DisposeProceso()

            End If
        End If

        ' Set even when disposing is False, so every later call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
End Namespace
