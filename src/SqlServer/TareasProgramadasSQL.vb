' Builds and runs the SQL that finds which scheduled tasks are due now, and the SQL that stamps a
' task's last run time. Whether a task is due is decided on the database server: today's date
' joined with each slot's time is compared against GETDATE() and the stored last run. Failures
' while reading tasks are rethrown as SqlServerException with the query text.
Imports System.Data.SqlClient
Imports System.Text
Imports Brivitia.ServicioTareasProgramadas.Proceso.Extensiones

Namespace SqlServer
    Public Class TareasProgramadasSQL
        Public Function GetTareas(connection As SqlConnection, base As String) As DataTable
            Dim query As String = GetQuery(base)

            Try
                Using adapter As New SqlDataAdapter(query, connection)
                    Dim dt As New DataTable

                    adapter.Fill(dt)

                    Return dt
                End Using
            Catch ex As Exception
                ' Any failure, including while filling, is wrapped with the query text so that
                ' SqlServerException.ToString can print the exact SQL.
                Throw New SqlServerException("Error obteniendo tareas de la base de datos", ex, query)
            End Try
        End Function

        Private Function GetQuery(base As String) As String
            Dim builder As New StringBuilder

            With builder
                ' With DATEFIRST 1, DATEPART(dw) counts Monday as 1 through Sunday as 7, so
                ' DiaSemana must use that numbering. On a Wednesday, for example, only rows with
                ' DiaSemana 3 match.
                .AppendFormatLine("SET DATEFIRST 1")
                .AppendFormatLine("SELECT T.*")
                .AppendFormatLine("     , U.Clave AS Contrasena")
                .AppendFormatLine("     , P.ValorParametro AS EjecutableTareaProgramada")
                ' Style 23 gives today's date as yyyy-mm-dd. Appending HoraProgramada and
                ' converting with style 20 yields today at that time, so HoraProgramada must be
                ' time text such as hh:mi:ss.
                .AppendFormatLine("     , CONVERT(DATETIME, CONVERT(VARCHAR(MAX), CONVERT(DATE, GETDATE(), 23)) + ' ' + TH.HoraProgramada, 20)")
                ' A null last run becomes DATETIME 0, the type's base value, so a task that has
                ' never run compares as older than any slot.
                .AppendFormatLine("     , ISNULL(T.UltimaFechaEjecucion, CONVERT(DATETIME, 0)) UltimaFechaEjecucionCalculada")
                .AppendFormatLine("  FROM {0}.dbo.TareasProgramadas T", base)
                .AppendFormatLine(" INNER JOIN {0}.dbo.TareasProgramadasHorarios TH ON TH.IdTareaProgramada = T.IdTareaProgramada", base)
                .AppendFormatLine(" INNER JOIN {0}.dbo.Usuarios U ON U.Id = T.Usuario", base)
                .AppendFormatLine("  LEFT JOIN (SELECT P.IdParametro, P.ValorParametro FROM {0}.dbo.Parametros P INNER JOIN (SELECT TOP 1 IdEmpresa FROM {0}.dbo.Empresas) E ON E.IdEmpresa = P.IdEmpresa WHERE P.IdParametro = 'EJECUTABLETAREAPROGRAMADA') P ON P.IdParametro = P.IdParametro", base)
                .AppendFormatLine(" WHERE DiaSemana = DATEPART(dw, GETDATE())")
                ' A slot is due when its time today is after the last run and not after now. With
                ' slot 14:00, server time 14:05 and a last run yesterday, the task is returned;
                ' once stamped at 14:05, it is not. Only today's date is used, so a slot missed on
                ' an earlier day is never returned.
                .AppendFormatLine("   AND CONVERT(DATETIME, CONVERT(VARCHAR(MAX), CONVERT(DATE, GETDATE(), 23)) + ' ' + TH.HoraProgramada, 20) >  CONVERT(DATETIME, ISNULL(T.UltimaFechaEjecucion, CONVERT(DATETIME, 0)), 20)")
                .AppendFormatLine("   AND CONVERT(DATETIME, CONVERT(VARCHAR(MAX), CONVERT(DATE, GETDATE(), 23)) + ' ' + TH.HoraProgramada, 20) <= GETDATE()")
            End With

            Return builder.ToString
        End Function

        Private Sub CargaParametrosQuery(params As SqlParameterCollection)
        End Sub

        ''' <summary>
        ''' Returns the affected row count, which is 0 when no task has that id.
        ''' </summary>
        Public Function ActualizarUltimaFechaEjecucion(connection As SqlConnection, transaction As SqlTransaction, base As String, idTareaProgramada As Integer, nuevaFechaEjecucion As Date) As Int32
            Using Command As New SqlCommand(GetUpdate(base), connection, transaction)
                CargaParametrosUpdate(Command.Parameters, idTareaProgramada, nuevaFechaEjecucion)

                Return Command.ExecuteNonQuery
            End Using
        End Function

        ''' <summary>
        ''' The server's GETDATE(), the clock that GetTareas compares scheduled times against.
        ''' </summary>
        Public Function GetFechaServidor(connection As SqlConnection, transaction As SqlTransaction) As Date
            Using Command As New SqlCommand("SELECT GETDATE()", connection, transaction)
                Return CDate(Command.ExecuteScalar)
            End Using
        End Function

        Private Function GetUpdate(base As String) As String
            Dim builder As New StringBuilder
            With builder
                .AppendFormatLine("UPDATE {0}.dbo.TareasProgramadas", base)
                .AppendFormatLine("   SET UltimaFechaEjecucion = @ultimaFechaEjecucion")
                .AppendFormatLine(" WHERE IdTareaProgramada = @idTareaProgramada")
            End With

            Return builder.ToString
        End Function

        Private Sub CargaParametrosUpdate(params As SqlParameterCollection, idTareaProgramada As Integer, nuevaFechaEjecucion As Date)
            params.Add(New SqlParameter("@idTareaProgramada", SqlDbType.Int))
            params("@idTareaProgramada").Value = idTareaProgramada
            ' SqlDbType.DateTime stores in steps of about 3 ms, so the saved value may differ
            ' slightly from the one given.
            params.Add(New SqlParameter("@ultimaFechaEjecucion", SqlDbType.DateTime))
            params("@ultimaFechaEjecucion").Value = nuevaFechaEjecucion
        End Sub
    End Class
End Namespace
