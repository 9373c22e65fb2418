' Reads the scheduled tasks that are due now, each with its time slots, and stamps a task's last
' run time. GetTareas fetches the task rows and then, for each row, runs a slot query over the
' same open connection. ActualizarUltimaFechaEjecucion writes the server clock value that the next
' GetTareas compares against, so a slot is not returned again after the stamp.
Imports Brivitia.ServicioTareasProgramadas.Proceso.Entidades
Imports Brivitia.ServicioTareasProgramadas.Proceso.SqlServer
Imports System.Data.SqlClient

Namespace Reglas
    Public Class TareasProgramadasRegla
        Inherits BaseReglas

        Sub New(config As Configuracion, base As String)
            MyBase.New(config, base)
        End Sub

        Public Function GetTareas() As IEnumerable(Of TareaProgramada)
            Using connection As New SqlConnection(Configuracion.ConnectionStringResuelto(Base))
                Try
                    connection.Open()

                    ' Built once and shared by every row's slot lookup.
                    Dim regla As New TareasProgramadasHorariosRegla(Configuracion, Base)

                    ' The adapter fills the whole table and closes its reader before any row is
                    ' loaded. That is why the per-row slot queries don't overlap an open reader on
                    ' this connection.
                    Using dt As DataTable = New TareasProgramadasSQL().GetTareas(connection, Base)
                        Return CargaLista(Of TareaProgramada)(dt,
                                                              Sub(o As TareaProgramada, dr As DataRow) CargaUno(o, dr, Function(idTareaProgramada As Integer) regla._GetHorarios(connection, idTareaProgramada)),
                                                              Function() New TareaProgramada())
                    End Using
                Finally
                    connection.Close()
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Stamps the task with the server's GETDATE(), not this machine's Now: GetTareas compares
        ''' scheduled times on the server's clock against this stored value.
        ''' </summary>
        Public Sub ActualizarUltimaFechaEjecucion(tarea As TareaProgramada)
            Using connection As New SqlConnection(Configuracion.ConnectionStringResuelto(Base))
                Try
                    connection.Open()

                    ' Reading the server time and running the update happen in one transaction.
                    ' Both commands must carry it, since the connection has a pending transaction.
                    Using transaction As SqlTransaction = connection.BeginTransaction()
                        Try
                            Dim sql As New TareasProgramadasSQL

                            sql.ActualizarUltimaFechaEjecucion(connection, transaction, Base, tarea.IdTareaProgramada, sql.GetFechaServidor(connection, transaction))

                            transaction.Commit()
                        Catch
                            transaction.Rollback()
                            ' After the rollback, Throw with no argument rethrows the original
                            ' exception with its stack.
                            Throw
                        End Try
                    End Using
                Finally
                    connection.Close()
                End Try
            End Using
        End Sub

        Protected Sub CargaUno(o As TareaProgramada, dr As DataRow, cargaHorario As Func(Of Integer, IEnumerable(Of TareaProgramadaHorario)))
            With o
                .IdTareaProgramada = Integer.Parse(dr(TareaProgramada.Columnas.IdTareaProgramada.ToString()).ToString)
                .IdFuncion = dr(TareaProgramada.Columnas.IdFuncion.ToString()).ToString
                .Usuario = dr(TareaProgramada.Columnas.Usuario.ToString()).ToString
                .Observacion = dr(TareaProgramada.Columnas.Observacion.ToString()).ToString
                ' A null column is a DBNull that IsDate rejects, so a task that has never run gets
                ' Nothing instead of a parse error.
                If IsDate(dr(TareaProgramada.Columnas.UltimaFechaEjecucion.ToString())) Then
                    .UltimaFechaEjecucion = Date.Parse(dr(TareaProgramada.Columnas.UltimaFechaEjecucion.ToString()).ToString)
                Else
                    .UltimaFechaEjecucion = Nothing
                End If
                ' Contrasena and EjecutableTareaProgramada are aliases produced by the task query.
                ' A missing parameter row from its LEFT JOIN turns into an empty string here.
                .Contrasena = dr(TareaProgramada.Columnas.Contrasena.ToString()).ToString
                .EjecutableTareaProgramada = dr(TareaProgramada.Columnas.EjecutableTareaProgramada.ToString()).ToString

                .Horarios = cargaHorario.Invoke(.IdTareaProgramada)
            End With
        End Sub
    End Class
End Namespace
